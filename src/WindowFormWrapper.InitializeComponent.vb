' Generates, as CodeDOM trees, a designer-style InitializeComponent method and a public
' constructor for a Windows Forms class, using the wrapped controls in m_colControls and the form
' settings in CommonProperty. InitializeComponent is built in phases: it creates every control,
' plus a "btn" & COLUMN_NAME button for each PictureBox, then suspends layout and copies property
' values from the live control instances. It then sets the client size, adds the controls to the
' form or to tab containers depending on the template, and resumes layout. The constructor calls
' InitializeComponent before wiring events, because the handlers attach to fields that call
' creates. The emitted statements refer to controls and handlers only by name, so those names must
' be declared in the generated class.
Imports System
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Resources

Partial Public NotInheritable Class WindowFormWrapper
#Region "   Variables declaration   "
#End Region

#Region "   Properties   "

    ''' <summary>
    ''' Returns a private method named InitializeComponent marked DebuggerStepThrough; each Add
    ''' appends one statement, so the order of the calls below is the order of the generated code.
    ''' </summary>
    Private Function method_Initialize() As CodeMemberMethod
        Dim objInitializeMethod As New CodeMemberMethod
        With objInitializeMethod
            .Name = "InitializeComponent"
            .Attributes = MemberAttributes.Private
            .CustomAttributes.Add(New CodeAttributeDeclaration("System.Diagnostics.DebuggerStepThrough"))
            ' Emits "Me.components = New Container", assigned through a field reference on Me.
            .Statements.Add(New CodeAssignStatement(New CodeFieldReferenceExpression(New CodeThisReferenceExpression, "components"), New CodeObjectCreateExpression(New CodeTypeReference(GetType(Container)))))
            'ControlWrapper
            Dim itmControl As ControlWrapper
            With .Statements
                ' This first pass only instantiates, so every variable exists before any property
                ' assignment below uses it. A PictureBox entry reads DBField.COLUMN_NAME here
                ' without a Nothing check, so such entries are expected to carry a DBField.
                For Each itmControl In m_colControls
                    'instantiate the controls
                    .Add(New CodeAssignStatement(New CodeVariableReferenceExpression(itmControl.Control.Name), New CodeObjectCreateExpression(itmControl.Control.GetType)))
                    'instantiate the associated button for browse objects
                    If itmControl.Control.GetType Is GetType(PictureBox) Then .Add(New CodeAssignStatement(New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME), New CodeObjectCreateExpression(GetType(Button))))
                Next

                ' Paired with the ResumeLayout(False) emitted at the end, so all the property and
                ' container assignments happen while layout is suspended.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression(), "SuspendLayout")))
                'set their properties
                For Each itmControl In m_colControls
                    ' Writes the control's name as a comment line in the generated source, heading
                    ' that control's block of assignments.
                    .Add(New CodeCommentStatement(New CodeComment(itmControl.Control.Name)))
                    ' The exact-type test (GetType Is) matches only TextBox itself, not
                    ' subclasses. The values are copied as literals from the design-time instance,
                    ' so a MaxLength of 50 becomes the constant 50.
                    If itmControl.Control.GetType Is GetType(TextBox) Then
                        .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "MaxLength"), _
                            New CodePrimitiveExpression(CType(itmControl.Control, TextBox).MaxLength)))
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "Multiline"), _
                             New CodePrimitiveExpression(CType(itmControl.Control, TextBox).Multiline)))
                        If Not itmControl.DBField Is Nothing Then
                            ' ReadOnly is copied from the instance only for Guid-typed fields.
                            ' Other TextBoxes keep the default unless the identity rule below
                            ' applies.
                            If itmControl.DBField.CLRType Is GetType(System.Guid) Then
                                .Add(New CodeAssignStatement( _
                                    New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "ReadOnly"), _
                                    New CodePrimitiveExpression(CType(itmControl.Control, TextBox).ReadOnly)))
                            End If
                        End If
                    End If
                    If Not itmControl.DBField Is Nothing Then
                        ' Identity columns are forced ReadOnly = True for any control type. A Guid
                        ' identity TextBox gets two ReadOnly assignments, and this later one,
                        ' True, is the value that holds.
                        If itmControl.DBField.IS_IDENTITY Then .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "ReadOnly"), _
                            New CodePrimitiveExpression(True)))
                    End If
                    If itmControl.Control.GetType Is GetType(ListView) Then
                        ' The View value is emitted as a name such as "View.Details", built with
                        ' Enum.GetName, so the generated code names the enum member rather than a
                        ' number.
                        .Add(New CodeAssignStatement( _
                              New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "View"), _
                              New CodeVariableReferenceExpression("View." & System.Enum.GetName(GetType(View), CType(itmControl.Control, ListView).View))))

                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "GridLines"), _
                             New CodePrimitiveExpression(CType(itmControl.Control, ListView).GridLines)))
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "HideSelection"), _
                             New CodePrimitiveExpression(CType(itmControl.Control, ListView).HideSelection)))
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "MultiSelect"), _
                             New CodePrimitiveExpression(CType(itmControl.Control, ListView).MultiSelect)))
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "FullRowSelect"), _
                             New CodePrimitiveExpression(CType(itmControl.Control, ListView).FullRowSelect)))
                    End If
                    ' Text is emitted for every control, including an empty string when the
                    ' instance has no text.
                    .Add(New CodeAssignStatement( _
                         New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "Text"), _
                         New CodePrimitiveExpression(itmControl.Control.Text)))
                    ' The browse button's caption is always the literal "...".
                    If itmControl.Control.GetType Is GetType(PictureBox) Then .Add(New CodeAssignStatement( _
                         New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME), "Text"), _
                         New CodePrimitiveExpression("...")))
                    ' Size and Location are copied from the instance's current Width/Height and
                    ' Left/Top, so the generated form reproduces the layout as it stands at
                    ' generation time.
                    .Add(New CodeAssignStatement( _
                         New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "Size"), _
                         New CodeObjectCreateExpression(GetType(System.Drawing.Size), New CodePrimitiveExpression(itmControl.Control.Width), New CodePrimitiveExpression(itmControl.Control.Height))))
                    .Add(New CodeAssignStatement( _
                         New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(itmControl.Control.Name), "Location"), _
                         New CodeObjectCreateExpression(GetType(Point), New CodePrimitiveExpression(itmControl.Control.Left), New CodePrimitiveExpression(itmControl.Control.Top))))
                    If itmControl.Control.GetType Is GetType(PictureBox) Then
                        'includes also the button's location calculation
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME), "Size"), _
                             New CodeObjectCreateExpression(GetType(System.Drawing.Size), New CodePrimitiveExpression(5), New CodePrimitiveExpression(itmControl.Control.Height))))
                        ' The button sits at a fixed offset of 102 from the picture's Left,
                        ' whatever the picture's width, and shares its Top. For example, a picture
                        ' at Left 120, Top 40 gives a button at (222, 40), 5 pixels wide and as
                        ' tall as the picture.
                        .Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME), "Location"), _
                             New CodeObjectCreateExpression(GetType(Point), New CodePrimitiveExpression(itmControl.Control.Left + 100 + 2), New CodePrimitiveExpression(itmControl.Control.Top))))
                    End If
                Next

                ' These empty comments act as blank separator lines around the ClientSize
                ' assignment in the generated source.
                .Add(New CodeCommentStatement(New CodeComment("")))
                ' ClientSize comes from CommonProperty.FormSize rather than from any control.
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression(New CodeThisReferenceExpression(), "ClientSize"), _
                    New CodeObjectCreateExpression(GetType(System.Drawing.Size), New CodePrimitiveExpression(Me.CommonProperty.FormSize.Width), New CodePrimitiveExpression(Me.CommonProperty.FormSize.Height))))
                .Add(New CodeCommentStatement(New CodeComment("")))

                ' In the GridOnTop template every control goes straight onto the form, each
                ' PictureBox followed immediately by its browse button.
                If Me.CommonProperty.Template = EnumTemplate.GridOnTop Then
                    'add all controls to the forms controls collection
                    For Each itmControl In m_colControls
                        .Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression, "Controls.Add", New CodeVariableReferenceExpression(itmControl.Control.Name)))
                        If itmControl.Control.GetType Is GetType(PictureBox) Then .Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression, "Controls.Add", New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME)))
                    Next
                Else
                    'add controls depending on type to their respective container
                    For Each itmControl In m_colControls
                        ' In any other template, controls are nested by type. TabPages go into
                        ' TabControl1, the TabControl onto the form, ListViews into TabPage1, and
                        ' everything else, browse buttons included, into TabPage2. These
                        ' containers are referenced by fixed names, so the collection must contain
                        ' controls with exactly those names.
                        If itmControl.Control.GetType Is GetType(TabPage) Then
                            .Add(New CodeMethodInvokeExpression(New CodeVariableReferenceExpression("TabControl1"), "Controls.Add", New CodeVariableReferenceExpression(itmControl.Control.Name)))
                        ElseIf itmControl.Control.GetType Is GetType(TabControl) Then
                            .Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression, "Controls.Add", New CodeVariableReferenceExpression(itmControl.Control.Name)))
                        ElseIf itmControl.Control.GetType Is GetType(ListView) Then
                            .Add(New CodeMethodInvokeExpression(New CodeVariableReferenceExpression("TabPage1"), "Controls.Add", New CodeVariableReferenceExpression(itmControl.Control.Name)))
                        Else
                            .Add(New CodeMethodInvokeExpression(New CodeVariableReferenceExpression("TabPage2"), "Controls.Add", New CodeVariableReferenceExpression(itmControl.Control.Name)))
                            If itmControl.Control.GetType Is GetType(PictureBox) Then .Add(New CodeMethodInvokeExpression(New CodeVariableReferenceExpression("TabPage2"), "Controls.Add", New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME)))
                        End If
                    Next
                End If
                ' ResumeLayout(False) lifts the suspension without forcing an immediate layout
                ' pass.
                .Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeThisReferenceExpression, "ResumeLayout"), New CodePrimitiveExpression(False)))
            End With

        End With
        Return objInitializeMethod
    End Function

    ''' <summary>
    ''' Builds the public constructor; a CodeConstructor is itself a CodeMemberMethod, so it can be
    ''' returned as one.
    ''' </summary>
    Private Function method_Constructor() As CodeMemberMethod

        Dim constructor As New CodeConstructor()
        constructor.Attributes = MemberAttributes.Public
        ' InitializeComponent must be invoked first, because the event hookups below reference
        ' lvwData and the buttons, which exist only after that call.
        constructor.Statements.Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression, "InitializeComponent"))
        With constructor
            ' Handlers are attached by fixed names (Form_Load, PopulateForm, btnInsert_Click and
            ' so on), so the generated class needs methods with those names and EventHandler
            ' signatures.
            .Statements.Add(New CodeAttachEventStatement(New CodeThisReferenceExpression, "Load", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "Form_Load")))
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("lvwData"), "SelectedIndexChanged", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "PopulateForm")))
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnInsert"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "btnInsert_Click")))
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnUpdate"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "btnUpdate_Click")))
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnDelete"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "btnDelete_Click")))
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnCancel"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "btnCancel_Click")))

            Dim itmControl As ControlWrapper
            For Each itmControl In m_colControls
                'text boxes key events
                If Not itmControl.DBField Is Nothing Then
                    ' A KeyPress handler is wired only for a TextBox whose field has a known
                    ' CLRType that is not String, Guid or Date. For example, an Int32 column bound
                    ' to txtAge gets txtAge_KeyPress, a String column gets none, and a field with
                    ' CLRType Nothing is skipped.
                    If (Not itmControl.DBField.CLRType Is Nothing) AndAlso _
                       itmControl.Control.GetType Is GetType(TextBox) AndAlso _
                       (itmControl.DBField.CLRType IsNot GetType(String)) AndAlso _
                       (itmControl.DBField.CLRType IsNot GetType(Guid)) AndAlso _
                       (itmControl.DBField.CLRType IsNot GetType(Date)) Then
                        ' The handler name is the control name with "_KeyPress" appended, and the
                        ' delegate type is written unqualified as KeyPressEventHandler, so the
                        ' generated file relies on System.Windows.Forms being imported.
                        .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression(itmControl.Control.Name), "KeyPress", New CodeDelegateCreateExpression(New CodeTypeReference("KeyPressEventHandler"), New CodeThisReferenceExpression, itmControl.Control.Name & "_KeyPress")))
                    End If
                End If
            Next
            'command buttons events
            For Each itmControl In m_colControls
                ' A second pass wires each PictureBox's browse button. Its Click handler is named
                ' "btn" & COLUMN_NAME & "_Click", which matches the button variable created in
                ' InitializeComponent.
                If itmControl.Control.GetType Is GetType(PictureBox) Then
                    .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btn" & itmControl.DBField.COLUMN_NAME), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), New CodeThisReferenceExpression, "btn" & itmControl.DBField.COLUMN_NAME & "_Click")))
                End If
            Next
        End With
        Return constructor
    End Function

#End Region

End Class
