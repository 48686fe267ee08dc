' Builds CodeDOM method declarations for a generated Windows Forms data-entry form, driven by the
' m_colControls list of ControlWrapper items and the DBField column data each one carries. One
' builder returns a Click handler that loads a picture file into a named PictureBox. A second adds
' an UnLockControls(unlock) method straight to the given type declaration. The third returns a
' PopulateForm(sender, e) method that copies the row selected in lvwData into the bound controls
' and then calls UnLockControls by name. The generated statements refer to members such as
' lvwData, _ds, btnInsert, btnUpdate, btnDelete, btnCancel and btn plus a column name, so the
' generated form must declare them for its source to compile.
Imports System.IO
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic
Imports Microsoft.CSharp
Partial Public NotInheritable Class WindowFormWrapper
#Region " Member Variables "

#End Region

    ''' <summary>
    ''' Returns a method named after the browse button plus _Click, with the usual (sender, e) event
    ''' signature. No Handles clause or event hookup is emitted, so the caller must add the method
    ''' to a type and wire it to the button. For a button btnPhoto and a picture box picPhoto, the
    ''' result is btnPhoto_Click, which shows a file dialog and fills picPhoto.
    ''' </summary>
    Private Function method_BrowseImage(ByVal picturebox As String, _
            ByVal browsebutton As String) As CodeMemberMethod
        Dim m As New CodeMemberMethod
        With m
            .Name = browsebutton & "_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            Dim object_name As String = "obj_" & CommonProperty.DALClassName

            With .Statements
                ' The dialog is a local of the generated handler, so each click creates a fresh
                ' OpenFileDialog with the settings below and keeps no state between clicks.
                .Add(New CodeVariableDeclarationStatement(GetType(OpenFileDialog), "OpenFileDialog1", _
                    New CodeObjectCreateExpression(GetType(OpenFileDialog))))

                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "InitialDirectory"), _
                    New CodePrimitiveExpression("C:\")))
                ' The filter string alternates display text and pattern, which gives three
                ' choices. FilterIndex is 1-based, so 1 preselects the JPEGs entry.
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "Filter"), _
                    New CodePrimitiveExpression("JPEGs|*.jpg|Bitmaps|*.bmp|GIFs|*.gif")))
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), _
                    "FilterIndex"), New CodePrimitiveExpression(1)))

                Dim ifFileChosen As New CodeConditionStatement
                With ifFileChosen
                    ' The right-hand side is a variable reference whose name is the literal text
                    ' DialogResult.OK. CodeDOM writes it verbatim into the generated source, where
                    ' it resolves as the enum member, and nothing here checks that name.
                    .Condition = New CodeBinaryOperatorExpression( _
                        New CodeMethodInvokeExpression( _
                              New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "ShowDialog")) _
                        , CodeBinaryOperatorType.ValueEquality, New CodeVariableReferenceExpression("DialogResult.OK"))
                    With .TrueStatements
                        ' The picture box is changed only when the dialog returns OK.
                        ' Image.FromFile loads the chosen path, then the image is centred without
                        ' scaling and given a 3D border. Cancelling leaves the picture box as it
                        ' was.
                        .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(picturebox), "Image"), _
                             New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Drawing.Image)), "FromFile"), _
                                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "FileName"))))
                        .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(picturebox), "SizeMode"), _
                             New CodeVariableReferenceExpression("PictureBoxSizeMode.CenterImage")))
                        .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(picturebox), "BorderStyle"), _
                             New CodeVariableReferenceExpression("BorderStyle.Fixed3D")))
                    End With
                End With
                .Add(ifFileChosen)
            End With
        End With

        ' Returned without being attached to a type, unlike method_UnLockControls, which adds its
        ' method itself.
        Return m
    End Function

    ''' <summary>
    ''' Unlike the other builders, this one adds its method directly to windowform and returns
    ''' nothing. The generated UnLockControls sets Enabled to its unlock argument on every control
    ''' bound to a column. Controls with no DBField, Guid columns and identity columns are skipped,
    ''' so those keep whatever Enabled state they already had.
    ''' </summary>
    Private Sub method_UnLockControls(ByVal windowform As CodeTypeDeclaration)
        Dim m As New CodeMemberMethod
        With m
            .Attributes = MemberAttributes.Private
            .Name = "UnLockControls"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Boolean), "unlock"))
            Dim ctrl As ControlWrapper
            ' One Enabled assignment is emitted per qualifying control, in m_colControls order. An
            ' empty collection yields a method with no statements.
            For Each ctrl In m_colControls
                If Not ctrl.DBField Is Nothing AndAlso _
                    Not ctrl.DBField.CLRType Is GetType(Guid) AndAlso Not ctrl.DBField.IS_IDENTITY Then
                    .Statements.Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Enabled"), _
                             New CodeVariableReferenceExpression("unlock")))
                    ' For a PictureBox bound to column Photo, a button named btnPhoto is toggled
                    ' as well, so the form generator must create the browse button with exactly
                    ' that name. The exact type comparison means controls derived from PictureBox
                    ' do not get this extra line.
                    If ctrl.Control.GetType Is GetType(PictureBox) Then
                        .Statements.Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btn" & ctrl.DBField.COLUMN_NAME), "Enabled"), _
                             New CodeVariableReferenceExpression("unlock")))
                    End If
                End If
            Next
        End With
        windowform.Members.Add(m)
    End Sub

    ' to be used with ADO.NET dataset?
    Private Function method_PopulateForm_Ex() As CodeMemberMethod

        ' Returns an unattached method named PopulateForm with an event signature. When lvwData
        ' has a selection, the generated code builds a key filter from the first selected item,
        ' takes the matching row from the first table of _ds, and copies each bound column into
        ' its control. After that block it always sets the button states and locks the controls.
        Dim m As New CodeMemberMethod
        With m
            .Name = "PopulateForm"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            Dim ifItemSelected As New CodeConditionStatement

            With ifItemSelected
                ' SelectedItems.Count is compared with 0 using IdentityInequality. With no
                ' selection, the whole block is skipped, including the key filter and the row
                ' lookup.
                .Condition = New CodeBinaryOperatorExpression( _
                             New CodePropertyReferenceExpression( _
                                 New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("lvwData"), _
                                 "SelectedItems"), _
                             "Count"), _
                             CodeBinaryOperatorType.IdentityInequality, _
                             New CodePrimitiveExpression(0))
                With .TrueStatements
                    ' _criteria starts empty in the generated code and gains one term per
                    ' primary-key column.
                    .Add(New CodeVariableDeclarationStatement(GetType(String), "_criteria", _
                        New CodePrimitiveExpression("")))
                    ' col_name exists only in this generator and never in the generated code. It
                    ' holds the separator that goes in front of the next key term.
                    Dim col_name As String = String.Empty
                    Dim ctrl As ControlWrapper
                    For Each ctrl In m_colControls
                        If Not ctrl.DBField Is Nothing AndAlso _
                        ctrl.DBField.PRIMARY_KEY Then
                            ' Builds a filter from every primary key column, joined with " and ".
                            ' col_name is empty on the first pass, so the first term gets no
                            ' prefix. Single quotes in a value are doubled. For keys Id and Code
                            ' with row texts 5 and O'B, the result is Id='5' and Code='O''B'.
                            .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("_criteria"), _
                                New CodeBinaryOperatorExpression(New CodeBinaryOperatorExpression( _
                                New CodeVariableReferenceExpression("_criteria"), CodeBinaryOperatorType.Add, _
                                New CodePrimitiveExpression(col_name & ctrl.DBField.COLUMN_NAME & "='")), _
                                CodeBinaryOperatorType.Add, _
                                New CodeBinaryOperatorExpression( _
                                New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                New CodePropertyReferenceExpression( _
                                 New CodeArrayIndexerExpression( _
                                 New CodePropertyReferenceExpression( _
                                 New CodeArrayIndexerExpression(New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("lvwData"), _
                                 "SelectedItems"), _
                                 New CodePrimitiveExpression(0)), _
                             "SubItems"), _
                             New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), _
                             "Text"), "Replace"), New CodePrimitiveExpression("'"), New CodePrimitiveExpression("''")), _
                             CodeBinaryOperatorType.Add, _
                                New CodePrimitiveExpression("'")))))
                            col_name = " and "
                        End If
                    Next
                    ' dr is element 0 of DataTable.Select(_criteria), so the code assumes at least
                    ' one row matches. If no key column exists, _criteria stays empty and Select
                    ' returns every row. If no row matches, indexing the empty result throws
                    ' IndexOutOfRangeException when the form runs.
                    .Add(New CodeVariableDeclarationStatement(GetType(DataRow), "dr", _
                        New CodeArrayIndexerExpression(New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression(New CodeArrayIndexerExpression( _
                        New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("_ds"), "Tables"), _
                        New CodePrimitiveExpression(0)), "Select"), New CodeVariableReferenceExpression("_criteria")), _
                        New CodePrimitiveExpression(0))))

                    ' A second pass over the controls emits one load statement per bound control
                    ' and skips unbound ones. The statement type is chosen by the control's exact
                    ' runtime type. Column ordinals are 1-based, while list subitems and DataRow
                    ' indexes are 0-based. A column at ordinal 3 is therefore read from
                    ' SubItems(2) and dr(2), which requires the list view and the table to keep
                    ' database column order.
                    For Each ctrl In m_colControls
                        If ctrl.DBField Is Nothing Then
                            Continue For
                        End If
                        Dim ifCheckBoxPopulateFormTrueStmt As CodeConditionStatement
                        If ctrl.Control.GetType Is GetType(CheckBox) Then
                            ifCheckBoxPopulateFormTrueStmt = New CodeConditionStatement
                            With ifCheckBoxPopulateFormTrueStmt
                                ' DBNull.ToString gives an empty string, so a null value leaves
                                ' the box unchecked. Any other value goes through Boolean.Parse,
                                ' so the text must be True or False in any letter case, and a
                                ' value such as 1 makes Parse throw.
                                .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                            New CodeArrayIndexerExpression( _
                                                New CodeVariableReferenceExpression("dr"), _
                                                New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), _
                                            "ToString")), _
                                    CodeBinaryOperatorType.IdentityInequality, _
                                    New CodePrimitiveExpression(""))

                                With .TrueStatements
                                    .Add(New CodeAssignStatement( _
                                        New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                        "Checked"), _
                                        New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(Boolean)), _
                                        "Parse"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                        New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), _
                                        New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), "ToString")))))
                                End With

                                With .FalseStatements
                                    .Add(New CodeAssignStatement( _
                                        New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                        "Checked"), _
                                        New CodePrimitiveExpression(False)))
                                End With
                            End With
                            .Add(ifCheckBoxPopulateFormTrueStmt)
                        ElseIf ctrl.Control.GetType Is GetType(ComboBox) Then
                            ' assignStat sets SelectedValue from the column text. It is built once
                            ' and then placed either directly or in the false branch of the null
                            ' check below.
                            Dim assignStat As CodeAssignStatement = _
                                New CodeAssignStatement( _
                                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                    "SelectedValue"), _
                                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                    New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), _
                                    New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), "ToString")))

                            ' For a nullable column, an empty value clears the selection by
                            ' setting SelectedIndex to -1 instead of assigning an empty
                            ' SelectedValue. A non-nullable column always takes assignStat.
                            If ctrl.DBField.IS_NULLABLE Then
                                Dim ifIsNullStmt As New CodeConditionStatement
                                With ifIsNullStmt
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodeArrayIndexerExpression( _
                                                    New CodeVariableReferenceExpression("dr"), _
                                                    New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), _
                                                    "ToString")), _
                                        CodeBinaryOperatorType.ValueEquality, _
                                        New CodePrimitiveExpression(""))

                                    With .TrueStatements
                                        .Add(New CodeAssignStatement( _
                                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                            "SelectedIndex"), _
                                             New CodePrimitiveExpression(-1)))
                                        .Add(New CodeAssignStatement( _
                                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                            "SelectedIndex"), _
                                             New CodePrimitiveExpression(-1)))
                                    End With
                                    .FalseStatements.Add(assignStat)
                                End With
                                .Add(ifIsNullStmt)
                            Else
                                .Add(assignStat)
                            End If
                        ElseIf ctrl.Control.GetType Is GetType(PictureBox) Then
                            ' A null value clears the picture; otherwise the column value is cast
                            ' to a byte array and wrapped in a MemoryStream.
                            .Add(New CodeConditionStatement(New CodeBinaryOperatorExpression( _
                            New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), _
                            CodeBinaryOperatorType.IdentityEquality, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")), _
                            New CodeStatement() {New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), "Image"), New CodePrimitiveExpression(Nothing))}, _
                            New CodeStatement() {New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                            "Image"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                            New CodeTypeReferenceExpression(GetType(System.Drawing.Image)), "FromStream"), _
                            New CodeObjectCreateExpression(GetType(System.IO.MemoryStream), _
                            New CodeCastExpression(GetType(Byte()), _
                            New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), _
                            New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1))))))}))
                        Else
                            ' Every other control type, a TextBox for example, receives the
                            ' column's ToString text, so a DBNull value shows as an empty box.
                            .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                            "Text"), New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression(New CodeArrayIndexerExpression( _
                            New CodeVariableReferenceExpression("dr"), _
                            New CodePrimitiveExpression(ctrl.DBField.ORDINAL_POSITION - 1)), _
                            "ToString"))))
                        End If

                        ' Key columns are locked after loading so the key of the loaded row is not
                        ' edited. Combo boxes are disabled and text boxes are set ReadOnly, while
                        ' other control types are left unchanged.
                        If Not ctrl.DBField Is Nothing AndAlso ctrl.DBField.PRIMARY_KEY Then
                            If ctrl.Control.GetType Is GetType(ComboBox) Then
                                .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                "Enabled"), _
                                 New CodePrimitiveExpression(False)))
                            ElseIf ctrl.Control.GetType Is GetType(TextBox) Then
                                .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctrl.Control.Name), _
                                "ReadOnly"), _
                                 New CodePrimitiveExpression(True)))
                            End If
                        End If
                    Next
                End With
            End With

            ' These statements follow the selection block, so they run on every call, even when
            ' nothing is selected.
            With .Statements
                .Add(ifItemSelected)

                ' After a load, Insert is disabled and Update, Delete and Cancel are enabled,
                ' which leaves the form in a state for acting on the loaded row.
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                    New CodePrimitiveExpression(False)))
                .Add(New CodeAssignStatement( _
                     New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                     New CodePrimitiveExpression(True)))
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                    New CodePrimitiveExpression(True)))
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                    New CodePrimitiveExpression(True)))
                ' Calls the method produced by method_UnLockControls through Me, so both builders
                ' must be applied to the same form. Passing False disables every bound control
                ' that is neither Guid nor identity, and for picture columns it also disables
                ' their browse buttons.
                .Add(New CodeMethodInvokeExpression( _
                     New CodeMethodReferenceExpression( _
                        New CodeThisReferenceExpression(), _
                             "UnLockControls"), _
                             New CodePrimitiveExpression(False)))
                ' The Update button's caption becomes Edit while the controls are locked.
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                     New CodePrimitiveExpression("Edit")))
            End With
        End With
        Return m
    End Function

End Class
