Imports InTheHand.Data.Adoce
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports ADODB
Imports InTheHand
Imports System.Reflection
Imports System.IO

''' <summary>
''' Generates a data-access class for one database table as CodeDOM and writes it to a source file.
''' GenerateTableWrapper is the only public entry point that drives the private builder methods. The
''' settings it reads all come from CommonProperty, so those settings must be filled in before it is
''' called.
''' </summary>
Public NotInheritable Class ADOCeTableWrapper
    ''' <summary>
    ''' Starts as a fresh instance, so CommonProperty is never Nothing unless a caller assigns
    ''' Nothing. Every generator method reads its connection, table, output and language settings
    ''' from this instance.
    ''' </summary>
    Private m_oCommonProperty As New CommonProperty

    ''' <summary>
    ''' Replacing the instance here changes the settings for every later generation, because no
    ''' builder method caches any of these values between calls.
    ''' </summary>
    Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            m_oCommonProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the table's columns once and hands that same array to the constructor, Insert, Update
    ''' and Delete builders. The generated parameter code and the field names therefore stay
    ''' consistent with each other. The class is assembled in a fixed order: per-column fields and
    ''' properties, the connection-string field, the constructor, Insert, Update, Delete and
    ''' GetRecords. Only then is the namespace written to disk.
    ''' </summary>
    Public Sub GenerateTableWrapper()
        Dim objClass As CodeTypeDeclaration

        ' Column metadata is read with ConnectionString, while the generated class later connects
        ' with DataSource, which the constructor assigns.
        Dim oOleDbClient As New COleDbClient
        oOleDbClient.ConnectionString = Me.CommonProperty.ConnectionString
        ' Each ColumnInfo supplies COLUMN_NAME, CLRType, OleDbType and the key, identity and
        ' nullability flags that the builders below branch on.
        Dim objColumns() As ColumnInfo = oOleDbClient.GetColumns(Me.CommonProperty.TableName)
        Dim objColumn As ColumnInfo

        ' The generated class always lands in the fixed namespace "Sample". The imports added here
        ' let the emitted code name AdoceCommand, AdoceConnection and the other Adoce types
        ' without qualification.
        Dim objNamespace As New CodeNamespace("Sample")
        objNamespace.Imports.Add(New CodeNamespaceImport("System"))
        objNamespace.Imports.Add(New CodeNamespaceImport("System.Data"))
        objNamespace.Imports.Add(New CodeNamespaceImport("InTheHand.Data.Adoce"))

        Dim strTemp As String
        ' DALClassName becomes both the generated type's name and the output file's base name in
        ' GenerateFile.
        objClass = New CodeTypeDeclaration(Me.CommonProperty.DALClassName)
        With objClass
            .IsClass = True
            .TypeAttributes = TypeAttributes.Public
        End With

        ' Each column yields one private backing field and one public property named exactly like
        ' the column. The generated Insert, Update and Delete methods rely on that naming when
        ' they read values by column name.
        For Each objColumn In objColumns
            ' The field prefix is "m_" plus the lowercased first letter of the CLR type name. For
            ' example, a String column "Name" gives "m_sName", an Int32 column "Qty" gives
            ' "m_iQty", and a DateTime column "Created" gives "m_dCreated". method_constructor
            ' recomputes the same prefix, so the two must stay in step.
            strTemp = "m_" & objColumn.CLRType.Name.ToLower.Substring(0, 1)
            objClass.Members.Add(FieldVariable(strTemp & objColumn.COLUMN_NAME, objColumn.CLRType, MemberAttributes.Private))
            objClass.Members.Add(SimpleProperty(objColumn.COLUMN_NAME, strTemp & objColumn.COLUMN_NAME, objColumn.CLRType))
        Next

        ' The generated constructor assigns this field, and every generated method builds its
        ' AdoceConnection from it.
        objClass.Members.Add(FieldVariable("m_sConnectionString", GetType(String), MemberAttributes.Private))

        'Constructor
        objClass.Members.Add(method_constructor(objColumns))
        'Methods
        objClass.Members.Add(method_insert(objColumns))
        ' Update and Delete are built from the same column array as Insert. The key and identity
        ' flags decide which columns each one turns into parameters.
        objClass.Members.Add(method_update(objColumns))
        objClass.Members.Add(method_delete(objColumns))

        ' GetRecords takes no column array; it reads the SQL from DBWrapper and the foreign-key
        ' display columns from CommonProperty.Controls.
        objClass.Members.Add(method_getrecords())

        ' Adding the type must come before GenerateFile, which serialises whatever the namespace
        ' holds at that moment.
        objNamespace.Types.Add(objClass)

        ' Writing to disk is the last step, so a failure while building members leaves no output
        ' file.
        GenerateFile(objNamespace)
    End Sub

    ''' <summary>
    ''' Emits a public parameterless constructor that stores DataSource as a literal connection
    ''' string and gives each column field a sentinel start value. Insert and Update later compare
    ''' against these same sentinels to decide whether to send DBNull for nullable columns.
    ''' </summary>
    Private Function method_constructor(ByVal obj_Columns() As ColumnInfo) As CodeConstructor
        Dim l_oMethod As New CodeConstructor
        l_oMethod.Attributes = MemberAttributes.Public

        With l_oMethod.Statements
            ' DataSource is read at generation time and baked into the generated code as a string
            ' literal. Changing it later requires regenerating the class.
            .Add(New CodeAssignStatement _
            (New CodeVariableReferenceExpression("m_sConnectionString"), _
            New CodePrimitiveExpression(Me.CommonProperty.DataSource)))
            ' The prefix computed in the loop below must match the one in GenerateTableWrapper, or
            ' the emitted assignments would name fields that do not exist.
            Dim objColumn As ColumnInfo, strTemp As String
            For Each objColumn In obj_Columns
                strTemp = "m_" & objColumn.CLRType.Name.ToLower.Substring(0, 1)
                ' Guid columns, like Object columns further down, get no assignment and keep their
                ' type's default value.
                If objColumn.CLRType Is GetType(Guid) Then
                ElseIf objColumn.CLRType Is GetType(Byte()) Then
                    ' Byte() fields start as Nothing, which is the value the Insert and Update
                    ' null checks compare against for binary columns.
                    .Add(New CodeAssignStatement _
                    (New CodeVariableReferenceExpression(strTemp & objColumn.COLUMN_NAME), _
                    New CodePrimitiveExpression(Nothing)))
                ElseIf objColumn.CLRType Is GetType(String) Then
                    ' String fields start as String.Empty, the sentinel the generated null check
                    ' uses for nullable string columns.
                    .Add(New CodeAssignStatement _
                    (New CodeVariableReferenceExpression(strTemp & objColumn.COLUMN_NAME), _
                    New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(objColumn.CLRType), "Empty")))
                ElseIf objColumn.CLRType Is GetType(Boolean) Then
                    ' Boolean fields start as False. Boolean columns are excluded from the DBNull
                    ' checks, so False is always sent as a real value.
                    .Add(New CodeAssignStatement _
                    (New CodeVariableReferenceExpression(strTemp & objColumn.COLUMN_NAME), _
                    New CodePrimitiveExpression(False)))
                ElseIf objColumn.CLRType Is GetType(Object) Then
                Else
                    ' Every other type starts at its MinValue. For example, an Int32 field starts
                    ' at Int32.MinValue and a DateTime field at DateTime.MinValue. A nullable
                    ' column left untouched is therefore written as DBNull by Insert or Update.
                    .Add(New CodeAssignStatement _
                    (New CodeVariableReferenceExpression(strTemp & objColumn.COLUMN_NAME), _
                    New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(objColumn.CLRType), "MinValue")))
                End If
            Next
        End With
        Return l_oMethod
    End Function

    ''' <summary>
    ''' Chooses the Visual Basic provider when Language is VBDotNet and the C# provider for every
    ''' other value. It then serialises the namespace into Path\DALClassName plus the provider's
    ''' extension.
    ''' </summary>
    Private Sub GenerateFile(ByVal obj_Namespaces As CodeNamespace)
        Dim strCodeFile As String, generator As ICodeGenerator
        ' Both branches are identical apart from the provider type, so a change to the file naming
        ' or writing logic has to be made in both.
        If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
            Dim codeProv As Microsoft.VisualBasic.VBCodeProvider = New Microsoft.VisualBasic.VBCodeProvider()
            generator = codeProv.CreateGenerator()
            ' The extension is used whether or not it starts with a dot; the dot is added only
            ' when it is missing. For example, Path "C:\Out", class "Customer" and extension "vb"
            ' produce "C:\Out\Customer.vb".
            If codeProv.FileExtension.StartsWith(".") Then
                strCodeFile = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & codeProv.FileExtension
            Else
                strCodeFile = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & "." & codeProv.FileExtension
            End If
            ' StreamWriter is opened with append False, so an existing file with the same name is
            ' overwritten. Indentation in the output uses four spaces.
            Dim codeWriter As IndentedTextWriter = New IndentedTextWriter((New StreamWriter(strCodeFile, False)), "    ")
            Try
                generator.GenerateCodeFromNamespace(obj_Namespaces, codeWriter, New CodeGeneratorOptions)
            Finally
                ' Closing the IndentedTextWriter in Finally also closes the StreamWriter beneath
                ' it, so the file handle is released even if code generation throws.
                codeWriter.Close()
            End Try
        Else
            ' Any Language value other than VBDotNet falls through to C# output.
            Dim codeProv As Microsoft.CSharp.CSharpCodeProvider = New Microsoft.CSharp.CSharpCodeProvider()
            generator = codeProv.CreateGenerator()
            If codeProv.FileExtension.StartsWith(".") Then
                strCodeFile = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & codeProv.FileExtension
            Else
                strCodeFile = Me.CommonProperty.Path & "\" & Me.CommonProperty.DALClassName & "." & codeProv.FileExtension
            End If
            Dim codeWriter As IndentedTextWriter = New IndentedTextWriter((New StreamWriter(strCodeFile, False)), "    ")
            Try
                generator.GenerateCodeFromNamespace(obj_Namespaces, codeWriter, New CodeGeneratorOptions)
            Finally
                codeWriter.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shared helper that builds a field declaration of the given type, name and access level. It
    ''' is used for both the per-column fields and the connection-string field.
    ''' </summary>
    Public Shared Function FieldVariable(ByVal fldName As String, _
    ByVal type As System.Type, _
    ByVal accessLevel As MemberAttributes) _
    As CodeMemberField
        Dim objField As New CodeMemberField(type, fldName)
        objField.Attributes = accessLevel
        Return objField
    End Function

    ''' <summary>
    ''' Shared helper that emits a public read/write property backed by the named field through
    ''' Me/this. The propName passed in must match the field name passed to FieldVariable for the
    ''' same column.
    ''' </summary>
    Public Shared Function SimpleProperty( _
    ByVal propName As String, _
    ByVal internalName As String, _
    ByVal type As System.Type) As CodeMemberProperty
        Dim newProp As New CodeMemberProperty
        newProp.Name = propName
        ' The generated property carries a fixed comment built from its name, for example
        ' "Property comment for Qty".
        newProp.Comments.Add(New CodeCommentStatement("Property comment for " + propName))
        newProp.Attributes = MemberAttributes.Public
        newProp.Type = New CodeTypeReference(type)

        ' Descriptive statement relative to the get keyword.
        newProp.HasGet = True
        ' The getter returns the backing field referenced through the current instance.
        newProp.GetStatements.Add( _
            New CodeMethodReturnStatement( _
                New CodeFieldReferenceExpression( _
                    New CodeThisReferenceExpression(), internalName)))

        ' Descriptive statement relative to the set keyword.
        newProp.HasSet = True
        ' The setter assigns the incoming value straight to the field with no conversion or
        ' validation. Callers of the generated class therefore control the sentinel values
        ' directly.
        newProp.SetStatements.Add( _
            New CodeAssignStatement( _
                New CodeFieldReferenceExpression( _
                    New CodeThisReferenceExpression(), internalName), _
                    New CodePropertySetValueReferenceExpression()))

        Return newProp
    End Function

    ''' <summary>
    ''' Emits GetRecords(usejoinquery, criteria), which returns a filled DataSet. Both possible
    ''' SELECT statements are computed now, at generation time, and embedded as literals; the
    ''' generated method only chooses between them and optionally appends a where clause.
    ''' </summary>
    Private Function method_getrecords() As CodeMemberMethod
        Dim l_oMethod As New CodeMemberMethod
        With l_oMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("GetRecords")))
            .Attributes = MemberAttributes.Public
            .Name = "GetRecords"
            .ReturnType = New CodeTypeReference("System.Data.DataSet")
            ' The parameter names here must match the variable references used in the conditions
            ' below, because CodeDOM does not check them.
            .Parameters.Add(New CodeParameterDeclarationExpression( _
                        GetType(Boolean), "usejoinquery"))
            .Parameters.Add(New CodeParameterDeclarationExpression( _
                        GetType(String), "criteria"))
            With .Statements
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql"))

                Dim strColNames As String = String.Empty
                ' Collects the display columns of foreign-key fields bound to controls, joined
                ' with "|". For example, two lookups displaying "CustName" and "RegionName" give
                ' "CustName|RegionName", which is passed to DBWrapper.SelectQuery.
                For Each objControlWrapper As ControlWrapper In Me.CommonProperty.Controls
                    ' Controls that are not bound to a database field are skipped entirely.
                    If objControlWrapper.DBField Is Nothing Then Continue For
                    If objControlWrapper.DBField.FOREIGN_KEY Then
                        If strColNames <> String.Empty Then strColNames += "|"
                        ' A control whose DBField is a foreign key is cast with DirectCast to
                        ' ComboBox. Any other control type raises InvalidCastException here and
                        ' stops generation.
                        strColNames += DirectCast(objControlWrapper.Control, ComboBox).DisplayMember
                    End If
                Next

                ' The generated code branches on usejoinquery at run time. True selects the join
                ' query built with the foreign-key display columns, and anything else selects the
                ' plain select query.
                Dim objCondition As New CodeConditionStatement
                objCondition.Condition = New CodeBinaryOperatorExpression( _
                                        New CodeVariableReferenceExpression("usejoinquery"), _
                                        CodeBinaryOperatorType.ValueEquality, _
                                        New CodePrimitiveExpression(True))
                objCondition.TrueStatements.Add( _
                    New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodePrimitiveExpression( _
                        DBWrapper.SelectQuery( _
                        DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, _
                        Me.CommonProperty.ConnectionString, _
                        Me.CommonProperty.TableName, Nothing, False, True, strColNames))))
                ' Both queries are built for the OleDb provider regardless of
                ' CommonProperty.ConnectionType, unlike the Insert, Update and Delete builders.
                objCondition.FalseStatements.Add( _
                    New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodePrimitiveExpression( _
                        DBWrapper.GetSQLQuery( _
                        DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, _
                        Me.CommonProperty.ConnectionString, _
                        DBWrapper.EnumSQLString.SelectQuery, _
                        Me.CommonProperty.TableName, Nothing, False, True))))
                .Add(objCondition)

                Dim objconditioncolumn As New CodeConditionStatement
                ' The condition emits String.IsNullOrEmpty(criteria) = False, so a null or empty
                ' criteria leaves the chosen query unchanged.
                objconditioncolumn.Condition = New CodeBinaryOperatorExpression( _
                                        New CodeMethodInvokeExpression(New CodeTypeReferenceExpression(GetType(String)), _
                                        "IsNullOrEmpty", New CodeVariableReferenceExpression("criteria")), _
                                        CodeBinaryOperatorType.ValueEquality, _
                                        New CodePrimitiveExpression(False))
                ' A non-empty criteria is appended verbatim after " where ". For example, "ID = 5"
                ' turns the query into sSql & " where ID = 5". The criteria string must therefore
                ' be a complete condition expression.
                objconditioncolumn.TrueStatements.Add( _
                    New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("sSql"), _
                        New CodeBinaryOperatorExpression( _
                            New CodeVariableReferenceExpression("sSql"), _
                            CodeBinaryOperatorType.Add, _
                            New CodeBinaryOperatorExpression( _
                                New CodePrimitiveExpression(" where "), _
                                CodeBinaryOperatorType.Add, _
                                New CodeVariableReferenceExpression("criteria")))))
                .Add(objconditioncolumn)

                .Add(New CodeVariableDeclarationStatement( _
                "AdoceDataAdapter", "obj_DataAdaptrer"))


                ' The adapter is built from the chosen SQL and a new AdoceConnection on
                ' m_sConnectionString. No explicit Open call is emitted for this connection.
                .Add(New CodeAssignStatement( _
                New CodeVariableReferenceExpression("obj_DataAdaptrer"), _
                New CodeObjectCreateExpression( _
                "AdoceDataAdapter", New CodeExpression() { _
                New CodeVariableReferenceExpression("sSql"), _
                New CodeObjectCreateExpression("AdoceConnection", _
                New CodeVariableReferenceExpression("m_sConnectionString")) _
                })))

                ' The emitted DataSet is created empty here and is what the generated GetRecords
                ' returns.
                .Add(New CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", _
                New CodeObjectCreateExpression( _
                "System.Data.DataSet", New CodeExpression() _
                {})))

                ' Emits obj_DataAdaptrer.Fill(ds); Fill's return value is discarded, and the
                ' filled DataSet is returned next.
                .Add(New CodeMethodInvokeExpression( _
                New CodeTypeReferenceExpression("obj_DataAdaptrer"), "Fill", _
                New CodeVariableReferenceExpression("ds")))

                .Add(New CodeMethodReturnStatement( _
                New CodeVariableReferenceExpression("ds")))
            End With
        End With
        Return l_oMethod
    End Function

    ''' <summary>
    ''' Builds a parameterless GetRecords that embeds "Select * from " plus TableName and returns
    ''' all rows with no join or filter. GenerateTableWrapper adds method_getrecords to the class
    ''' instead.
    ''' </summary>
    Private Function method_getrecords_NotInUse() As CodeMemberMethod
        Dim l_oMethod As New CodeMemberMethod
        With l_oMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("GetRecords")))
            .Attributes = MemberAttributes.Public
            .Name = "GetRecords"
            .ReturnType = New CodeTypeReference(GetType(System.Data.DataSet))
            With .Statements
                .Add(New CodeVariableDeclarationStatement( _
                "AdoceDataAdapter", "obj_DataAdaptrer", _
                New CodeObjectCreateExpression( _
                "AdoceDataAdapter", New CodeExpression() { _
                New CodePrimitiveExpression("Select * from " & Me.CommonProperty.TableName), _
                New CodeObjectCreateExpression("AdoceConnection", _
                New CodeVariableReferenceExpression("m_sConnectionString")) _
                })))

                .Add(New CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", _
                New CodeObjectCreateExpression( _
                "System.Data.DataSet", New CodeExpression() _
                {})))

                .Add(New CodeMethodInvokeExpression( _
                New CodeTypeReferenceExpression("obj_DataAdaptrer"), "Fill", _
                New CodeVariableReferenceExpression("ds")))

                .Add(New CodeMethodReturnStatement( _
                New CodeVariableReferenceExpression("ds")))
            End With
        End With
        Return l_oMethod
    End Function

    ''' <summary>
    ''' Emits Delete(), which runs the DBWrapper delete statement with one parameter per primary-key
    ''' column. Each parameter's value is read from the generated property of the same name on the
    ''' current instance. The method returns True once ExecuteNonQuery finishes.
    ''' </summary>
    Private Function method_delete(ByVal obj_Columns() As ColumnInfo) As CodeMemberMethod
        Dim l_oMethod As New CodeMemberMethod
        With l_oMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("delete")))
            .Attributes = MemberAttributes.Public
            .Name = "Delete"
            .ReturnType = New CodeTypeReference("System.Boolean")
            With .Statements
                Dim strSql As String
                ' The delete SQL comes from DBWrapper using CommonProperty.ConnectionType and no
                ' hidden-column list, and it is embedded as a literal.
                strSql = DBWrapper.GetSQLQuery( _
                Me.CommonProperty.ConnectionType, _
                Me.CommonProperty.ConnectionString, _
                DBWrapper.EnumSQLString.Delete, _
                Me.CommonProperty.TableName, Nothing, False, True)
                ' The generated method declares sSql from that literal, so later changes to the
                ' table require regenerating the class.
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", _
                New CodePrimitiveExpression(strSql)))

                .Add(New CodeVariableDeclarationStatement( _
                "AdoceCommand", "obj_command", _
                New CodeObjectCreateExpression( _
                "AdoceCommand", New CodeExpression() { _
                New CodeVariableReferenceExpression("sSql"), _
                New CodeObjectCreateExpression("AdoceConnection", _
                New CodeVariableReferenceExpression("m_sConnectionString")) _
                })))

                ' A single obj_param variable is declared once and reassigned for every parameter,
                ' so each block below creates a new parameter before adding it.
                .Add(New CodeVariableDeclarationStatement("AdoceParameter", "obj_param"))

                Dim objColumn As ColumnInfo
                For Each objColumn In obj_Columns
                    ' Only primary-key columns become parameters, in the order GetColumns returned
                    ' them. A table with no primary key produces a Delete with no parameters.
                    If objColumn.PRIMARY_KEY Then
                        ' Each parameter is named "@" plus the column name, for example
                        ' "@CustomerID". Its type is written as the source text "AdoceType." plus
                        ' the enum member name that ConvertUtil.ToADOCeType maps the column's
                        ' OleDbType to.
                        .Add(New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("obj_param"), _
                        New CodeObjectCreateExpression( _
                        "AdoceParameter", New CodeExpression() { _
                        New CodePrimitiveExpression("@" & objColumn.COLUMN_NAME), _
                        New CodeVariableReferenceExpression("AdoceType." & _
                        System.Enum.GetName(GetType(AdoceType), _
                        ConvertUtil.ToADOCeType(objColumn.OleDbType))) _
                        })))
                        ' The bare column name resolves, in the generated class, to the public
                        ' property that GenerateTableWrapper created for that column.
                        .Add( _
                        New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression("obj_param"), "Value"), _
                        New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))

                        .Add(New CodeMethodInvokeExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", _
                        New CodeVariableReferenceExpression("obj_param")))
                        ' An empty comment statement emits a blank comment line that separates the
                        ' parameter blocks in the generated source.
                        .Add(New CodeCommentStatement(""))
                    End If
                Next

                ' Open is emitted before the try block, so if opening fails, the Close in the
                ' finally block is never reached.
                .Add(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))

                ' The try has no catch clauses, so an exception from ExecuteNonQuery propagates to
                ' the caller after the finally closes the connection.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                ' True is returned only when ExecuteNonQuery completes without throwing; the
                ' affected-row count is not checked.
                .Add(New CodeMethodReturnStatement( _
                New CodePrimitiveExpression(True)))
            End With
        End With
        Return l_oMethod
    End Function

    ''' <summary>
    ''' Emits Update(), which binds every editable column first and the primary-key columns after
    ''' them. Nullable columns that still hold the constructor's sentinel are sent as DBNull.
    ''' </summary>
    Private Function method_update(ByVal obj_Columns() As ColumnInfo) As CodeMemberMethod
        Dim l_oMethod As New CodeMemberMethod

        With l_oMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("update")))
            .Attributes = MemberAttributes.Public
            .Name = "Update"
            .ReturnType = New CodeTypeReference(GetType(Boolean))
            With .Statements
                Dim strSql As String
                ' HiddenColumnNames is passed to DBWrapper here and also filtered in the loop
                ' below, so the SQL and the parameter list leave out the same columns.
                strSql = DBWrapper.GetSQLQuery( _
                Me.CommonProperty.ConnectionType, _
                Me.CommonProperty.ConnectionString, _
                DBWrapper.EnumSQLString.Update, _
                Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, False, True)
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", _
                New CodePrimitiveExpression(strSql)))

                .Add(New CodeVariableDeclarationStatement( _
                "AdoceCommand", "obj_command", _
                New CodeObjectCreateExpression( _
                "AdoceCommand", New CodeExpression() { _
                New CodeVariableReferenceExpression("sSql"), _
                New CodeObjectCreateExpression("AdoceConnection", _
                New CodeVariableReferenceExpression("m_sConnectionString")) _
                })))

                .Add(New CodeVariableDeclarationStatement("AdoceParameter", "obj_param"))

                Dim objColumn As ColumnInfo
                Dim obj_ConditionStatement As CodeConditionStatement

                ' Value parameters come only from columns that are not primary keys, not identity
                ' columns and not Guid.
                For Each objColumn In obj_Columns
                    If Not objColumn.PRIMARY_KEY AndAlso _
                     Not objColumn.IS_IDENTITY AndAlso _
                     Not objColumn.CLRType Is GetType(Guid) Then
                        ' A column is skipped when HiddenColumnNames is not Nothing and contains
                        ' its name by exact string match. AndAlso ensures Array.IndexOf never
                        ' receives Nothing.
                        If Not Me.CommonProperty.HiddenColumnNames Is Nothing AndAlso _
                        (Not Me.CommonProperty.HiddenColumnNames Is Nothing And _
                        Array.IndexOf(Me.CommonProperty.HiddenColumnNames, objColumn.COLUMN_NAME) <> -1) Then
                            Continue For
                        End If
                        .Add(New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("obj_param"), _
                        New CodeObjectCreateExpression( _
                        "AdoceParameter", New CodeExpression() { _
                        New CodePrimitiveExpression("@" & objColumn.COLUMN_NAME), _
                        New CodeVariableReferenceExpression("AdoceType." & _
                        System.Enum.GetName(GetType(AdoceType), _
                        ConvertUtil.ToADOCeType(objColumn.OleDbType))) _
                        })))
                        ' Boolean columns bypass the null check, so False is always stored as a
                        ' value rather than as DBNull.
                        If objColumn.IS_NULLABLE AndAlso Not objColumn.CLRType Is GetType(Boolean) Then
                            obj_ConditionStatement = New CodeConditionStatement()
                            With obj_ConditionStatement
                                ' The operator for binary and string comparisons comes from
                                ' CodeDomUtil.BinaryOperatorForNULL for the column's type. Other
                                ' types use value equality against MinValue.
                                If objColumn.CLRType Is GetType(Byte()) Then
                                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                    CodeDomUtil.BinaryOperatorForNULL(objColumn.CLRType), _
                                    New CodePrimitiveExpression(Nothing))
                                ElseIf objColumn.CLRType Is GetType(String) Then
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                        CodeDomUtil.BinaryOperatorForNULL(objColumn.CLRType), _
                                        New CodePropertyReferenceExpression( _
                                            New CodeTypeReferenceExpression(objColumn.CLRType), "Empty"))
                                Else
                                    ' For example, a nullable Int32 column "Qty" whose property
                                    ' still holds Int32.MinValue from the constructor is sent as
                                    ' DBNull; any other value is sent as-is.
                                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePropertyReferenceExpression( _
                                    New CodeTypeReferenceExpression(objColumn.CLRType), "MinValue"))
                                End If

                                ' DBNull.Value is assigned when the sentinel test holds; otherwise
                                ' the property's current value is assigned.
                                .TrueStatements.Add( _
                                New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                New CodePropertyReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                .FalseStatements.Add( _
                                New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))
                            End With
                            .Add(obj_ConditionStatement)
                        Else
                            .Add( _
                            New CodeAssignStatement( _
                            New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("obj_param"), "Value"), _
                            New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))
                        End If

                        .Add(New CodeMethodInvokeExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", _
                        New CodeVariableReferenceExpression("obj_param")))
                        .Add(New CodeCommentStatement(""))
                    End If
                Next

                ' The second pass appends the key parameters after all value parameters, so the
                ' parameter list ends with the primary-key columns in GetColumns order.
                For Each objColumn In obj_Columns
                    If objColumn.PRIMARY_KEY Then
                        .Add(New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("obj_param"), _
                        New CodeObjectCreateExpression( _
                        "AdoceParameter", New CodeExpression() { _
                        New CodePrimitiveExpression("@" & objColumn.COLUMN_NAME), _
                        New CodeVariableReferenceExpression("AdoceType." & _
                        System.Enum.GetName(GetType(AdoceType), _
                        ConvertUtil.ToADOCeType(objColumn.OleDbType))) _
                        })))

                        .Add( _
                        New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression("obj_param"), "Value"), _
                        New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))


                        .Add(New CodeMethodInvokeExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", _
                        New CodeVariableReferenceExpression("obj_param")))
                        .Add(New CodeCommentStatement(""))

                    End If
                Next
                ' The Open, try/finally and return emitted below follow the same pattern as
                ' Delete: an open failure skips Close, and execution errors propagate after Close.
                .Add(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))

                ' With no catch clauses, the generated Update either returns True or throws.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                .Add(New CodeMethodReturnStatement( _
                New CodePrimitiveExpression(True)))
            End With
        End With
        Return l_oMethod
    End Function

    ''' <summary>
    ''' Emits Insert(), which binds every non-identity, non-hidden column, including primary keys,
    ''' as a parameter read from the matching property. Nullable columns holding the constructor
    ''' sentinel are sent as DBNull.
    ''' </summary>
    Private Function method_insert(ByVal obj_Columns() As ColumnInfo) As CodeMemberMethod
        Dim l_oMethod As New CodeMemberMethod

        With l_oMethod
            .Comments.Add(New CodeCommentStatement(New CodeComment("insert")))
            .Attributes = MemberAttributes.Public
            .Name = "Insert"
            .ReturnType = New CodeTypeReference(GetType(Boolean))
            With .Statements
                Dim strSql As String
                ' The insert SQL is built with HiddenColumnNames so that it lines up with the
                ' columns skipped in the loop below.
                strSql = DBWrapper.GetSQLQuery( _
                Me.CommonProperty.ConnectionType, _
                Me.CommonProperty.ConnectionString, _
                DBWrapper.EnumSQLString.Insert, _
                Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, False, True)
                .Add(New CodeVariableDeclarationStatement(GetType(String), "sSql", _
                New CodePrimitiveExpression(strSql)))

                .Add(New CodeVariableDeclarationStatement( _
                "AdoceCommand", "obj_command", _
                New CodeObjectCreateExpression( _
                "AdoceCommand", New CodeExpression() { _
                New CodeVariableReferenceExpression("sSql"), _
                New CodeObjectCreateExpression("AdoceConnection", _
                New CodeVariableReferenceExpression("m_sConnectionString")) _
                })))

                .Add(New CodeVariableDeclarationStatement("AdoceParameter", "obj_param"))

                Dim objColumn As ColumnInfo
                Dim obj_ConditionStatement As CodeConditionStatement
                For Each objColumn In obj_Columns
                    ' Identity columns are left out because the database supplies their values;
                    ' primary keys that are not identity columns are still included.
                    If Not objColumn.IS_IDENTITY Then
                        ' The hidden-column skip matches Update: an exact name match in a
                        ' non-Nothing HiddenColumnNames array drops the column.
                        If Not Me.CommonProperty.HiddenColumnNames Is Nothing AndAlso _
                        (Not Me.CommonProperty.HiddenColumnNames Is Nothing And _
                        Array.IndexOf(Me.CommonProperty.HiddenColumnNames, objColumn.COLUMN_NAME) <> -1) Then
                            Continue For
                        End If
                        .Add(New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("obj_param"), _
                        New CodeObjectCreateExpression( _
                        "AdoceParameter", New CodeExpression() { _
                        New CodePrimitiveExpression("@" & objColumn.COLUMN_NAME), _
                        New CodeVariableReferenceExpression("AdoceType." & _
                        System.Enum.GetName(GetType(AdoceType), _
                        ConvertUtil.ToADOCeType(objColumn.OleDbType))) _
                        })))
                        ' Guid and Boolean columns are always sent as their current value, even
                        ' when nullable. A Guid column therefore inserts whatever value the
                        ' property holds.
                        If objColumn.IS_NULLABLE AndAlso Not objColumn.CLRType Is GetType(Guid) AndAlso Not objColumn.CLRType Is GetType(Boolean) Then
                            obj_ConditionStatement = New CodeConditionStatement()
                            With obj_ConditionStatement
                                If objColumn.CLRType Is GetType(Byte()) Then
                                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                    CodeDomUtil.BinaryOperatorForNULL(objColumn.CLRType), _
                                    New CodePrimitiveExpression(Nothing))
                                ElseIf objColumn.CLRType Is GetType(String) Then
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                        CodeDomUtil.BinaryOperatorForNULL(objColumn.CLRType), _
                                        New CodePropertyReferenceExpression( _
                                            New CodeTypeReferenceExpression(objColumn.CLRType), "Empty"))
                                Else
                                    ' Non-string, non-binary nullable columns compare against
                                    ' MinValue, the value the generated constructor assigns. An
                                    ' untouched nullable DateTime therefore inserts DBNull.
                                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeVariableReferenceExpression(objColumn.COLUMN_NAME), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePropertyReferenceExpression( _
                                    New CodeTypeReferenceExpression(objColumn.CLRType), "MinValue"))
                                End If

                                ' The DBNull branch and the value branch assign the same
                                ' obj_param. Add is emitted after the condition so that exactly
                                ' one parameter is added per column.
                                .TrueStatements.Add( _
                                New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                New CodePropertyReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                .FalseStatements.Add( _
                                New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression("obj_param"), "Value"), _
                                New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))
                            End With
                            .Add(obj_ConditionStatement)
                        Else
                            ' Non-nullable, Guid and Boolean columns take the property's value
                            ' without any sentinel check.
                            .Add( _
                            New CodeAssignStatement( _
                            New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("obj_param"), "Value"), _
                            New CodeVariableReferenceExpression(objColumn.COLUMN_NAME)))
                        End If

                        .Add(New CodeMethodInvokeExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", _
                        New CodeVariableReferenceExpression("obj_param")))
                        .Add(New CodeCommentStatement(""))
                    End If
                Next

                ' Connection handling matches Update and Delete: Open runs outside the try, and
                ' Close runs in the finally.
                .Add(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))

                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                ' True signals only that ExecuteNonQuery did not throw; any exception reaches the
                ' caller of the generated Insert.
                .Add(New CodeMethodReturnStatement( _
                New CodePrimitiveExpression(True)))
            End With
        End With
        Return l_oMethod
    End Function
End Class
