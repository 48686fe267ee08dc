Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.CSharp
Imports System.IO

''' <summary>
''' Builds a data-access class for one SQL Server table as a CodeDom graph and writes it out as VB
''' or C# source. The table's columns and the settings in CommonProperty drive every generated
''' member.
''' </summary>
Public Class SQLClientTableWrapper

    ''' <summary>
    ''' Created with New, so CommonProperty holds a usable instance before any caller sets one.
    ''' Every builder method reads connection string, table name, class name, output path, language,
    ''' hidden columns and controls from this one object.
    ''' </summary>
    Private m_oCommonProperty As New CommonProperty
    '************************************************************************************************
    'Begin: class CommonProperty Property
    '************************************************************************************************
    Public Property CommonProperty() As CommonProperty
        Get
            ' Returns the shared settings object itself, so changes a caller makes through it are
            ' seen by later generation calls.
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            ' Replaces the whole settings object; the next GenerateTableWrapper run uses the new
            ' instance's values.
            m_oCommonProperty = Value
        End Set
    End Property
    '************************************************************************************************
    'End: class CommonProperty Property
    '************************************************************************************************

    'Load the table's columns information, generate the class
    'Generate the insert, update, delete and record-listing methods
    Public Sub GenerateTableWrapper()

        ' Column metadata is read from the live database at generation time, so the connection
        ' string and table name must be set before calling. The same columns array is handed to
        ' every method builder below, which keeps fields, constructor defaults and parameters
        ' consistent.
        Dim obj_SQLClient As New CSQLClient
        obj_SQLClient.ConnectionString = Me.CommonProperty.ConnectionString
        Dim columns() As ColumnInfo = obj_SQLClient.GetColumns(Me.CommonProperty.TableName)

        ' The generated namespace is always named Sample. The imports matter: the parameter
        ' builders emit SqlDbType members as raw text such as SqlDbType.Int, and that text
        ' resolves only through the System.Data import added here.
        Dim memberNamespace As CodeDom.CodeNamespace = New CodeDom.CodeNamespace("Sample")
        memberNamespace.Imports.Add(New CodeDom.CodeNamespaceImport("System"))
        memberNamespace.Imports.Add(New CodeDom.CodeNamespaceImport("System.Data"))
        memberNamespace.Imports.Add(New CodeDom.CodeNamespaceImport("System.Data.SqlClient"))

        '*******************************
        'Class module 
        '*******************************
        Dim class_definition As System.CodeDom.CodeTypeDeclaration = New CodeDom.CodeTypeDeclaration(Me.CommonProperty.DALClassName)
        ' The class name comes from DALClassName, which also becomes the output file name in
        ' GenerateFile.
        With class_definition
            .IsClass = True
            ' Makes the generated class public so code outside its assembly can use it.
            .TypeAttributes = System.Reflection.TypeAttributes.Public
        End With
        ' col and internalName are reused by both column loops, so each loop recomputes
        ' internalName before using it.
        Dim col As ColumnInfo
        Dim internalName As String
        '*******************************
        ' Class columns
        '*******************************
        For Each col In columns
            'manufacturing field name in our class' by adding m+nameOfTheColumn (quy uoc ten bien PRIVATE, vi du: m_sName)
            internalName = "m_" & col.CLRType.Name.ToLower.Substring(0, 1)
            ' The private field name is m_ plus the lowercased first letter of the CLR type name
            ' plus the column name. For a String column Name this gives m_sName; for an Int32
            ' column Age, m_iAge. The property built next must receive the same field name, or its
            ' getter and setter would point at a missing field.
            class_definition.Members.Add(FieldVariable(internalName + col.COLUMN_NAME, col.CLRType, MemberAttributes.Private))
            ' The public property takes the column name itself, so generated methods can refer to
            ' a column by its bare name.
            class_definition.Members.Add(SimpleProperty(col.COLUMN_NAME, internalName + col.COLUMN_NAME, col.CLRType))
        Next
        '*******************************
        ' Class Connection string
        '*******************************
        class_definition.Members.Add(FieldVariable("m_sConnectionString", GetType(System.String), MemberAttributes.Private))
        '*******************************
        ' Class Constructor
        '*******************************
        Dim class_constructor As New CodeDom.CodeConstructor
        ' The constructor is public and parameterless, so every generated instance starts with the
        ' defaults assigned below.
        class_constructor.Attributes = MemberAttributes.Public
        With class_constructor.Statements
            ' The connection string is written into the generated code as a literal taken from
            ' CommonProperty at generation time, so the generated class is bound to that database
            ' until it is regenerated.
            .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("m_sConnectionString"), New CodePrimitiveExpression(Me.CommonProperty.ConnectionString)))
            ' Rebuilds the same field names as the first loop so each default assignment targets
            ' an existing field.
            For Each col In columns
                'manufacturing field name in our class' by adding m+nameOfTheColumn (quy uoc ten bien PRIVATE, vi du: m_sName)
                internalName = "m_" & col.CLRType.Name.ToLower.Substring(0, 1)

                ' Guid columns get no assignment and keep the field's own default. Every other
                ' type gets a default that Insert and Update later treat as meaning no value.
                If col.CLRType IsNot GetType(Guid) Then
                    ' Byte() arrays start as Nothing, which is the value the generated null checks
                    ' in Insert and Update compare against.
                    If col.CLRType Is GetType(Byte()) Then
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression(internalName + col.COLUMN_NAME), New CodePrimitiveExpression(Nothing)))
                    ElseIf col.CLRType Is GetType(String) Then
                        ' Strings start as String.Empty, the value the generated String null
                        ' checks compare against.
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression(internalName + col.COLUMN_NAME), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "Empty")))
                    ElseIf col.CLRType Is GetType(Boolean) Then
                        ' Booleans start as False. Insert and Update never map Boolean to DBNull,
                        ' so this default is stored as a real value.
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression(internalName + col.COLUMN_NAME), New CodePrimitiveExpression(False)))
                    Else
                        ' All other types start at their shared MinValue, for example
                        ' Int32.MinValue or DateTime.MinValue. The type must expose a MinValue
                        ' member or the generated code will not compile. Insert and Update compare
                        ' nullable columns against the same MinValue to send DBNull.
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression(internalName + col.COLUMN_NAME), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(col.CLRType), "MinValue")))
                    End If
                End If
            Next
        End With

        ' Added before the data methods, so the generated class lists fields, properties,
        ' connection string field, constructor, then Insert, Update, Delete, GetRecords and
        ' GetRecord in that order.
        class_definition.Members.Add(class_constructor)
        '*******************************
        ' Class method insert()
        '*******************************
        class_definition.Members.Add(method_insert(columns))
        '*******************************
        ' Class method update()
        '*******************************
        class_definition.Members.Add(method_update(columns))
        '*******************************
        ' Class method delete()
        '*******************************
        class_definition.Members.Add(method_delete(columns))
        '*******************************
        ' Class method getrecords()
        '*******************************
        class_definition.Members.Add(method_getrecords())
        ' GetRecord takes the columns so it can turn each primary key column into a method
        ' parameter; GetRecords needs no column list because its SQL comes from DBWrapper and the
        ' control list.
        class_definition.Members.Add(method_getrecord(columns))

        ' The finished class is the namespace's only type, and the whole namespace is written out
        ' in a single pass.
        memberNamespace.Types.Add(class_definition)
        ' Writing happens last, after every member has been added, because the generator
        ' serializes the graph as it stands at that moment.
        GenerateFile(memberNamespace)

    End Sub
    ''' <summary>
    ''' Picks a CodeDom provider by language, builds the target path from Path, DALClassName and the
    ''' provider's extension, and renders the namespace into that file.
    ''' </summary>
    Private Sub GenerateFile(ByVal obj_Namespaces As CodeDom.CodeNamespace)
        Dim path As String
        Dim generator As ICodeGenerator
        ' Only VBDotNet selects the VB provider; any other language value produces C#.
        If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
            Dim provider As VBCodeProvider = New VBCodeProvider
            generator = provider.CreateGenerator
            ' Adds a dot only when the provider's extension lacks one. With Path C:\out, class
            ' CustomerDAL and extension vb, the path becomes C:\out\CustomerDAL.vb; with extension
            ' .vb it is the same.
            If provider.FileExtension.StartsWith(".") = True Then
                path = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & provider.FileExtension
            Else
                path = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & "." & provider.FileExtension
            End If
            ' The StreamWriter is opened with append False, so an existing file of the same name
            ' is overwritten. IndentedTextWriter indents the output with four spaces.
            Dim writer As New IndentedTextWriter(New StreamWriter(path, False), "    ")
            Try
                ' Empty CodeGeneratorOptions leave brace style, blank lines and indentation to the
                ' provider's defaults.
                generator.GenerateCodeFromNamespace(obj_Namespaces, writer, New CodeGeneratorOptions)
            Finally
                ' Closing in Finally flushes and releases the file even when generation throws;
                ' the exception still reaches the caller.
                writer.Close()
            End Try
        Else
            ' Same steps as the VB branch, using the C# provider and its extension.
            Dim csharpProvider As CSharpCodeProvider = New CSharpCodeProvider()
            generator = csharpProvider.CreateGenerator
            If csharpProvider.FileExtension.StartsWith(".") = True Then
                path = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & csharpProvider.FileExtension
            Else
                path = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & "." & csharpProvider.FileExtension
            End If

            ' Overwrites any existing file at the computed path, as in the VB branch.
            Dim writer As New IndentedTextWriter(New StreamWriter(path, False), "    ")
            Try
                generator.GenerateCodeFromNamespace(obj_Namespaces, writer, New CodeGeneratorOptions)
            Finally
                ' Releases the file handle whether or not generation succeeded.
                writer.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates a field declaration of the given type and access level; the caller adds it to a
    ''' type. Names are not checked, so a clash with another member surfaces only when the output is
    ''' compiled.
    ''' </summary>
    Public Shared Function FieldVariable(ByVal fldName As String, ByVal type As Type, ByVal accessLevel As MemberAttributes) As CodeDom.CodeMemberField
        Dim cmf As New CodeDom.CodeMemberField(type, fldName)
        cmf.Attributes = accessLevel
        Return cmf
    End Function
    'This routine implements dot net property (read-write)
    'There's a private variable and a public property with a Get (read) and Set (write)
    Public Shared Function SimpleProperty(ByVal propName As String, ByVal internalName As String, ByVal type As Type) As CodeDom.CodeMemberProperty
        'the internal name for the private field has to be passed in 
        Dim _myProperty As New CodeDom.CodeMemberProperty()
        ' The property name is the column name, while the backing field name passed in carries the
        ' m_ prefix, so the two never collide.
        _myProperty.Name = propName        'add the property name
        'add a comment for the property. Note that the comment is comprised out of 
        'both the containing element as the commentstatement itself		 
        _myProperty.Comments.Add(New CodeCommentStatement("Property comment for " & propName))
        'you find various properties, on the CodeTypeMember object you derive
        '(another reason to generally derive all your elements from CodeTypeMember)		
        _myProperty.Attributes = MemberAttributes.Public
        'use a successor to the the CodeTypeReference to make sure you got the right type
        'in this case I'm supplying a type in a very straightforward way, 
        ' by handing in a Type object
        _myProperty.Type = New CodeTypeReference(type)
        ' The getter returns this.internalName, so internalName must match a field declared with
        ' FieldVariable on the same class.
        _myProperty.HasGet = True    'create the getter
        'add a statement to elements ("a statement collection") inside the getter
        _myProperty.GetStatements.Add(New CodeMethodReturnStatement(New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), internalName)))
        ' The setter stores the incoming value straight into the backing field, with no validation
        ' or conversion.
        _myProperty.HasSet = True    'create the setter, implemented as a field assignment
        _myProperty.SetStatements.Add(New CodeAssignStatement(New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), internalName), New CodePropertySetValueReferenceExpression()))
        ' Returns an unattached property; GenerateTableWrapper adds it to the class right after
        ' its backing field.
        Return _myProperty
    End Function
    '********************************************************************************************************
    'Begin: CorePart
    '********************************************************************************************************

#Region "BaseOnStoredProcedure_CorePart"

#Region "DB record"

    ''' <summary>
    ''' Builds GetRecords(usejoinquery, criteria), which returns a DataSet. Both candidate SQL
    ''' strings are worked out now and embedded as literals, so the generated method only chooses
    ''' between them and appends criteria at run time.
    ''' </summary>
    Private Function method_getrecords() As CodeDom.CodeMemberMethod
        Dim obj_method As New CodeDom.CodeMemberMethod
        With obj_method
            .Comments.Add(New CodeCommentStatement(New CodeComment("GetRecords")))
            .Attributes = MemberAttributes.Public
            .Name = "GetRecords"
            .ReturnType = New CodeTypeReference("System.Data.DataSet")
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Boolean), "usejoinquery"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(String), "criteria"))


            With .Statements
                ' sSql is declared without a value; the if/else emitted below assigns it on both
                ' paths before use.
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql"))

                Dim ctrl As ControlWrapper
                Dim list_field As String = String.Empty
                ' Gathers display columns for the join query from the configured controls. Only
                ' controls with a DBField marked as foreign key count, and each such control must
                ' be a ComboBox or the cast throws InvalidCastException.
                For Each ctrl In Me.CommonProperty.Controls
                    If ctrl.DBField IsNot Nothing Then
                        If ctrl.DBField.FOREIGN_KEY = True Then
                            ' Separates entries with a pipe. Two foreign key combo boxes showing
                            ' CustomerName and ProductName give CustomerName|ProductName; with no
                            ' foreign key controls list_field stays empty.
                            If list_field <> String.Empty Then
                                list_field += "|"
                            End If
                            list_field += CType(ctrl.Control, ComboBox).DisplayMember
                        End If
                    End If
                Next

                'Join Query 
                'set sSql to the join query if usejoinquery is true, otherwise to the plain select query
                Dim condition As New CodeDom.CodeConditionStatement
                With condition
                    ' Emits usejoinquery == true as the test, so the join SQL is used only when
                    ' the caller passes True.
                    .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression("usejoinquery"), CodeDom.CodeBinaryOperatorType.ValueEquality, New CodeDom.CodePrimitiveExpression(True))
                    ' The join query comes from DBWrapper.SelectQuery with the pipe-separated
                    ' display columns; the plain query in the else branch comes from GetSQLQuery
                    ' with SelectQuery and ignores them.
                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodePrimitiveExpression(DBWrapper.SelectQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, Me.CommonProperty.TableName, Nothing, True, False, list_field))))
                    .FalseStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodePrimitiveExpression(DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.SelectQuery, Me.CommonProperty.TableName, Nothing, True, False))))
                End With
                .Add(condition)
                'Search criteria
                'append criteria as a where clause to sSql if criteria is neither null nor empty
                condition = New CodeDom.CodeConditionStatement
                With condition
                    ' Emits String.IsNullOrEmpty(criteria) == false, so a null or empty criteria
                    ' leaves sSql unchanged.
                    .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeTypeReferenceExpression(GetType(String)), "IsNullOrEmpty", New CodeDom.CodeVariableReferenceExpression("criteria")), CodeDom.CodeBinaryOperatorType.ValueEquality, New CodeDom.CodePrimitiveExpression(False))

                    ' criteria is appended verbatim after the literal " where ". With criteria ID
                    ' = 5 the result is the selected query followed by where ID = 5, so criteria
                    ' must be a complete, valid condition and the base query must not already end
                    ' in a where clause.
                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression("sSql") _
                                                                                                                                                         , CodeDom.CodeBinaryOperatorType.Add _
                                                                                                                                                         , New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodePrimitiveExpression(" where "), CodeDom.CodeBinaryOperatorType.Add, New CodeDom.CodeVariableReferenceExpression("criteria")))))

                End With
                .Add(condition)

                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlDataAdapter), "obj_DataAdaptrer"))

                ' The adapter is built from the SQL text and the connection string, so it manages
                ' its own connection.
                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("obj_DataAdaptrer"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlDataAdapter), New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString"))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", New CodeDom.CodeObjectCreateExpression("System.Data.DataSet")))
                ' Fill opens the adapter's connection when needed, runs sSql and loads the result
                ' rows into ds.
                .Add(New CodeDom.CodeExpressionStatement( _
                      New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeTypeReferenceExpression("obj_DataAdaptrer"), _
                                                            "Fill", _
                                                            New CodeDom.CodeExpression() {New CodeDom.CodeVariableReferenceExpression("ds")})))

                ' Returns the filled DataSet; a query that matches no rows still returns it with
                ' an empty table.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodeVariableReferenceExpression("ds")))

            End With

        End With

        Return obj_method
    End Function


