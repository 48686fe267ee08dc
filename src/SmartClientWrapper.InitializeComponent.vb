' Builds, with CodeDOM, two members of a generated form class: a private InitializeComponent
' method and a public constructor. Both walk m_colControls, whose ControlWrapper items supply a
' live control (name, type, size, settings) and an optional DBField. The method emits statements
' that recreate those controls in source. InitializeComponent first instantiates every control,
' then sets their properties, then sizes the form and parents each control according to
' CommonProperty.Template. The constructor calls InitializeComponent before attaching event
' handlers. Each PictureBox gets a companion button named "btn" plus its field's COLUMN_NAME,
' which both methods create, place and wire.
Imports System.ComponentModel
Imports System.CodeDom
Imports System.CodeDom.Compiler

Partial Public NotInheritable Class SmartClientWrapper


    ''' <summary>
    ''' Returns the InitializeComponent method without adding it to any type. The order of its
    ''' statements matters: every object is created before any property or parent is set on it.
    ''' </summary>
    Private Function method_Initialize() As CodeMemberMethod
        Dim met As New CodeMemberMethod

        met.Name = "InitializeComponent"
        met.Attributes = MemberAttributes.Private

        ' The attribute is written by name, so the debugger steps over the generated method.
        met.CustomAttributes.Add(New CodeAttributeDeclaration("System.Diagnostics.DebuggerStepThrough"))

        ' Emits the assignment that creates a Container in the form's "components" field.
        met.Statements.Add(New CodeAssignStatement( _
            New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), "components"), _
            New CodeObjectCreateExpression(New CodeTypeReference(GetType(System.ComponentModel.Container)))))

        With met.Statements
            ' First pass only instantiates, so later statements that reference another control by
            ' name (for example, Panel1 or TabPage2 in Controls.Add) find it already created.
            For Each oCtrl As ControlWrapper In m_colControls
                .Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression(oCtrl.Control.Name), _
                    New CodeObjectCreateExpression(oCtrl.Control.GetType)))
                ' A PictureBox's companion button takes its name from DBField.COLUMN_NAME, read
                ' without a Nothing check. Every PictureBox wrapper therefore needs a DBField,
                ' here and in each later PictureBox branch.
                If oCtrl.Control.GetType Is GetType(PictureBox) Then
                    .Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME), _
                    New CodeObjectCreateExpression(GetType(Button))))
                End If
            Next
            'Create main menu
            .Add(New CodeAssignStatement( _
            New CodeVariableReferenceExpression("MainMenu1"), _
            New CodeObjectCreateExpression(GetType(MainMenu))))
            'Create the Input Panel
            .Add(New CodeAssignStatement( _
               New CodeVariableReferenceExpression("InputPanel1"), _
               New CodeObjectCreateExpression("Microsoft.WindowsCE.Forms.InputPanel")))

            ' Second pass sets properties. A comment holding the control's name heads each
            ' control's block of statements.
            For Each oCtrl As ControlWrapper In m_colControls
                .Add(New CodeCommentStatement(oCtrl.Control.Name))
                ' Every control except scroll bars, panels, tab controls and tab pages gets an
                ' 8-point Tahoma regular font. The FontStyle member is emitted as a variable
                ' reference whose dotted text is written verbatim into the source.
                If oCtrl.Control.GetType IsNot GetType(VScrollBar) AndAlso _
                oCtrl.Control.GetType IsNot GetType(Panel) AndAlso _
                oCtrl.Control.GetType IsNot GetType(TabControl) AndAlso _
                oCtrl.Control.GetType IsNot GetType(TabPage) Then
                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "Font"), _
                        New CodeObjectCreateExpression(GetType(Font), _
                        New CodePrimitiveExpression("Tahoma"), _
                        New CodePrimitiveExpression(8), _
                        New CodeVariableReferenceExpression("System.Drawing.FontStyle.Regular"))))

                End If

                ' The scroll bar's design-time Maximum, Minimum and Value are copied as literals.
                ' Value comes last, so it is assigned after both bounds are set.
                If oCtrl.Control.GetType Is GetType(VScrollBar) Then

                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "Maximum"), _
                        New CodePrimitiveExpression(CType(oCtrl.Control, VScrollBar).Maximum)))

                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "Minimum"), _
                        New CodePrimitiveExpression(CType(oCtrl.Control, VScrollBar).Minimum)))

                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "Value"), _
                        New CodePrimitiveExpression(CType(oCtrl.Control, VScrollBar).Value)))

                End If

                'Required for TEXTBOX
                If oCtrl.Control.GetType Is GetType(TextBox) Then

                    ' MaxLength and Multiline are copied from the design-time TextBox for every
                    ' TextBox, whether or not it has a DBField.
                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "MaxLength"), _
                        New CodePrimitiveExpression(CType(oCtrl.Control, TextBox).MaxLength)))

                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression(oCtrl.Control.Name), "Multiline"), _
                        New CodePrimitiveExpression(CType(oCtrl.Control, TextBox).Multiline)))

                    ' ReadOnly is copied only for a TextBox bound to a Guid field. TextBoxes bound
                    ' to other types keep the default.
                    If Not oCtrl.DBField Is Nothing AndAlso oCtrl.DBField.CLRType Is GetType(Guid) Then

                        .Add(New CodeAssignStatement( _
                            New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression(oCtrl.Control.Name), "ReadOnly"), _
                            New CodePrimitiveExpression(CType(oCtrl.Control, TextBox).ReadOnly)))

                    End If
                End If

                ' Applies to any control type whose field is an identity column, not only
                ' TextBoxes. Because it is emitted after the Guid case, True is the last ReadOnly
                ' assignment for such a TextBox.
                If Not oCtrl.DBField Is Nothing AndAlso oCtrl.DBField.IS_IDENTITY Then
                    .Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression(oCtrl.Control.Name), "ReadOnly"), _
                          New CodePrimitiveExpression(True)))
                End If

                'Required for LISTVIEW
                If oCtrl.Control.GetType Is GetType(ListView) Then
                    ' The View enum value is written as text through Enum.GetName. For example, a
                    ' ListView showing Details emits "View.Details".
                    .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression(oCtrl.Control.Name), "View"), _
                    New CodeVariableReferenceExpression("View." & System.Enum.GetName(GetType(View), CType(oCtrl.Control, ListView).View))))

                    .Add(New CodeAssignStatement( _
                   New CodePropertyReferenceExpression( _
                   New CodeVariableReferenceExpression(oCtrl.Control.Name), "FullRowSelect"), _
                   New CodePrimitiveExpression(CType(oCtrl.Control, ListView).FullRowSelect)))


                End If

                ' Text is copied for every control, including an empty caption, which becomes an
                ' empty string literal.
                .Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression( _
                       New CodeVariableReferenceExpression(oCtrl.Control.Name), "Text"), _
                       New CodePrimitiveExpression(oCtrl.Control.Text)))

                If oCtrl.Control.GetType Is GetType(PictureBox) Then

                    ' The companion button's caption is always "...", whatever the picture box's
                    ' text is.
                    .Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME), "Text"), _
                        New CodePrimitiveExpression("...")))


                End If

                ' Size and Location reproduce the design-time bounds as literals. For example,
                ' Width 100 and Height 20 emit New Size(100, 20).
                .Add(New CodeAssignStatement( _
                   New CodePropertyReferenceExpression( _
                      New CodeVariableReferenceExpression(oCtrl.Control.Name), "Size"), _
                      New CodeObjectCreateExpression(GetType(System.Drawing.Size), _
                      New CodePrimitiveExpression(oCtrl.Control.Width), _
                      New CodePrimitiveExpression(oCtrl.Control.Height))))

                .Add(New CodeAssignStatement( _
                   New CodePropertyReferenceExpression( _
                      New CodeVariableReferenceExpression(oCtrl.Control.Name), "Location"), _
                      New CodeObjectCreateExpression(GetType(System.Drawing.Point), _
                      New CodePrimitiveExpression(oCtrl.Control.Left), _
                      New CodePrimitiveExpression(oCtrl.Control.Top))))

                If oCtrl.Control.GetType Is GetType(PictureBox) Then

                    ' The browse button is 20 pixels wide, room for its caption, and matches the
                    ' picture box's height.
                    .Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME), "Size"), _
                          New CodeObjectCreateExpression(GetType(System.Drawing.Size), _
                          New CodePrimitiveExpression(20), _
                          New CodePrimitiveExpression(oCtrl.Control.Height))))


                    ' The button's X is the picture box's Left plus a fixed 102, not plus the
                    ' box's Width. For example, Left 60 puts the button at X 162, on the same Top.
                    .Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME), "Location"), _
                          New CodeObjectCreateExpression(GetType(System.Drawing.Point), _
                          New CodePrimitiveExpression(oCtrl.Control.Left + 100 + 2), _
                          New CodePrimitiveExpression(oCtrl.Control.Top))))




                End If

            Next
            ' An empty comment statement separates the control blocks from the form-level
            ' settings.
            .Add(New CodeCommentStatement(""))
            ' The form's client size comes from CommonProperty.FormSize, not from any control.
            .Add(New CodeAssignStatement( _
                     New CodePropertyReferenceExpression( _
                        New CodeThisReferenceExpression(), "ClientSize"), _
                        New CodeObjectCreateExpression(GetType(Size), _
                        New CodePrimitiveExpression(CommonProperty.FormSize.Width), _
                        New CodePrimitiveExpression(CommonProperty.FormSize.Height))))
            ' Attaches MainMenu1, created earlier in this method, as the form's menu.
            .Add(New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
               New CodeThisReferenceExpression(), "Menu"), _
               New CodeVariableReferenceExpression("MainMenu1")))
            .Add(New CodeCommentStatement(""))

            'Form Layout
            If CommonProperty.Template = EnumTemplate.GridOnTop Then

                ' With GridOnTop, only Panels and VScrollBars go directly on the form. Every other
                ' control, including any TabControl, TabPage or ListView, goes into Panel1.
                ' "Controls.Add" is emitted as a member name on the target, producing
                ' Panel1.Controls.Add(x). The expression is wrapped as a statement by the
                ' collection's Add.
                For Each oCtrl As ControlWrapper In m_colControls

                    If oCtrl.Control.GetType Is GetType(Panel) OrElse _
                       oCtrl.Control.GetType Is GetType(VScrollBar) Then
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeThisReferenceExpression, _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))
                    Else
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeVariableReferenceExpression("Panel1"), _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))

                        If oCtrl.Control.GetType Is GetType(PictureBox) Then
                            .Add(New CodeMethodInvokeExpression( _
                                       New CodeVariableReferenceExpression("Panel1"), _
                                       "Controls.Add", New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME)))
                        End If

                    End If
                Next
            Else

                ' With any other template, controls nest in tabs. Panels and VScrollBars go on the
                ' form, the TabControl goes into Panel1, TabPages go into TabControl1, a ListView
                ' goes into TabPage1, and all remaining controls go into TabPage2.
                For Each oCtrl As ControlWrapper In m_colControls

                    If oCtrl.Control.GetType Is GetType(Panel) OrElse _
                       oCtrl.Control.GetType Is GetType(VScrollBar) Then
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeThisReferenceExpression, _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))
                    ElseIf oCtrl.Control.GetType Is GetType(TabPage) Then
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeVariableReferenceExpression("TabControl1"), _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))
                    ElseIf oCtrl.Control.GetType Is GetType(TabControl) Then
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeVariableReferenceExpression("Panel1"), _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))
                    ElseIf oCtrl.Control.GetType Is GetType(ListView) Then
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeVariableReferenceExpression("TabPage1"), _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))
                    Else
                        .Add(New CodeMethodInvokeExpression( _
                                   New CodeVariableReferenceExpression("TabPage2"), _
                                   "Controls.Add", New CodeVariableReferenceExpression(oCtrl.Control.Name)))

                        ' The companion button goes into the same container as its picture box, so
                        ' the two stay side by side.
                        If oCtrl.Control.GetType Is GetType(PictureBox) Then
                            .Add(New CodeMethodInvokeExpression( _
                                       New CodeVariableReferenceExpression("TabPage2"), _
                                       "Controls.Add", New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME)))
                        End If

                    End If
                Next

            End If

        End With


        Return met

    End Function



    ''' <summary>
    ''' Returns a CodeConstructor, typed as its base CodeMemberMethod.
    ''' </summary>
    Private Function method_constructor() As CodeMemberMethod
        Dim met As New CodeConstructor()

        met.Attributes = MemberAttributes.Public

        ' InitializeComponent is called first because it creates the controls the handlers are
        ' attached to. Attaching a handler to a control that has not yet been created would fail
        ' at run time.
        met.Statements.Add(New CodeMethodInvokeExpression( _
            New CodeThisReferenceExpression(), "InitializeComponent"))

        With met
            ' The generated source names these targets and handlers (vScroll1, InputPanel1,
            ' lvwData, the insert, update, delete and cancel buttons, and their _Click methods) as
            ' plain strings. The generated class must declare them all for its source to compile.
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("vScroll1"), "ValueChanged", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "vScroll1_ValueChanged")))

            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("InputPanel1"), "EnabledChanged", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "InputPanel1_EnabledChanged")))

            .Statements.Add(New CodeAttachEventStatement(New CodeThisReferenceExpression(), "Load", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "Form_Load")))

            ' Selecting a row in lvwData runs PopulateForm, so selection changes refill the form's
            ' fields.
            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("lvwData"), "SelectedIndexChanged", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "PopulateForm")))

            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnInsert"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "btnInsert_Click")))

            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnUpdate"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "btnUpdate_Click")))

            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnDelete"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "btnDelete_Click")))

            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btnCancel"), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
            New CodeThisReferenceExpression(), "btnCancel_Click")))

            ' Only a TextBox bound to a field of a non-String, non-Guid, non-DateTime CLR type
            ' (for example Int32) gets a KeyPress handler, named after the control plus
            ' "_KeyPress". Controls without a DBField or CLRType are skipped.
            For Each oCtrl As ControlWrapper In m_colControls

                If Not oCtrl.DBField Is Nothing AndAlso Not oCtrl.DBField.CLRType Is Nothing Then
                    If oCtrl.Control.GetType Is GetType(TextBox) Then
                        If oCtrl.DBField.CLRType IsNot GetType(String) AndAlso _
                            oCtrl.DBField.CLRType IsNot GetType(Guid) AndAlso _
                            oCtrl.DBField.CLRType IsNot GetType(DateTime) Then
                            ' KeyPressEventHandler is referenced by its short name, so the
                            ' generated file must import its namespace.
                            .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression(oCtrl.Control.Name), "KeyPress", New CodeDelegateCreateExpression(New CodeTypeReference("KeyPressEventHandler"), _
                            New CodeThisReferenceExpression(), oCtrl.Control.Name & "_KeyPress")))
                        End If
                    End If
                End If

            Next

            ' Each PictureBox's companion button gets a Click handler named "btn" plus COLUMN_NAME
            ' plus "_Click", matching the button name used in InitializeComponent.
            For Each oCtrl As ControlWrapper In m_colControls
                If oCtrl.Control.GetType Is GetType(PictureBox) Then
                    .Statements.Add(New CodeAttachEventStatement(New CodeVariableReferenceExpression("btn" & oCtrl.DBField.COLUMN_NAME), "Click", New CodeDelegateCreateExpression(New CodeTypeReference("System.EventHandler"), _
                    New CodeThisReferenceExpression(), "btn" & oCtrl.DBField.COLUMN_NAME & "_Click")))
                End If
            Next

        End With

        Return met

    End Function


End Class
