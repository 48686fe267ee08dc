' Builds three CodeDom method definitions for a generated Windows Forms class: a PopulateForm
' handler that copies the selected list row into the bound controls, a Form_Load handler, and a
' Dispose override. Each function only assembles and returns a CodeMemberMethod object graph, and
' nothing runs until the emitted code is compiled into a form. The two handlers are driven by the
' shared m_colControls collection, using each ControlWrapper's Control name and its DBField
' metadata (ordinal position, nullability, primary and foreign key flags). The emitted code refers
' by bare name to lvwData, ds, btnInsert, btnUpdate, btnDelete, btnCancel and components, so the
' generated class must declare members with exactly those names. Form_Load leaves only Insert
' enabled, and PopulateForm reverses that to Update, Delete and Cancel once a row is shown.
Partial Public NotInheritable Class WindowFormWrapper

    ''' <summary>
    ''' Emits PopulateForm(sender As Object, e As EventArgs) with no explicit Attributes, so its
    ''' visibility is the CodeDom default. The field assignments run only when the list has a
    ''' selection. The button and UnLockControls statements after that block run on every call,
    ''' including when nothing is selected.
    ''' </summary>
    Private Function method_PopulateForm() As CodeDom.CodeMemberMethod
        Dim cmm As New CodeDom.CodeMemberMethod
        With cmm
            .Name = "PopulateForm"
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            ' Scratch references used while building the nested condition blocks. Only the objects
            ' added to ctsc end up in the output, and clearing these variables later has no effect
            ' on the emitted code.
            Dim cs As CodeDom.CodeConditionStatement
            Dim ccs As CodeDom.CodeConditionStatement
            Dim statement As CodeDom.CodeStatement
            Dim cts As CodeDom.CodeConditionStatement
            Dim ctsc As CodeDom.CodeStatementCollection
            Dim ifsc As CodeDom.CodeStatementCollection
            Dim icts As CodeDom.CodeConditionStatement
            Dim ictsc As CodeDom.CodeStatementCollection

            '******************
            '* Populate Text Boxes

            cs = New CodeDom.CodeConditionStatement
            With cs
                ' Emitted guard If lvwData.SelectedItems.Count <> 0. Without it, the
                ' SelectedItems(0) lookup below would throw at run time when the selection is
                ' empty.
                .Condition = New CodeDom.CodeBinaryOperatorExpression( _
                                New CodeDom.CodePropertyReferenceExpression( _
                                    New CodeDom.CodePropertyReferenceExpression( _
                                        New CodeDom.CodeVariableReferenceExpression("lvwData"), _
                                        "SelectedItems"), _
                                    "Count"), _
                CodeDom.CodeBinaryOperatorType.IdentityInequality, _
                New CodeDom.CodePrimitiveExpression(0))

                ' Every per-field statement is appended to the guard's true branch, so all of them
                ' can use obj_ListViewItem, which is only declared inside that branch.
                ctsc = .TrueStatements
                ' Declares obj_ListViewItem as the first selected item. With several rows
                ' selected, only the first one is used to fill the form.
                ctsc.Add(New CodeDom.CodeVariableDeclarationStatement( _
                                GetType(System.Windows.Forms.ListViewItem), _
                                "obj_ListViewItem", _
                                New CodeDom.CodeArrayIndexerExpression( _
                                    New CodeDom.CodePropertyReferenceExpression( _
                                        New CodeDom.CodeVariableReferenceExpression("lvwData"), _
                                        "SelectedItems"), _
                                        New CodeDom.CodePrimitiveExpression(0))))

                ' Statements are emitted in m_colControls order, which is the order in which the
                ' generated form assigns its controls.
                For Each cw As ControlWrapper In m_colControls

                    ' Controls without a DBField are not bound to a column and produce no
                    ' statements at all.
                    If Not cw.DBField Is Nothing Then

                        ' The type tests compare exact runtime types with Is, so a subclass of
                        ' CheckBox, ComboBox or PictureBox fails these tests and falls through to
                        ' the generic Text assignment.
                        If cw.Control.GetType Is GetType(CheckBox) Then

                            ccs = New CodeDom.CodeConditionStatement()
                            With ccs
                                ' Emitted test that the field's cell text is not empty. The
                                ' subitem index is the 1-based ORDINAL_POSITION minus one, so a
                                ' field at ordinal 3 reads SubItems(2).
                                .Condition = New CodeDom.CodeBinaryOperatorExpression( _
                                                New CodeDom.CodePropertyReferenceExpression( _
                                                    New CodeDom.CodeArrayIndexerExpression( _
                                                        New CodeDom.CodePropertyReferenceExpression( _
                                                            New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                            "SubItems"), _
                                                        New CodeDom.CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                                                    "Text"), _
                                                CodeDom.CodeBinaryOperatorType.IdentityInequality, _
                                                New CodeDom.CodePrimitiveExpression(""))

                                ' Non-empty text goes through Boolean.Parse, which accepts "True"
                                ' or "False" in any letter case and throws FormatException on any
                                ' other text, such as "1" or "Y".
                                ifsc = .TrueStatements
                                ifsc.Add(New CodeDom.CodeAssignStatement( _
                                            New CodeDom.CodePropertyReferenceExpression( _
                                                New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                    "Checked"), _
                                                    New CodeDom.CodeMethodInvokeExpression( _
                                                        New CodeDom.CodeMethodReferenceExpression( _
                                                            New CodeDom.CodeTypeReferenceExpression(GetType(System.Boolean)), _
                                                            "Parse"), _
                                                                New CodeDom.CodeExpression() { _
                                                                    New CodeDom.CodePropertyReferenceExpression( _
                                                                        New CodeDom.CodeArrayIndexerExpression( _
                                                                            New CodeDom.CodePropertyReferenceExpression( _
                                                                                New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                                                "SubItems"), _
                                                                            New CodeDom.CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                                                                        "Text")}) _
                                                    ))

                                ifsc = Nothing

                                ' An empty cell leaves the box unchecked rather than trying to
                                ' parse an empty string.
                                .FalseStatements.Add(New CodeDom.CodeAssignStatement( _
                                    New CodeDom.CodePropertyReferenceExpression( _
                                        New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                            "Checked"), _
                                            New CodeDom.CodePrimitiveExpression(False)))

                                ifsc = Nothing
                            End With

                            ctsc.Add(ccs)
                            ccs = Nothing


                        ElseIf cw.Control.GetType Is GetType(ComboBox) Then

                            statement = Nothing

                            ' Builds the plain SelectedValue = cell text assignment first.
                            ' Depending on nullability, it is then either emitted directly or
                            ' placed in the Else branch of the empty-text test.
                            statement = New CodeDom.CodeAssignStatement( _
                                            New CodeDom.CodePropertyReferenceExpression( _
                                                New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                        "SelectedValue"), _
                                            New CodeDom.CodePropertyReferenceExpression( _
                                                New CodeDom.CodeArrayIndexerExpression( _
                                                    New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                        "SubItems"), _
                                                    New CodeDom.CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                                                "Text"))

                            ' Only nullable fields get the empty-text test. For a non-nullable
                            ' field, the cell text is always assigned to SelectedValue as it
                            ' stands.
                            If cw.DBField.IS_NULLABLE Then

                                icts = New CodeDom.CodeConditionStatement
                                ' Emitted test that the cell text equals "". An empty cell stands
                                ' for a null value in a nullable column.
                                icts.Condition = New CodeDom.CodeBinaryOperatorExpression( _
                                                    New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeArrayIndexerExpression( _
                                                            New CodeDom.CodePropertyReferenceExpression( _
                                                                New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                                "SubItems"), _
                                                            New CodeDom.CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                                                        "Text"), _
                                                    CodeDom.CodeBinaryOperatorType.ValueEquality, _
                                                    New CodeDom.CodePrimitiveExpression(""))

                                ' An empty nullable value clears the selection by setting
                                ' SelectedIndex to -1 instead of assigning an empty SelectedValue.
                                ictsc = icts.TrueStatements
                                ictsc.Add(New CodeDom.CodeAssignStatement( _
                                            New CodeDom.CodePropertyReferenceExpression( _
                                                New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                        "SelectedIndex"), _
                                            New CodeDom.CodePrimitiveExpression(-1)))

                                ictsc.Add(New CodeDom.CodeAssignStatement( _
                                            New CodeDom.CodePropertyReferenceExpression( _
                                                New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                        "SelectedIndex"), _
                                            New CodeDom.CodePrimitiveExpression(-1)))

                                ictsc = Nothing

                                ' Non-empty text reuses the assignment built above as the Else
                                ' branch, so each nullable combo emits a single If/Else block.
                                icts.FalseStatements.Add(statement)

                                statement = Nothing

                                ctsc.Add(icts)
                                icts = Nothing
                            Else
                                ' Non-nullable combo: the assignment is added directly, with no
                                ' surrounding condition.
                                ctsc.Add(statement)
                                statement = Nothing
                            End If

                        ElseIf cw.Control.GetType Is GetType(PictureBox) Then
                            ' Images are not read from the list text. The emitted code takes the
                            ' raw cell from ds.Tables(0), using the selected item's Index as the
                            ' row and the field ordinal minus one as the column, casts it to a
                            ' Byte array, and loads it through a MemoryStream. For example, with
                            ' item Index 4 and ordinal 2, it reads ds.Tables(0).Rows(4)(1). This
                            ' depends on table row order matching list item order.
                            ctsc.Add(New CodeDom.CodeAssignStatement( _
                                        New CodeDom.CodePropertyReferenceExpression( _
                                            New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                "Image"), _
                                                New CodeDom.CodeMethodInvokeExpression( _
                                                    New CodeDom.CodeMethodReferenceExpression( _
                                                        New CodeDom.CodeTypeReferenceExpression(GetType(System.Drawing.Image)), "FromStream"), _
                                                            New CodeDom.CodeExpression() { _
                                                                New CodeDom.CodeObjectCreateExpression( _
                                                                    GetType(System.IO.MemoryStream), _
                                                                        New CodeDom.CodeExpression() { _
                                                                            New CodeDom.CodeCastExpression( _
                                                                                GetType(System.Byte()), _
                                                                                    New CodeDom.CodeArrayIndexerExpression( _
                                                                                        New CodeDom.CodeArrayIndexerExpression( _
                                                                                            New CodeDom.CodePropertyReferenceExpression( _
                                                                                                New CodeDom.CodeArrayIndexerExpression( _
                                                                                                    New CodeDom.CodePropertyReferenceExpression( _
                                                                                                        New CodeDom.CodeVariableReferenceExpression("ds"), _
                                                                                                        "Tables"), _
                                                                                                    New CodeDom.CodePrimitiveExpression(0)), _
                                                                                                "Rows"), _
                                                                                            New CodeDom.CodeExpression() { _
                                                                                                New CodeDom.CodePropertyReferenceExpression( _
                                                                                                    New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                                                                    "Index")}), _
                                                                                        New CodeDom.CodePrimitiveExpression( _
                                                                                            cw.DBField.ORDINAL_POSITION - 1)))})})))

                        Else
                            ' Any other bound control, text boxes included, gets the subitem text
                            ' assigned to its Text property.
                            ctsc.Add(New CodeDom.CodeAssignStatement( _
                                        New CodeDom.CodePropertyReferenceExpression( _
                                            New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                "Text"), _
                                                New CodeDom.CodePropertyReferenceExpression( _
                                                    New CodeDom.CodeArrayIndexerExpression( _
                                                        New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("obj_ListViewItem"), _
                                                        "SubItems"), _
                                                        New CodeDom.CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                                                    "Text")))

                        End If

                        If cw.DBField Is Nothing Then
                        Else
                            ' Primary key controls are locked after filling so the key of the
                            ' shown row cannot be edited. Combos are disabled, and text boxes are
                            ' made ReadOnly so their value stays selectable. Primary key controls
                            ' of any other type are left unchanged.
                            If cw.DBField.PRIMARY_KEY Then
                                If cw.Control.GetType Is GetType(ComboBox) Then
                                    ctsc.Add(New CodeDom.CodeAssignStatement( _
                                        New CodeDom.CodePropertyReferenceExpression( _
                                            New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                "Enabled"), _
                                        New CodeDom.CodePrimitiveExpression(False)))
                                ElseIf cw.Control.GetType Is GetType(TextBox) Then
                                    ctsc.Add(New CodeDom.CodeAssignStatement( _
                                        New CodeDom.CodePropertyReferenceExpression( _
                                            New CodeDom.CodeVariableReferenceExpression(cw.Control.Name), _
                                                "ReadOnly"), _
                                        New CodeDom.CodePrimitiveExpression(True)))
                                End If
                            End If
                        End If
                    End If
                Next

                ctsc = Nothing
                cts = Nothing
            End With

            ' The condition block is added as the first statement of the method. The button and
            ' UnLockControls statements follow it unconditionally.
            .Statements.Add(cs)

            Dim ctrl As CodeDom.CodeExpression

            ' One expression variable is reused for each button's Enabled property, and each
            ' assignment is added before the variable is reassigned.
            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                    New CodeDom.CodeVariableReferenceExpression("btnInsert"), _
                                    "Enabled")

            ' A shown row switches the buttons to edit mode: Insert is disabled, and Update,
            ' Delete and Cancel are enabled. This is the opposite of the state Form_Load sets.
            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(False)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                    New CodeDom.CodeVariableReferenceExpression("btnUpdate"), _
                                    "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(True)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                   New CodeDom.CodeVariableReferenceExpression("btnDelete"), _
                                   "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(True)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                  New CodeDom.CodeVariableReferenceExpression("btnCancel"), _
                                  "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(True)))

            ' Passing a bare expression to Statements.Add makes CodeStatementCollection wrap it in
            ' an expression statement, so the output is a standalone call
            ' Me.UnLockControls(False).
            .Statements.Add( _
                New CodeDom.CodeMethodInvokeExpression( _
                    New CodeDom.CodeMethodReferenceExpression( _
                        New CodeDom.CodeThisReferenceExpression(), "UnLockControls"), _
                        New CodeDom.CodeExpression() { _
                            New CodeDom.CodePrimitiveExpression(False)}))
        End With

        Return cmm
    End Function

    ''' <summary>
    ''' Emits Form_Load(sender As Object, e As EventArgs). It fills the list and every foreign-key
    ''' lookup control inside a Try block, then sets the initial button state.
    ''' </summary>
    Private Function method_FormLoad() As CodeDom.CodeMemberMethod
        Dim cmm As New CodeDom.CodeMemberMethod()
        With cmm
            .Name = "Form_Load"
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            'Try Catch block statement 
            Dim tcfs As CodeDom.CodeTryCatchFinallyStatement
            ' Every populate call shares one Try, so the first one that throws skips all the calls
            ' after it. The exception is reported in a message box instead of propagating out of
            ' the load handler.
            tcfs = New CodeDom.CodeTryCatchFinallyStatement()
            Dim tsc As CodeDom.CodeStatementCollection
            tsc = tcfs.TryStatements

            'This method populates the list view with the correct data for editing
            tsc.Add(New CodeDom.CodeMethodInvokeExpression( _
                New CodeDom.CodeMethodReferenceExpression( _
                    New CodeDom.CodeThisReferenceExpression(), "PopulateList")))

            'Now populate combo boxes
            For Each ctl As ControlWrapper In m_colControls
                ' Only fields with a DBField can carry the FOREIGN_KEY flag. Unbound controls are
                ' skipped before that flag is read.
                If Not ctl.DBField Is Nothing Then
                    If ctl.DBField.FOREIGN_KEY Then
                        ' The call target is "Populate_" followed by the control name, for example
                        ' Populate_cboCustomer for a control named cboCustomer. The emitted code
                        ' compiles only if the generated class defines a method with exactly that
                        ' name.
                        tsc.Add(New CodeDom.CodeMethodInvokeExpression( _
                                    New CodeDom.CodeMethodReferenceExpression( _
                                        New CodeDom.CodeThisReferenceExpression(), "Populate_" & ctl.Control.Name)))
                    End If
                End If
            Next

            Dim ctcc As CodeDom.CodeCatchClause
            ' Catches System.Exception into ex and shows ex.Message, so any failure during loading
            ' is shown to the user and then swallowed.
            ctcc = New CodeDom.CodeCatchClause("ex", New CodeDom.CodeTypeReference("System.Exception"))
            ctcc.Statements.Add( _
                New CodeDom.CodeMethodInvokeExpression( _
                    New CodeDom.CodeMethodReferenceExpression( _
                        New CodeDom.CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                        New CodeDom.CodeExpression() { _
                            New CodeDom.CodePropertyReferenceExpression( _
                                New CodeDom.CodeVariableReferenceExpression("ex"), _
                                "Message")}))

            tcfs.CatchClauses.Add(ctcc)

            tsc = Nothing
            ' The Try block is added before the button assignments, so those assignments still run
            ' after a caught exception.
            .Statements.Add(tcfs)


            'Set buttons for when form loads
            Dim ctrl As CodeDom.CodeExpression
            ' On load no row is shown yet, so only Insert is enabled, and Update, Delete and
            ' Cancel start disabled until PopulateForm runs.
            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("btnInsert"), _
                                                            "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(True)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("btnUpdate"), _
                                                            "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(False)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("btnDelete"), _
                                                            "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(False)))

            ctrl = New CodeDom.CodePropertyReferenceExpression( _
                                                        New CodeDom.CodeVariableReferenceExpression("btnCancel"), _
                                                            "Enabled")

            .Statements.Add( _
                New CodeDom.CodeAssignStatement( _
                    ctrl, _
                    New CodeDom.CodePrimitiveExpression(False)))
        End With

        Return cmm
    End Function

    ''' <summary>
    ''' Emits the standard Windows Forms dispose override, which frees the designer component
    ''' container and then defers to the base class.
    ''' </summary>
    Private Function method_Dispose() As CodeDom.CodeMemberMethod
        Dim cmm As New CodeDom.CodeMemberMethod()
        With cmm
            .Name = "Dispose"
            ' Family, Overloaded and Override render in Visual Basic as Protected Overloads
            ' Overrides, which matches the signature of the base Form.Dispose(Boolean).
            .Attributes = CodeDom.MemberAttributes.Family Or CodeDom.MemberAttributes.Overloaded Or CodeDom.MemberAttributes.Override 'Overrides
            .Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(GetType(System.Boolean), "disposing"))

            ' The outer emitted If disposing test means components is released only on an explicit
            ' dispose, and not when the call comes from finalization.
            Dim ccc As CodeDom.CodeConditionStatement = New CodeDom.CodeConditionStatement()
            ccc.Condition = New CodeDom.CodeArgumentReferenceExpression("disposing")

            ' The inner test skips the Dispose call when components was never created. The
            ' argument reference and the field reference below both render as the bare name
            ' components.
            Dim cc As CodeDom.CodeConditionStatement = New CodeDom.CodeConditionStatement()
            cc.Condition = New CodeDom.CodeBinaryOperatorExpression( _
                New CodeDom.CodeArgumentReferenceExpression("components"), _
                    CodeDom.CodeBinaryOperatorType.IdentityInequality, _
                    New CodeDom.CodePrimitiveExpression(Nothing))

            cc.TrueStatements.Add(New CodeDom.CodeMethodInvokeExpression( _
                New CodeDom.CodeFieldReferenceExpression(Nothing, "components"), "Dispose"))

            ' The null check is nested inside the disposing test. The base Dispose(disposing) call
            ' is added after the whole block, so it runs whether or not disposing is True.
            ccc.TrueStatements.Add(cc)

            'add to member methods collection
            .Statements.Add(ccc)

            'call base.Dispose(disposing)
            .Statements.Add(New CodeDom.CodeExpressionStatement(New CodeDom.CodeMethodInvokeExpression( _
                                        New CodeDom.CodeBaseReferenceExpression(), "Dispose", New CodeDom.CodeArgumentReferenceExpression("disposing"))))
        End With

        Return cmm
    End Function
End Class
