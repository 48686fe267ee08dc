Imports System
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Data
Imports System.Data.SqlDBType
Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports Microsoft.CSharp

''' <summary>
''' Generates the source of a data-access class for one SQL Server Compact table by building a
''' CodeDOM graph and writing it out as VB or C#. GenerateTableWrapper reads the table's columns
''' through CSQLClient and adds a private field and a public property for each column. It then asks
''' the method_* builders for a constructor and for Insert, Update, Delete and GetRecords members,
''' and passes the finished namespace to GenerateFile. Every setting comes from the CommonProperty
''' instance: connection string, table, class name, output path, language, hidden columns and
''' controls. That instance must therefore be filled in before GenerateTableWrapper is called.
''' </summary>
Public NotInheritable Class SQLCeTableWrapper
    ''' <summary>
    ''' Holds every generation setting; the property below can replace it with a caller-prepared
    ''' instance.
    ''' </summary>
    Private m_oCommonProperty As New CommonProperty()
    Public Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            m_oCommonProperty = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the full code graph for the table named in CommonProperty and writes it to disk;
    ''' nothing is written until every member has been added.
    ''' </summary>
    Public Sub GenerateTableWrapper()
        Dim tddClass As CodeTypeDeclaration
        Dim sqlClient As CSQLClient = New CSQLClient()
        sqlClient.ConnectionString = Me.CommonProperty.ConnectionString()
        ' The column list is fetched once and handed to each builder, so fields, properties,
        ' constructor and SQL parameters all follow the same columns in the same order.
        Dim columnCollection As ColumnInfo() = sqlClient.GetColumns(Me.CommonProperty.TableName)
        Dim tableColumn As ColumnInfo
        ' // This will be our top level namespace.  
        ' Notice that we are able to add imports to the list that correspond // to this namespace declaration.
        Dim mySampleNamespace As CodeNamespace = New CodeNamespace("Sample")
        ' These imports go into the generated file, and System.Data.SqlServerCe lets the generated
        ' methods name SqlCeCommand, SqlCeConnection and SqlCeParameter without qualification.
        mySampleNamespace.Imports.Add(New CodeNamespaceImport("System"))
        mySampleNamespace.Imports.Add(New CodeNamespaceImport("System.Data"))
        mySampleNamespace.Imports.Add(New CodeNamespaceImport("System.Data.SqlServerCe"))
        ' // Declare our new type (sample class)
        tddClass = New CodeTypeDeclaration(Me.CommonProperty.DALClassName)
        ' // Set the type attributes to public
        tddClass.IsClass = True
        ' TypeAttributes comes from System.Reflection and makes the emitted class public.
        tddClass.TypeAttributes = TypeAttributes.Public
        Dim fld As String
        For Each tableColumn In columnCollection
            ' The field prefix is "m_" plus the lowercased first letter of the CLR type name, e.g.
            ' Int32 column Age gives m_iAge and String column Name gives m_sName; Boolean and
            ' Byte[] both give "m_b".
            fld = "m_" + tableColumn.CLRType.Name.ToLower.Substring(0, 1)
            tddClass.Members.Add(SQLCeTableWrapper.FieldVariable(fld + tableColumn.COLUMN_NAME, tableColumn.CLRType, MemberAttributes.Private))
            ' The property carries the bare column name and reads and writes the prefixed field,
            ' so the prefix here must match the one computed in method_constructor.
            tddClass.Members.Add(SQLCeTableWrapper.SimpleProperty(tableColumn.COLUMN_NAME, fld + tableColumn.COLUMN_NAME, tableColumn.CLRType))
        Next
        ' The generated constructor assigns this field and every generated data method reads it,
        ' so its name must match the literals used in those builders.
        tddClass.Members.Add(SQLCeTableWrapper.FieldVariable("m_sConnectionString", GetType(String), MemberAttributes.Private))
        ' Members are emitted in the order they are added, so the generated file lists fields and
        ' properties first, then the constructor and then the data methods.
        tddClass.Members.Add(Me.method_constructor(columnCollection))
        tddClass.Members.Add(Me.method_insert(columnCollection))
        tddClass.Members.Add(Me.method_update(columnCollection))
        tddClass.Members.Add(Me.method_delete(columnCollection))
        tddClass.Members.Add(Me.method_getrecords())
        mySampleNamespace.Types.Add(tddClass)
        Me.GenerateFile(mySampleNamespace)
    End Sub
    ''' <summary>
    ''' Builds the public parameterless constructor that stores the data source and gives each
    ''' column field a starting value. Insert and Update later treat those starting values as "no
    ''' value".
    ''' </summary>
    Private Function method_constructor(ByVal obj_Columns As ColumnInfo()) As CodeConstructor
        Dim ctor As CodeConstructor
        ctor = New CodeConstructor()
        ctor.Attributes = MemberAttributes.Public
        Dim col As ColumnInfo
        Dim strFld As String
        Dim proc_createstmts As CodeStatementCollection = ctor.Statements
        ' The literal is CommonProperty.DataSource read at generation time, not ConnectionString,
        ' so the generated class is fixed to that value.
        proc_createstmts.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("m_sConnectionString"), _
           New CodePrimitiveExpression(Me.CommonProperty.DataSource)))
        For Each col In obj_Columns
            strFld = "m_" + col.CLRType.Name.ToLower.Substring(0, 1)
            ' Guid columns get no assignment, so their field keeps the language default.
            If col.CLRType Is GetType(Guid) Then
            ElseIf col.CLRType Is GetType(Byte()) Then
                ' Byte arrays start as null, the value Insert and Update compare against for
                ' nullable binary columns.
                proc_createstmts.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(strFld + col.COLUMN_NAME), _
                    New CodePrimitiveExpression(Nothing)))
            ElseIf col.CLRType Is GetType(String) Then
                ' Strings start as String.Empty, the sentinel Insert and Update translate to
                ' DBNull for nullable string columns.
                proc_createstmts.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(strFld + col.COLUMN_NAME), _
                    New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "Empty")))
            ElseIf col.CLRType Is GetType(Boolean) Then
                proc_createstmts.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(strFld + col.COLUMN_NAME), _
                    New CodePrimitiveExpression(False)))
            Else
                ' Every remaining type starts at its MinValue, e.g. Int32.MinValue or
                ' DateTime.MinValue, so the CLR type must expose a static MinValue for the
                ' generated code to compile.
                proc_createstmts.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(strFld + col.COLUMN_NAME), _
                    New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "MinValue")))
            End If
        Next
        Return ctor
    End Function
    ''' <summary>
    ''' Picks a code provider by CommonProperty.Language, derives the file name from Path,
    ''' DALClassName and the provider's extension, and writes the namespace through an indented
    ''' writer.
    ''' </summary>
    Private Sub GenerateFile(ByVal obj_Namespaces As CodeNamespace)
        Dim strFileName As String
        Dim generator As ICodeGenerator
        ' Only EnumLanguage.VBDotNet selects Visual Basic; any other language value falls through
        ' to the C# branch.
        If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then ' // Create a provider for Visual Basic .NET
            Dim vbCodeProvider As New Microsoft.VisualBasic.VBCodeProvider()
            generator = vbCodeProvider.CreateGenerator() ' // Ask the provider to provide a name for our new file
            ' The dot test copes with extensions reported with or without a leading dot, e.g. "vb"
            ' and ".vb" both yield Path\ClassName.vb.
            If (vbCodeProvider.FileExtension.StartsWith(".")) Then ' // File extension already includes the .
                strFileName = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + vbCodeProvider.FileExtension()
            Else
                strFileName = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + "." + vbCodeProvider.FileExtension
            End If
            Dim tw As IndentedTextWriter
            ' StreamWriter opened with append False overwrites any existing file of that name, and
            ' the writer indents with four spaces.
            tw = New IndentedTextWriter(New StreamWriter(strFileName, False), "    ")
            ' Generate code from our namespace
            Try
                ' The Finally block closes the writer even when generation throws, which flushes
                ' and releases the file.
                generator.GenerateCodeFromNamespace(obj_Namespaces, tw, New CodeGeneratorOptions())
            Finally
                'Flush and close
                tw.Close()
            End Try
        Else
            ' // Create a provider for C#
            Dim cCodeProvider As Microsoft.CSharp.CSharpCodeProvider = New Microsoft.CSharp.CSharpCodeProvider()
            ' Same sequence as the VB branch, using the C# provider's generator and extension.
            generator = cCodeProvider.CreateGenerator()
            ' ask provider to give us a name
            If (cCodeProvider.FileExtension.StartsWith(".")) Then
                strFileName = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + cCodeProvider.FileExtension()
            Else
                strFileName = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + "." + cCodeProvider.FileExtension()
            End If
            ' Open the file
            Dim tw As IndentedTextWriter
            ' Overwrites an existing file, as in the VB branch.
            tw = New IndentedTextWriter(New StreamWriter(strFileName, False), "    ")
            ' Generate code from our namespace
            Try
                generator.GenerateCodeFromNamespace(obj_Namespaces, tw, New CodeGeneratorOptions())
            Finally
                ' Flush and close
                tw.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Creates a field declaration of the given CLR type and name with the supplied access
    ''' attributes; shared so it needs no CommonProperty.
    ''' </summary>
    Public Shared Function FieldVariable(ByVal fldName As String, ByVal type As System.Type, ByVal accessLevel As MemberAttributes) As CodeMemberField
        Dim fld As CodeMemberField
        fld = New CodeMemberField(type, fldName)
        fld.Attributes = accessLevel
        Return fld
    End Function
    ''' <summary>
    ''' Creates a public read/write property whose getter returns this.internalName and whose setter
    ''' stores the incoming value there.
    ''' </summary>
    Public Shared Function SimpleProperty(ByVal propName As String, ByVal internalName As String, ByVal type As System.Type) As CodeMemberProperty
        ' Now Create a simple property
        Dim simpleProp As CodeMemberProperty
        simpleProp = New CodeMemberProperty()
        simpleProp.Name = propName
        ' The emitted property carries a fixed comment naming it.
        simpleProp.Comments.Add(New CodeCommentStatement("Property comment for " + propName))
        simpleProp.Attributes = MemberAttributes.Public
        simpleProp.Type = New CodeTypeReference(type)
        ' getStatments
        simpleProp.HasGet = True
        Dim getStmts As CodeStatementCollection
        ' Getter body: a single return of the backing field through a this/Me reference.
        getStmts = simpleProp.GetStatements
        ' Return internal field
        getStmts.Add(New CodeMethodReturnStatement(New CodeFieldReferenceExpression( _
            New CodeThisReferenceExpression(), _
            internalName)))
        simpleProp.HasSet = True
        Dim setStmts As CodeStatementCollection
        setStmts = simpleProp.SetStatements
        ' Setter body: assigns the property's incoming value ("value" in C#, "Value" in VB) to the
        ' backing field.
        setStmts.Add(New CodeAssignStatement( _
           New CodeFieldReferenceExpression( _
                New CodeThisReferenceExpression(), _
                internalName), _
                New CodePropertySetValueReferenceExpression _
           ))
        Return simpleProp
    End Function
    ''' <summary>
    ''' Builds GetRecords(usejoinquery, criteria), which picks one of two SELECT strings fixed at
    ''' generation time, optionally appends a where clause, fills a DataSet and returns it.
    ''' </summary>
    Private Function method_getrecords() As CodeMemberMethod
        Dim getRecordsMethod As New CodeMemberMethod
        With getRecordsMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("GetRecords")))
            .Attributes = MemberAttributes.Public
            .Name = "GetRecords"
            .ReturnType = New CodeTypeReference("System.Data.DataSet")
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Boolean), "usejoinquery"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(String), "criteria"))
            With .Statements
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql"))
                Dim strJoinFields As String = String.Empty
                ' Collects the DisplayMember of every bound foreign-key control, joined with "|",
                ' e.g. "CustName|ProdName". Any such control must be a ComboBox or the CType
                ' throws InvalidCastException.
                For Each obj As ControlWrapper In Me.CommonProperty.Controls
                    If obj.DBField Is Nothing = False Then
                        If obj.DBField.FOREIGN_KEY Then
                            If strJoinFields <> String.Empty Then
                                strJoinFields += "|"
                            End If
                            strJoinFields += CType(obj.Control, ComboBox).DisplayMember
                        End If
                    End If
                Next
                Dim cstIf As CodeConditionStatement

                cstIf = New CodeConditionStatement
                cstIf.Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("usejoinquery"), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(True))
                ' Both SELECT texts are produced now by DBWrapper and embedded as literals: the
                ' join form uses the collected display members, the plain form does not. The
                ' generated code only chooses between them at run time.
                cstIf.TrueStatements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("sSql"), New CodePrimitiveExpression(DBWrapper.SelectQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, Me.CommonProperty.TableName, Nothing, False, True, strJoinFields))))
                cstIf.FalseStatements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("sSql"), New CodePrimitiveExpression(DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.SelectQuery, Me.CommonProperty.TableName, Nothing, False, True))))
                .Add(cstIf)
                cstIf = New CodeConditionStatement
                ' Criteria is appended only when not null or empty, and must be a bare condition:
                ' "Id = 5" turns sSql into sSql + " where Id = 5".
                cstIf.Condition = New CodeBinaryOperatorExpression(New CodeMethodInvokeExpression(New CodeTypeReferenceExpression(GetType(String)), "IsNullOrEmpty", New CodeVariableReferenceExpression("criteria")), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(False))
                cstIf.TrueStatements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("sSql"), New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("sSql"), CodeBinaryOperatorType.Add, New CodeBinaryOperatorExpression(New CodePrimitiveExpression(" where "), CodeBinaryOperatorType.Add, New CodeVariableReferenceExpression("criteria")))))
                .Add(cstIf)
                .Add(New CodeVariableDeclarationStatement("System.Data.SqlServerCe.SqlCeDataAdapter", "obj_DataAdaptrer"))
                ' The adapter receives the SQL text and the stored connection string, so it
                ' manages opening and closing the connection during Fill.
                .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_DataAdaptrer"), New CodeObjectCreateExpression("System.Data.SqlServerCe.SqlCeDataAdapter", New CodeVariableReferenceExpression("sSql"), New CodeVariableReferenceExpression("m_sConnectionString"))))
                .Add(New CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", New CodeObjectCreateExpression("System.Data.DataSet")))
                .Add(New CodeMethodInvokeExpression(New CodeTypeReferenceExpression("obj_DataAdaptrer"), "Fill", New CodeVariableReferenceExpression("ds")))
                ' The caller receives a new DataSet filled from the chosen query.
                .Add(New CodeMethodReturnStatement(New CodeVariableReferenceExpression("ds")))
            End With
        End With
        Return getRecordsMethod
    End Function
    ''' <summary>
    ''' Builds a Delete() method that runs a DELETE whose parameters are taken from the primary-key
    ''' columns only.
    ''' </summary>
    Private Function method_delete(ByVal obj_Columns As ColumnInfo()) As CodeMemberMethod
        Dim oDeleteMethod As New CodeMemberMethod
        Dim col As ColumnInfo
        Dim sqlExpression As String
        Dim strVarPrefix As String
        With oDeleteMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("delete")))
            .Attributes = MemberAttributes.Public
            .Name = "Delete"
            .ReturnType = New CodeTypeReference("System.Boolean")
            With .Statements
                ' The DELETE text is generated once here with HiddenColumnNames passed along; its
                ' placeholders must match the "@" + column names added below.
                sqlExpression = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Delete, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, False, True)

                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", New CodePrimitiveExpression(sqlExpression)))


                ' Each call to the generated method creates its own command and a new connection
                ' from m_sConnectionString.
                .Add(New CodeVariableDeclarationStatement _
                    ("SqlCeCommand", "obj_command", _
                    New CodeObjectCreateExpression("SqlCeCommand", _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodeObjectCreateExpression("SqlCeConnection", New CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeVariableDeclarationStatement("SqlCeParameter", "obj_param"))
                ' Only primary-key columns become parameters, each reusing the single obj_param
                ' variable before being added to the command.
                For Each col In obj_Columns
                    If col.PRIMARY_KEY Then
                        ' The SqlDbType name comes from ConvertUtil.ToSqlDbType4SQLCe and is
                        ' emitted as the text "SqlDbType.<name>", which the generated file
                        ' resolves through its System.Data import.
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_param"), _
                            New CodeObjectCreateExpression("SqlCeParameter", _
                                New CodePrimitiveExpression("@" + col.COLUMN_NAME), _
                                New CodeVariableReferenceExpression("SqlDbType." + [Enum].GetName(GetType(System.Data.SqlDbType), ConvertUtil.ToSqlDbType4SQLCe(col.SqlDBType, col.MAXIMUM_LENGTH))))))

                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_param"), "Value"), New CodeVariableReferenceExpression(strVarPrefix + col.COLUMN_NAME)))
                        .Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression _
                                (New CodeTypeReferenceExpression("obj_command"), "Parameters"), _
                            "Add", New CodeVariableReferenceExpression("obj_param")))
                        ' An empty comment line separates parameter blocks in the output.
                        .Add(New CodeCommentStatement(""))
                    End If
                Next
                ' The connection opens before the try, so an open failure propagates without the
                ' finally. Once open, the empty catch array makes this a try/finally that always
                ' closes the connection and lets exceptions reach the caller.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))
                ' The generated method returns True whenever ExecuteNonQuery does not throw,
                ' whatever the number of rows affected.
                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))
            End With
        End With
        Return oDeleteMethod

    End Function
    ''' <summary>
    ''' Builds Update(): SET parameters for ordinary columns first, then key parameters, then the
    ''' same open/execute/close pattern as Delete.
    ''' </summary>
    Private Function method_update(ByVal obj_Columns As ColumnInfo()) As CodeMemberMethod
        Dim oMemberMethod As New CodeMemberMethod
        Dim col As ColumnInfo
        Dim sqlExpression As String
        Dim iff As CodeConditionStatement
        With oMemberMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("update")))
            .Attributes = MemberAttributes.Public
            .Name = "Update"
            .ReturnType = New CodeTypeReference(GetType(Boolean))
            With .Statements
                ' The UPDATE text is produced now with HiddenColumnNames; each parameter name
                ' added below must match one of its placeholders.
                sqlExpression = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Update, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, False, True)
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", New CodePrimitiveExpression(sqlExpression)))
                .Add(New CodeVariableDeclarationStatement _
                    ("SqlCeCommand", "obj_command", _
                     New CodeObjectCreateExpression("SqlCeCommand", _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodeObjectCreateExpression("SqlCeConnection", New CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeVariableDeclarationStatement("SqlCeParameter", "obj_param"))
                For Each col In obj_Columns
                    ' Primary keys, identity columns and Guid columns never become SET parameters.
                    If col.PRIMARY_KEY = False AndAlso col.IS_IDENTITY = False AndAlso col.CLRType IsNot GetType(Guid) Then
                        ' A column is skipped only when HiddenColumnNames exists and contains its
                        ' name exactly; Array.IndexOf uses String equality, so the match is
                        ' case-sensitive.
                        If Me.CommonProperty.HiddenColumnNames Is Nothing OrElse (Me.CommonProperty.HiddenColumnNames Is Nothing = False And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, col.COLUMN_NAME) = -1) Then
                            .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_param"), New CodeObjectCreateExpression("SqlCeParameter", New CodePrimitiveExpression("@" + col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + [Enum].GetName(GetType(System.Data.SqlDbType), ConvertUtil.ToSqlDbType4SQLCe(col.SqlDBType, col.MAXIMUM_LENGTH))))))
                            ' Nullable non-Boolean columns get a run-time check that maps the
                            ' constructor's sentinel value to DBNull.Value; other columns pass
                            ' their value unchanged.
                            If col.IS_NULLABLE AndAlso col.CLRType IsNot GetType(Boolean) Then
                                iff = New CodeConditionStatement
                                With iff
                                    If col.CLRType Is GetType(Byte()) Then
                                        ' Binary columns are compared with null, using the
                                        ' operator CodeDomUtil.BinaryOperatorForNULL chooses for
                                        ' the type.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression _
                                                                                (col.COLUMN_NAME), _
                                                                                    CodeDomUtil.BinaryOperatorForNULL(col.CLRType), _
                                                                                    New CodePrimitiveExpression(Nothing))
                                    ElseIf col.CLRType Is GetType(String) Then
                                        ' String columns are compared with String.Empty, the
                                        ' constructor's starting value.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression _
                                                                                (col.COLUMN_NAME), _
                                                                                    CodeDomUtil.BinaryOperatorForNULL(col.CLRType), _
                                                                                    New CodePropertyReferenceExpression _
                                                                                        (New CodeTypeReferenceExpression(col.CLRType), _
                                                                                            "Empty"))
                                    Else
                                        ' Other types compare with MinValue, e.g. a nullable Int32
                                        ' column Qty equal to Int32.MinValue is sent as
                                        ' DBNull.Value.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression _
                                                                                (col.COLUMN_NAME), _
                                                                                    CodeBinaryOperatorType.ValueEquality, _
                                                                                    New CodePropertyReferenceExpression _
                                                                                        (New CodeTypeReferenceExpression(col.CLRType), _
                                                                                            "MinValue"))
                                    End If
                                    ' When the sentinel matches, the parameter receives
                                    ' DBNull.Value so the column is written as NULL.
                                    .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression _
                                                            (New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                                        New CodePropertyReferenceExpression _
                                                            (New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    .FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression _
                                                        (New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                                    New CodeVariableReferenceExpression(col.COLUMN_NAME)))
                                End With
                                .Add(iff)
                            Else
                                ' Non-nullable or Boolean columns always send the property value
                                ' as it stands.
                                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_param"), "Value"), New CodeVariableReferenceExpression(col.COLUMN_NAME)))
                            End If
                            .Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression _
                                    (New CodeTypeReferenceExpression("obj_command"), "Parameters"), _
                                "Add", New CodeVariableReferenceExpression("obj_param")))
                            .Add(New CodeCommentStatement(""))
                        End If
                    End If
                Next
                ' This second pass adds the key parameters after all SET parameters, and key
                ' values are sent without any DBNull mapping.
                For Each col In obj_Columns
                    If col.PRIMARY_KEY Then
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_param"), _
                                New CodeObjectCreateExpression("SqlCeParameter", _
                                    New CodePrimitiveExpression("@" + col.COLUMN_NAME), _
                                    New CodeVariableReferenceExpression("SqlDbType." + [Enum].GetName(GetType(System.Data.SqlDbType), ConvertUtil.ToSqlDbType4SQLCe(col.SqlDBType, col.MAXIMUM_LENGTH))))))


                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression _
                            (New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                New CodeVariableReferenceExpression(col.COLUMN_NAME)))
                        .Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression _
                                (New CodeTypeReferenceExpression("obj_command"), "Parameters"), _
                            "Add", New CodeVariableReferenceExpression("obj_param")))
                        .Add(New CodeCommentStatement(""))
                    End If
                Next
                ' Same open, try/finally close, return True sequence as Delete.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))
                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))
            End With
        End With
        Return oMemberMethod
    End Function
    ''' <summary>
    ''' Builds Insert(): one parameter per non-identity, non-hidden column, with the same
    ''' sentinel-to-DBNull mapping as Update, then executes the INSERT.
    ''' </summary>
    Private Function method_insert(ByVal obj_Columns As ColumnInfo()) As CodeMemberMethod
        Dim oMemberMethod As New CodeMemberMethod
        Dim col As ColumnInfo
        Dim sqlExpression As String
        Dim iff As CodeConditionStatement
        With oMemberMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("insert")))
            .Attributes = MemberAttributes.Public
            .Name = "Insert"
            .ReturnType = New CodeTypeReference(GetType(Boolean))
            With .Statements
                ' The INSERT text is produced now with HiddenColumnNames, and its placeholders
                ' must match the parameter names added below.
                sqlExpression = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Insert, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, False, True)
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", New CodePrimitiveExpression(sqlExpression)))
                .Add(New CodeVariableDeclarationStatement _
                    ("SqlCeCommand", "obj_command", _
                    New CodeObjectCreateExpression("SqlCeCommand", _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodeObjectCreateExpression("SqlCeConnection", New CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeVariableDeclarationStatement("SqlCeParameter", "obj_param"))
                For Each col In obj_Columns
                    ' Identity columns are left out because the database assigns them; unlike
                    ' Update, primary keys and Guid columns are included here.
                    If col.IS_IDENTITY = False Then
                        If Me.CommonProperty.HiddenColumnNames Is Nothing OrElse (Me.CommonProperty.HiddenColumnNames Is Nothing = False And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, col.COLUMN_NAME) = -1) Then
                            .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_param"), _
                               New CodeObjectCreateExpression("SqlCeParameter", New CodePrimitiveExpression("@" + col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + [Enum].GetName(GetType(System.Data.SqlDbType), ConvertUtil.ToSqlDbType4SQLCe(col.SqlDBType, col.MAXIMUM_LENGTH))))))
                            ' Guid and Boolean columns skip the sentinel check and are sent as is,
                            ' even when nullable.
                            If col.IS_NULLABLE AndAlso col.CLRType IsNot GetType(Guid) AndAlso col.CLRType IsNot GetType(Boolean) Then
                                iff = New CodeConditionStatement
                                With iff
                                    If col.CLRType Is GetType(Byte()) Then
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(col.CLRType), New CodePrimitiveExpression(Nothing))
                                    ElseIf col.CLRType Is GetType(String) Then
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(col.CLRType), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "Empty"))
                                    Else
                                        ' Example: a nullable DateTime column left at
                                        ' DateTime.MinValue from the constructor is inserted as
                                        ' NULL.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(col.COLUMN_NAME), CodeBinaryOperatorType.ValueEquality, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "MinValue"))
                                    End If
                                    .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_param"), "Value"), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    .FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                                    New CodeVariableReferenceExpression(col.COLUMN_NAME)))
                                End With
                                .Add(iff)
                            Else
                                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_param"), "Value"), New CodeVariableReferenceExpression(col.COLUMN_NAME)))
                            End If
                            .Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeVariableReferenceExpression("obj_param")))
                            .Add(New CodeCommentStatement(""))
                        End If
                    End If
                Next
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))
                ' True is returned whenever ExecuteNonQuery completes without throwing.
                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))
            End With
        End With
        Return oMemberMethod

    End Function
End Class
