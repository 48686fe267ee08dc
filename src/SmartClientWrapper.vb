' Describes a Windows Forms class as a CodeDom graph and writes it out as source for the chosen
' language. CreateWindowForm builds the namespace and class, adds tab controls for the GridOnTab
' template, then calls ControlProperties, which appends a scroll bar and a panel, lays every
' wrapped control out for the template, and sets type-specific properties. It then emits one field
' per wrapped control plus the generated methods, and hands the namespace to CodeDomUtil.Generate.
' m_colControls is shared state that must hold ControlWrapper items before CreateWindowForm runs.
' Each call appends further helper controls to it, so a second call adds them again.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Drawing
Imports System.IO

Partial Public NotInheritable Class SmartClientWrapper
    ''' <summary>
    ''' Ordered ControlWrapper items; their order decides the order in which controls flow into rows
    ''' during layout.
    ''' </summary>
    Dim m_colControls As Collection
    ''' <summary>
    ''' Settings read everywhere: FormSize, Template, Language, ConnectionType, FormName and Path.
    ''' </summary>
    Dim m_oCommonProperty As CommonProperty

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

    ''' <summary>
    ''' The setter swaps the whole collection; every element must be a ControlWrapper because each
    ''' loop casts its items to that type.
    ''' </summary>
    Public Property Controls() As Collection
        Get
            Return m_colControls
        End Get
        Set(ByVal value As Collection)
            m_colControls = value
        End Set
    End Property

    ''' <summary>
    ''' Flows input controls into rows inside a form 246 wide. Buttons start a separate row near the
    ''' bottom of a 100-high reference area, then the form height and the ListView, TabControl,
    ''' scroll bar and panel sizes are fixed from where the flow ended.
    ''' </summary>
    Private Sub ControlSizeLocation_GridOnTab()
        'This function provide Size & Location of all the Control on the Form.

        Me.CommonProperty.FormSize = New Size(246, 0)
        ' Reference height used to place the button row and to choose between a fixed and a
        ' content-driven form height.
        Dim intListHeight As Integer = 100
        Dim pointForNextControl As New Point(5, 5)
        Dim bButtonsFirstCome As Boolean = False
        Dim ctr As ControlWrapper
        For Each ctr In m_colControls
            If ctr.Control.GetType Is GetType(TextBox) OrElse _
                ctr.Control.GetType Is GetType(ComboBox) OrElse _
                ctr.Control.GetType Is GetType(CheckBox) OrElse _
                ctr.Control.GetType Is GetType(PictureBox) OrElse _
                ctr.Control.GetType Is GetType(Label) Then
                ctr.Control.Size = New Size(100, 20)
                ' Wraps to a new row when the control would pass the form width. With width 100
                ' the test is X + 105 > 246, so X = 150 wraps to X = 5 and moves Y down 25.
                If pointForNextControl.X + 5 + ctr.Control.Size.Width > Me.CommonProperty.FormSize.Width Then
                    pointForNextControl.Y += ctr.Control.Size.Height + 5
                    pointForNextControl.X = 5
                End If
                ctr.Control.Location = pointForNextControl
                pointForNextControl = LayoutWrapper.NextLocation(pointForNextControl, ctr.Control.Size, Me.CommonProperty.FormSize.Width, 5)
            ElseIf ctr.Control.GetType Is GetType(Button) Then
                If Not bButtonsFirstCome Then
                    bButtonsFirstCome = True
                    pointForNextControl.X = 5
                    ' The first button snaps the row start to Y = 80 unless content already
                    ' reaches past Y = 50. For example, Y = 5 gives 80 < 35, false, so Y = 80; Y =
                    ' 55 gives 80 < 85, true, so Y = 85.
                    If intListHeight - 20 < pointForNextControl.Y + 30 Then
                        pointForNextControl.Y += 30
                    Else
                        pointForNextControl.Y = intListHeight - 20
                    End If
                End If
                ctr.Control.Size = New Size(50, 20)
                If pointForNextControl.X + 5 + ctr.Control.Size.Width > Me.CommonProperty.FormSize.Width Then
                    pointForNextControl.Y += ctr.Control.Size.Height + 5
                    pointForNextControl.X = 5
                End If
                ctr.Control.Location = pointForNextControl
                pointForNextControl = LayoutWrapper.NextLocation(pointForNextControl, ctr.Control.Size, Me.CommonProperty.FormSize.Width, 5)
            End If
        Next
        ' When the flow ended above Y = 65 the form height is fixed at 145. Otherwise it grows to
        ' Y + 65, and the ListView height follows the content as Y + 20.
        If intListHeight > pointForNextControl.Y + 35 Then '+35 is just for some space
            Me.CommonProperty.FormSize = New System.Drawing.Size(246, intListHeight + 45)
            For Each ctr In m_colControls
                If ctr.Control.GetType Is GetType(ListView) Then
                    ctr.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 30, intListHeight)
                    ctr.Control.Location = New Point(5, 5)
                ElseIf ctr.Control.GetType Is GetType(TabControl) Then
                    ' TabControl fills the form minus a 5-pixel margin on each side, e.g. 236 x
                    ' 135 in the fixed-height case.
                    ctr.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 10, Me.CommonProperty.FormSize.Height - 10)
                    ctr.Control.Location = New Point(5, 5)
                ElseIf ctr.Control.GetType Is GetType(VScrollBar) Then
                    ctr.Control.Size = New Size(12, 264)
                    ctr.Control.Location = New Point(224, 5)
                ElseIf ctr.Control.GetType Is GetType(Panel) Then
                    ctr.Control.Size = New Size(224, 402)
                    ctr.Control.Location = New Point(0, 0)
                End If
            Next ctr
        Else
            Me.CommonProperty.FormSize = New System.Drawing.Size(246, pointForNextControl.Y + 65)
            For Each ctr In m_colControls
                If ctr.Control.GetType Is GetType(ListView) Then
                    ctr.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 30, pointForNextControl.Y + 20)
                    ctr.Control.Location = New Point(5, 5)
                ElseIf ctr.Control.GetType Is GetType(TabControl) Then
                    ctr.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 10, Me.CommonProperty.FormSize.Height - 10)
                    ctr.Control.Location = New Point(5, 5)
                ElseIf ctr.Control.GetType Is GetType(VScrollBar) Then
                    ctr.Control.Size = New Size(12, 264)
                    ctr.Control.Location = New Point(224, 5)
                ElseIf ctr.Control.GetType Is GetType(Panel) Then
                    ctr.Control.Size = New Size(224, 402)
                    ctr.Control.Location = New Point(0, 0)
                End If
            Next ctr
        End If
        ctr = Nothing
    End Sub

    ''' <summary>
    ''' The list sits at the top at (5,5), 100 high, and input controls flow below it starting at Y
    ''' = 115. Buttons follow on their own row 30 lower. Only FormSize.Width matters during the
    ''' loop, and the height is replaced at the end.
    ''' </summary>
    Private Sub ControlSizeLocation_GridOnTop()
        'This function provide Size & Location of all the Control on the Form.

        Me.CommonProperty.FormSize = New Size(246, 612)
        Dim intListHeight As Integer = 100
        ' Start Y is the list top 5 plus its height 100 plus a 10 gap.
        Dim pointForNextControl As New Point(5, intListHeight + 15)
        Dim bButtonsFirstCome As Boolean = False
        Dim ctr As ControlWrapper
        For Each ctr In m_colControls
            If ctr.Control.GetType Is GetType(TextBox) OrElse _
                ctr.Control.GetType Is GetType(ComboBox) OrElse _
                ctr.Control.GetType Is GetType(CheckBox) OrElse _
                ctr.Control.GetType Is GetType(PictureBox) OrElse _
                ctr.Control.GetType Is GetType(Label) Then
                ctr.Control.Size = New Size(100, 20)
                If pointForNextControl.X + 5 + ctr.Control.Size.Width > Me.CommonProperty.FormSize.Width Then
                    pointForNextControl.Y += ctr.Control.Size.Height + 5
                    pointForNextControl.X = 5
                End If
                ctr.Control.Location = pointForNextControl
                pointForNextControl = LayoutWrapper.NextLocation(pointForNextControl, ctr.Control.Size, Me.CommonProperty.FormSize.Width, 5)
            ElseIf ctr.Control.GetType Is GetType(Button) Then
                If Not bButtonsFirstCome Then
                    bButtonsFirstCome = True
                    pointForNextControl.X = 5
                    ' The first button forces a new row 30 below the current one; later buttons
                    ' only wrap on width.
                    pointForNextControl.Y += 30
                End If
                ctr.Control.Size = New Size(50, 20)
                If pointForNextControl.X + 5 + ctr.Control.Size.Width > Me.CommonProperty.FormSize.Width Then
                    pointForNextControl.Y += ctr.Control.Size.Height + 5
                    pointForNextControl.X = 5
                End If
                ctr.Control.Location = pointForNextControl
                pointForNextControl = LayoutWrapper.NextLocation(pointForNextControl, ctr.Control.Size, Me.CommonProperty.FormSize.Width, 5)
            ElseIf ctr.Control.GetType Is GetType(ListView) Then
                ' List width is form width minus 30, i.e. 216, leaving room for the scroll bar
                ' placed at X = 224.
                ctr.Control.Size = New Size(Me.CommonProperty.FormSize.Width - 30, intListHeight)
                ctr.Control.Location = New Point(5, 5)
            ElseIf ctr.Control.GetType Is GetType(VScrollBar) Then
                ctr.Control.Size = New Size(12, 264)
                ctr.Control.Location = New Point(224, 5)
            ElseIf ctr.Control.GetType Is GetType(Panel) Then
                ctr.Control.Size = New Size(224, 402)
                ctr.Control.Location = New Point(0, 0)
            End If
        Next
        ctr = Nothing
        ' Final height comes from the next-location point after the last placed control, so more
        ' rows give a taller form.
        Me.CommonProperty.FormSize = New Size(246, pointForNextControl.Y + 35) '+35 is just for some space
    End Sub

    ''' <summary>
    ''' The scroll bar and panel are added before layout runs so the layout methods size them
    ''' alongside the user's controls. Special properties are applied only after sizes are set.
    ''' </summary>
    Private Sub ControlProperties()
        'Add the vScrollBar & Panel control for scrolling effect at First
        m_colControls.Add(New ControlWrapper(New VScrollBar, "vScroll1"))
        m_colControls.Add(New ControlWrapper(New Panel, "Panel1"))
        ' Any other template value skips layout and leaves controls at their default size and
        ' location.
        Select Case Me.CommonProperty.Template
            Case EnumTemplate.GridOnTop
                ControlSizeLocation_GridOnTop()
            Case EnumTemplate.GridOnTab
                ControlSizeLocation_GridOnTab()
        End Select

        Dim ctr As ControlWrapper
        For Each ctr In m_colControls
            'set readonly for guid type!
            If Not ctr.DBField Is Nothing Then
                ' Text boxes bound to Guid columns become read-only; the DBField null check lets
                ' helper controls without a field pass through.
                If ctr.DBField.CLRType Is GetType(Guid) Then
                    If ctr.Control.GetType Is GetType(TextBox) Then
                        CType(ctr.Control, TextBox).ReadOnly = True
                    End If
                End If
            End If
            'set special properties for some special control
            If ctr.Control.GetType Is GetType(ListView) Then
                CType(ctr.Control, ListView).FullRowSelect = True
                CType(ctr.Control, ListView).View = View.Details
            ElseIf ctr.Control.GetType Is GetType(VScrollBar) Then
                ' Scroll range runs from 1 to 80 and starts at the top value 1.
                CType(ctr.Control, VScrollBar).Maximum = 80
                CType(ctr.Control, VScrollBar).Minimum = 1
                CType(ctr.Control, VScrollBar).Value = 1
            End If
        Next
        ctr = Nothing
    End Sub

    ''' <summary>
    ''' Must run after Controls and CommonProperty are filled. The order below matters: tab controls
    ''' are added before ControlProperties so layout can size them, and fields are emitted only
    ''' after every control exists.
    ''' </summary>
    Public Sub CreateWindowForm()
        Dim cn As New CodeNamespace("Sample")
        With cn
            .Imports.Add(New CodeNamespaceImport("System"))
            .Imports.Add(New CodeNamespaceImport("System.Windows.Forms"))
            .Imports.Add(New CodeNamespaceImport("System.Data.SqlServerCe"))
            ' The extra import is added only for the OleDb provider.
            If Me.CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb Then
                .Imports.Add(New CodeNamespaceImport("InTheHand.Data.Adoce"))
            End If
        End With

        Dim ctd As New CodeTypeDeclaration(Me.CommonProperty.FormName)
        With ctd
            .IsClass = True
            .TypeAttributes = System.Reflection.TypeAttributes.Public
            .BaseTypes.Add("System.Windows.Forms.Form")
        End With
        If Me.CommonProperty.Template = EnumTemplate.GridOnTab Then
            Controls.Add(New ControlWrapper(New TabControl, "TabControl1"))
            ' The third argument is the caption shown on the page; TabPages match no layout
            ' branch, so they keep their default size.
            Controls.Add(New ControlWrapper(New TabPage, "TabPage1", "Select"))
            Controls.Add(New ControlWrapper(New TabPage, "TabPage2", "Details"))
        End If

        Me.ControlProperties()

        With ctd.Members
            .Add(New CodeMemberField("System.ComponentModel.IContainer", "components"))
            .Add(New CodeMemberField("System.Data.DataSet", "ds"))
            .Add(New CodeMemberField("System.Data.DataSet", "_ds"))
            'Add Controls
            For Each oControlWrapper As ControlWrapper In m_colControls
                ' Each wrapped control becomes a field of its own runtime type, named after
                ' Control.Name.
                .Add(New CodeMemberField(oControlWrapper.Control.GetType, oControlWrapper.Control.Name))
                If oControlWrapper.Control.GetType Is GetType(PictureBox) Then
                    ' A PictureBox gets a companion button named "btn" plus its column name, so
                    ' PictureBox wrappers need a non-null DBField.
                    .Add(New CodeMemberField(GetType(Button), "btn" & oControlWrapper.DBField.COLUMN_NAME))
                End If
            Next
            .Add(New CodeMemberField(GetType(MainMenu), "MainMenu1"))
            .Add(New CodeMemberField("Microsoft.WindowsCE.Forms.InputPanel", "InputPanel1"))
        End With
        With ctd.Members
            'Add Methods
            .Add(method_constructor())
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
            .Add(method_InputPanel1_EnabledChanged())
            .Add(method_vScroll1_ValueChanged())
            ' The entry-point method is emitted only for C# output.
            If Me.CommonProperty.Language = EnumLanguage.CSharp Then
                .Add(method_entrypoint())
            End If
            For Each ctr As ControlWrapper In m_colControls
                If ctr.Control.GetType Is GetType(PictureBox) Then
                    ' The browse method is given both names so it can pair the picture box with
                    ' the button created for it in the field loop.
                    .Add(method_BrowseImage(ctr.Control.Name, "btn" & ctr.DBField.COLUMN_NAME))
                End If
            Next
        End With

        ' These helpers receive the class declaration and add their own members to it.
        method_ForeignKeys(ctd)
        method_KeyPress(ctd)
        method_UnLockControls(ctd)
        cn.Types.Add(ctd) 'Add Class in namespace
        ' The output file is Path combined with FormName plus the extension for the selected
        ' language.
        CodeDomUtil.Generate(System.IO.Path.Combine(Me.CommonProperty.Path, Me.CommonProperty.FormName & CodeDomUtil.FileExtension(Me.CommonProperty.Language)), Me.CommonProperty.Language, cn)
    End Sub

End Class
