' Builds, as a CodeDOM graph, the Click handler for an Insert button on a generated form. The
' generated handler returns early when form validation fails, then creates a data-access object
' whose class is named by CommonProperty.DALClassName. It copies each bound control's value into
' the property named after its column, picking a conversion by control type and the column's CLR
' type. Statements follow the order of m_colControls: most copies go straight into the method
' body, and only free-parsed textbox values go inside the try block. The try block then inserts
' the row and refreshes the form, a catch shows the error text, and a finally clears the object
' reference.
Imports System.CodeDom
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms


Partial Public NotInheritable Class WindowFormWrapper

#Region " PRIVATE CONSTRUCTS "

#End Region

#Region " PROPERTIES "


#End Region


#Region " WINDOWFORM METHODS "
#Region " FILE : CONSTRUCTOR "

#End Region
#Region " FILE : H FILE "

    

#End Region


#Region "CONTROL METHODS"
#Region " FILE : Insert "

    ''' <summary>
    ''' Returns a CodeMemberMethod named btnInsert_Click with the standard sender/e event signature.
    ''' It builds the statements only and sets no attributes or event hookup itself.
    ''' </summary>
    Private Function method_insert() As CodeMemberMethod
        Dim methodtmp As CodeMemberMethod
        Dim variabletmp As CodeVariableDeclarationStatement
        Dim trycatchtmp As CodeTryCatchFinallyStatement
        Dim catchclausetmp As CodeCatchClause
        Dim constrexprtmp As CodeObjectCreateExpression
        ' Reused on every picture box in the loop; each pass assigns a new condition before adding
        ' it, so no statement graph is shared between controls.
        Dim imagecondition As CodeConditionStatement


        methodtmp = New CodeMemberMethod
        With methodtmp
            .Name = "btnInsert_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))
            ' The local variable in the generated code is named from the data-access class, e.g. a
            ' class named Customer gives obj_Customer.
            Dim obj_name As String = "obj_" & CommonProperty.DALClassName
            
            ' Emits "If Me.IsValidForm() = False Then Return", so nothing below runs, and no
            ' object is created, for a form that fails validation.
            .Statements.Add(New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodeMethodInvokeExpression( _
                                                    New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "IsValidForm")), _
                                                    CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(False)), _
                                                    New CodeMethodReturnStatement))

            ' The type is referenced by name only, so the generated code compiles only if a class
            ' with this exact name and a parameterless constructor exists there.
            constrexprtmp = New CodeObjectCreateExpression(New CodeTypeReference(CommonProperty.DALClassName))
            variabletmp = New CodeVariableDeclarationStatement(CommonProperty.DALClassName, obj_name, constrexprtmp)
            .Statements.Add(variabletmp)
            ' Created before the loop because the textbox branch for unguarded parse types adds
            ' its assignments to TryStatements while the loop runs. Insert and the other calls are
            ' appended after those assignments.
            trycatchtmp = New CodeTryCatchFinallyStatement()
            For Each conwrap As ControlWrapper In m_colControls

                ' Skips controls with no bound field or no column name. It also skips identity
                ' columns, whose values the database supplies, so the generated code never writes
                ' them.
                If Not conwrap.DBField Is Nothing AndAlso Not conwrap.DBField.COLUMN_NAME = Nothing AndAlso Not conwrap.DBField.IS_IDENTITY Then
                    ' Target of every assignment for this control, e.g. obj_Customer.Photo for a
                    ' column named Photo.
                    Dim controlchanging As New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_name), _
                    conwrap.DBField.COLUMN_NAME)
                    ' Types are compared exactly with Is, so a subclass of PictureBox, CheckBox,
                    ' ComboBox or TextBox matches none of the branches, and a control of any other
                    ' type produces no statement.
                    If conwrap.Control.GetType Is GetType(PictureBox) Then
                        ' Only a picture box that holds an image is saved; each one's stream is
                        ' local to its own If block.
                        imagecondition = New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression(conwrap.Control.Name), "Image"), _
                                                            CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing)))
                        ' Added to the method body, not the try block, so an error while saving
                        ' the image is not caught by the generated catch clause.
                        .Statements.Add(imagecondition)
                        ' Each guarded block declares its own ms, so several picture boxes do not
                        ' clash over the same variable name.
                        imagecondition.TrueStatements.Add(New CodeVariableDeclarationStatement(GetType(MemoryStream), "ms", _
                                                            New CodeObjectCreateExpression(GetType(MemoryStream))))

                        ' Saving with the image's own RawFormat keeps the original encoding, for
                        ' example JPEG stays JPEG, instead of re-encoding it.
                        imagecondition.TrueStatements.Add(New CodeExpressionStatement( _
                        New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(conwrap.Control.Name), _
                        "Image" _
                        ), "Save" _
                        ), _
                        New CodeVariableReferenceExpression("ms"), _
                        New CodePropertyReferenceExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(conwrap.Control.Name), _
                          "Image"), "RawFormat") _
                        )))

                        ' The bytes written are read before the stream is closed in the next statement.
                        imagecondition.TrueStatements.Add(New CodeAssignStatement(controlchanging, New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                            New CodeVariableReferenceExpression("ms"), _
                                                            "ToArray"), _
                                                            New CodeExpression() {})))

                        ' Closing comes after ToArray, which is called on the previous line, so
                        ' the array stays valid after the stream is released.
                        imagecondition.TrueStatements.Add(New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                            New CodeVariableReferenceExpression("ms"), _
                                                            "Close"), _
                                                            New CodeExpression() {})))

                    ElseIf conwrap.Control.GetType Is GetType(CheckBox) Then
                        ' A checkbox maps straight to its Checked Boolean, with no null guard or
                        ' conversion.
                        .Statements.Add(New CodeAssignStatement(controlchanging, _
                                                        New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(conwrap.Control.Name), "Checked")))

                    ElseIf conwrap.Control.GetType Is GetType(ComboBox) Then
                        ' Shared by both assignment forms below. SelectedValue is turned into text
                        ' first, so a non-string column is parsed back from that text.
                        Dim invoke As New CodeMethodInvokeExpression( _
                                              New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression( _
                                                             conwrap.Control.Name), "SelectedValue"), "ToString"), _
                                              New CodeExpression() {})
                        ' Holds one assignment, which is later either wrapped in a null guard or
                        ' added as it stands.
                        Dim state As CodeStatement

                        If conwrap.DBField.CLRType Is GetType(String) Then

                            state = New CodeAssignStatement(controlchanging, invoke)

                        Else

                            ' For any non-string column, e.g. Int32, this emits obj.Col =
                            ' Int32.Parse(cbo.SelectedValue.ToString()). It relies on the CLR type
                            ' having a static Parse that takes a string.
                            state = New CodeAssignStatement(controlchanging, _
                                                            New CodeMethodInvokeExpression( _
                                                            New CodeMethodReferenceExpression( _
                                                            New CodeTypeReferenceExpression( _
                                                            conwrap.DBField.CLRType _
                                                            ), "Parse"), _
                                                            invoke))

                        End If

                        ' For a nullable column, an empty selection leaves the property at
                        ' whatever the new object holds. For a non-nullable column the assignment
                        ' runs with no check on SelectedValue.
                        If conwrap.DBField.IS_NULLABLE Then
                            Dim condstate As New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression( _
                                                             conwrap.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing)), state)
                            .Statements.Add(condstate)
                        Else

                            ' Like the other combo and checkbox copies, this sits in the method
                            ' body, before the try block.
                            .Statements.Add(state)
                        End If

                    ElseIf conwrap.Control.GetType Is GetType(TextBox) Then
                        '   obj.col = conwrap.control.text
                        Dim typeName As String = conwrap.DBField.CLRType.Name
                        ' Types are matched by their short Name, so any type called Guid, String
                        ' or DateTime in another namespace would take these branches as well.
                        If typeName = GetType(Guid).Name Then
                          
                            ' A Guid column gets a fresh NewGuid value on each insert, and the
                            ' textbox's text is ignored entirely.
                            .Statements.Add(New CodeAssignStatement(controlchanging, _
                                                            New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                       New CodeTypeReferenceExpression("System.Guid"), "NewGuid") _
                                                       , New CodeExpression() {})))
                        ElseIf typeName = GetType(String).Name Then
                            ' Strings are copied as they stand, including empty text.
                            .Statements.Add(New CodeAssignStatement(controlchanging, _
                                                           New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(conwrap.Control.Name), "Text")))

                        ElseIf typeName = GetType(DateTime).Name Then
                            ' The guard compares Text with an empty string, so a blank date box
                            ' leaves the property unset, while whitespace or malformed text still
                            ' reaches Parse.
                            Dim condstatement As New CodeConditionStatement
                            condstatement.Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression( _
                                                                           New CodeVariableReferenceExpression(conwrap.Control.Name), "Text"), _
                                                                            CodeBinaryOperatorType.IdentityInequality, _
                                                                            New CodePrimitiveExpression(""))

                            ' Emits, e.g., obj.Created = DateTime.Parse(txtCreated.Text), using
                            ' the column's CLR type and the control's own name.
                            condstatement.TrueStatements.Add(New CodeAssignStatement(controlchanging, _
                                                           New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                         New CodeTypeReferenceExpression(conwrap.DBField.CLRType), "Parse") _
                                                           , New CodePropertyReferenceExpression( _
                                                                       New CodeVariableReferenceExpression(conwrap.Control.Name) _
                                                                       , "Text"))))

                            ' Goes into the method body, so a parse failure here is outside the
                            ' try block built below.
                            .Statements.Add(condstatement)

                        Else

                            ' Any other type is parsed without a guard, e.g. Decimal.Parse("3.5").
                            ' Malformed text throws here, so the parse runs inside the try block
                            ' and its error is shown by the message box below.
                            trycatchtmp.TryStatements.Add(New CodeAssignStatement(controlchanging, _
                                                           New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                         New CodeTypeReferenceExpression(conwrap.DBField.CLRType), "Parse") _
                                                           , New CodePropertyReferenceExpression( _
                                                                       New CodeVariableReferenceExpression(conwrap.Control.Name) _
                                                                       , "Text"))))
                        End If

                    End If
                End If
            Next
            

            'generate the try-catch exception block
            ' Insert runs first so PopulateList shows the new row. If Insert throws, the list
            ' refresh and button resets are skipped and only the message is shown.
            With trycatchtmp.TryStatements
                ' Insert is called with no arguments, so every value must already be set on the
                ' object by the assignments generated above.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                               New CodeVariableReferenceExpression(obj_name), "Insert"), _
                               New CodeExpression() {}))
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                              New CodeThisReferenceExpression(), "PopulateList"), _
                              New CodeExpression() {}))
                ' After a successful insert, only Insert remains enabled. Update, Delete and
                ' Cancel are turned off because no existing row is selected.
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
                ' RefreshForm runs last, after the list and buttons are updated.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                      New CodeThisReferenceExpression(), "RefreshForm"), _
                      New CodeExpression() {}))
            End With

            ' Catches System.Exception, so any failure in the try block, including a parse error
            ' from the guarded textbox branch, ends in a message box rather than leaving the
            ' handler.
            catchclausetmp = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
            catchclausetmp.Statements.Add(New CodeMethodInvokeExpression( _
                                              New CodeMethodReferenceExpression( _
                                              New CodeTypeReferenceExpression( _
                                              GetType(MessageBox)), _
                                              "Show"), _
                                              New CodeExpression() {New CodePropertyReferenceExpression( _
                                              New CodeVariableReferenceExpression("ex"), _
                                              "Message")}))
            ' Only one catch clause is added, so no exception type gets separate handling.
            trycatchtmp.CatchClauses.Add(catchclausetmp)


            ' Runs on both success and failure, dropping the form's reference to the data-access
            ' object.
            trycatchtmp.FinallyStatements.Add(New CodeAssignStatement( _
                      New CodeVariableReferenceExpression(obj_name), _
                      New CodePrimitiveExpression(Nothing)))

            ' The try statement is appended last, after every direct assignment. The generated
            ' handler therefore fills all fields first, then inserts.
            .Statements.Add(trycatchtmp)

        End With
        ' Assigning to the function name sets the return value; the With block has already filled
        ' every part of the method.
        method_insert = methodtmp
    End Function

#End Region

#Region " FILE : BL FILE "

   
#End Region
#End Region

#Region " PRIVATE FUNCTIONS & SUBROUTINES "

   

#End Region
#End Region

End Class
