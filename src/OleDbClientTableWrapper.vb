Imports System
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.CSharp
Imports Microsoft.VisualBasic


''' <summary>
''' Generates, through CodeDom, the source of a data-access class for one table of an OleDb
''' database. GenerateTableWrapper reads the columns with COleDbClient and builds namespace Sample.
''' That namespace holds a class named CommonProperty.DALClassName with one field and property per
''' column, a connection-string field, a constructor, and Insert, Update, Delete and GetRecords.
''' GenerateFile then writes it as VB or C#. CommonProperty needs ConnectionString, TableName,
''' DALClassName, Path, Language and Controls set first. The SQL text is built at generation time
''' through DBWrapper, which reads the schema again, and is written into the generated methods as
''' string literals.
''' </summary>
Public Class OleDbClientTableWrapper
    ''' <summary>
    ''' Starts as a new CommonProperty, so the generator methods find one even if the setter is
    ''' never called. The setter replaces the whole object.
    ''' </summary>
    Private m_oCommonProperty As CommonProperty = New CommonProperty
    Public Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            m_oCommonProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' Members appear in the generated class in the order they are added: the per-column fields and
    ''' properties, the connection-string field, the constructor, then Insert, Update, Delete and
    ''' GetRecords.
    ''' </summary>
    Public Sub GenerateTableWrapper()
        Dim obj_OleDbClient As New COleDbClient()
        obj_OleDbClient.ConnectionString = Me.CommonProperty.ConnectionString
        ' The column order returned here decides the order of the fields, the properties and the
        ' constructor assignments. It also decides the order of the parameters in the generated
        ' Insert, Update and Delete.
        Dim obj_Columns() As ColumnInfo = obj_OleDbClient.GetColumns(Me.CommonProperty.TableName)

        Dim obj_Namespaces As New CodeNamespace("Sample")

        ' These imports let the generated methods name DataSet and the OleDb classes without
        ' qualification. The parameter types are emitted as the text OleDbType.X, which resolves
        ' through the System.Data.OleDb import.
        obj_Namespaces.Imports.Add(New CodeNamespaceImport("System"))
        obj_Namespaces.Imports.Add(New CodeNamespaceImport("System.Data"))
        obj_Namespaces.Imports.Add(New CodeNamespaceImport("System.Data.OleDb"))

        Dim obj_class As New CodeTypeDeclaration(Me.CommonProperty.DALClassName)
        With obj_class
            .IsClass = True
            .TypeAttributes = System.Reflection.TypeAttributes.Public

            Dim fieldName As String
            For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                ' The field name is m_, then the lowercased first letter of the CLR type name,
                ' then the column name. A String column Name gives m_sName and an Int32 column
                ' ProductID gives m_iProductID. DateTime columns get the prefix m_d and Byte()
                ' columns m_b.
                fieldName = "m_" + obj_ColumnInfo.CLRType.Name.ToLower.Substring(0, 1)
                .Members.Add(FieldVariable((fieldName + obj_ColumnInfo.COLUMN_NAME), obj_ColumnInfo.CLRType, CodeDom.MemberAttributes.Private))
                ' Each column also gets a public property named exactly like the column, which
                ' reads and writes that field. The generated Insert and Update read their values
                ' through these property names.
                .Members.Add(SimpleProperty(obj_ColumnInfo.COLUMN_NAME, (fieldName + obj_ColumnInfo.COLUMN_NAME), obj_ColumnInfo.CLRType))
            Next

            ' Add Connection string
            .Members.Add(FieldVariable("m_sConnectionString", GetType(String), CodeDom.MemberAttributes.Private))


            ' Add Constructor Method
            Dim objConstructor As New System.CodeDom.CodeConstructor()
            With objConstructor
                .Attributes = CodeDom.MemberAttributes.Public
                With .Statements
                    ' The connection string in use at generation time is written into the
                    ' generated constructor as a string literal.
                    .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression("m_sConnectionString"), New CodeDom.CodePrimitiveExpression(Me.CommonProperty.ConnectionString)))
                    For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                        ' Recomputed with the same rule as the field declarations above, so each
                        ' assignment names the field declared for that column.
                        fieldName = "m_" + obj_ColumnInfo.CLRType.Name.ToLower.Substring(0, 1)
                        ' These initial values double as the empty markers that the generated
                        ' Insert and Update test for nullable columns: Nothing for Byte(),
                        ' String.Empty for String and MinValue for other value types. Guid and
                        ' Object fields get no assignment and keep their type defaults, and
                        ' Boolean starts as False.
                        If obj_ColumnInfo.CLRType Is GetType(Guid) Then
                            'Skip Type Because Type is not supported 
                        ElseIf obj_ColumnInfo.CLRType Is GetType(Byte()) Then
                            .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression((fieldName + obj_ColumnInfo.COLUMN_NAME)), New CodeDom.CodePrimitiveExpression(Nothing)))
                        ElseIf obj_ColumnInfo.CLRType Is GetType(String) Then
                            .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression((fieldName + obj_ColumnInfo.COLUMN_NAME)), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "Empty")))
                        ElseIf obj_ColumnInfo.CLRType Is GetType(Boolean) Then
                            .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression((fieldName + obj_ColumnInfo.COLUMN_NAME)), New CodeDom.CodePrimitiveExpression(False)))
                        Else
                            If obj_ColumnInfo.CLRType Is GetType(Object) Then
                                ' Skip Object columns
                            Else
                                ' Every remaining type is written with a shared MinValue member,
                                ' as Int32, Decimal and DateTime have. For a nullable DateTime
                                ' left unset, that value is what later becomes DBNull.
                                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodeVariableReferenceExpression((fieldName + obj_ColumnInfo.COLUMN_NAME)), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "MinValue")))
                            End If
                        End If
                    Next
                End With
            End With
            .Members.Add(objConstructor)
            ' End Constructor Method

        End With

        ' Insert Method
        obj_class.Members.Add(method_insert(obj_Columns))

        ' Update Method
        obj_class.Members.Add(method_update(obj_Columns))

        ' Delete Method
        obj_class.Members.Add(method_delete(obj_Columns))

        'Add GetRecords Method
        obj_class.Members.Add(method_getrecords())

        obj_Namespaces.Types.Add(obj_class)
        ' The file is written only after every member has been built, so a failure while reading
        ' columns or building SQL writes no new file.
        GenerateFile(obj_Namespaces)

    End Sub

    ''' <summary>
    ''' Any Language other than VBDotNet produces C#. The file is Path\DALClassName plus the
    ''' provider's extension, with a dot added only when the extension lacks one, so ProductsData
    ''' with extension vb gives Path\ProductsData.vb. An existing file is overwritten, because the
    ''' StreamWriter is opened with append False.
    ''' </summary>
    Private Sub GenerateFile(ByVal obj_Namespaces As CodeNamespace)
        Dim obj_ICodeGenerator As Compiler.ICodeGenerator
        Dim strPath As String
        If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
            Dim obj_Provider As New VBCodeProvider()
            obj_ICodeGenerator = obj_Provider.CreateGenerator()
            If obj_Provider.FileExtension.StartsWith(".") = True Then
                strPath = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + obj_Provider.FileExtension
            Else
                strPath = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + "." + obj_Provider.FileExtension
            End If
            Dim obj_Writer As New IndentedTextWriter(New System.IO.StreamWriter(strPath, False), "    ")
            Try
                ' The writer is closed in Finally, so the file is released even when generation
                ' throws. Output is indented with four spaces.
                obj_ICodeGenerator.GenerateCodeFromNamespace(obj_Namespaces, obj_Writer, New CodeGeneratorOptions())
            Finally
                obj_Writer.Close()
            End Try
        Else
            ' The C# branch repeats the VB steps with CSharpCodeProvider, so any change to the
            ' naming or writing must be made in both branches.
            Dim obj_Provider As New CSharpCodeProvider()
            obj_ICodeGenerator = obj_Provider.CreateGenerator()
            If obj_Provider.FileExtension.StartsWith(".") = True Then
                strPath = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + obj_Provider.FileExtension
            Else
                strPath = Me.CommonProperty.Path + "\" + Me.CommonProperty.DALClassName + "." + obj_Provider.FileExtension
            End If
            Dim obj_Writer As New IndentedTextWriter(New System.IO.StreamWriter(strPath, False), "    ")
            Try
                obj_ICodeGenerator.GenerateCodeFromNamespace(obj_Namespaces, obj_Writer, New CodeGeneratorOptions())
            Finally
                obj_Writer.Close()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds a field declaration of the given CLR type and access level. It is used for the
    ''' per-column fields and for m_sConnectionString.
    ''' </summary>
    Public Shared Function FieldVariable(ByVal fldName As String, ByVal type As System.Type, ByVal accessLevel As System.CodeDom.MemberAttributes) As System.CodeDom.CodeMemberField
        FieldVariable = New System.CodeDom.CodeMemberField(type, fldName)
        FieldVariable.Attributes = accessLevel
    End Function

    ''' <summary>
    ''' Builds a public read-write property of the given type: the getter returns this.internalName
    ''' and the setter assigns value to it. internalName must name a field declared on the same
    ''' class, and each property gets a fixed comment line in the generated source.
    ''' </summary>
    Public Shared Function SimpleProperty(ByVal propName As String, ByVal internalName As String, ByVal type As System.Type) As System.CodeDom.CodeMemberProperty
        SimpleProperty = New System.CodeDom.CodeMemberProperty()
        SimpleProperty.Name = propName
        SimpleProperty.Comments.Add(New System.CodeDom.CodeCommentStatement("Property comment for " + propName))
        SimpleProperty.Attributes = System.CodeDom.MemberAttributes.Public
        SimpleProperty.Type = New System.CodeDom.CodeTypeReference(type)
        SimpleProperty.HasGet = True
        SimpleProperty.GetStatements.Add(New System.CodeDom.CodeMethodReturnStatement(New System.CodeDom.CodeFieldReferenceExpression(New System.CodeDom.CodeThisReferenceExpression(), internalName)))
        SimpleProperty.HasSet = True
        SimpleProperty.SetStatements.Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeFieldReferenceExpression(New System.CodeDom.CodeThisReferenceExpression(), internalName), New System.CodeDom.CodePropertySetValueReferenceExpression()))
    End Function

    '********** GetRecords Functions start (dev at 25-Jun-2009) **********
    Private Function method_getrecords() As System.CodeDom.CodeMemberMethod
        ' The generated GetRecords(usejoinquery, criteria) returns a DataSet filled from either
        ' the join query or the plain select, with a WHERE clause appended when criteria is given.
        method_getrecords = New System.CodeDom.CodeMemberMethod()
        With method_getrecords
            .Comments.Add(New CodeDom.CodeCommentStatement(New CodeDom.CodeComment("GetRecords")))
            .Attributes = CodeDom.MemberAttributes.Public
            .Name = "GetRecords"
            .ReturnType = New System.CodeDom.CodeTypeReference("System.Data.DataSet")

            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(Boolean), "usejoinquery"))
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(String), "criteria"))

            'CodeSnipet => string sSql = utility.SelectQuery(OleDbProvider.ConnectionString, TableName, true, true);
            'CodeSnipet => if string.IsNullOrEmpty(criteria)==false
            'CodeSnipet => sSql = sSql + " where " + criteria;
            'CodeSnipet => OleDbDataAdapter obj_DataAdapter = new OleDbDataAdapter(sSql, m_sConnectionString);

            With .Statements
                'CodeSnipet => string sSql = SelectQuery(OleDbProvider.ConnectionString, TableName, true, true);
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql"))
                ' Collects the DisplayMember of every foreign-key control in the order of
                ' CommonProperty.Controls, joined with a vertical bar. DBWrapper.SelectQuery pairs
                ' entry i with the i-th foreign-key column in column order, so the foreign-key
                ' combos must come in that same order, as BuildControls creates them. Example:
                ' combos showing CategoryName and then CompanyName give CategoryName|CompanyName.
                ' With no foreign key, the string stays empty.
                Dim sForeignKeyDisplayMembers As String = String.Empty
                For Each objControlWrapper As ControlWrapper In Me.CommonProperty.Controls
                    If (objControlWrapper.DBField IsNot Nothing) Then
                        If (objControlWrapper.DBField.FOREIGN_KEY = True) Then
                            If (sForeignKeyDisplayMembers <> String.Empty) Then
                                sForeignKeyDisplayMembers += "|"
                            End If
                            ' Any control whose DBField is a foreign key must be a ComboBox; any
                            ' other control type makes this cast throw InvalidCastException.
                            sForeignKeyDisplayMembers += CType(objControlWrapper.Control, ComboBox).DisplayMember
                        End If
                    End If
                Next


                ' Both SQL strings are built now and embedded as literals, and the generated code
                ' only chooses between them at run time, so later schema changes need a new
                ' generation. Hidden columns are passed as Nothing, so every column is selected.
                ' The True, False pair gives bracketed names and the nested-join form.
                Dim objCodeCondition As New System.CodeDom.CodeConditionStatement()
                With objCodeCondition
                    'Build Condition
                    .Condition = New System.CodeDom.CodeBinaryOperatorExpression(New System.CodeDom.CodeVariableReferenceExpression("usejoinquery"), CodeBinaryOperatorType.ValueEquality, New System.CodeDom.CodePrimitiveExpression(True))

                    'Add True Statments
                    .TrueStatements.Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("sSql"), _
                     New CodePrimitiveExpression(DBWrapper.SelectQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, Me.CommonProperty.ConnectionString, Me.CommonProperty.TableName, Nothing, True, False, sForeignKeyDisplayMembers))))

                    'Add false statements
                    .FalseStatements.Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("sSql"), _
                        New CodePrimitiveExpression(DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, Me.CommonProperty.ConnectionString, DBWrapper.EnumSQLString.SelectQuery, Me.CommonProperty.TableName, Nothing, True, False))))
                End With
                .Add(objCodeCondition)

                'CodeSnipet => if (string.IsNullOrEmpty(criteria) == false)
                objCodeCondition = New CodeDom.CodeConditionStatement
                With objCodeCondition
                    'Build Condition
                    .Condition = New System.CodeDom.CodeBinaryOperatorExpression(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeTypeReferenceExpression(GetType(String)), "IsNullOrEmpty", New System.CodeDom.CodeVariableReferenceExpression("criteria")), CodeBinaryOperatorType.ValueEquality, New CodeDom.CodePrimitiveExpression(False))

                    'Add True Statments
                    .TrueStatements.Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("sSql"), _
                     New CodeDom.CodeBinaryOperatorExpression(New System.CodeDom.CodeVariableReferenceExpression("sSql"), CodeBinaryOperatorType.Add, _
                     New CodeDom.CodeBinaryOperatorExpression(New CodePrimitiveExpression(" where "), CodeBinaryOperatorType.Add, New CodeDom.CodeVariableReferenceExpression("criteria")))))
                End With
                .Add(objCodeCondition)

                'CodeSnipet => OleDbDataAdapter obj_DataAdapter
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.OleDb.OleDbDataAdapter), "obj_DataAdapter"))
                ' The adapter is built from the SQL text and the stored connection string, so it
                ' opens and closes its own connection around Fill.
                .Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("obj_DataAdapter"), New System.CodeDom.CodeObjectCreateExpression(GetType(System.Data.OleDb.OleDbDataAdapter), New System.CodeDom.CodeVariableReferenceExpression("sSql"), New System.CodeDom.CodeVariableReferenceExpression("m_sConnectionString"))))


                'CodeSnipet => DataSet ds = new DataSet();
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(System.Data.DataSet), "ds", New System.CodeDom.CodeObjectCreateExpression("System.Data.DataSet")))


                'CodeSnipet => obj_DataAdapter.Fill(ds);
                .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeTypeReferenceExpression("obj_DataAdapter"), "Fill", New CodeDom.CodeVariableReferenceExpression("ds")))


                'CodeSnipet => return ds; 
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodeVariableReferenceExpression("ds")))
            End With
        End With
    End Function
    '********** GetRecords Functions End dev at 25-Jun-2009) **********

    '********** Delete Method start dev at 7-Jul-09 **********
    Private Function method_delete(ByVal obj_Columns() As ColumnInfo) As System.CodeDom.CodeMemberMethod
        ' The generated Delete builds its command from the DBWrapper Delete text and adds one
        ' parameter per primary key column, in column order. That is the order in which
        ' GetSQLQuery lists the key conditions, and since OleDb binds parameters by position, this
        ' order is what matches values to markers.
        method_delete = New System.CodeDom.CodeMemberMethod()
        With method_delete
            .Comments.Add(New CodeDom.CodeCommentStatement(New CodeDom.CodeComment("delete")))
            .Attributes = CodeDom.MemberAttributes.Public
            .Name = "Delete"
            .ReturnType = New System.CodeDom.CodeTypeReference("System.Boolean")

            With .Statements
                ' No hidden columns are passed, and the Delete text uses key columns only.
                Dim sql As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, Me.CommonProperty.ConnectionString,
                    DBWrapper.EnumSQLString.Delete, Me.CommonProperty.TableName, Nothing, True, False)
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(sql)))
                'Create Command

                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbCommand),
                    New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))


                ' A single parameter variable is declared once and reassigned for each column.
                ' Each new OleDbParameter is added to the command before the next one replaces it.
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbParameter), "obj_param"))

                Dim fieldName As String
                For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                    If obj_ColumnInfo.PRIMARY_KEY Then
                        'CodeSnipet => obj_param = new OleDbParameter("@" + columnname, OleDb.OleDbType.XXXXXX);
                        .Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("obj_param"),
                            New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbParameter), New CodeDom.CodePrimitiveExpression("@" + obj_ColumnInfo.COLUMN_NAME),
                                 New CodeDom.CodeVariableReferenceExpression("OleDbType." + [Enum].GetName(GetType(OleDb.OleDbType), obj_ColumnInfo.OleDbType)))))

                        'CodeSnipet => obj_param.Value=columnname;
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression((fieldName + obj_ColumnInfo.COLUMN_NAME))))

                        'CodeSnipet => obj_command.Parameters.Add(obj_param);
                        .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param")))
                        ' An empty comment line is emitted after each parameter's statements,
                        ' which separates the blocks in the generated source.
                        .Add(New CodeDom.CodeCommentStatement(""))                      'This Comment for Iterator
                    End If
                Next

                'CodeSnipet => obj_command.Connection.Open();
                .Add(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodePropertyReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))

                'CodeSnipet => try { obj_command.ExecuteNonQuery(); } finally { obj_command.Connection.Close(); }
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))

                'CodeSnipet => return true;
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With
        End With
    End Function
    '********** Delete Methods End (dev at 7-Jul-2009) **********

    '********** Update Methods Start (dev at 7-Jul-2009) **********
    Private Function method_update(ByVal obj_Columns() As ColumnInfo) As System.CodeDom.CodeMemberMethod
        ' The generated Update adds parameters in two passes, both in column order. The first pass
        ' covers every non-key, non-identity column that is not hidden; the second covers every
        ' primary key column. This puts them in the order of the SET list and then the WHERE
        ' clause of the Update text, which matters because OleDb binds parameters by position.
        method_update = New System.CodeDom.CodeMemberMethod()
        With method_update
            .Comments.Add(New CodeDom.CodeCommentStatement(New CodeDom.CodeComment("update")))
            .Attributes = CodeDom.MemberAttributes.Public
            .Name = "Update"
            .ReturnType = New System.CodeDom.CodeTypeReference("System.Boolean")

            With .Statements
                ' HiddenColumnNames goes to DBWrapper as well as into the loop below, so a hidden
                ' column is left out of both the SET list and the parameters.
                Dim sql As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, Me.CommonProperty.ConnectionString,
                    DBWrapper.EnumSQLString.Update, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, True, False)
                .Add(New CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(sql)))
                'CodeSnipet => OleDbCommand obj_command=new OleDbCommand(sSql,new OleDbConnection(m_sConnectionString));
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbCommand),
                    New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))

                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbParameter), "obj_param"))

                '' NonKey
                Dim obj_ifStyle As CodeConditionStatement
                For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                    If obj_ColumnInfo.PRIMARY_KEY = False AndAlso Not obj_ColumnInfo.IS_IDENTITY Then
                        ' A column is skipped when HiddenColumnNames is set and contains its name.
                        ' Array.IndexOf needs an exact, case-sensitive match, so Name in the list
                        ' does not hide a column named name. Nothing hides no column.
                        If (Me.CommonProperty.HiddenColumnNames Is Nothing OrElse (Not (Me.CommonProperty.HiddenColumnNames Is Nothing) And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, obj_ColumnInfo.COLUMN_NAME) = -1)) Then
                            ' CodeSnipet => obj_param = new OleDbParameter("@" + columnname, OleDb.OleDbType.XXXX);
                            .Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbParameter), New CodeDom.CodePrimitiveExpression("@" + obj_ColumnInfo.COLUMN_NAME), New CodeDom.CodeVariableReferenceExpression("OleDbType." + [Enum].GetName(GetType(OleDb.OleDbType), obj_ColumnInfo.OleDbType)))))
                            ' Nullable columns other than Guid and Boolean get a generated If:
                            ' while the property still holds its empty marker, the parameter gets
                            ' DBNull.Value; otherwise it gets the property value. Example: a
                            ' nullable String left as String.Empty is stored as NULL.
                            ' Non-nullable, Guid and Boolean columns send the property value as it
                            ' is, so an unset Int32 sends Int32.MinValue.
                            If obj_ColumnInfo.IS_NULLABLE AndAlso obj_ColumnInfo.CLRType IsNot GetType(Guid) AndAlso obj_ColumnInfo.CLRType IsNot GetType(Boolean) Then
                                ' if (columnName==String.Empty)
                                obj_ifStyle = New CodeConditionStatement()
                                With obj_ifStyle

                                    If obj_ColumnInfo.CLRType Is GetType(Byte()) Then 'For GUID construct like byte(), so use IsNot
                                        ' For Byte(), the test compares the property with Nothing,
                                        ' using the operator that
                                        ' CodeDomUtil.BinaryOperatorForNULL gives for the type.
                                        ' String uses the same helper against String.Empty.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME),
                                            CodeDomUtil.BinaryOperatorForNULL(obj_ColumnInfo.CLRType), New CodePrimitiveExpression(Nothing))
                                    ElseIf obj_ColumnInfo.CLRType Is GetType(String) Then
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME),
                                            CodeDomUtil.BinaryOperatorForNULL(obj_ColumnInfo.CLRType), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "Empty"))
                                    Else
                                        ' Other types compare by value with their type's MinValue,
                                        ' the same value the generated constructor assigns.
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME), _
                                            CodeBinaryOperatorType.ValueEquality, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "MinValue"))
                                    End If

                                    ' CodeSnipet {obj_param.Value = DBNull.Value;}
                                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    ' else {obj_param.value= columnName;}
                                    .FalseStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME)))
                                End With
                                .Add(obj_ifStyle)
                            Else
                                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME)))
                            End If
                            '' CodeSnipet => obj_command.Parameters.Add(obj_param);
                            .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param")))
                            .Add(New CodeDom.CodeCommentStatement(""))                      'This Comment for Iterator
                        End If
                    End If
                Next

                '' KEY
                For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                    ' Key columns come last, matching the WHERE clause that follows the SET list.
                    ' Their values are sent without the DBNull test.
                    If obj_ColumnInfo.PRIMARY_KEY Then
                        ' CodeSnipet => obj_param = new OleDbParameter("@" + columnname, OleDb.OleDbType.XXXX);
                        .Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbParameter), New CodeDom.CodePrimitiveExpression("@" + obj_ColumnInfo.COLUMN_NAME), New CodeDom.CodeVariableReferenceExpression("OleDbType." + [Enum].GetName(GetType(OleDb.OleDbType), obj_ColumnInfo.OleDbType)))))
                        ' CodeSnipet => obj_param.Value= Columnname
                        .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME)))
                        ' CodeSnipet => obj_command.Parameters.Add(obj_param);
                        .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param")))
                        .Add(New CodeDom.CodeCommentStatement(""))                      'This Comment for Iterator
                    End If
                Next

                'CodeSnipet => obj_command.Connection.Open(); 
                .Add(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodePropertyReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                'CodeSnipet => try { obj_command.ExecuteNonQuery(); } finally { obj_command.Connection.Close(); }
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodePropertyReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))
                'CodeSnipet => return true;
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With
        End With
    End Function
    '********** Update Methods End (dev at 7-Jul-2009) **********

    '********** Insert Methods Start (dev at 7-Jul-2009) **********
    Private Function method_insert(ByVal obj_Columns() As ColumnInfo) As System.CodeDom.CodeMemberMethod
        ' The generated Insert adds a parameter for every column that is neither identity nor
        ' hidden, in column order. DBWrapper uses the same filter and order for the INSERT column
        ' list and the VALUES list, so positional OleDb binding lines up. Key columns that are not
        ' identity are included and must be set by whoever uses the generated class.
        method_insert = New System.CodeDom.CodeMemberMethod()
        With method_insert
            .Comments.Add(New CodeDom.CodeCommentStatement(New System.CodeDom.CodeComment("insert")))
            .Attributes = System.CodeDom.MemberAttributes.Public
            .Name = "Insert"
            .ReturnType = New System.CodeDom.CodeTypeReference("System.Boolean")

            With .Statements
                Dim sql As String = DBWrapper.GetSQLQuery(DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb, Me.CommonProperty.ConnectionString,
                    DBWrapper.EnumSQLString.Insert, Me.CommonProperty.TableName, Me.CommonProperty.HiddenColumnNames, True, False)
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(String), "sSql", New CodeDom.CodePrimitiveExpression(sql)))

                'CodeSnipet => OleDbCommand obj_command=new OleDbCommand(sSql,new OleDbConnection(m_sConnectionString));
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbCommand), "obj_command", New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbCommand),
                    New CodeDom.CodeVariableReferenceExpression("sSql"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbConnection), New CodeDom.CodeVariableReferenceExpression("m_sConnectionString")))))
                .Add(New System.CodeDom.CodeVariableDeclarationStatement(GetType(OleDb.OleDbParameter), "obj_param"))

                Dim obj_ifStyle As CodeConditionStatement
                For Each obj_ColumnInfo As ColumnInfo In obj_Columns
                    If obj_ColumnInfo.IS_IDENTITY = False Then
                        ' Same hidden-column test as in method_update: names must match exactly,
                        ' and Nothing hides no column.
                        If (Me.CommonProperty.HiddenColumnNames Is Nothing OrElse (Not (Me.CommonProperty.HiddenColumnNames Is Nothing) And Array.IndexOf(Me.CommonProperty.HiddenColumnNames, obj_ColumnInfo.COLUMN_NAME) = -1)) Then
                            'CodeSnipet => obj_param = new OleDbParameter("@LedgerName",OleDb.OleDbType.StringVarchar) ;
                            .Add(New System.CodeDom.CodeAssignStatement(New System.CodeDom.CodeVariableReferenceExpression("obj_param"), New CodeDom.CodeObjectCreateExpression(GetType(OleDb.OleDbParameter), New CodeDom.CodePrimitiveExpression("@" + obj_ColumnInfo.COLUMN_NAME), New CodeDom.CodeVariableReferenceExpression("OleDbType." + [Enum].GetName(GetType(OleDb.OleDbType), obj_ColumnInfo.OleDbType)))))
                            'CodeSnipet=>If (columnName==String.Empty)
                            'CodeSnipet=>{
                            'CodeSnipet=>obj_param.Value = DBNull.Value;
                            'CodeSnipet=>}else{
                            'CodeSnipet=>obj_param.value= columnName;
                            'CodeSnipet=>}
                            If obj_ColumnInfo.IS_NULLABLE AndAlso obj_ColumnInfo.CLRType IsNot GetType(Guid) AndAlso obj_ColumnInfo.CLRType IsNot GetType(Boolean) Then
                                ' if (columnName==String.Empty)
                                obj_ifStyle = New CodeConditionStatement()
                                ' The DBNull rule is the same as in method_update. A newly
                                ' constructed object whose nullable columns were never set inserts
                                ' NULL into those columns, because they still hold the markers the
                                ' constructor assigned.
                                With obj_ifStyle

                                    If obj_ColumnInfo.CLRType Is GetType(Byte()) Then 'For GUID construct like byte(), so use IsNot
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME),
                                            CodeDomUtil.BinaryOperatorForNULL(obj_ColumnInfo.CLRType), New CodePrimitiveExpression(Nothing))
                                    ElseIf obj_ColumnInfo.CLRType Is GetType(String) Then
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME),
                                            CodeDomUtil.BinaryOperatorForNULL(obj_ColumnInfo.CLRType), New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "Empty"))
                                    Else
                                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME), _
                                            CodeBinaryOperatorType.ValueEquality, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(obj_ColumnInfo.CLRType), "MinValue"))
                                    End If

                                    ' CodeSnipet {obj_param.Value = DBNull.Value;}
                                    .TrueStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")))
                                    ' else {obj_param.value= columnName;}
                                    .FalseStatements.Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME)))
                                End With
                                .Add(obj_ifStyle)
                            Else
                                .Add(New CodeDom.CodeAssignStatement(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeVariableReferenceExpression("obj_param"), "Value"), New CodeDom.CodeVariableReferenceExpression(obj_ColumnInfo.COLUMN_NAME)))
                            End If
                            'CodeSnipet=> obj_command.Parameters.Add(obj_param);
                            .Add(New CodeDom.CodeMethodInvokeExpression(New CodeDom.CodePropertyReferenceExpression(New CodeDom.CodeTypeReferenceExpression("obj_command"), "Parameters"), "Add", New CodeDom.CodeVariableReferenceExpression("obj_param")))
                            .Add(New CodeDom.CodeCommentStatement(""))                      'This Comment for Iterator
                        End If
                    End If
                Next

                ' Open is emitted outside the try, so a failed open throws before there is
                ' anything to close. Once the connection is open, Close runs in finally whether
                ' ExecuteNonQuery succeeds or throws.
                .Add(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodePropertyReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Open")))
                ' The catch list is empty, so exceptions from the generated ExecuteNonQuery reach
                ' the caller after the connection has been closed.
                .Add(New CodeTryCatchFinallyStatement(New CodeStatement() {New CodeExpressionStatement(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "ExecuteNonQuery")))}, New CodeCatchClause() {}, _
                    New CodeStatement() {New CodeExpressionStatement(New System.CodeDom.CodeMethodInvokeExpression(New System.CodeDom.CodeMethodReferenceExpression(New System.CodeDom.CodePropertyReferenceExpression(New System.CodeDom.CodeTypeReferenceExpression("obj_command"), "Connection"), "Close")))}))
                ' The generated Insert returns True once the statement has run. It reports failure
                ' only by throwing, never by returning False.
                .Add(New CodeDom.CodeMethodReturnStatement(New CodeDom.CodePrimitiveExpression(True)))
            End With
        End With
    End Function
    '********** Insert Methods End (dev at 7-Jul-2009) **********

End Class
