' Builds, as a CodeDOM method, the click handler that inserts a new record from a generated form.
' The emitted handler first returns early unless the form validates. It then creates one
' data-access object named after CommonProperty.DALClassName and copies each control in
' m_colControls into the matching property, with a different rule for each control type. Finally
' it calls Insert inside a try block, then refreshes the list, the buttons and the form.
' Assignments for picture boxes, check boxes, combo boxes and Guid, String and DateTime text boxes
' are emitted ahead of the try block, while every other text box parse goes inside it.
Option Explicit On
Option Strict On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OracleClient
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Resources

Partial Public NotInheritable Class SmartClientWrapper

    ''' <summary>
    ''' Returns an unattached method named btnInsert_Click with (sender, e) parameters; nothing here
    ''' adds a Handles clause or wires the event.
    ''' </summary>
    Private Function method_insert() As CodeMemberMethod

        Dim obj_method As New CodeMemberMethod
        Dim obj_condition As CodeConditionStatement
        Dim obj_try As CodeTryCatchFinallyStatement
        ' obj_condition is reused for every conditional built below, and each one is added to a
        ' statement list before the variable is reassigned.
        Dim obj_catch As CodeCatchClause
        With obj_method
            .Name = "btnInsert_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            ' The local's name is the DAL class name with an obj_ prefix, so a class named
            ' Customer gives a local named obj_Customer; the loop, the Insert call and the finally
            ' block all refer to that same name.
            Dim str_var_obj As String = "obj_" + CommonProperty.DALClassName
            With .Statements
                obj_condition = New CodeConditionStatement
                With obj_condition
                    ' Emits "If Me.IsValidForm() = False Then Return", so nothing is read from the
                    ' controls or inserted unless validation passes.
                    .Condition = New CodeBinaryOperatorExpression _
                        (New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "IsValidForm")), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(False))
                    .TrueStatements.Add(New CodeMethodReturnStatement)
                End With
                .Add(obj_condition)
                ' One Random and one byte buffer are shared by every Guid text box; each Guid
                ' field calls NextBytes again before its Guid is built.
                .Add(New CodeVariableDeclarationStatement _
                     (GetType(Random), "obj_random", New CodeObjectCreateExpression(GetType(Random))))

                ' The buffer holds 16 bytes because the Guid constructor that takes a byte array
                ' needs exactly 16.
                .Add(New CodeVariableDeclarationStatement _
                     (GetType(Byte()), "obj_bytes", New CodeArrayCreateExpression(GetType(Byte), 16)))

                .Add(New CodeVariableDeclarationStatement _
                     (CommonProperty.DALClassName, str_var_obj, New CodeObjectCreateExpression(New CodeTypeReference(CommonProperty.DALClassName))))

                ' The try block is created here but appended only at the end, so whatever the loop
                ' puts into it runs after every statement the loop adds directly to the method
                ' body.
                obj_try = New CodeTryCatchFinallyStatement
                ' Controls with no DBField, an empty column name or an identity column are
                ' skipped. In VB a String compared with Nothing is treated as "", so both Nothing
                ' and "" count as empty.
                For Each obj_control As ControlWrapper In m_colControls
                    If Not obj_control.DBField Is Nothing AndAlso _
                                obj_control.DBField.COLUMN_NAME <> Nothing AndAlso _
                                    obj_control.DBField.IS_IDENTITY = False Then
                        ' The property is referenced by the raw column name, so the DAL class
                        ' needs a property spelled exactly like each column.
                        Dim obj_propertyReference As New CodeDom.CodePropertyReferenceExpression _
                            (New CodeVariableReferenceExpression(str_var_obj), obj_control.DBField.COLUMN_NAME)

                        ' The checks compare exact runtime types, so a subclass of PictureBox,
                        ' CheckBox, ComboBox or TextBox matches no branch, and no statement is
                        ' emitted for it.
                        If obj_control.Control.GetType Is GetType(PictureBox) Then
                            'if the controls is a picture box that holds an image; its stream is
                            'local to this If block
                            obj_condition = New CodeConditionStatement(New CodeBinaryOperatorExpression _
                                (New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Image"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing)))
                            ' When Image is Nothing, no assignment is emitted for that property,
                            ' and it keeps whatever value the new DAL object gave it.
                            .Add(obj_condition)
                            obj_condition.TrueStatements.Add(New CodeVariableDeclarationStatement _
                                 (GetType(System.IO.MemoryStream), "ms", New CodeObjectCreateExpression _
                                  (GetType(System.IO.MemoryStream))))
                            ' Saving with the image's own RawFormat writes the bytes in the format
                            ' the image was loaded in, rather than a fixed encoding.
                            obj_condition.TrueStatements.Add(New CodeMethodInvokeExpression _
                                 (New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Image"), "Save"), _
                                  New CodeVariableReferenceExpression("ms"), New CodePropertyReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Image"), "RawFormat")))
                            ' The bytes written are read before Close, which runs next.
                            obj_condition.TrueStatements.Add(New CodeAssignStatement _
                                 (obj_propertyReference, New CodeMethodInvokeExpression _
                                  (New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("ms"), "ToArray"))))
                            obj_condition.TrueStatements.Add(New CodeMethodInvokeExpression _
                                 (New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("ms"), "Close")))
                        ElseIf obj_control.Control.GetType Is GetType(CheckBox) Then
                            'if the controls is a check box
                            .Add(New CodeAssignStatement _
                                 (obj_propertyReference, New CodeDom.CodePropertyReferenceExpression _
                                  (New CodeVariableReferenceExpression(obj_control.Control.Name), "Checked")))
                        ElseIf obj_control.Control.GetType Is GetType(ComboBox) Then
                            'if the controls is a combo
                            Dim obj_tmp_expression As New CodeDom.CodeMethodInvokeExpression _
                                (New CodeDom.CodeMethodReferenceExpression _
                                 (New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "SelectedValue"), "ToString"))
                            ' The combo value always goes through SelectedValue.ToString(). For a
                            ' non-String column it is then parsed with that type's Parse; an Int32
                            ' column with SelectedValue 7 gives Int32.Parse("7"), which is 7.
                            Dim obj_assign_statement As CodeDom.CodeStatement
                            If obj_control.DBField.CLRType Is GetType(String) Then
                                obj_assign_statement = New CodeDom.CodeAssignStatement(obj_propertyReference, obj_tmp_expression)
                            Else
                                obj_assign_statement = New CodeDom.CodeAssignStatement(obj_propertyReference, New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_control.DBField.CLRType), "Parse"), obj_tmp_expression))
                            End If

                            ' For nullable columns the assignment runs only when SelectedValue
                            ' IsNot Nothing, so no selection leaves the property at its default.
                            ' Non-nullable columns get the assignment with no guard.
                            If obj_control.DBField.IS_NULLABLE Then
                                obj_condition = New CodeConditionStatement
                                With obj_condition
                                    .Condition = New CodeBinaryOperatorExpression _
                                        (New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(Nothing))
                                    .TrueStatements.Add(obj_assign_statement)
                                End With
                                .Add(obj_condition)
                            Else
                                .Add(obj_assign_statement)
                            End If
                        ElseIf obj_control.Control.GetType Is GetType(TextBox) Then
                            ' The match uses the simple type name only (Guid, String, DateTime),
                            ' not the namespace-qualified name.
                            Select Case obj_control.DBField.CLRType.Name
                                Case GetType(System.Guid).Name
                                    ' A Guid text box's Text is never read. A fresh random Guid is
                                    ' built from 16 new bytes for every such field at insert time.
                                    .Add(New CodeDom.CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("obj_random"), "NextBytes"), New CodeVariableReferenceExpression("obj_bytes")))
                                    .Add(New CodeAssignStatement(obj_propertyReference, New CodeObjectCreateExpression(GetType(System.Guid), New CodeVariableReferenceExpression("obj_bytes"))))
                                Case GetType(String).Name
                                    ' The text is copied verbatim, so an empty box stores an empty
                                    ' string, not Nothing.
                                    .Add(New CodeAssignStatement(obj_propertyReference, New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(obj_control.Control.Name), "Text")))
                                Case GetType(System.DateTime).Name
                                    obj_condition = New CodeConditionStatement
                                    With obj_condition
                                        ' The DateTime parse is emitted outside the try block,
                                        ' behind a test of Text against an empty string.
                                        .Condition = New CodeBinaryOperatorExpression _
                                            (New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))
                                        .TrueStatements.Add(New CodeAssignStatement(obj_propertyReference, New CodeMethodInvokeExpression( _
                                            New CodeDom.CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_control.DBField.CLRType), "Parse"), _
                                            New CodeDom.CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Text"))))
                                    End With
                                    .Add(obj_condition)
                                ' Every other type parses Text inside the try block, so a Parse
                                ' exception here is shown by its message boxes.
                                Case Else
                                    ' A Decimal column whose box holds "12.5" gets
                                    ' Decimal.Parse("12.5"). If any parse here fails, Insert and
                                    ' every later try statement are skipped.
                                    obj_try.TryStatements.Add(New CodeAssignStatement(obj_propertyReference, New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression(New CodeDom.CodeTypeReferenceExpression(obj_control.DBField.CLRType), "Parse"), _
                                        New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(obj_control.Control.Name), "Text"))))
                            End Select
                        End If
                    End If
                Next

                ' Insert runs only after all field assignments have succeeded. PopulateList, the
                ' button states and RefreshForm follow it, in that order.
                With obj_try.TryStatements
                    .Add(New CodeMethodInvokeExpression _
                         (New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(str_var_obj), "Insert")))
                    .Add(New CodeMethodInvokeExpression _
                         (New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "PopulateList")))
                    ' After a successful insert, only btnInsert stays enabled while Update, Delete
                    ' and Cancel are disabled. The generated form must contain controls with these
                    ' four names.
                    .Add(New CodeAssignStatement _
                         (New CodeDom.CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                         New CodePrimitiveExpression(True)))
                    .Add(New CodeAssignStatement _
                         (New CodeDom.CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                         New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement _
                         (New CodeDom.CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                         New CodePrimitiveExpression(False)))
                    .Add(New CodeAssignStatement _
                         (New CodeDom.CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                         New CodePrimitiveExpression(False)))
                    .Add(New CodeMethodInvokeExpression _
                         (New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "RefreshForm")))
                End With

                ' The exception type is given as a name string, so this generator compiles without
                ' the SQL Server CE assembly, although the generated project needs it.
                obj_catch = New CodeCatchClause("ex", New CodeTypeReference("System.Data.SqlServerCe.SqlCeException"))
                With obj_catch.Statements
                    .Add(New CodeMethodInvokeExpression _
                         (New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                          New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                obj_try.CatchClauses.Add(obj_catch)

                ' Catch clauses are tested in the order added, so SqlCeException is caught by the
                ' first clause and any other exception by this one. Both show only ex.Message.
                obj_catch = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                With obj_catch.Statements
                    .Add(New CodeMethodInvokeExpression _
                         (New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                          New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
                End With
                obj_try.CatchClauses.Add(obj_catch)

                ' The DAL local is set to Nothing whether Insert succeeds or throws.
                obj_try.FinallyStatements.Add(New CodeAssignStatement _
                     (New CodeVariableReferenceExpression(str_var_obj), New CodePrimitiveExpression(Nothing)))
                ' Appending the try block last is what puts every try statement after the direct
                ' assignments emitted in the loop.
                .Add(obj_try)
            End With
        End With
        Return obj_method
    End Function


End Class
