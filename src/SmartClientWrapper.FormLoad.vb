' Builds, as CodeDOM method declarations, three members of a generated form class: a load handler,
' a handler that fills the form from the focused list row, and a Dispose override. The first two
' walk m_colControls, the shared collection of ControlWrapper entries, and turn each wrapper's
' DBField metadata (foreign key, primary key, nullable flag, ordinal position) into statements
' that name controls by their Name. The generated statements refer by name to members they do not
' declare: PopulateList, the Populate_ methods, lvwData, _ds, the four buttons, UnLockControls and
' components. Each builder returns a fresh CodeMemberMethod for its caller to add to a type and
' changes nothing on a live form.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
#End Region

Partial Public NotInheritable Class SmartClientWrapper

#Region "Member Variables"
#End Region

#Region "Form_Load Event Method"
  ''' <summary>
  ''' Builds Form_Load(sender, e): a try block that calls PopulateList first and then one Populate_
  ''' method per foreign-key control, followed by the start-up button states. The button assignments
  ''' come after the try statement, so they run whether loading succeeded or an exception was
  ''' caught.
  ''' </summary>
  Private Function method_FormLoad() As CodeMemberMethod
    Dim _method As New CodeMemberMethod()

    With _method
      .Name = "Form_Load"
      .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
      .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))

      With .Statements
        Dim try_catch As New CodeTryCatchFinallyStatement

        With try_catch.TryStatements
          .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "PopulateList")))
          ' Calls are emitted in m_colControls order; a wrapper with no DBField, or with a field
          ' that is not a foreign key, adds nothing. For example, a combo named cboRegion bound to
          ' a foreign-key field yields a call to Me.Populate_cboRegion().
          For Each ctl As ControlWrapper In m_colControls
            If ctl.DBField IsNot Nothing Then
              If ctl.DBField.FOREIGN_KEY = True Then
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "Populate_" & ctl.Control.Name)))
              End If
            End If
          Next

        End With

        ' The SQL CE clause is added before the general one because the first matching catch wins;
        ' placed after System.Exception it would never run. The type is given as a name string, so
        ' only the generated project, not this builder, needs that assembly.
        Dim catchClause As New CodeCatchClause("ex", New CodeTypeReference("System.Data.SqlServerCe.SqlCeException"))
        With catchClause
          .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                                                          New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
        End With
        try_catch.CatchClauses.Add(catchClause)

        ' Reassigning the variable does not remove the first clause, which is already in
        ' CatchClauses. Both clauses show only the exception's Message in a message box.
        catchClause = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
        With catchClause
          .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Windows.Forms.MessageBox)), "Show"), _
                                                          New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ex"), "Message")))
        End With
        try_catch.CatchClauses.Add(catchClause)

        .Add(try_catch)


        ' Start state: only Insert is enabled, while Update, Delete and Cancel stay off;
        ' PopulateForm flips all four once a row is chosen.
        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnInsert"), "Enabled"), New CodePrimitiveExpression(True)))
        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), New CodePrimitiveExpression(False)))
        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnDelete"), "Enabled"), New CodePrimitiveExpression(False)))
        .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btnCancel"), "Enabled"), New CodePrimitiveExpression(False)))
      End With
    End With

    Return _method
  End Function
#End Region

