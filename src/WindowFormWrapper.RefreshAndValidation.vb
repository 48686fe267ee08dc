' Builds CodeDom members for a generated Windows Forms class from m_colControls, where each
' ControlWrapper pairs a form control with an optional DBField describing a database column. Every
' builder walks that collection and emits statements that refer to the form's controls by
' Control.Name as plain variables, so the emitted form must declare fields with exactly those
' names. method_refresh, method_isvalidform and method_entrypoint return a method for the caller
' to add, while method_ForeignKeys and method_KeyPress add their methods straight to the passed
' type declaration, one per qualifying control. CommonProperty supplies the provider, connection
' string, target language and form name, which end up as literals in the generated code.
Imports System
Imports System.Data
Imports System.CodeDom
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
#If PocketPC Then
Imports InTheHand.Data.Adoce
Imports InTheHand.Data.Adoce.Oledb
#End If

Partial Public NotInheritable Class WindowFormWrapper

    ''' <summary>
    ''' Generates RefreshForm, which clears every bound input and reopens user-entered primary keys
    ''' for editing. In VB, COLUMN_NAME &lt;&gt; Nothing is False both for Nothing and for "", so
    ''' controls whose column name is empty are not cleared.
    ''' </summary>
    Private Function method_refresh() As CodeDom.CodeMemberMethod

        Dim meth As New CodeMemberMethod With {.Name = "RefreshForm"}

        Dim listControl As ControlWrapper

        With meth.Statements

            For Each listControl In m_colControls
                If Not listControl.DBField Is Nothing AndAlso listControl.DBField.COLUMN_NAME <> Nothing Then
                    ' The type test is exact through GetType Is, so a subclass of ComboBox or
                    ' PictureBox falls through to the Text branch; a ComboBox is reset to its
                    ' first item with SelectedIndex 0.
                    If listControl.Control.GetType Is GetType(ComboBox) Then
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "SelectedIndex"), New CodePrimitiveExpression(0)))
                    ElseIf listControl.Control.GetType() Is GetType(PictureBox) Then
                        ' A PictureBox has no meaningful text, so it is cleared by setting Image
                        ' to Nothing.
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Image"), New CodePrimitiveExpression(Nothing)))
                    Else
                        ' Any other control type, including subclasses of the two above, is
                        ' cleared by setting Text to an empty string.
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), New CodePrimitiveExpression("")))
                    End If
                End If
                ' Only primary keys the user must type are unlocked; Guid and identity keys fail
                ' this test and their controls are left as they are.
                If Not listControl.DBField Is Nothing AndAlso listControl.DBField.PRIMARY_KEY AndAlso listControl.DBField.CLRType IsNot GetType(System.Guid) AndAlso Not listControl.DBField.IS_IDENTITY Then
                    If listControl.Control.GetType Is GetType(ComboBox) Then
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Enabled"), New CodePrimitiveExpression(True)))
                    ElseIf listControl.Control.GetType() Is GetType(TextBox) Then
                        ' A TextBox key is made editable through ReadOnly rather than Enabled;
                        ' other control types get no statement here.
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "ReadOnly"), New CodePrimitiveExpression(False)))
                    End If
                End If
            Next

            ' Emitted once after the loop, so UnLockControls(True) runs after all resets; the
            ' generated form must define UnLockControls and a btnUpdate control.
            .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "UnLockControls"), New CodePrimitiveExpression(True)))
            .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Text"), New CodePrimitiveExpression("Edit")))

        End With

        Return meth
    End Function

    ''' <summary>
    ''' For each control whose DBField is a foreign key, adds a public Populate_&lt;control name&gt;
    ''' method that loads the referenced table into that control. The control is cast with
    ''' DirectCast to ComboBox while generating, so a foreign key bound to any other control type
    ''' throws InvalidCastException here rather than in the generated code.
    ''' </summary>
    Private Sub method_ForeignKeys(ByVal windowform As CodeTypeDeclaration)

        Dim adapterType As Type
        ' The adapter type follows the configured provider: SqlDataAdapter for SqlClient and
        ' OleDbDataAdapter for OleDb.
        If CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT Then
            adapterType = GetType(SqlDataAdapter)
        ElseIf CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb Then
            adapterType = GetType(OleDbDataAdapter)
        End If

        Dim listControl As ControlWrapper
        Dim meth As CodeMemberMethod
        For Each listControl In m_colControls
            If (Not listControl.DBField Is Nothing) AndAlso listControl.DBField.FOREIGN_KEY Then

                meth = New CodeMemberMethod
                With meth

                    .Attributes = MemberAttributes.Public
                    .Name = "Populate_" + listControl.Control.Name

                    With .Statements

                        .Add(New CodeVariableDeclarationStatement(adapterType, "obj_DataAdaptrer"))

                        ' The query and connection string are fixed at generation time. Example:
                        ' ValueMember "CustID", DisplayMember "Name" and table "Customers" give
                        ' "select custid,name from [customers]", because the whole string, table
                        ' name included, is lowercased.
                        .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_DataAdaptrer"), New CodeObjectCreateExpression(adapterType, _
                                        New CodePrimitiveExpression(String.Format("select {0},{1} from [{2}]", DirectCast(listControl.Control, ComboBox).ValueMember, _
                                                                                  DirectCast(listControl.Control, ComboBox).DisplayMember, _
                                                                                  listControl.DBField.FOREIGN_KEY_TABLE_NAME).ToLower), New CodePrimitiveExpression(CommonProperty.ConnectionString))))

                        .Add(New CodeVariableDeclarationStatement(GetType(DataSet), "ds", New CodeObjectCreateExpression("System.Data.DataSet")))
                        ' Fill loads the query result into the first table of ds, which the next
                        ' statement binds.
                        .Add(New CodeMethodInvokeExpression(New CodeTypeReferenceExpression("obj_DataAdaptrer"), "Fill", New CodeVariableReferenceExpression("ds")))

                        ' DataSource is assigned before DisplayMember and ValueMember, the order
                        ' the three statements run in the generated method.
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "DataSource"), New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0))))
                        ' Both member names are lowercased so they read the same as the lowercased
                        ' select list; "Name" becomes "name".
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "DisplayMember"), New CodePrimitiveExpression(DirectCast(listControl.Control, ComboBox).DisplayMember.ToLower())))
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "ValueMember"), New CodePrimitiveExpression(DirectCast(listControl.Control, ComboBox).ValueMember.ToLower())))

                    End With

                End With

                ' The method is added as soon as it is built, so the generated class gets one
                ' Populate_ method per foreign-key control, in collection order.
                windowform.Members.Add(meth)
                meth = Nothing

            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds a private &lt;control name&gt;_KeyPress method for each TextBox bound to a column whose
    ''' CLR type is known and is not String, Guid or Date. These methods are only declared here;
    ''' nothing in this builder attaches them to a control's KeyPress event.
    ''' </summary>
    Private Sub method_KeyPress(ByVal windowform As CodeTypeDeclaration)

        Dim listControl As ControlWrapper
        Dim meth As CodeMemberMethod
        Dim condition As CodeConditionStatement
        Dim catchcode As CodeCatchClause
        Dim trycatch As CodeTryCatchFinallyStatement
        Dim catchstatements As CodeStatementCollection
        Dim activator As CodeStatementCollection

        For Each listControl In m_colControls
            If (Not listControl.DBField Is Nothing) AndAlso listControl.DBField.CLRType IsNot Nothing AndAlso listControl.Control.GetType() Is GetType(TextBox) AndAlso listControl.DBField.CLRType IsNot GetType(String) AndAlso listControl.DBField.CLRType IsNot GetType(System.Guid) AndAlso listControl.DBField.CLRType IsNot GetType(Date) Then

                meth = New System.CodeDom.CodeMemberMethod
                With meth

                    .Attributes = System.CodeDom.MemberAttributes.Private
                    .Name = listControl.Control.Name + "_KeyPress"
                    .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
                    .Parameters.Add(New CodeParameterDeclarationExpression(GetType(KeyPressEventArgs), "e"))

                    condition = New CodeConditionStatement
                    With condition
                        ' Convert.ToInt32(e.KeyChar) > 27 lets control characters through
                        ' unchecked, such as backspace (8), Enter (13) and Escape (27), so editing
                        ' keys keep working.
                        .Condition = New CodeBinaryOperatorExpression(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("Convert"), "ToInt32"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "KeyChar")), System.CodeDom.CodeBinaryOperatorType.GreaterThan, New CodePrimitiveExpression(27))
                        activator = .TrueStatements

                        trycatch = New CodeTryCatchFinallyStatement
                        catchstatements = trycatch.TryStatements
                        ' The candidate text is always the current Text with the new character
                        ' appended, whatever the caret position. For an Int32 field with Text
                        ' "12", the key "5" gives Int32.Parse("125"), which succeeds, while "a"
                        ' gives "12a", which throws and reaches the catch.
                        catchstatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(listControl.DBField.CLRType), "Parse"), _
                                                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(String)), "Concat"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "KeyChar"))))
                        catchstatements = Nothing

                        ' VB output gets a named clause catching System.Exception as ex; for other
                        ' languages the parameterless CodeCatchClause is used.
                        If CommonProperty.Language = EnumLanguage.VBDotNet Then
                            catchcode = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                        Else
                            catchcode = New CodeCatchClause
                        End If

                        ' Setting e.Handled to True stops the TextBox from taking the rejected
                        ' character.
                        catchcode.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "Handled"), New CodePrimitiveExpression(True)))
                        trycatch.CatchClauses.Add(catchcode)
                        activator.Add(trycatch)
                        activator = Nothing
                    End With

                    .Statements.Add(condition)

                End With

                windowform.Members.Add(meth)
                meth = Nothing

            End If
        Next listControl

    End Sub

    ''' <summary>
    ''' Generates IsValidForm, which makes three passes over the controls: required fields, then
    ''' Date parsing, then defaults for blank numeric text boxes. The first failure shows a
    ''' MessageBox, focuses the control and returns False, so the order of m_colControls decides
    ''' which error the user sees and later passes never run.
    ''' </summary>
    Private Function method_isvalidform() As CodeDom.CodeMemberMethod

        Dim meth As New CodeMemberMethod
        Dim conditionstatement As CodeConditionStatement

        With meth
            .Name = "IsValidForm"
            .ReturnType = New CodeTypeReference(GetType(Boolean))

            With .Statements

                Dim listControl As ControlWrapper

                For Each listControl In m_colControls

                    ' Required means not nullable, not a Guid, not an identity column, and not a
                    ' CheckBox or PictureBox control; such a control fails when its Text equals
                    ' "".
                    If Not listControl.DBField Is Nothing AndAlso Not listControl.DBField.IS_NULLABLE AndAlso listControl.DBField.CLRType IsNot GetType(Guid) AndAlso (listControl.Control.GetType IsNot GetType(CheckBox)) AndAlso (listControl.Control.GetType IsNot GetType(PictureBox)) AndAlso Not listControl.DBField.IS_IDENTITY Then
                        conditionstatement = New CodeConditionStatement
                        With conditionstatement
                            .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))
                            With .TrueStatements
                                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show"), _
                                                New CodePrimitiveExpression("Please enter a valid value for " + listControl.DBField.COLUMN_NAME.ToLower() + " .")))
                                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Focus")))
                                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                            End With
                        End With
                        .Add(conditionstatement)
                    ElseIf listControl.Control.GetType Is GetType(PictureBox) AndAlso Not listControl.DBField Is Nothing AndAlso Not listControl.DBField.IS_NULLABLE Then
                        ' An image is required only for a column that does not allow nulls.
                        conditionstatement = New CodeConditionStatement
                        With conditionstatement
                            ' A PictureBox bound to a non-nullable column fails when Image is
                            ' Nothing. It reaches this branch even for a Guid or identity column,
                            ' because the first test always rejects PictureBox controls.
                            .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Image"), CodeBinaryOperatorType.IdentityEquality, New CodePrimitiveExpression(Nothing))
                            With .TrueStatements
                                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show"), _
                                                New CodePrimitiveExpression("Please select an image for " + listControl.DBField.COLUMN_NAME.ToLower() + " .")))
                                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Focus")))
                                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                            End With
                        End With
                        .Add(conditionstatement)
                    End If

                Next listControl

                ' Second pass: a Date field with non-empty text must parse, so a blank nullable
                ' date is accepted here.
                For Each listControl In m_colControls
                    If Not listControl.DBField Is Nothing AndAlso listControl.DBField.CLRType Is GetType(Date) Then
                        conditionstatement = New CodeConditionStatement
                        With conditionstatement
                            .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))

                            With .TrueStatements

                                Dim trycatch As CodeTryCatchFinallyStatement
                                Dim trycode As CodeStatementCollection

                                trycatch = New CodeTryCatchFinallyStatement
                                trycode = trycatch.TryStatements
                                ' The value returned by Parse is discarded; the call exists only
                                ' so a bad date throws into the catch clause below.
                                trycode.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(listControl.DBField.CLRType), "Parse"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text")))
                                trycode = Nothing

                                Dim catchcode As CodeCatchClause

                                If CommonProperty.Language = EnumLanguage.VBDotNet Then
                                    catchcode = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                                Else
                                    catchcode = New CodeCatchClause
                                End If

                                With catchcode.Statements
                                    .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show"), _
                                            New CodePrimitiveExpression("Please enter a valid value for " + listControl.DBField.COLUMN_NAME.ToLower() + " .")))
                                    .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Focus")))
                                    .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                                End With

                                trycatch.CatchClauses.Add(catchcode)

                                .Add(trycatch)

                            End With

                        End With
                        .Add(conditionstatement)
                    End If
                Next listControl

                ' Third pass, reached only after every earlier check passed. A blank numeric
                ' TextBox here belongs to a nullable or identity column and receives default text
                ' instead of failing.
                For Each listControl In m_colControls
                    If (Not listControl.DBField Is Nothing) AndAlso listControl.Control.GetType Is GetType(TextBox) Then
                        Select Case listControl.DBField.CLRType.Name
                            ' Matching is by CLRType.Name, so aliases that share a name match the
                            ' same case: Integer and Int32 both give "Int32", and Long and Int64
                            ' both give "Int64". A Boolean or Date field matches no case and gets
                            ' no statement.
                            Case GetType(Integer).Name, GetType(Int16).Name, GetType(Int32).Name, GetType(Integer).Name, GetType(Int64).Name, GetType(Decimal).Name, GetType(Double).Name, GetType(Long).Name, GetType(Single).Name, GetType(Long).Name, GetType(Byte).Name
                                conditionstatement = New CodeConditionStatement
                                With conditionstatement
                                    .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))
                                    With .TrueStatements
                                        ' ControlWrapper.DefaultText is evaluated while generating
                                        ' and embedded as a literal, and ToString on it runs in
                                        ' the generated code.
                                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(listControl.Control.Name), "Text"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePrimitiveExpression(ControlWrapper.DefaultText(listControl.DBField.CLRType.Name)), "ToString"))))
                                    End With
                                End With
                                .Add(conditionstatement)
                        End Select
                    End If
                Next listControl

                ' Falling through every check means the form is valid, so the method ends by
                ' returning True.
                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))

            End With

        End With

        Return meth
    End Function

    ''' <summary>
    ''' Generates a static Main that starts the application with a new instance of the form named by
    ''' CommonProperty.FormName.
    ''' </summary>
    Private Function method_entrypoint() As CodeDom.CodeMemberMethod

        Dim meth As New CodeMemberMethod

        With meth
            .Name = "Main"
            .Attributes = MemberAttributes.Static
            ' The form type is referenced by its name string, so FormName must match the name of
            ' the emitted form class for the generated code to compile.
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("Application"), "Run"), New CodeObjectCreateExpression(New CodeTypeReference(CommonProperty.FormName))))
        End With

        Return meth
    End Function

End Class
