' Builds, through CodeDOM, the source of a PopulateForm method that copies the focused row of the
' lvwData list view into the wrapped edit controls. The generator walks m_colControls once. For
' each control that has a DBField, it emits one assignment or a small conditional, reading the
' value from SubItems at ORDINAL_POSITION - 1. Primary-key fields are then locked against editing.
' After the row is copied, the generated code puts the form into edit mode: it disables btnInsert,
' enables the update, delete and cancel buttons and calls UnLockControls(False).
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Collections.Generic

Partial Public NotInheritable Class SmartClientWrapper


#Region " Smart Client Specific Member Variables "

#End Region

#Region " Smart Client Specific Form Methods "

    ''' <summary>
    ''' Nothing here touches live controls; it only assembles statements. The emitted code refers to
    ''' lvwData, each control's Name and the four buttons purely by name, so those members must
    ''' exist wherever the generated method is compiled.
    ''' </summary>
    Private Function method_PopulateForm() As CodeMemberMethod

#Region " Method Signature "

        Dim PopulateFormDef As New CodeMemberMethod

        With PopulateFormDef
            .Name = "PopulateForm"
            ' The sender/e parameter pair matches the standard EventHandler delegate shape, so the
            ' generated method can be attached to a control event.
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))
        End With

#End Region

        ' FocusedItem is Nothing when no row has focus; the method then returns at once, so
        ' neither the fields nor the buttons change.
        PopulateFormDef.Statements.Add(New CodeVariableDeclarationStatement(GetType(System.Windows.Forms.ListViewItem), "obj_ListViewItem", New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "FocusedItem")))
        PopulateFormDef.Statements.Add(New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), _
                CodeBinaryOperatorType.IdentityEquality, New CodePrimitiveExpression(Nothing)), New CodeMethodReturnStatement()))

        ' if obj_ListViewItem is set
        Dim IfObjListViewItemSet As New CodeConditionStatement

        With IfObjListViewItemSet
            ' This condition repeats the early-return test, so every per-field statement emitted
            ' below runs only for a non-null focused item.
            .Condition = New CodeBinaryOperatorExpression( _
                New CodeVariableReferenceExpression("obj_ListViewItem"), _
                CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing))

            ' Controls are handled in m_colControls order, which fixes the order of the emitted
            ' assignments; wrappers whose DBField is Nothing emit nothing.
            For Each objControlWrapper As ControlWrapper In m_colControls
                ' Don't want to include any buttons as part of this stuff.
                If objControlWrapper.DBField IsNot Nothing Then
                    ' Type tests use an exact Is comparison rather than TypeOf, so a control
                    ' derived from CheckBox or ComboBox falls through to the plain Text branch.
                    If objControlWrapper.Control.GetType Is GetType(System.Windows.Forms.CheckBox) Then
                        ' if not empty
                        Dim IfCheckBoxNotNull As New CodeConditionStatement
                        With IfCheckBoxNotNull
                            ' The column index is ORDINAL_POSITION - 1 because SubItems is
                            ' zero-based and SubItems(0) is the item's own text; for example, a
                            ' field at ordinal 3 reads SubItems(2).
                            .Condition = New CodeBinaryOperatorExpression( _
                                    New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), "SubItems"), _
                                    New CodeExpression() {New CodePrimitiveExpression(objControlWrapper.DBField.ORDINAL_POSITION - 1)}), "Text"), _
                                    CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))

                            ' convert the sub item text to boolean
                            .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "Checked"), _
                                          New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(Boolean)), "Parse"), _
                                                New CodeExpression() { _
                                                New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), "SubItems"), _
                                    New CodeExpression() {New CodePrimitiveExpression(objControlWrapper.DBField.ORDINAL_POSITION - 1)}), "Text")} _
                                                )))

                            ' An empty cell unchecks the box instead of reaching Boolean.Parse,
                            ' which throws FormatException on empty text; non-empty text other
                            ' than True or False (any case) still throws at run time.
                            .FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "Checked"), _
                                          New CodePrimitiveExpression(False)))
                        End With
                        IfObjListViewItemSet.TrueStatements.Add(IfCheckBoxNotNull)

                    ElseIf objControlWrapper.Control.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                        ' This assignment is built once and then either emitted directly for
                        ' non-nullable fields or placed in the else branch of the blank-cell check
                        ' below.
                        Dim SetComboSelectedValue As New CodeAssignStatement( _
                                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "SelectedValue"), _
                                            New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), "SubItems"), _
                                        New CodeExpression() {New CodePrimitiveExpression(objControlWrapper.DBField.ORDINAL_POSITION - 1)}), "Text"))

                        ' Code to work with blank database items.
                        If objControlWrapper.DBField.IS_NULLABLE Then
                            Dim StatementIfStr As New CodeConditionStatement
                            With StatementIfStr
                                ' For nullable fields a blank cell clears the selection by setting
                                ' SelectedIndex to -1 instead of assigning an empty string to
                                ' SelectedValue.
                                .Condition = New CodeBinaryOperatorExpression( _
                                New CodePropertyReferenceExpression(New CodeArrayIndexerExpression( _
                                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), "SubItems"), _
                                         New CodeExpression() {New CodePrimitiveExpression(objControlWrapper.DBField.ORDINAL_POSITION - 1)}), "Text"), _
                                         CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))
                                .TrueStatements.Add( _
                                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "SelectedIndex"), _
                                             New CodePrimitiveExpression(-1)))
                                .TrueStatements.Add( _
                                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "SelectedIndex"), _
                                             New CodePrimitiveExpression(-1)))
                                .FalseStatements.Add(SetComboSelectedValue)
                            End With
                            IfObjListViewItemSet.TrueStatements.Add(StatementIfStr)
                        Else
                            ' For non-nullable fields the cell text is assigned to SelectedValue
                            ' unconditionally, whether blank or not.
                            IfObjListViewItemSet.TrueStatements.Add(SetComboSelectedValue)
                        End If
                    Else
                        ' Text Box or Date Time Picker
                        IfObjListViewItemSet.TrueStatements.Add( _
                        New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "Text"), _
                           New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), "SubItems"), _
                           New CodeExpression() {New CodePrimitiveExpression((objControlWrapper.DBField.ORDINAL_POSITION - 1))}), _
                           "Text")))
                    End If
                    If objControlWrapper.DBField IsNot Nothing Then
                        ' Once a row is loaded, a primary-key field stays visible but can't be
                        ' edited: a ComboBox is disabled and a TextBox is made read-only. Any
                        ' other control type bound to a key gets no lock.
                        If objControlWrapper.DBField.PRIMARY_KEY Then
                            If objControlWrapper.Control.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                                IfObjListViewItemSet.TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "Enabled"), _
                                             New CodePrimitiveExpression(False)))
                            ElseIf objControlWrapper.Control.GetType Is GetType(System.Windows.Forms.TextBox) Then
                                IfObjListViewItemSet.TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControlWrapper.Control.Name), "ReadOnly"), _
                                        New CodePrimitiveExpression(True)))
                            End If
                        End If
                    End If
                End If

            Next
        End With

        ' Add the IfObjListViewItemSet statement
        PopulateFormDef.Statements.Add(IfObjListViewItemSet)

        ' Turn off insert, turn on update, delete and cancel
        PopulateFormDef.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                                            New CodePrimitiveExpression(False)))
        ' These button states are reached only when a row is focused.
        PopulateFormDef.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                                            New CodePrimitiveExpression(True)))
        PopulateFormDef.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                                            New CodePrimitiveExpression(True)))
        PopulateFormDef.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                                            New CodePrimitiveExpression(True)))

        ' UnLockControls is invoked on the generated instance with False as the last emitted
        ' statement, after the button states have been set.
        PopulateFormDef.Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "UnLockControls"), New CodeExpression() {New CodePrimitiveExpression(False)}))

        ' Only Name and the parameters are set, so the method keeps CodeDOM's default void return
        ' type and no Attributes are assigned here.
        Return PopulateFormDef

    End Function


#End Region
End Class
