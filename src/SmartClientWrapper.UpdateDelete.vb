' Builds, through CodeDOM, the Update and Delete button click handlers for a generated Windows
' Forms data form. Each builder declares a local instance of the data-access class named by
' CommonProperty.DALClassName. It copies control values from m_colControls into properties named
' after each control's bound column, then calls Update or Delete on that instance inside a
' generated Try block. On success the Try refreshes the list and the button states; on failure it
' shows the exception message. The generated statements call UnLockControls, IsValidForm,
' PopulateList and RefreshForm on the form and use btnInsert, btnUpdate, btnDelete and btnCancel,
' so the form receiving these methods has to provide all of them.
Imports System
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Windows.Forms


Partial Public NotInheritable Class SmartClientWrapper
#Region " PRIVATE MEMBERS "
#End Region

    ''' <summary>
    ''' Returns a btnUpdate_Click handler whose body acts in two stages. A click while the button
    ''' reads "Edit" only unlocks the controls and relabels the button. A later click validates the
    ''' form, copies every bound control into a fresh data object, and saves it through the object's
    ''' Update method.
    ''' </summary>
    Private Function method_update() As CodeMemberMethod
        Dim method As New CodeMemberMethod
        With method
            .Name = "btnUpdate_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))

            ' The local variable name is the class name with an "obj_" prefix. For example, a
            ' DALClassName of "Customers" gives "obj_Customers", and every property reference
            ' below is built on that name.
            Dim sName As String = "obj_" & Me.CommonProperty.DALClassName

            With .Statements
                Dim bloc As CodeConditionStatement

                ' First generated guard: when the button text equals "Edit", the handler unlocks
                ' the controls, relabels the button "Update" and returns. The saving statements
                ' therefore run only on a click made while the label is something else.
                bloc = New CodeConditionStatement
                With bloc
                    .Condition = New CodeBinaryOperatorExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                                            CodeBinaryOperatorType.ValueEquality, _
                                            New CodePrimitiveExpression("Edit"))
                    With .TrueStatements
                        .Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                    New CodeThisReferenceExpression, "UnLockControls"), _
                                New CodePrimitiveExpression(True)))
                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                                                    New CodePrimitiveExpression("Update")))
                        .Add(New CodeMethodReturnStatement)
                    End With
                End With
                .Add(bloc)

                ' Second guard: when IsValidForm returns False, the handler returns before the
                ' data object is even created, so nothing is copied or saved.
                bloc = New CodeConditionStatement
                With bloc
                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                    New CodeThisReferenceExpression, "IsValidForm")), _
                                        CodeBinaryOperatorType.ValueEquality, _
                                        New CodePrimitiveExpression(False))
                    With .TrueStatements
                        .Add(New CodeMethodReturnStatement)
                    End With
                End With
                .Add(bloc)

                ' The variable's type and its New expression both use DALClassName as a plain type
                ' name. The text must therefore name a class visible to the generated code, with a
                ' parameterless constructor.
                .Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, sName, _
                                        New CodeObjectCreateExpression( _
                                           New CodeTypeReference(Me.CommonProperty.DALClassName))))

                Dim prop As CodePropertyReferenceExpression
                ' The Try statement is created before the loop because the Case Else parses are
                ' added straight into its Try list while the loop runs. All other assignments go
                ' into the method body directly. The Try itself is appended last, so those direct
                ' assignments execute before it and outside its catch clauses.
                Dim tc As New CodeTryCatchFinallyStatement
                ' Controls are processed in collection order, so the generated assignments appear
                ' in the same order as m_colControls.
                For Each ctrl As ControlWrapper In m_colControls
                    ' Controls with no bound field have no column property to fill and produce no
                    ' statement.
                    If ctrl.DBField Is Nothing Then Continue For

                    prop = New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(sName), ctrl.DBField.COLUMN_NAME)

                    ' Control types are matched with Is on the exact runtime type. A control whose
                    ' class only derives from PictureBox, CheckBox, ComboBox or TextBox matches no
                    ' branch and contributes nothing. The same goes for any other control type.
                    If ctrl.Control.GetType Is GetType(PictureBox) Then
                        ' When the picture box holds an image, it is saved in its own RawFormat
                        ' into a memory stream local to that If block, and the bytes written are
                        ' assigned to the column property as the stored bytes.
                        bloc = New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(ctrl.Control.Name), "Image"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing)))
                        ' When the picture box has no image, the If body is skipped and the column
                        ' property keeps whatever value the new data object gave it.
                        .Add(bloc)
                        bloc.TrueStatements.Add(New CodeVariableDeclarationStatement(GetType(System.IO.MemoryStream), "ms", _
                                                                  New CodeObjectCreateExpression(GetType(System.IO.MemoryStream))))
                        bloc.TrueStatements.Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(ctrl.Control.Name), "Image"), "Save"), _
                                New CodeVariableReferenceExpression("ms"), _
                                New CodePropertyReferenceExpression(New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(ctrl.Control.Name), "Image"), "RawFormat")))
                        ' ToArray is called after Save, so the property receives every byte
                        ' written to the stream. The column property therefore has to accept a
                        ' Byte array.
                        bloc.TrueStatements.Add(New CodeAssignStatement(prop, _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeVariableReferenceExpression("ms"), "ToArray"))))
                        bloc.TrueStatements.Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                    New CodeVariableReferenceExpression("ms"), "Close")))
                    ElseIf ctrl.Control.GetType Is GetType(CheckBox) Then
                        ' Checked is a Boolean and is assigned with no conversion, so the column
                        ' property has to accept a Boolean.
                        .Add(New CodeAssignStatement(prop, New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression(ctrl.Control.Name), "Checked")))
                    ElseIf ctrl.Control.GetType Is GetType(ComboBox) Then
                        ' The selected value is read as text through ToString. Every combo box
                        ' column, string or not, therefore starts from a string.
                        Dim expr As CodeExpression = New CodeMethodInvokeExpression( _
                                                        New CodeMethodReferenceExpression( _
                                                            New CodePropertyReferenceExpression( _
                                                                New CodeVariableReferenceExpression(ctrl.Control.Name), "SelectedValue") _
                                                            , "ToString"))
                        Dim stmt As CodeStatement
                        ' String columns take the text as it is. Any other column type goes
                        ' through its static Parse. For example, an Int32 column named Qty on
                        ' cboQty becomes "obj_X.Qty =
                        ' Int32.Parse(cboQty.SelectedValue.ToString())".
                        If ctrl.DBField.CLRType Is GetType(String) Then
                            stmt = New CodeAssignStatement(prop, expr)
                        Else
                            stmt = New CodeAssignStatement(prop, _
                                         New CodeMethodInvokeExpression( _
                                             New CodeMethodReferenceExpression( _
                                                 New CodeTypeReferenceExpression(ctrl.DBField.CLRType), "Parse"), _
                                             expr))
                        End If

                        ' For a nullable column, the assignment is wrapped in a check that
                        ' SelectedValue is not Nothing. With no selection, the property keeps its
                        ' default and no conversion runs. A non-nullable column gets the
                        ' assignment with no check.
                        If ctrl.DBField.IS_NULLABLE Then
                            bloc = New CodeConditionStatement
                            With bloc
                                .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing))
                                With .TrueStatements
                                    .Add(stmt)
                                End With
                            End With
                            ' The guarded or plain assignment goes into the method body, ahead of
                            ' the Try, not inside it.
                            .Add(bloc)
                        Else
                            .Add(stmt)
                        End If
                        stmt = Nothing
                    ElseIf ctrl.Control.GetType Is GetType(TextBox) Then
                        ' Dispatch compares the short name of the column's CLR type, such as
                        ' "Guid", "String" or "DateTime". Namespaces are not compared.
                        Select Case ctrl.DBField.CLRType.Name
                            Case GetType(System.Guid).Name
                                ' A Guid column is filled through the Guid constructor that takes
                                ' a string, using the text box's Text.
                                .Add(New CodeAssignStatement(prop, _
                                        New CodeObjectCreateExpression(GetType(System.Guid), _
                                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Text"))))
                            ' String columns receive Text unchanged, so an empty box stores an
                            ' empty string.
                            Case GetType(String).Name
                                .Add(New CodeAssignStatement(prop, _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression(ctrl.Control.Name), "Text")))
                            Case GetType(DateTime).Name
                                bloc = New CodeConditionStatement
                                With bloc
                                    ' The condition compares Text with the empty string literal,
                                    ' so the DateTime parse is conditional. The Guid and String
                                    ' assignments above are emitted with no condition.
                                    .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))
                                    With .TrueStatements
                                        .Add(New CodeAssignStatement(prop, _
                                                        New CodeMethodInvokeExpression( _
                                                            New CodeMethodReferenceExpression( _
                                                                New CodeTypeReferenceExpression(ctrl.DBField.CLRType), "Parse"), _
                                                            New CodePropertyReferenceExpression( _
                                                                New CodeVariableReferenceExpression(ctrl.Control.Name), "Text"))))
                                    End With
                                End With
                                .Add(bloc)
                            ' Any other field type, such as Int32 or Decimal, needs a static
                            ' Parse(String) on its CLR type, or the generated code will not
                            ' compile. The parse runs inside the Try, so bad text is reported.
                            Case Else
                                ' Unlike every other branch, this assignment lands in the Try
                                ' statements. Each such parse runs inside the generated Try in
                                ' loop order, before the Update call added after the loop.
                                tc.TryStatements.Add(New CodeAssignStatement(prop, _
                                            New CodeMethodInvokeExpression( _
                                                New CodeMethodReferenceExpression( _
                                                    New CodeTypeReferenceExpression(ctrl.DBField.CLRType), "Parse"), _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(ctrl.Control.Name), "Text"))))
                        End Select
                    End If
                Next

                ' Update runs first after the parsed values, so a throw skips the list refresh and the button changes and
                ' leaves the form in its current state. After a success only Insert stays enabled.
                With tc.TryStatements
                    ' The Update call is appended after any parses the loop placed in the Try. For
                    ' example, a single Int32 text box gives Try contents of the Int32.Parse
                    ' assignment, then Update, PopulateList, the four Enabled assignments and
                    ' RefreshForm.
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(sName), "Update")))
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "PopulateList")))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                                                    New CodePrimitiveExpression(True)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    ' RefreshForm is the last statement of the Try and runs after the buttons have
                    ' been set.
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "RefreshForm")))
                End With


                ' The SqlCeException clause is added before the general Exception clause because
                ' catch clauses are emitted and tried in the order they are added. The type is
                ' given only by name, so it is resolved when the generated code compiles, not by
                ' this generator.
                Dim [catch] As New CodeCatchClause("ex", New CodeTypeReference("System.Data.SqlServerCe.SqlCeException"))
                With [catch]
                    ' The message box shows only the exception's Message. The handler then ends
                    ' normally, and the data object is released in the Finally.
                    .Statements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                tc.CatchClauses.Add([catch])

                ' The general clause catches everything else thrown inside the Try, including a
                ' FormatException from a Parse placed there by the loop.
                [catch] = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                With [catch]
                    .Statements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                tc.CatchClauses.Add([catch])

                ' The Finally runs on success and on failure alike, setting the local data object
                ' to Nothing in both cases.
                tc.FinallyStatements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(sName), New CodePrimitiveExpression(Nothing)))
                ' The Try block is appended only after the loop, so it follows all the direct
                ' assignments in the generated method body.
                .Add(tc)


            End With
        End With
        ' The returned method carries only a name, the sender and e parameters and a body. No
        ' event wiring is attached here.
        Return method
    End Function

    ''' <summary>
    ''' Returns a btnDelete_Click handler. Unlike the update handler, it has no Edit stage and no
    ''' IsValidForm check. It fills only the primary key columns of a new data object and then calls
    ''' Delete on it.
    ''' </summary>
    Private Function method_delete() As CodeMemberMethod
        Dim method As New CodeMemberMethod
        With method
            .Name = "btnDelete_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))

            ' Spaces are removed from the variable name only. For example, "Order Lines" gives
            ' "obj_OrderLines", while the declared type below still uses DALClassName as it
            ' stands.
            Dim sName As String = "obj_" & Me.CommonProperty.DALClassName.Replace(" ", "")

            With .Statements
                .Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, sName, _
                                         New CodeObjectCreateExpression( _
                                            New CodeTypeReference(Me.CommonProperty.DALClassName))))

                Dim prop As CodePropertyReferenceExpression
                For Each ctrl As ControlWrapper In m_colControls
                    If ctrl.DBField Is Nothing Then Continue For
                    ' Only primary key columns are copied, since they are what identifies the row
                    ' to delete. Every other bound control is skipped.
                    If ctrl.DBField.PRIMARY_KEY = False Then Continue For

                    prop = New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(sName), ctrl.DBField.COLUMN_NAME)
                    Dim expr As CodeExpression

                    ' Here the control is classified by its short type name, not by type identity,
                    ' and every control yields an expression. CheckBox reads Checked, ComboBox
                    ' reads SelectedValue.ToString, and TextBox and any other control read Text.
                    Select Case ctrl.Control.GetType.Name
                        Case GetType(System.Windows.Forms.CheckBox).Name
                            expr = New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Checked")
                        Case GetType(System.Windows.Forms.TextBox).Name
                            expr = New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Text")
                        Case GetType(System.Windows.Forms.ComboBox).Name
                            expr = New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(ctrl.Control.Name), "SelectedValue"), _
                                                "ToString"))
                        Case Else
                            expr = New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Text")
                    End Select

                    ' A second dispatch, on the column's CLR type name, decides how that
                    ' expression reaches the property. For example, a TextBox bound to an Int32
                    ' key gives "obj_X.Id = Int32.Parse(txtId.Text)", and a Guid key gives "New
                    ' Guid(txtId.Text)".
                    Select Case ctrl.DBField.CLRType.Name
                        Case GetType(String).Name, _
                                GetType(Boolean).Name
                            ' String and Boolean keys receive the control expression with no
                            ' conversion.
                            .Add(New CodeAssignStatement(prop, expr))
                        Case GetType(System.Guid).Name
                            .Add(New CodeAssignStatement(prop, _
                                       New CodeObjectCreateExpression(GetType(System.Guid), expr)))
                        Case GetType(DateTime).Name
                            ' As in the update handler, a DateTime key is parsed only under a
                            ' condition comparing the expression with the empty string literal.
                            Dim bloc As New CodeConditionStatement
                            With bloc
                                .Condition = New CodeBinaryOperatorExpression(expr, CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))
                                With .TrueStatements
                                    .Add(New CodeAssignStatement(prop, _
                                                    New CodeMethodInvokeExpression( _
                                                        New CodeMethodReferenceExpression( _
                                                            New CodeTypeReferenceExpression(ctrl.DBField.CLRType), "Parse"), _
                                                        expr)))
                                End With
                            End With
                            .Add(bloc)
                        ' Any other key type is converted through its static Parse. Here that
                        ' assignment goes into the method body, so it runs before the Try, unlike
                        ' the update handler's Case Else.
                        Case Else
                            .Add(New CodeAssignStatement(prop, _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                    New CodeTypeReferenceExpression(ctrl.DBField.CLRType), "Parse"), _
                                                expr)))
                    End Select
                Next

                ' The Try is created after the loop because none of the key assignments go into
                ' it. Its contents are the same fixed list of statements for every form.
                Dim tc As New CodeTryCatchFinallyStatement
                With tc.TryStatements
                    ' Delete runs first. If it throws, PopulateList, the button changes and
                    ' RefreshForm are skipped and control passes to the catch clauses.
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(sName), "Delete")))
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "PopulateList")))
                    ' After a successful delete, only Insert stays enabled, matching the state the
                    ' update handler leaves after a save.
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                                                    New CodePrimitiveExpression(True)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                                                    New CodePrimitiveExpression(False)))
                    .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "RefreshForm")))
                End With


                ' The SqlCeException clause is added first, then the general Exception clause, for
                ' the same ordering reason as in the update handler.
                Dim [catch] As New CodeCatchClause("ex", New CodeTypeReference("System.Data.SqlServerCe.SqlCeException"))
                With [catch]
                    .Statements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                tc.CatchClauses.Add([catch])

                [catch] = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                With [catch]
                    .Statements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                tc.CatchClauses.Add([catch])

                ' The data object is set to Nothing in the Finally whether or not the delete
                ' succeeded.
                tc.FinallyStatements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression(sName), New CodePrimitiveExpression(Nothing)))
                .Add(tc)


            End With
        End With

        ' Returns the assembled method. Like method_update, it carries only its name, its
        ' parameters and its body.
        Return method
    End Function

End Class