#Region "PopulateForm Event Method"

  ''' <summary>
  ''' Builds PopulateForm(sender, e), which finds the data row for the focused list item by its
  ''' primary-key values, copies each bound column into its control, locks the key controls and
  ''' switches the buttons to edit mode.
  ''' </summary>
  Private Function method_PopulateForm_Ex() As CodeMemberMethod
    Dim _method As New CodeMemberMethod()

    With _method
      .Name = "PopulateForm"
      .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
      .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))
      ' FocusedItem is Nothing when no list item has focus; the method then returns before the
      ' key criteria read it.
      .Statements.Add(New CodeVariableDeclarationStatement(GetType(ListViewItem), "obj_ListViewItem", New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "FocusedItem")))
      .Statements.Add(New CodeConditionStatement(New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("obj_ListViewItem"), _
        CodeBinaryOperatorType.IdentityEquality, New CodePrimitiveExpression(Nothing)), New CodeMethodReturnStatement()))
      .Statements.Add(New CodeVariableDeclarationStatement(GetType(String), "_criteria", New CodePrimitiveExpression("")))

      ' strAddition exists only at build time: it is empty before the first key column and " and "
      ' after it, so the joining text is baked into each emitted string literal and the generated
      ' code never has to test for the first term.
      Dim strAddition As String = String.Empty
      For Each ctl As ControlWrapper In m_colControls
        If ctl.DBField IsNot Nothing Then
          ' Only primary-key fields add criteria, read from SubItems(ORDINAL_POSITION - 1); a key
          ' at ordinal 3 reads SubItems(2), which assumes the list columns follow the table's
          ' column order. With no key field, _criteria stays empty, and DataTable.Select with an
          ' empty filter returns every row.
          If ctl.DBField.PRIMARY_KEY = True Then
            .Statements.Add( _
              New CodeAssignStatement( _
                New CodeVariableReferenceExpression("_criteria"), _
                New CodeBinaryOperatorExpression( _
                  New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("_criteria"), CodeBinaryOperatorType.Add, New CodePrimitiveExpression(strAddition & ctl.DBField.COLUMN_NAME & "='")), _
                  CodeBinaryOperatorType.Add, _
                  New CodeBinaryOperatorExpression( _
                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                    New CodePropertyReferenceExpression( _
                      New CodeArrayIndexerExpression( _
                        New CodePropertyReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "FocusedItem"), "SubItems"), _
                        New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), _
                      "Text"), "Replace"), New CodePrimitiveExpression("'"), New CodePrimitiveExpression("''")), _
                    CodeBinaryOperatorType.Add, _
                    New CodePrimitiveExpression("'")))))
            strAddition = " and "
          End If

        End If

      Next

      ' Builds dr from the first row that the key criteria match in the first table of _ds. For
      ' example, key columns ID and CODE with list text "5" and "O'B" give ID='5' and
      ' CODE='O''B': single quotes in a value are doubled.
      .Statements.Add( _
        New CodeVariableDeclarationStatement( _
           GetType(DataRow), "dr", _
           New CodeArrayIndexerExpression( _
              New CodeMethodInvokeExpression( _
                 New CodeMethodReferenceExpression( _
                    New CodeArrayIndexerExpression( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("_ds"), "Tables"), _
                          New CodePrimitiveExpression(0)), _
                       "Select"), _
                 New CodeVariableReferenceExpression("_criteria")), _
              New CodePrimitiveExpression(0))))


      ' Every control assignment goes into this one If block, appended in m_colControls order;
      ' each reads dr at ORDINAL_POSITION - 1, the same zero-based index used for the list
      ' subitems.
      Dim ifStatement As New CodeConditionStatement()
      With ifStatement
        .Condition = New CodeBinaryOperatorExpression( _
          New CodeVariableReferenceExpression("obj_ListViewItem"), _
          CodeBinaryOperatorType.IdentityInequality, _
          New CodePrimitiveExpression(Nothing))
        For Each ctl As ControlWrapper In m_colControls
          If ctl.DBField IsNot Nothing Then

            ' Types are compared exactly, so a subclass of CheckBox or ComboBox falls through to
            ' the Text branch.
            If ctl.Control.GetType() Is GetType(CheckBox) Then
              Dim ifStatement2 As New CodeConditionStatement()
              With ifStatement2
                ' DBNull.ToString() gives an empty string, so a null column unchecks the box; any
                ' other text must be a form Boolean.Parse accepts, such as "True" or "false", or
                ' the generated code throws FormatException.
                .Condition = New CodeBinaryOperatorExpression( _
                        New CodeMethodInvokeExpression( _
                                   New CodeMethodReferenceExpression( _
                                         New CodeArrayIndexerExpression( _
                                                 New CodeVariableReferenceExpression("dr"), _
                                                 New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), _
                                         "ToString") _
                                   ), _
                        CodeBinaryOperatorType.IdentityInequality, _
                        New CodePrimitiveExpression("") _
                  )
                .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "Checked"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression(GetType(System.Boolean)), "Parse"), New CodeExpression() {New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), "ToString"))})))
                .FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "Checked"), New CodePrimitiveExpression(False)))

              End With

              .TrueStatements.Add(ifStatement2)
            ElseIf ctl.Control.GetType() Is GetType(ComboBox) Then
              ' The assignment is built once and then placed either directly in the If block or in
              ' the Else branch of the nullable check below.
              Dim comboStatement As CodeStatement = New CodeAssignStatement( _
              New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "SelectedValue"), New CodeMethodInvokeExpression( _
                     New CodeMethodReferenceExpression( _
                     New CodeArrayIndexerExpression( _
                     New CodeVariableReferenceExpression("dr"), _
                     New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), "ToString") _
                ))

              ' For nullable columns, an empty value clears the selection through SelectedIndex =
              ' -1 instead of assigning an empty string to SelectedValue. Non-nullable columns
              ' always assign the column text.
              If ctl.DBField.IS_NULLABLE = True Then

                Dim ifstate As New CodeConditionStatement()

                With ifstate
                  .Condition = New CodeBinaryOperatorExpression( _
                      New CodeMethodInvokeExpression( _
                               New CodeMethodReferenceExpression( _
                                     New CodeArrayIndexerExpression( _
                                             New CodeVariableReferenceExpression("dr"), _
                                             New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), _
                                     "ToString") _
                               ), _
                       CodeBinaryOperatorType.ValueEquality, _
                       New CodePrimitiveExpression("") _
                  )
                  With .TrueStatements
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "SelectedIndex"), New CodePrimitiveExpression(-1)))
                    .Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "SelectedIndex"), New CodePrimitiveExpression(-1)))
                  End With
                  .FalseStatements.Add(comboStatement)
                End With
                .TrueStatements.Add(ifstate)
              Else
                .TrueStatements.Add(comboStatement)
              End If
            Else
              ' Every other control type, TextBox included, receives the column text; a null
              ' column gives an empty string.
              .TrueStatements.Add( _
                    New CodeAssignStatement( _
                               New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "Text"), _
                                New CodeMethodInvokeExpression( _
                                   New CodeMethodReferenceExpression( _
                                         New CodeArrayIndexerExpression( _
                                                 New CodeVariableReferenceExpression("dr"), _
                                                 New CodePrimitiveExpression(ctl.DBField.ORDINAL_POSITION - 1)), _
                                         "ToString") _
                                      )))

            End If


            ' Key controls are locked after their values are filled, so the key of the shown
            ' record cannot be edited. Only ComboBox (Enabled) and TextBox (ReadOnly) get a lock;
            ' a key shown in any other control type stays editable.
            If ctl.DBField IsNot Nothing Then
              If ctl.DBField.PRIMARY_KEY = True Then
                If ctl.Control.GetType() Is GetType(ComboBox) Then
                  .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "Enabled"), New CodePrimitiveExpression(False)))
                ElseIf ctl.Control.GetType() Is GetType(TextBox) Then
                  .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(ctl.Control.Name), "ReadOnly"), New CodePrimitiveExpression(True)))
                End If
              End If
            End If

          End If

        Next
      End With


      .Statements.Add(ifStatement)


      ' Edit-mode buttons, the reverse of Form_Load's start state. These statements sit outside
      ' the If block, so they run after the row has been copied into the controls.
      .Statements.Add( _
               New CodeAssignStatement( _
                          New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnInsert"), "Enabled"), _
                  New CodePrimitiveExpression(False)))

      .Statements.Add( _
               New CodeAssignStatement( _
                          New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnUpdate"), "Enabled"), _
                  New CodePrimitiveExpression(True)))

      .Statements.Add( _
               New CodeAssignStatement( _
                          New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnDelete"), "Enabled"), _
                  New CodePrimitiveExpression(True)))


      .Statements.Add( _
               New CodeAssignStatement( _
                          New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnCancel"), "Enabled"), _
                  New CodePrimitiveExpression(True)))

      ' This call is emitted after the key-locking statements inside the If block, so anything
      ' UnLockControls(False) sets on those same controls is applied last.
      .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "UnLockControls"), New CodeExpression() {New CodePrimitiveExpression(False)}))


      ' The Update button's caption becomes "Edit".
      .Statements.Add( _
               New CodeAssignStatement( _
                          New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                  New CodePrimitiveExpression("Edit")))
    End With

    Return _method
  End Function

#End Region

#Region "Dispose Event Method"
  ''' <summary>
  ''' Builds Protected Overloads Overrides Sub Dispose(disposing As Boolean). Assigning Attributes
  ''' replaces the default flags, so the emitted access is Family (Protected) rather than the
  ''' default.
  ''' </summary>
  Private Function method_Dispose() As CodeMemberMethod
    Dim _method As New CodeMemberMethod()

    With _method
      .Name = "Dispose"
      .Attributes = MemberAttributes.Family Or MemberAttributes.Overloaded Or MemberAttributes.Override
      .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Boolean), "disposing"))

      Dim ifStatement As New CodeConditionStatement()
      With ifStatement
        .Condition = New CodeArgumentReferenceExpression("disposing")

        Dim ifStatement_INNER As New CodeConditionStatement()
        With ifStatement_INNER
          ' components is written here as an argument reference and below as a field reference
          ' with no target object; both print as the bare name, which resolves to a member of the
          ' generated class.
          .Condition = New CodeBinaryOperatorExpression( _
                  New CodeArgumentReferenceExpression("components"), _
                  CodeBinaryOperatorType.IdentityInequality, _
                  New CodePrimitiveExpression(Nothing))

          .TrueStatements.Add( _
                       New CodeMethodInvokeExpression( _
                              New CodeFieldReferenceExpression( _
                                     Nothing, _
                                     "components"), _
                                     "Dispose") _
                                    )
        End With


        .TrueStatements.Add(ifStatement_INNER)
      End With

      .Statements.Add(ifStatement)

      ' The base Dispose(disposing) call sits outside the If, so base cleanup runs whether
      ' disposing is True or False. The components container is disposed only when disposing is
      ' True and components is not Nothing.
      .Statements.Add( _
                    New CodeMethodInvokeExpression( _
                              New CodeBaseReferenceExpression(), _
                              "Dispose", _
                              New CodeArgumentReferenceExpression() {New CodeArgumentReferenceExpression("disposing")}))
    End With


    Return _method
  End Function
#End Region

End Class
