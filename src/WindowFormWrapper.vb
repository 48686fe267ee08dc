' Builds a CodeDom description of a Windows Forms class from a collection of ControlWrapper items
' and writes it to a source file. CreateWindowForm drives the work. For the GridOnTab template it
' may first append a tab control and two tab pages. ControlProperties then picks a layout routine
' by template, and those routines set each wrapped control's Size and Location and the form size
' in CommonProperty. Only after layout does CreateWindowForm declare a field per control, add the
' generated methods and pass the namespace to CodeDomUtil.Generate.
Imports System.CodeDom
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System.IO

Partial Public NotInheritable Class WindowFormWrapper
    ''' <summary>
    ''' Every loop reads items as ControlWrapper, so an item of any other type fails the conversion
    ''' at run time.
    ''' </summary>
    Private m_colControls As Collection
    Private m_oCommonProperty As CommonProperty

    Public Sub New()
        m_oCommonProperty = New CommonProperty
        m_colControls = New Collection
    End Sub

    Public Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal value As CommonProperty)
            m_oCommonProperty = value
        End Set
    End Property

    Public Property Controls() As Collection
        Get
            Return m_colControls
        End Get
        Set(ByVal value As Collection)
            m_colControls = value
        End Set
    End Property

    ''' <summary>
    ''' Flows input controls and buttons left to right in rows inside a 450-wide form, then sizes
    ''' the list view and tab control to cover the laid-out area.
    ''' </summary>
    Private Sub ControlSizeLocation_GridOnTab()

        ' The width of 450 is what the wrap checks test against; a height of 0 stands until the
        ' final height is set after the loop.
        CommonProperty.FormSize = New Size(450, 0)

        Dim intListHeight As Integer = 150
        Dim pt As Point = New Point(5, 5)

        Dim bHasButton As Boolean = False
        Dim mycontrol As ControlWrapper
        For Each mycontrol In m_colControls

            Select Case mycontrol.Control.GetType
                Case GetType(TextBox), _
                        GetType(ComboBox), _
                        GetType(CheckBox), _
                        GetType(PictureBox), _
                        GetType(Label)

                    mycontrol.Control.Size = New Size(100, 20)

                    ' Wraps to a new row when the control would pass the form width, e.g. at X=350
                    ' a 100-wide control gives 350+5+100=455>450, so Y grows by 25 and X returns
                    ' to 5.
                    If (pt.X + 5 + mycontrol.Control.Size.Width) > Me.CommonProperty.FormSize.Width Then
                        pt.Y += mycontrol.Control.Size.Height + 5
                        pt.X = 5
                    End If
                    mycontrol.Control.Location = pt
                    pt = LayoutWrapper.NextLocation(pt, mycontrol.Control.Size, Me.CommonProperty.FormSize.Width, 5)

                Case GetType(Button)
                    ' Only the first button starts the button row, at X=5 and Y equal to the
                    ' larger of 130 and pt.Y+30. For example, pt.Y=30 gives 130 and pt.Y=110 gives
                    ' 140. Later buttons continue on that row.
                    If Not bHasButton Then
                        bHasButton = True
                        pt.X = 5
                        If intListHeight - 20 < pt.Y + 30 Then
                            pt.Y = pt.Y + 30
                        Else
                            pt.Y = intListHeight - 20
                        End If
                    End If
                    mycontrol.Control.Size = New Size(75, 23)
                    If (pt.X + 5 + mycontrol.Control.Size.Width) > Me.CommonProperty.FormSize.Width Then
                        pt.Y += mycontrol.Control.Size.Height + 5
                        pt.X = 5
                    End If
                    mycontrol.Control.Location = pt
                    pt = LayoutWrapper.NextLocation(pt, mycontrol.Control.Size, Me.CommonProperty.FormSize.Width, 5)

            End Select

        Next

        ' Uses the 150-high list when the last row ends above it: pt.Y=100 gives 150>135, so the
        ' form is 195 high. Otherwise the form and list grow with pt.Y, e.g. pt.Y=200 gives form
        ' 265 and list 220. In both branches the list view is 420 wide and the tab control fills
        ' the form less 10 each way.
        If intListHeight > pt.Y + 35 Then
            Me.CommonProperty.FormSize = New Size(450, intListHeight + 45)
            For Each mycontrol In m_colControls
                If mycontrol.Control.GetType Is GetType(ListView) Then
                    mycontrol.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 30, intListHeight)
                    mycontrol.Control.Location = New Point(5, 5)
                ElseIf mycontrol.Control.GetType Is GetType(TabControl) Then
                    mycontrol.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 10, Me.CommonProperty.FormSize.Height - 10)
                    mycontrol.Control.Location = New Point(5, 5)
                End If
            Next
        Else
            Me.CommonProperty.FormSize = New Size(450, pt.Y + 65)
            For Each mycontrol In m_colControls
                If mycontrol.Control.GetType Is GetType(ListView) Then
                    mycontrol.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 30, pt.Y + 20)
                    mycontrol.Control.Location = New Point(5, 5)
                ElseIf mycontrol.Control.GetType Is GetType(TabControl) Then
                    mycontrol.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 10, Me.CommonProperty.FormSize.Height - 10)
                    mycontrol.Control.Location = New Point(5, 5)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Places the list view across the top at (5,5), 150 high, and flows the other controls from
    ''' Y=165 beneath it. The form height is taken from where the flow ends.
    ''' </summary>
    Private Sub ControlSizeLocation_GridOnTop()

        CommonProperty.FormSize = New Size(450, 0)
        Dim intListHeight As Integer = 150
        Dim ptStart As Point = New Point(5, intListHeight + 15)

        Dim bHasButton As Boolean = False
        Dim mycontrol As ControlWrapper
        For Each mycontrol In m_colControls

            Select Case mycontrol.Control.GetType
                Case GetType(TextBox), _
                        GetType(ComboBox), _
                        GetType(CheckBox), _
                        GetType(PictureBox), _
                        GetType(Label)

                    mycontrol.Control.Size = New Size(100, 20)

                    If (ptStart.X + 5 + mycontrol.Control.Size.Width) > Me.CommonProperty.FormSize.Width Then
                        ptStart.Y += mycontrol.Control.Size.Height + 5
                        ptStart.X = 5
                    End If
                    mycontrol.Control.Location = ptStart
                    ptStart = LayoutWrapper.NextLocation(ptStart, mycontrol.Control.Size, Me.CommonProperty.FormSize.Width, 5)

                Case GetType(Button)
                    If Not bHasButton Then
                        bHasButton = True
                        ptStart.X = 5
                        ' The first button drops 30 below the current row, with no minimum like
                        ' the GridOnTab layout has.
                        ptStart.Y = ptStart.Y + 30
                    End If
                    mycontrol.Control.Size = New Size(75, 23)
                    If (ptStart.X + 5 + mycontrol.Control.Size.Width) > Me.CommonProperty.FormSize.Width Then
                        ptStart.Y += mycontrol.Control.Size.Height + 5
                        ptStart.X = 5
                    End If
                    mycontrol.Control.Location = ptStart
                    ptStart = LayoutWrapper.NextLocation(ptStart, mycontrol.Control.Size, Me.CommonProperty.FormSize.Width, 5)
                Case GetType(ListView)
                    ' FormSize.Width is still 450 here, so the list view is 440 wide.
                    mycontrol.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 10, intListHeight)
                    mycontrol.Control.Location = New Point(5, 5)
            End Select

        Next

        ' The final height leaves 35 below the last placed row.
        Me.CommonProperty.FormSize = New Size(450, ptStart.Y + 35)

    End Sub

    ''' <summary>
    ''' Applies the template layout first; a template other than the two handled leaves sizes and
    ''' locations unchanged. It then adjusts behaviour by control type.
    ''' </summary>
    Private Sub ControlProperties()

        Select Case Me.CommonProperty.Template
            Case EnumTemplate.GridOnTop
                ControlSizeLocation_GridOnTop()
            Case EnumTemplate.GridOnTab
                ControlSizeLocation_GridOnTab()
        End Select

        Dim WControl As ControlWrapper
        For Each WControl In m_colControls
            ' AndAlso keeps wrappers without a DBField from being dereferenced; text boxes bound
            ' to Guid columns become read-only.
            If Not WControl.DBField Is Nothing AndAlso WControl.DBField.CLRType Is GetType(Guid) Then
                If WControl.Control.GetType Is GetType(TextBox) Then
                    CType(WControl.Control, TextBox).ReadOnly = True
                End If
            End If
            If WControl.Control.GetType Is GetType(ComboBox) Then
                ' DropDownList restricts the combo box to its listed items.
                CType(WControl.Control, ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
            End If
            If WControl.Control.GetType Is GetType(ListView) Then
                ' Lists allow a single whole-row selection in details view, and the selection
                ' stays visible when the list loses focus.
                CType(WControl.Control, ListView).MultiSelect = False
                CType(WControl.Control, ListView).FullRowSelect = True
                CType(WControl.Control, ListView).View = View.Details
                CType(WControl.Control, ListView).HideSelection = False
                CType(WControl.Control, ListView).GridLines = True
            End If
        Next

    End Sub

    Public Sub CreateWindowForm()

        ' Every generated type goes into the namespace Sample with these imports.
        Dim myNamespace As New CodeNamespace("Sample")

        With myNamespace
            .Imports.Add(New CodeNamespaceImport("System"))
            .Imports.Add(New CodeNamespaceImport("System.IO"))
            .Imports.Add(New CodeNamespaceImport("System.Windows.Forms"))
            .Imports.Add(New CodeNamespaceImport("Microsoft.VisualBasic"))
        End With

        ' The generated class takes FormName as its name, is public and inherits Form.
        Dim [myclass] As New CodeTypeDeclaration(Me.CommonProperty.FormName)

        With [myclass]
            .IsClass = True
            .TypeAttributes = Reflection.TypeAttributes.Public
            .BaseTypes.Add("System.Windows.Forms.Form")
        End With

        ' These are appended to Controls once, before layout, so ControlProperties can size the
        ' tab control.
        If Me.CommonProperty.Template = EnumTemplate.GridOnTab AndAlso Not Controls.Cast(Of ControlWrapper).Any(Function(c) c.Control.Name = "TabControl1") Then
            ' Testing for the name TabControl1 keeps a repeated call from appending a second tab
            ' set to Controls.
            Controls.Add(New ControlWrapper(New TabControl, "TabControl1"))
            Controls.Add(New ControlWrapper(New TabPage, "TabPage1", "Select"))
            Controls.Add(New ControlWrapper(New TabPage, "TabPage2", "Details"))
        End If

        ControlProperties()

        With [myclass].Members
            ' Three fixed fields come before the per-control fields.
            .Add(New CodeMemberField("System.ComponentModel.IContainer", "components"))
            .Add(New CodeMemberField("System.Data.DataSet", "ds"))
            .Add(New CodeMemberField("System.Data.DataSet", "_ds"))

            Dim mycontrol As ControlWrapper
            For Each mycontrol In m_colControls
                ' Each control's runtime type and Control.Name become the generated field's type
                ' and name.
                .Add(New CodeMemberField(mycontrol.Control.GetType, mycontrol.Control.Name))
                If mycontrol.Control.GetType Is GetType(PictureBox) Then
                    ' A PictureBox also gets a button field named btn plus its column name, so a
                    ' PictureBox wrapper needs a non-Nothing DBField here.
                    .Add(New CodeMemberField(GetType(Button), "btn" & mycontrol.DBField.COLUMN_NAME))
                End If
            Next
        End With

        With [myclass].Members
            .Add(method_Constructor())
            .Add(method_Initialize())
            .Add(method_Dispose())
            .Add(method_FormLoad())
            .Add(method_PopulateList())
            .Add(method_PopulateForm_Ex())
            .Add(method_insert())
            .Add(method_update())
            .Add(method_delete())
            .Add(method_cancel())
            .Add(method_refresh())
            .Add(method_isvalidform())

            ' The entry-point method is added only when the target language is CSharp.
            If Me.CommonProperty.Language = EnumLanguage.CSharp Then
                .Add(method_entrypoint())
            End If

            Dim mycontrol As ControlWrapper
            For Each mycontrol In m_colControls
                If mycontrol.Control.GetType Is GetType(PictureBox) Then
                    ' Adds the browse method that pairs each picture box with the button field
                    ' declared for it above.
                    .Add(method_BrowseImage(mycontrol.Control.Name, "btn" & mycontrol.DBField.COLUMN_NAME))
                End If
            Next

        End With

        ' These builders take the class declaration and add to it themselves rather than returning
        ' a member.
        method_ForeignKeys([myclass])
        method_KeyPress([myclass])
        method_UnLockControls([myclass])

        myNamespace.Types.Add([myclass])

        ' The output file is FormName plus the language's extension, placed under
        ' CommonProperty.Path.
        CodeDomUtil.Generate(Path.Combine(Me.CommonProperty.Path, Me.CommonProperty.FormName & CodeDomUtil.FileExtension(Me.CommonProperty.Language)), Me.CommonProperty.Language, myNamespace)

    End Sub

End Class
