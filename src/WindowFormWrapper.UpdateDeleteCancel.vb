' Builds, with CodeDOM, the click handlers for the update, delete and cancel buttons of a
' generated Windows form. Each builder returns a CodeMemberMethod with `sender` and `e`
' parameters. The update and delete builders walk `m_colControls` and turn each control bound to a
' DBField into generated statements that fill a new DAL object named "obj_" plus
' `CommonProperty.DALClassName`. They then call that object's Update or Delete inside a generated
' Try, whose Catch shows the exception message and whose Finally sets the variable to Nothing. The
' generated code names btnInsert, btnUpdate, btnDelete, btnCancel, UnLockControls, IsValidForm,
' PopulateList and RefreshForm only as text, so the generated form must declare them for its code
' to compile.
Option Strict On
Imports System.CodeDom
Imports System.CodeDom.Compiler

Partial Public NotInheritable Class WindowFormWrapper

    ''' <summary>
    ''' Builds the update handler, which works in two clicks. While btnUpdate reads "Edit", a click
    ''' unlocks the controls, relabels the button "Update" and returns. The next click validates the
    ''' form, copies every bound control's value onto a new DAL object and calls its Update. On
    ''' success it reloads the list and resets the buttons.
    ''' </summary>
    Private Function method_update() As CodeMemberMethod
        Dim objUpdateMethod As New CodeMemberMethod()
        Dim objCondition As CodeConditionStatement
        Dim objStmt As CodeStatement

        ' Only the method name and parameters are set here, so the generated handler is not wired
        ' to the button's Click event by anything in this builder.
        With objUpdateMethod
            .Name = "btnUpdate_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            ' For example, DALClassName "Customer" gives the variable name "obj_Customer". The
            ' same string is used for the declaration, every property reference, the Update call
            ' and the Finally reset, so all of them stay in step only while this one variable
            ' feeds them.
            Dim strBOName As String = "obj_" & Me.CommonProperty.DALClassName
            With .Statements
                ' This check is added to the body first, so the switch into edit mode happens
                ' before validation. Its return stops the first click from going on to validate
                ' and save.
                objCondition = New CodeConditionStatement
                With objCondition
                    '==> if btnUpdate.Text = "Edit" then
                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodePropertyReferenceExpression _
                                        (New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePrimitiveExpression("Edit"))

                    '// true statements
                    With .TrueStatements
                        '// unlock controls
                        .Add(New CodeMethodInvokeExpression _
                            (New CodeMethodReferenceExpression _
                             (New CodeThisReferenceExpression(), "UnLockControls"), _
                             New CodePrimitiveExpression(True)))
                        '// change button text
                        .Add(New CodeAssignStatement _
                                ((New CodePropertyReferenceExpression _
                                    (New CodeVariableReferenceExpression("btnUpdate"), _
                                        "Text")), _
                                    New CodePrimitiveExpression("Update")))
                        '// exit this method
                        .Add(New CodeMethodReturnStatement)
                    End With
                End With
                ' The condition object is fully built before it is added, so `objCondition` can be
                ' reused at once for the validation check.
                .Add(objCondition)

                '// if not form is valid then exit
                objCondition = New CodeConditionStatement
                ' IsValidForm() is compared to False with ValueEquality instead of a Not
                ' expression. The return leaves the handler before the DAL object is created or
                ' any control value is read.
                With objCondition
                    '// compare with == false
                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodeMethodInvokeExpression _
                                        (New CodeMethodReferenceExpression _
                                          (New CodeThisReferenceExpression, "IsValidForm")), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePrimitiveExpression(False))

                    '// add true statement
                    .TrueStatements.Add(New CodeMethodReturnStatement)
                End With
                ' The DAL variable is declared after both early returns, so a click that only
                ' enters edit mode, or that fails validation, creates no object.
                .Add(objCondition)

                '// DAL object variable
                .Add(New CodeVariableDeclarationStatement _
                         (Me.CommonProperty.DALClassName, _
                          strBOName, New CodeObjectCreateExpression _
                          (New CodeTypeReference(Me.CommonProperty.DALClassName))))


                ' The Try is created before the control loop so that the text box branch for other
                ' parsed types can drop its assignments straight into TryStatements. Everything
                ' else in the loop goes into the method body at once, and the Try itself is
                ' appended after the loop.
                Dim objTry As New CodeTryCatchFinallyStatement
                '// Set object property
                For Each objControl As ControlWrapper In Me.m_colControls
                    ' Controls with no DBField produce no code. The type checks below use
                    ' `GetType() Is`, which matches the exact type only. A control whose type is
                    ' derived from PictureBox, CheckBox, ComboBox or TextBox, or is any other
                    ' type, falls through every branch and its column is left unassigned.
                    If Not objControl.DBField Is Nothing Then
                        '// create property reference
                        Dim objRef As New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression(strBOName), _
                                                objControl.DBField.COLUMN_NAME)
                        ' A picture box column receives the image as a byte array. The generated
                        ' code saves the image into a MemoryStream in its own RawFormat and then
                        ' assigns `ms.ToArray()` to the property.
                        If objControl.Control.GetType() Is GetType(PictureBox) Then
                            '========================================================
                            '// isi bidang gambar, only when the picture box holds an image
                            objCondition = New CodeConditionStatement(New CodeBinaryOperatorExpression( _
                                                New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objControl.Control.Name), "Image"), _
                                                CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing)))
                            ' The If is added to the body before its TrueStatements are filled.
                            ' Because the body keeps a reference to this same object, the
                            ' statements added next still appear inside it in the output. When the
                            ' picture box has no image, the property is never assigned.
                            .Add(objCondition)
                            '// declare memory stream, local to this picture box's If block
                            objCondition.TrueStatements.Add(New CodeVariableDeclarationStatement(GetType(System.IO.MemoryStream), "ms", _
                                                                New CodeObjectCreateExpression(GetType(System.IO.MemoryStream))))

                            '// ms.Save()
                            objCondition.TrueStatements.Add(New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression(objControl.Control.Name), "Image"), "Save"), _
                                        New CodeVariableReferenceExpression("ms"), _
                                            New CodePropertyReferenceExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(objControl.Control.Name), "Image"), "RawFormat")))


                            '// obj_property_ref = memory_stream.ToArray()
                            objCondition.TrueStatements.Add(New CodeAssignStatement(objRef, _
                                                         New CodeMethodInvokeExpression( _
                                                            New CodeMethodReferenceExpression( _
                                                                New CodeVariableReferenceExpression("ms"), "ToArray"))))
                            '// ms.Close()
                            objCondition.TrueStatements.Add(New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                                            New CodeVariableReferenceExpression("ms"), "Close")))
                            '========================================================

                        ElseIf objControl.Control.GetType() Is GetType(CheckBox) Then
                            '========================================================
                            '// isi bidang checkbox
                            .Add(New CodeAssignStatement(objRef, _
                                                         New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression(objControl.Control.Name), "Checked")))
                        ElseIf objControl.Control.GetType() Is GetType(ComboBox) Then
                            ' The combo box value is always read as text through
                            ' `SelectedValue.ToString()`, whatever the column type, and is
                            ' converted below only when the column is not a String.
                            Dim objVal As CodeExpression = _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(objControl.Control.Name), "SelectedValue"), "ToString"))
                            ' A String column takes the text as it is. For any other type the
                            ' generated code calls that type's static Parse on the text. For
                            ' example, an Int32 column becomes `obj_X.Col =
                            ' Int32.Parse(cbo.SelectedValue.ToString())`. These assignments sit
                            ' outside the Try, so a Parse failure here is not handled by its
                            ' Catch.
                            If objControl.DBField.CLRType Is GetType(String) Then
                                objStmt = New CodeAssignStatement(objRef, objVal)
                            Else
                                objStmt = New CodeAssignStatement(objRef, _
                                            New CodeMethodInvokeExpression( _
                                                New CodeMethodReferenceExpression( _
                                                    New CodeTypeReferenceExpression(objControl.DBField.CLRType), "Parse"), _
                                                    objVal))
                            End If

                            ' For a nullable column the assignment is wrapped in an If that checks
                            ' SelectedValue against Nothing, so an empty selection leaves the
                            ' property unassigned instead of calling ToString on Nothing. A
                            ' non-nullable column is assigned unconditionally.
                            If objControl.DBField.IS_NULLABLE Then
                                objCondition = New CodeConditionStatement
                                With objCondition
                                    .Condition = New CodeBinaryOperatorExpression( _
                                                    New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression(objControl.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing))
                                    .TrueStatements.Add(objStmt)
                                End With
                                .Add(objCondition)
                            Else
                                .Add(objStmt)
                            End If
                            ' The statement has already been placed in the body or inside the If.
                            ' Clearing the variable means each combo box builds a fresh statement.
                            objStmt = Nothing
                        ElseIf objControl.Control.GetType() Is GetType(TextBox) Then
                            ' The branch is chosen by the simple name of the column's CLR type,
                            ' such as "Guid", "String" or "DateTime". Any other type, for example
                            ' Int32 or Decimal, is parsed inside the Try. A bad number typed there
                            ' is then reported by the Catch, and Update is never called.
                            Select Case objControl.DBField.CLRType.Name
                                ' A Guid column is built with the Guid constructor that takes the
                                ' text box string, outside the Try.
                                Case GetType(System.Guid).Name
                                    '// obj_prop_ref = new Guid(txtbox.Text)
                                    .Add(New CodeAssignStatement(objRef, _
                                                                 New CodeObjectCreateExpression( _
                                                                    GetType(System.Guid), _
                                                                    New CodePropertyReferenceExpression( _
                                                                        New CodeVariableReferenceExpression(objControl.Control.Name), "Text"))))
                                Case GetType(System.String).Name
                                    '// obj_prop_ref = txtbox.Text
                                    .Add(New CodeAssignStatement(objRef, _
                                                                 New CodePropertyReferenceExpression( _
                                                                    New CodeVariableReferenceExpression(objControl.Control.Name), "Text")))

                                ' A DateTime column is assigned only when the text box is not "",
                                ' so an empty date box leaves the property unassigned instead of
                                ' parsing empty text. A non-empty value goes through
                                ' `DateTime.Parse` outside the Try.
                                Case GetType(System.DateTime).Name
                                    '========================================================
                                    '// isi bidang tanggal, waktu
                                    objCondition = New CodeConditionStatement
                                    With objCondition
                                        .Condition = New CodeBinaryOperatorExpression( _
                                                        New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression(objControl.Control.Name), "Text"), _
                                                      CodeBinaryOperatorType.IdentityInequality, _
                                                      New CodePrimitiveExpression(""))

                                        .TrueStatements.Add(New CodeAssignStatement(objRef, _
                                                             New CodeMethodInvokeExpression( _
                                                                        New CodeMethodReferenceExpression( _
                                                                                New CodeTypeReferenceExpression(objControl.DBField.CLRType), "Parse"), _
                                                                            New CodePropertyReferenceExpression( _
                                                                                New CodeVariableReferenceExpression(objControl.Control.Name), "Text"))))
                                    End With
                                    .Add(objCondition)
                                    '========================================================

                                Case Else
                                    '// obj_prop_ref = type.parse(txtbox.Text), inside the Try
                                    objTry.TryStatements.Add(New CodeAssignStatement(objRef, _
                                                                 New CodeMethodInvokeExpression( _
                                                                    New CodeMethodReferenceExpression( _
                                                                            New CodeTypeReferenceExpression(objControl.DBField.CLRType), "Parse"), _
                                                                        New CodePropertyReferenceExpression( _
                                                                            New CodeVariableReferenceExpression(objControl.Control.Name), "Text"))))
                            End Select


                        End If
                    End If
                Next


                '// Update
                ' The Try covers the parsed text box values above, the save and the steps after
                ' it. The other property assignments run before it, outside this Try.
                With objTry
                    ' Because the loop above ran first, any parsed text box assignments already
                    ' sit at the top of TryStatements. The save comes after them, so Update runs
                    ' only once all of them have succeeded. If any step throws, the later steps in
                    ' the Try are skipped.
                    With .TryStatements
                        ' Update is called on the DAL object declared earlier in the generated
                        ' body, so it works on whatever values the loop copied onto it.
                        .Add(New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeVariableReferenceExpression(strBOName), "Update")))

                        '// populate list
                        .Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                                New CodeThisReferenceExpression, "PopulateList")))

                        '// change property of buttons
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                                New CodePrimitiveExpression(True)))
                        ' After a successful save, only btnInsert is left enabled. Update, Delete
                        ' and Cancel are disabled until some code outside this builder enables
                        ' them again.
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                                New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                                New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                                New CodePrimitiveExpression(False)))

                        '// refresh form
                        .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression, "RefreshForm")))

                    End With

                    '// exception
                    Dim objCatch As New CodeCatchClause("ex", _
                                    New CodeTypeReference("System.Exception"))

                    ' The Catch takes System.Exception, so any failure inside the Try, whether a
                    ' parse, the Update call or the list refresh, is shown to the user as
                    ' `ex.Message` and is not rethrown.
                    objCatch.Statements.Add( _
                        New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression( _
                                    GetType(System.Windows.Forms.MessageBox)), "Show"), _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression("ex"), "Message")))
                    ' Only this one Catch clause is added, so the generated Try has a single
                    ' handler.
                    .CatchClauses.Add(objCatch)

                    ' The Finally sets the variable to Nothing on both the success path and the
                    ' failure path.
                    .FinallyStatements.Add( _
                        New CodeAssignStatement( _
                        New CodeVariableReferenceExpression(strBOName), _
                        New CodePrimitiveExpression(Nothing)))
                End With

                '// add try statement
                .Add(objTry)
            End With
        End With
        ' The returned method holds the full statement tree. Nothing from it is written out as
        ' source here.
        Return objUpdateMethod
    End Function
    ''' <summary>
    ''' Builds the delete handler. It creates a new DAL object, copies onto it only the columns
    ''' marked PRIMARY_KEY, and then calls its Delete inside a Try. There is no edit-mode step and
    ''' no IsValidForm check before the delete.
    ''' </summary>
    Private Function method_delete() As CodeMemberMethod
        Dim objDeleteMethod As New CodeMemberMethod
        Dim objCondition As CodeConditionStatement
        ' The handler signature uses the same Object and EventArgs pair as the update handler.
        With objDeleteMethod
            .Name = "btnDelete_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            '// business object variable
            Dim strVarBOName As String = "obj_" & Me.CommonProperty.DALClassName.Replace(" ", "")


            ' The variable name has its spaces removed, so "Order Item" gives "obj_OrderItem". The
            ' declared and constructed type still uses DALClassName unchanged.
            With .Statements
                .Add(New CodeVariableDeclarationStatement _
                         (Me.CommonProperty.DALClassName, strVarBOName, _
                          New CodeObjectCreateExpression( _
                                New CodeTypeReference(Me.CommonProperty.DALClassName))))

                ' Holds the generated expression that reads the current control's value. It is
                ' chosen by control type in the first Select and then reused by the second Select,
                ' which converts it for the column type.
                Dim objCompare As CodeExpression
                For Each objControl As ControlWrapper In Me.m_colControls
                    '// if dbfield object is empty then ignore..
                    If Not objControl.DBField Is Nothing Then
                        '// only primary key 
                        If objControl.DBField.PRIMARY_KEY Then
                            ' The reference targets the property named after the key column on the
                            ' delete variable, for example `obj_OrderItem.ID`.
                            Dim objRef As New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression(strVarBOName), _
                                                objControl.DBField.COLUMN_NAME)
                            '// get the value
                            Select Case objControl.Control.GetType.Name
                                ' This Select matches on the simple type name, not the exact Type.
                                ' Any control type not listed here falls to the Else branch and is
                                ' read through its Text property.
                                Case GetType(CheckBox).Name
                                    objCompare = _
                                        New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression(objControl.Control.Name), "Checked")
                                Case GetType(TextBox).Name
                                    objCompare = _
                                        New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression(objControl.Control.Name), "Text")
                                ' A combo box key is read as `SelectedValue.ToString()`. No
                                ' nullable guard is added here, unlike the update handler.
                                Case GetType(ComboBox).Name
                                    objCompare = _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(objControl.Control.Name), "SelectedValue"), "ToString"))
                                ' This fallback assumes the control has a Text property. Otherwise
                                ' the generated code will not compile.
                                Case Else
                                    objCompare = _
                                        New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression(objControl.Control.Name), "Text")
                            End Select

                            '// assign value to object
                            Select Case objControl.DBField.CLRType.Name
                                ' String and Boolean keys take the value expression directly. For
                                ' example, a CheckBox bound to a Boolean key yields `obj_X.Key =
                                ' chk.Checked`.
                                Case GetType(String).Name, GetType(Boolean).Name
                                    .Add(New CodeAssignStatement(objRef, _
                                                                 objCompare))
                                ' A Guid key is built with the Guid constructor from the value
                                ' expression.
                                Case GetType(System.Guid).Name
                                    .Add(New CodeAssignStatement(objRef, _
                                                                 New CodeObjectCreateExpression( _
                                                                    GetType(System.Guid), _
                                                                        objCompare)))
                                ' A DateTime key is parsed only when the value expression is not
                                ' "". When it is empty, the key property is left unassigned before
                                ' Delete runs.
                                Case GetType(System.DateTime).Name
                                    '// if textbox is not empty
                                    objCondition = New CodeConditionStatement
                                    With objCondition
                                        .Condition = New CodeBinaryOperatorExpression( _
                                                            objCompare, CodeBinaryOperatorType.IdentityInequality, _
                                                             New CodePrimitiveExpression(""))
                                        .TrueStatements.Add(New CodeAssignStatement(objRef, _
                                                         New CodeMethodInvokeExpression( _
                                                            New CodeMethodReferenceExpression( _
                                                                New CodeTypeReferenceExpression(objControl.DBField.CLRType), "Parse"), objCompare)))
                                    End With
                                    .Add(objCondition)
                                ' Every other key type is converted with that type's static Parse,
                                ' for example `Int32.Parse(txtID.Text)`. All key assignments go
                                ' into the body before the Try, so a parse failure here is not
                                ' handled by the Catch below.
                                Case Else
                                    .Add(New CodeAssignStatement(objRef, _
                                                               New CodeMethodInvokeExpression( _
                                                                  New CodeMethodReferenceExpression( _
                                                                      New CodeTypeReferenceExpression(objControl.DBField.CLRType), "Parse"), objCompare)))
                            End Select
                        End If
                    End If
                Next
                '// Delete
                Dim objTry As New CodeTryCatchFinallyStatement
                ' The Try holds only the delete and the UI steps after it. If Delete throws, the
                ' list reload and the button changes are skipped.
                With objTry
                    With .TryStatements
                        ' Delete is called on the object that holds only the primary-key values
                        ' set above.
                        .Add(New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeVariableReferenceExpression(strVarBOName), "Delete")))
                        '// populate list
                        .Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                                New CodeThisReferenceExpression, "PopulateList")))

                        '// change property of buttons
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                                New CodePrimitiveExpression(True)))
                        ' The button states match those left after a successful update: only
                        ' btnInsert stays enabled.
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                                New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                                New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                                New CodePrimitiveExpression(False)))
                        '// refresh form
                        .Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression, "RefreshForm")))

                    End With

                    '// exception, 
                    Dim objCatch As New CodeCatchClause("ex", _
                                    New CodeTypeReference("System.Exception"))

                    ' Any exception from Delete or from the steps after it is shown as
                    ' `ex.Message` in a message box and is not rethrown.
                    objCatch.Statements.Add( _
                        New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression( _
                                    GetType(System.Windows.Forms.MessageBox)), "Show"), _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression("ex"), "Message")))
                    .CatchClauses.Add(objCatch)
                    ' The Finally clears the delete variable on both the success path and the
                    ' failure path.
                    .FinallyStatements.Add( _
                        New CodeAssignStatement( _
                        New CodeVariableReferenceExpression(strVarBOName), _
                        New CodePrimitiveExpression(Nothing)))
                End With
                .Add(objTry)
            End With
        End With

        ' Returns the finished delete handler, in the same form as method_update.
        Return objDeleteMethod
    End Function
    ''' <summary>
    ''' Builds the cancel handler. It creates no DAL object and does not reload the list. It only
    ''' resets the buttons so that only btnInsert is enabled, then calls RefreshForm.
    ''' </summary>
    Private Function method_cancel() As CodeMemberMethod
        Dim objCancelMethod As New CodeMemberMethod

        With objCancelMethod
            .Name = "btnCancel_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))
            ' The statements are added in a fixed order, so the buttons are reset before
            ' RefreshForm runs.
            With .Statements
                ' These four assignments repeat the button states used after a successful update
                ' or delete.
                .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                        New CodePrimitiveExpression(True)))
                .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                        New CodePrimitiveExpression(False)))
                .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                        New CodePrimitiveExpression(False)))
                .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                        New CodePrimitiveExpression(False)))
                '// refresh form
                .Add(New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                    New CodeThisReferenceExpression, "RefreshForm")))
            End With
        End With

        ' Returns the cancel handler, which has no Try, because none of its statements is wrapped
        ' in error handling.
        Return objCancelMethod
    End Function

End Class