#End Region

#Region "DB Delete"

    ''' <summary>
    ''' Builds Delete(), which deletes the row whose primary key values come from the instance's
    ''' properties and returns True once the command has run.
    ''' </summary>
    Private Function method_delete(ByVal obj_Columns() As ColumnInfo) As CodeDom.CodeMemberMethod
        Dim obj_method As New CodeDom.CodeMemberMethod
        Dim obj_col As ColumnInfo
        Dim variable As String


        With obj_method
            .Comments.Add(New CodeCommentStatement(New CodeComment("delete")))
            .Attributes = MemberAttributes.Public
            .Name = "Delete"
            .ReturnType = New CodeTypeReference("System.Boolean")

            With .Statements
                ' The DELETE text is fixed at generation time from the table's current schema;
                ' Nothing means no columns are excluded.
                Dim SQL As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Delete, Me.CommonProperty.TableName, Nothing, True, False)
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(SQL)))
                ' The generated command gets its own new SqlConnection built from
                ' m_sConnectionString.
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlCommand), New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlParameter), "obj_param"))
                'Add Parameters
                For Each obj_col In obj_Columns
                    If obj_col.PRIMARY_KEY = True Then
                        ' A column ID of SqlDbType Int yields new SqlParameter("@ID",
                        ' SqlDbType.Int). The type name is emitted as plain text from
                        ' Enum.GetName, which is why the generated file needs the System.Data
                        ' import.
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlParameter), New CodePrimitiveExpression("@" & obj_col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + System.Enum.GetName(GetType(SqlDbType), obj_col.SqlDBType)))))
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(variable & obj_col.COLUMN_NAME)))
                        .Add(New CodeDom.CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param"))))

                        ' An empty comment statement leaves a blank comment line between parameter
                        ' blocks in the generated source.
                        .Add(New CodeDom.CodeCommentStatement(""))
                    End If
                Next


                ' The connection is opened before the try block, so a failure to open is thrown
                ' before the finally block exists.
                .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                ' The empty catch array yields a try/finally with no catch. ExecuteNonQuery errors
                ' reach the caller of Delete, and the finally always closes the connection.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                ' True is returned only when ExecuteNonQuery did not throw, even if no row matched
                ' the keys.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With

        End With

        Return obj_method
    End Function

#End Region

#Region "DB Update"

    ''' <summary>
    ''' Builds Update(), which sends the instance's property values as parameters to an UPDATE
    ''' statement built from the table's schema and returns True once the command has run.
    ''' </summary>
    Private Function method_update(ByVal obj_Columns() As ColumnInfo) As CodeDom.CodeMemberMethod
        Dim obj_method As New CodeDom.CodeMemberMethod
        Dim obj_col As ColumnInfo

        With obj_method
            .Comments.Add(New CodeCommentStatement(New CodeComment("update")))
            .Attributes = MemberAttributes.Public
            .Name = "Update"
            .ReturnType = New CodeTypeReference("System.Boolean")

            With .Statements
                ' HiddenColumnNames goes to DBWrapper here and also filters parameters below; the
                ' two lists must agree so every placeholder in the UPDATE text has a parameter.
                Dim SQL As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Update, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, True, False)
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(SQL)))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlCommand), New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlParameter), "obj_param"))
                'Add Parameters
                For Each obj_col In obj_Columns
                    ' Primary key columns are always kept so the statement can find the row. Other
                    ' columns are kept only if they are neither identity nor Guid, so those values
                    ' are never sent by Update.
                    If obj_col.PRIMARY_KEY = True OrElse (obj_col.PRIMARY_KEY = False AndAlso obj_col.IS_IDENTITY = False AndAlso obj_col.CLRType IsNot GetType(Guid)) Then
                        ' A column is skipped when its name appears in HiddenColumnNames; with no
                        ' hidden list, every column that passed the previous test gets a
                        ' parameter.
                        If Me.CommonProperty.HiddenColumnNames Is Nothing OrElse _
                           (Me.CommonProperty.HiddenColumnNames IsNot Nothing And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, obj_col.COLUMN_NAME) = -1) Then

                            .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlParameter), New CodePrimitiveExpression("@" & obj_col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + System.Enum.GetName(GetType(SqlDbType), obj_col.SqlDBType)))))


                            ' Nullable columns get a runtime check that turns the constructor's
                            ' default into DBNull. Boolean is excluded, so a nullable Boolean
                            ' column always receives True or False and never NULL.
                            If obj_col.IS_NULLABLE = True AndAlso obj_col.CLRType IsNot GetType(Boolean) Then
                                Dim objIf As New CodeDom.CodeConditionStatement
                                With objIf
                                    If obj_col.CLRType Is GetType(Byte()) Then
                                        ' Byte() is compared with Nothing, and String below with
                                        ' String.Empty, using the operator
                                        ' CodeDomUtil.BinaryOperatorForNULL picks for that type.
                                        ' These are the same values the constructor assigns.
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(obj_col.CLRType), New CodeDom.CodePrimitiveExpression(Nothing))
                                    ElseIf obj_col.CLRType Is GetType(String) Then
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(obj_col.CLRType), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_col.CLRType), "Empty"))
                                    Else
                                        ' Any other nullable type is compared with its MinValue. A
                                        ' nullable DateTime column left at DateTime.MinValue is
                                        ' therefore sent as DBNull, while any real date is sent as
                                        ' is.
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDom.CodeBinaryOperatorType.ValueEquality, New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_col.CLRType), "MinValue"))
                                    End If
                                    ' When the value equals its default, the parameter gets
                                    ' DBNull.Value and the database stores NULL.
                                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    .FalseStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME)))
                                End With
                                .Add(objIf)
                            Else
                                ' Non-nullable and Boolean columns always send the current
                                ' property value, including the constructor's default if the
                                ' caller never set it.
                                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME)))
                            End If
                            .Add(New CodeDom.CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param"))))

                            .Add(New CodeDom.CodeCommentStatement(""))
                        End If
                    End If
                Next


                ' Opened outside the try block, as in Delete, so an open failure skips the
                ' finally.
                .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                ' try/finally without a catch: update errors reach the caller, and the connection
                ' is closed either way.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                ' Returns True after any run that did not throw, even if no row matched.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With

        End With

        Return obj_method

    End Function


#End Region

#Region "DB Insert"
    ''' <summary>
    ''' Builds Insert(), which sends every non-identity column value as a parameter to an INSERT
    ''' statement and returns True once the command has run.
    ''' </summary>
    Private Function method_insert(ByVal obj_Columns() As ColumnInfo) As CodeDom.CodeMemberMethod
        Dim obj_method As New CodeDom.CodeMemberMethod
        Dim obj_col As ColumnInfo

        With obj_method
            .Comments.Add(New CodeCommentStatement(New CodeComment("insert")))
            .Attributes = MemberAttributes.Public
            .Name = "Insert"
            .ReturnType = New CodeTypeReference("System.Boolean")

            With .Statements
                ' HiddenColumnNames is passed to DBWrapper as in Update, so the parameters
                ' filtered below must match the INSERT placeholders it produces.
                Dim SQL As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.Insert, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, True, False)
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(SQL)))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlCommand), New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlParameter), "obj_param"))
                For Each obj_col In obj_Columns
                    ' Only identity columns are left out, because the database generates their
                    ' values. Unlike Update, primary key and Guid columns are included.
                    If obj_col.IS_IDENTITY = False Then
                        If Me.CommonProperty.HiddenColumnNames Is Nothing OrElse _
                           (Me.CommonProperty.HiddenColumnNames IsNot Nothing And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, obj_col.COLUMN_NAME) = -1) Then

                            .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlParameter), New CodePrimitiveExpression("@" & obj_col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + System.Enum.GetName(GetType(SqlDbType), obj_col.SqlDBType)))))

                            ' Guid is excluded from the null check, in addition to Boolean,
                            ' because Guid has no MinValue member for the comparison below and the
                            ' constructor gives it no default.
                            If obj_col.IS_NULLABLE = True AndAlso obj_col.CLRType IsNot GetType(Guid) AndAlso obj_col.CLRType IsNot GetType(Boolean) Then
                                Dim objIf As New CodeDom.CodeConditionStatement

                                With objIf
                                    If obj_col.CLRType Is GetType(Byte()) Then
                                        ' Same comparisons as Update: Nothing for Byte(),
                                        ' String.Empty for String, MinValue for the rest, matching
                                        ' the constructor defaults.
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(obj_col.CLRType), New CodeDom.CodePrimitiveExpression(Nothing))
                                    ElseIf obj_col.CLRType Is GetType(String) Then
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDomUtil.BinaryOperatorForNULL(obj_col.CLRType), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_col.CLRType), "Empty"))
                                    Else
                                        .Condition = New CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME), CodeDom.CodeBinaryOperatorType.ValueEquality, New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_col.CLRType), "MinValue"))
                                    End If
                                    ' A value still at its default is inserted as NULL.
                                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    .FalseStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME)))
                                End With
                                .Add(objIf)
                            Else
                                ' Non-nullable, Guid and Boolean columns send their current value
                                ' directly.
                                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME)))
                            End If
                            .Add(New CodeDom.CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param"))))

                            .Add(New CodeDom.CodeCommentStatement(""))
                        End If
                    End If
                Next


                ' Opened before the try block, like Update and Delete.
                .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                ' No catch clause: insert errors reach the caller, and the finally closes the
                ' connection.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                ' Reaching this return means ExecuteNonQuery completed without throwing.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With

        End With

        Return obj_method

    End Function

#End Region

#Region "DB Record"
    ''' <summary>
    ''' Builds GetRecord(keys…), which takes one parameter per primary key column and returns a
    ''' DataSet holding the matching row.
    ''' </summary>
    Private Function method_getrecord(ByVal obj_Columns() As ColumnInfo) As CodeDom.CodeMemberMethod
        Dim obj_method As New CodeDom.CodeMemberMethod
        Dim obj_col As ColumnInfo

        With obj_method
            .Comments.Add(New CodeCommentStatement(New CodeComment("GetRecord")))
            .Attributes = MemberAttributes.Public
            .Name = "GetRecord"
            .ReturnType = New CodeTypeReference("System.Data.DataSet")

            ' Each primary key column becomes a parameter with its CLR type and column name, in
            ' column order, so references to the column name below resolve to these parameters
            ' rather than to the instance properties.
            For Each obj_col In obj_Columns
                If obj_col.PRIMARY_KEY = True Then
                    .Parameters.Add(New CodeParameterDeclarationExpression(obj_col.CLRType, obj_col.COLUMN_NAME))
                End If
            Next

            With .Statements
                ' The SELECT text comes from SelectQueryWithCriteria and is expected to filter on
                ' @ColumnName placeholders for the key columns added below.
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.SelectQueryWithCriteria, Me.CommonProperty.TableName, Nothing, True, False))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlCommand), New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlParameter), "obj_param"))
                For Each obj_col In obj_Columns
                    If obj_col.PRIMARY_KEY = True Then
                        ' Same @ColumnName and SqlDbType scheme as Delete, limited to primary key
                        ' columns.
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlParameter), New CodePrimitiveExpression("@" & obj_col.COLUMN_NAME), New CodeVariableReferenceExpression("SqlDbType." + System.Enum.GetName(GetType(SqlDbType), obj_col.SqlDBType)))))

                        ' The parameter value is the method argument of the same name, with no
                        ' DBNull mapping, so a key passed as null becomes an unset parameter
                        ' value.
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_col.COLUMN_NAME)))
                        .Add(New CodeDom.CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param"))))

                        .Add(New CodeDom.CodeCommentStatement(""))
                    End If
                Next

                ' Unlike GetRecords, the adapter is built from the parameterised command, so the
                ' key values travel with the query.
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.SqlClient.SqlDataAdapter), "obj_DataAdaptrer", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.SqlClient.SqlDataAdapter), New CodeDom.CodeVariableReferenceExpression("obj_command"))))
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", New CodeDom.CodeObjectCreateExpression(GetType(System.Data.DataSet))))
                ' Fill opens and closes the command's connection itself, so no explicit Open or
                ' Close is emitted here.
                .Add(New CodeDom.CodeExpressionStatement( _
                      New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeTypeReferenceExpression("obj_DataAdaptrer"), _
                                                            "Fill", _
                                                            New CodeDom.CodeExpression() {New CodeDom.CodeVariableReferenceExpression("ds")})))

                ' Returns the DataSet; if no row matches the keys, its table is empty.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodeVariableReferenceExpression("ds")))

            End With

        End With

        Return obj_method

    End Function
#End Region

#End Region

End Class
