' Builds CodeDom members for a generated data-entry form. It produces a cancel-button handler, a
' RefreshForm method that clears and re-enables bound controls, population methods for foreign-key
' combo boxes, keystroke filters for numeric text boxes and an IsValidForm check. Every generator
' walks m_colControls and reads each ControlWrapper's DBField to decide what code to emit. The
' emitted code refers to controls by their Control.Name, so the form it is compiled into must
' declare those controls, btnInsert, btnUpdate, btnDelete, btnCancel and UnLockControls.
' method_ForeignKeys and method_KeyPress add their members straight to the passed type
' declaration, while the other generators return a method for the caller to add.
Imports System.Xml.Serialization
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Runtime
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Windows.Forms

Partial Public NotInheritable Class SmartClientWrapper
#Region "Attributes"

#End Region

    ''' <summary>
    ''' Emits btnCancel_Click with the usual (sender, e) event-handler signature. The generated body
    ''' puts the buttons back into insert mode, with only Insert enabled, and then leaves clearing
    ''' of field values to the generated RefreshForm, so both members must end up in the same form
    ''' type.
    ''' </summary>
    Private Function method_cancel() As System.CodeDom.CodeMemberMethod
        Dim cancelMethod As New CodeMemberMethod
        With cancelMethod
            .Name = "btnCancel_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))
            With .Statements

                '---Enable True Disable false
                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnInsert"), "Enabled"), New CodePrimitiveExpression(True)))
                '---Enable false Disable True for Deletion
                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), New CodePrimitiveExpression(False)))

                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnDelete"), "Enabled"), New CodePrimitiveExpression(False)))
                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnCancel"), "Enabled"), New CodePrimitiveExpression(False)))
                ' Invoked on Me after the button states are set, so RefreshForm's own resets, such
                ' as relabelling btnUpdate to Edit, run last.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "RefreshForm")))
            End With
        End With
        Return cancelMethod
    End Function

    ''' <summary>
    ''' Emits a parameterless RefreshForm that resets controls in m_colControls order; wrappers with
    ''' no DBField get no statements at all.
    ''' </summary>
    Private Function method_refresh() As System.CodeDom.CodeMemberMethod
        Dim refreshMethod As New CodeMemberMethod
        Dim objWrapper As ControlWrapper
        With refreshMethod
            .Name = "RefreshForm"
            With .Statements
                For Each objWrapper In m_colControls
                    If Not objWrapper.DBField Is Nothing Then
                        ' Only wrappers with a column name get their value cleared; the
                        ' primary-key unlock below is tested separately and does not depend on
                        ' this check.
                        If Not objWrapper.DBField.COLUMN_NAME = Nothing Then

                            ' Exact type match, so a subclass of ComboBox falls to the Text
                            ' branch. Combo boxes go back to their first item rather than to empty
                            ' text.
                            If objWrapper.Control.GetType Is GetType(ComboBox) Then
                                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "SelectedIndex"), New CodePrimitiveExpression(0)))
                            Else
                                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), New CodePrimitiveExpression("")))
                            End If
                        End If
                        If Not objWrapper.DBField Is Nothing Then
                            ' Non-Guid primary-key controls are re-enabled (combo box) or made
                            ' writable (text box); Guid keys and other control types get no
                            ' statement here.
                            If objWrapper.DBField.PRIMARY_KEY Then
                                If Not objWrapper.DBField.CLRType Is GetType(System.Guid) Then
                                    If objWrapper.Control.GetType Is GetType(ComboBox) Then
                                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Enabled"), New CodePrimitiveExpression(True)))
                                    ElseIf objWrapper.Control.GetType Is GetType(Windows.Forms.TextBox) Then
                                        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "ReadOnly"), New CodePrimitiveExpression(False)))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Emitted after all per-control resets, passing True to the form's UnLockControls.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "UnLockControls"), New CodePrimitiveExpression(True)))

                .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Text"), New CodePrimitiveExpression("Edit")))

            End With
        End With
        Return refreshMethod
    End Function

    ''' <summary>
    ''' Adds one public Populate_&lt;control name&gt; method per foreign-key field. Each generated
    ''' method queries the referenced table for the combo box's ValueMember and DisplayMember
    ''' columns, fills a DataSet and binds the combo box to its first table.
    ''' </summary>
    Private Sub method_ForeignKeys(ByVal windowform As System.CodeDom.CodeTypeDeclaration)
        Dim objWrapper As ControlWrapper
        Dim populateMethod As CodeMemberMethod
        Dim connectionType As String
        Dim adapterType As String

        ' The provider picks which adapter and connection class names the generated code
        ' instantiates; they are written as bare type names, so they must resolve in the generated
        ' file's imports.
        Select Case Me.CommonProperty.ConnectionType
            Case DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb
                adapterType = "AdoceDataAdapter"
                connectionType = "AdoceConnection"

            Case DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT
                adapterType = "SqlCeDataAdapter"
                connectionType = "SqlCeConnection"
        End Select

        For Each objWrapper In m_colControls
            If Not objWrapper.DBField Is Nothing Then
                ' The control of a foreign-key field is cast to ComboBox below, so a wrapper
                ' holding any other control type throws InvalidCastException during generation.
                If objWrapper.DBField.FOREIGN_KEY = True Then
                    populateMethod = New CodeMemberMethod
                    With populateMethod
                        .Attributes = MemberAttributes.Public
                        .Name = "Populate_" & objWrapper.Control.Name
                        With .Statements
                            .Add(New CodeVariableDeclarationStatement(adapterType, "obj_DataAdaptrer"))
                            ' The query text is fixed now from design-time values: with
                            ' ValueMember ID, DisplayMember Name and foreign-key table Customers
                            ' it becomes "select ID,Name from Customers".
                            ' CommonProperty.DataSource is passed as the connection's constructor
                            ' argument.
                            .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_DataAdaptrer") _
                                                        , New CodeObjectCreateExpression(adapterType _
                                                        , New CodePrimitiveExpression(String.Format("select {0},{1} from {2}", CType(objWrapper.Control, System.Windows.Forms.ComboBox).ValueMember, CType(objWrapper.Control, System.Windows.Forms.ComboBox).DisplayMember, objWrapper.DBField.FOREIGN_KEY_TABLE_NAME)) _
                                                        , New CodeObjectCreateExpression(connectionType, New CodePrimitiveExpression(CommonProperty.DataSource)))))
                            .Add(New CodeVariableDeclarationStatement(GetType(DataSet), "ds", New CodeObjectCreateExpression("System.Data.DataSet")))
                            .Add(New CodeMethodInvokeExpression(New CodeTypeReferenceExpression("obj_DataAdaptrer"), "Fill", New CodeVariableReferenceExpression("ds")))
                            ' The single select fills one table, so Tables(0) is bound;
                            ' DisplayMember and ValueMember are then set to the same column names
                            ' the designer-time combo box held.
                            .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "DataSource"), New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0))))
                            .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "DisplayMember"), New CodePrimitiveExpression(CType(objWrapper.Control, System.Windows.Forms.ComboBox).DisplayMember)))
                            .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "ValueMember"), New CodePrimitiveExpression(CType(objWrapper.Control, System.Windows.Forms.ComboBox).ValueMember)))
                        End With
                    End With
                    windowform.Members.Add(populateMethod)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a private &lt;control&gt;_KeyPress method for each text box bound to a type other than
    ''' String, Guid or DateTime. The generated handler vets each keystroke by trying to parse the
    ''' text as it would read with the new character appended.
    ''' </summary>
    Private Sub method_KeyPress(ByVal windowform As System.CodeDom.CodeTypeDeclaration)
        Dim objWrapper As ControlWrapper
        Dim method_enter_keypress As CodeMemberMethod
        Dim ifEscape As CodeConditionStatement
        For Each objWrapper In m_colControls
            If Not objWrapper.DBField Is Nothing Then
                If Not objWrapper.DBField.CLRType Is Nothing Then
                    If objWrapper.Control.GetType Is GetType(TextBox) Then
                        If objWrapper.DBField.CLRType IsNot GetType(String) AndAlso _
                        objWrapper.DBField.CLRType IsNot GetType(System.Guid) AndAlso objWrapper.DBField.CLRType IsNot GetType(System.DateTime) Then
                            method_enter_keypress = New CodeMemberMethod
                            With method_enter_keypress
                                .Attributes = MemberAttributes.Private
                                .Name = objWrapper.Control.Name & "_KeyPress"
                                .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
                                .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Windows.Forms.KeyPressEventArgs), "e"))
                                ifEscape = New CodeConditionStatement
                                With ifEscape
                                    ' Key codes of 27 and below, which include backspace (8),
                                    ' Enter (13) and Escape (27), bypass the parse test so editing
                                    ' keys still work.
                                    .Condition = New CodeBinaryOperatorExpression(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("Convert"), "ToInt32"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "KeyChar")), CodeBinaryOperatorType.GreaterThan, New CodePrimitiveExpression(27))

                                    Dim tryParse As New CodeTryCatchFinallyStatement
                                    With tryParse.TryStatements
                                        ' Calls CLRType.Parse on Text concatenated with KeyChar.
                                        ' For an Int32 field holding "12", typing "3" parses "123"
                                        ' and passes, while typing "a" makes Parse("12a") throw.
                                        ' The parsed value is discarded; only success matters.
                                        .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(objWrapper.DBField.CLRType), "Parse"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(String)), "Concat"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "KeyChar"))))

                                    End With
                                    Dim catchParse As CodeCatchClause

                                    ' VB output gets a catch that names ex as System.Exception;
                                    ' other target languages get a catch clause with no declared
                                    ' variable.
                                    If _
                            Me.CommonProperty.Language = EnumLanguage.VBDotNet Then catchParse = _
                                New CodeCatchClause("ex", New CodeTypeReference("System.Exception")) Else catchParse = _
                                New CodeCatchClause()

                                    ' Setting Handled to True suppresses the keystroke, so a
                                    ' character that would make the text unparsable never reaches
                                    ' the box.
                                    catchParse.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("e"), "Handled"), New CodePrimitiveExpression(True)))

                                    tryParse.CatchClauses.Add(catchParse)
                                    .TrueStatements.Add(tryParse)
                                End With
                                .Statements.Add(ifEscape)
                            End With
                            windowform.Members.Add(method_enter_keypress)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Emits IsValidForm returning Boolean in three passes over m_colControls: required-value
    ''' checks, date parse checks, then default text for empty numeric boxes. Each failing check
    ''' shows a message, focuses the control and returns False, so the first failure in emitted
    ''' order ends validation.
    ''' </summary>
    Private Function method_isvalidform() As System.CodeDom.CodeMemberMethod
        Dim validationerror As New CodeMemberMethod
        Dim objWrapper As ControlWrapper
        Dim tryParse As CodeTryCatchFinallyStatement
        Dim catchParse As CodeCatchClause
        Dim ifEscape As CodeConditionStatement
        Dim sType As String
        With validationerror
            .Name = "IsValidForm"
            .ReturnType = New CodeTypeReference(GetType(Boolean))
            With .Statements
                For Each objWrapper In m_colControls
                    ' A field counts as required when it is non-nullable and not Guid, not
                    ' identity, and not shown in a check box or picture box; for such fields an
                    ' empty Text fails.
                    If Not objWrapper.DBField Is Nothing AndAlso _
                    Not objWrapper.DBField.IS_NULLABLE AndAlso _
                    Not objWrapper.DBField.CLRType Is GetType(System.Guid) AndAlso _
                    Not objWrapper.Control.GetType Is GetType(CheckBox) AndAlso _
                    Not objWrapper.Control.GetType Is GetType(PictureBox) AndAlso _
                    Not objWrapper.DBField.IS_IDENTITY Then
                        ifEscape = New CodeConditionStatement
                        With ifEscape
                            .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), _
                                                                      CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))
                            ' The message uses the lower-cased column name; for example, column
                            ' FirstName yields "Please enter a valid value for firstname .".
                            .TrueStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show" _
                                                                    ), New CodePrimitiveExpression("Please enter a valid value for " + objWrapper.DBField.COLUMN_NAME.ToLower + " .")))
                            .TrueStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Focus")))
                            .TrueStatements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                        End With
                        .Add(ifEscape)
                    ElseIf objWrapper.Control.GetType Is GetType(PictureBox) AndAlso Not objWrapper.DBField.IS_NULLABLE Then
                        ' An image is required only for a column that does not allow nulls.
                        ifEscape = New CodeConditionStatement
                        With ifEscape
                            ' Required picture boxes are tested by Image being Nothing instead of
                            ' by Text.
                            .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Image"), _
                                                                          CodeBinaryOperatorType.IdentityEquality, New CodePrimitiveExpression(Nothing))
                            .TrueStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show" _
                                                                    ), New CodePrimitiveExpression("Please select an image for " + objWrapper.DBField.COLUMN_NAME.ToLower + " .")))
                            .TrueStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Focus")))
                            .TrueStatements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                        End With
                        .Add(ifEscape)
                    End If
                Next
                For Each objWrapper In m_colControls
                    If Not objWrapper.DBField Is Nothing Then
                        ' Second pass: any Date-typed field, whatever its control, whose Text is
                        ' non-empty must parse as a date; empty text is left to the first pass.
                        If objWrapper.DBField.CLRType Is GetType(Date) Then
                            ifEscape = New CodeConditionStatement
                            With ifEscape
                                .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), _
                                                                          CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))

                                tryParse = New CodeTryCatchFinallyStatement
                                With tryParse.TryStatements
                                    ' Date.Parse on the control text; a throw sends control to the
                                    ' catch, which reports the column, focuses the control and
                                    ' returns False.
                                    .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(objWrapper.DBField.CLRType), "Parse"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text")))

                                End With
                                ' Same language-dependent catch clause choice as in
                                ' method_KeyPress.
                                If _
                           Me.CommonProperty.Language = EnumLanguage.VBDotNet Then catchParse = _
                                               New CodeCatchClause("ex", New CodeTypeReference("System.Exception")) Else catchParse = _
                                               New CodeCatchClause()


                                With catchParse.Statements
                                    .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(MessageBox)), "Show" _
                                                                                        ), New CodePrimitiveExpression("Please enter a valid value for " + objWrapper.DBField.COLUMN_NAME.ToLower + " .")))
                                    .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Focus")))
                                    .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))
                                End With
                                tryParse.CatchClauses.Add(catchParse)
                                .TrueStatements.Add(tryParse)
                            End With
                            .Add(ifEscape)
                        End If
                    End If
                Next
                For Each objWrapper In m_colControls
                    If Not objWrapper.DBField Is Nothing Then
                        If objWrapper.Control.GetType Is GetType(TextBox) Then
                            ' Matching is by CLR type name, so the listed types, with Long being
                            ' Int64 and the repeated entries, reduce to the names Int16, Int32,
                            ' Int64, Decimal, Double, Single and Byte.
                            sType = objWrapper.DBField.CLRType.Name
                            Select Case sType
                                Case GetType(Int32).Name, GetType(Int16).Name, GetType(Int32).Name, GetType(Int64).Name, GetType(Decimal).Name, _
                                     GetType(Double).Name, GetType(Long).Name, GetType(Single).Name, GetType(Int64).Name, GetType(Byte).Name
                                    ifEscape = New CodeConditionStatement
                                    With ifEscape
                                        .Condition = New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), _
                                                                       CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))

                                        With .TrueStatements
                                            ' ControlWrapper.DefaultText runs now, at generation
                                            ' time, and its result is embedded as a literal.
                                            ' Because this pass comes after the required check, an
                                            ' empty required numeric box has already returned
                                            ' False, so the default reaches only boxes the first
                                            ' pass did not require, such as nullable or identity
                                            ' fields.
                                            .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(objWrapper.Control.Name), "Text"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePrimitiveExpression(ControlWrapper.DefaultText(objWrapper.DBField.CLRType.Name)), "ToString"))))
                                        End With
                                    End With
                                    .Add(ifEscape)
                            End Select
                        End If
                    End If
                Next
                ' Reached only when no emitted check returned False.
                .Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))
            End With
        End With
        Return validationerror
    End Function

End Class
