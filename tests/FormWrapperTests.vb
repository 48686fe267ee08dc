''' <summary>
''' The three form wrappers on their own, fed the control list that the example builds; the
''' layouts place each control through LayoutWrapper.NextLocation.
''' </summary>
<Collection("StandIn")>
Public Class FormWrapperTests
    Private ReadOnly m_oStandIn As StandInFixture

    Public Sub New(ByVal standIn As StandInFixture)
        m_oStandIn = standIn
    End Sub

    Private Function Location(ByVal settings As CommonProperty, ByVal name As String) As Point
        Return StandInFixture.Control(settings, name).Location
    End Function

    ''' <summary>
    ''' Fields are 100x20, four to a 450-wide row, one gap of 5 apart; buttons 75x23 on a row of
    ''' their own.
    ''' </summary>
    <Theory>
    <InlineData(EnumTemplate.GridOnTop, 165, 270, 305)>
    <InlineData(EnumTemplate.GridOnTab, 5, 130, 195)>
    Public Sub WindowForm_LaysOutFieldsAndButtonsAndWritesTheForm(ByVal template As EnumTemplate, ByVal firstRow As Integer, ByVal buttonRow As Integer, ByVal formHeight As Integer)
        Dim settings As CommonProperty = m_oStandIn.NewSettings(EnumOutputForm.WindowForm, EnumLanguage.VBDotNet, template)
        Dim wrapper As New WindowFormWrapper With {.CommonProperty = settings, .Controls = settings.Controls}
        wrapper.CreateWindowForm()

        Assert.Equal(New Point(5, firstRow), Location(settings, "lblProductID"))
        Assert.Equal(New Point(110, firstRow), Location(settings, "txtProductID"))
        Assert.Equal(New Point(320, firstRow), Location(settings, "txtProductName"))
        Assert.Equal(New Point(5, firstRow + 25), Location(settings, "lblSupplierID"))
        Assert.Equal(New Point(5, buttonRow), Location(settings, "btnInsert"))
        Assert.Equal(New Point(245, buttonRow), Location(settings, "btnCancel"))
        Assert.Equal(New Size(450, formHeight), settings.FormSize)

        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(settings.Path, "ProductsForm.vb"))
        Assert.Contains("Public Class ProductsForm", code)
        Assert.Contains("Inherits System.Windows.Forms.Form", code)
        Assert.Contains("Public Overridable Sub Populate_cboCategoryID()", code)
        Assert.Equal(template = EnumTemplate.GridOnTab, code.Contains("TabControl1"))
    End Sub

    ''' <summary>
    ''' The device form is 246 wide: two fields to a row, buttons 50x20.
    ''' </summary>
    <Theory>
    <InlineData(EnumTemplate.GridOnTop, 115, 320, 355)>
    <InlineData(EnumTemplate.GridOnTab, 5, 210, 275)>
    Public Sub SmartDeviceForm_LaysOutFieldsAndButtonsAndWritesTheForm(ByVal template As EnumTemplate, ByVal firstRow As Integer, ByVal buttonRow As Integer, ByVal formHeight As Integer)
        Dim settings As CommonProperty = m_oStandIn.NewSettings(EnumOutputForm.SmartDevice, EnumLanguage.CSharp, template)
        Dim wrapper As New SmartClientWrapper With {.CommonProperty = settings, .Controls = settings.Controls}
        wrapper.CreateWindowForm()

        Assert.Equal(New Point(5, firstRow), Location(settings, "lblProductID"))
        Assert.Equal(New Point(110, firstRow), Location(settings, "txtProductID"))
        Assert.Equal(New Point(5, firstRow + 25), Location(settings, "lblProductName"))
        Assert.Equal(New Point(5, buttonRow), Location(settings, "btnInsert"))
        Assert.Equal(New Point(170, buttonRow), Location(settings, "btnCancel"))
        Assert.Equal(New Size(246, formHeight), settings.FormSize)

        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(settings.Path, "ProductsForm.cs"))
        Assert.Contains("public class ProductsForm : System.Windows.Forms.Form", code)
        Assert.Contains("lvwData", code)
    End Sub

    <Fact>
    Public Sub WebForm_WritesThePageAndItsCodeBehind()
        Dim settings As CommonProperty = m_oStandIn.NewSettings(EnumOutputForm.WebForm, EnumLanguage.VBDotNet, EnumTemplate.GridOnTop)
        Dim wrapper As New WebFormWrapper With {.CommonProperty = settings, .Controls = settings.Controls}
        wrapper.CreateWebForm()

        Dim page As String = IO.File.ReadAllText(IO.Path.Combine(settings.Path, "ProductsForm.aspx"))
        Assert.Contains("Codebehind=""ProductsForm.aspx.vb"" Inherits=""Sample.ProductsForm""", page)
        Assert.Contains("id =  ""dgData""", page)
        Assert.Contains("<asp:DropDownList  id =  ""ddlCategoryID""", page)
        Assert.Contains("<asp:CheckBox  id =  ""chkDiscontinued""", page)
        Assert.Contains("id =  ""btnInsert""", page)

        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(settings.Path, "ProductsForm.aspx.vb"))
        Assert.Contains("Inherits System.Web.UI.Page", code)
        Assert.Contains("Protected ddlCategoryID As DropDownList", code)
        Assert.Contains("Sub btnInsert_Click(", code)
    End Sub

    Private Function Generate(ByVal settings As CommonProperty) As String
        Dim oTemplate As New Template With {.CommonProperty = settings, .Controls = settings.Controls, .BuildAssociatedFiles = False}
        oTemplate.GenerateOutput()
        Return settings.Path
    End Function

    ''' <summary>
    ''' The text of one generated C# method, from its name to its closing brace.
    ''' </summary>
    Private Shared Function Method(ByVal code As String, ByVal name As String) As String
        Return Text.RegularExpressions.Regex.Match(code, "(void|bool) " & name & "\(.*?\n        }", Text.RegularExpressions.RegexOptions.Singleline).Value
    End Function

    ''' <summary>
    ''' Photos has a required Picture and a nullable Thumbnail: each picture box keeps its own
    ''' stream, file and array, saves only the bytes written, and only Picture is required; the
    ''' window form clears a picture whose value is null.
    ''' </summary>
    <Fact>
    Public Sub TwoPictureBoxes_WindowAndWebFormsCompile_EachImageIsSavedOnItsOwn()
        For Each outputType As EnumOutputForm In {EnumOutputForm.WindowForm, EnumOutputForm.SmartDevice}
            Dim formPath As String = Generate(m_oStandIn.NewSettings(outputType, EnumLanguage.CSharp, EnumTemplate.GridOnTop, "Photos"))
            Dim code As String = IO.File.ReadAllText(IO.Path.Combine(formPath, "ProductsForm.cs"))
            For Each handler As String In {"btnInsert_Click", "btnUpdate_Click"}
                Assert.Contains("if ((picThumbnail.Image != null)) {", Method(code, handler))
                Assert.Contains("obj_ProductsData.Thumbnail = ms.ToArray();", Method(code, handler))
            Next
            Assert.Contains("Please select an image for picture", Method(code, "IsValidForm"))
            Assert.DoesNotContain("thumbnail", Method(code, "IsValidForm"))
            If outputType = EnumOutputForm.WindowForm Then
                Assert.Contains("if ((dr[3] == System.DBNull.Value)) {", Method(code, "PopulateForm"))
                Assert.Equal("", StandInFixture.CompileCSharp("-r:System.Data.dll -r:System.Drawing.dll -r:System.Windows.Forms.dll", IO.Path.Combine(formPath, "ProductsData.cs"), IO.Path.Combine(formPath, "ProductsForm.cs")))
            Else
                Assert.Contains("btnPicture.Size = new System.Drawing.Size(20, 20);", code)
            End If
        Next

        Dim path As String = Generate(m_oStandIn.NewSettings(EnumOutputForm.WebForm, EnumLanguage.CSharp, EnumTemplate.GridOnTop, "Photos"))
        Assert.Equal("", StandInFixture.CompileCSharp("-r:System.Data.dll -r:System.Drawing.dll -r:System.Web.dll", IO.Path.Combine(path, "ProductsData.cs"), IO.Path.Combine(path, "ProductsForm.aspx.cs")))
        Dim populate As String = Method(IO.File.ReadAllText(IO.Path.Combine(path, "ProductsForm.aspx.cs")), "PopulateForm")
        Assert.Contains("fs.WriteByte(((byte[])(dr[3]))[i]);", populate)
        Assert.Contains("imgThumbnail.ImageUrl = (""imagefileThumbnail_"" + Session.SessionID);", populate)
    End Sub

    ''' <summary>
    ''' A row is found by its key text with quotes doubled, and only when a row is focused; a
    ''' text box that does not parse is reported by the handler's catch.
    ''' </summary>
    <Fact>
    Public Sub FormsFindTheRowByItsKey_AndParseInsideTheirTry()
        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(Generate(m_oStandIn.NewSettings(EnumOutputForm.WindowForm, EnumLanguage.CSharp, EnumTemplate.GridOnTop)), "ProductsForm.cs"))
        Assert.Contains(".SubItems[0].Text.Replace(""\'"", ""\'\'"")", Method(code, "PopulateForm"))
        For Each handler As String In {"btnInsert_Click", "btnUpdate_Click"}
            Assert.InRange(Method(code, handler).IndexOf("try {"), 0, Method(code, handler).IndexOf("decimal.Parse(txtUnitPrice.Text)"))
        Next

        code = IO.File.ReadAllText(IO.Path.Combine(Generate(m_oStandIn.NewSettings(EnumOutputForm.SmartDevice, EnumLanguage.CSharp, EnumTemplate.GridOnTop)), "ProductsForm.cs"))
        Dim populate As String = Method(code, "PopulateForm")
        Assert.Contains(".SubItems[0].Text.Replace(""\'"", ""\'\'"")", populate)
        Assert.InRange(populate.IndexOf("if ((obj_ListViewItem == null)) {"), 0, populate.IndexOf("lvwData.FocusedItem.SubItems"))
        For Each handler As String In {"btnInsert_Click", "btnUpdate_Click"}
            Assert.InRange(Method(code, handler).IndexOf("try {"), 0, Method(code, handler).IndexOf("decimal.Parse(txtUnitPrice.Text)"))
        Next
    End Sub

    ''' <summary>
    ''' A key shown in a control other than a text box, check box or combo box is read from its
    ''' Text, in the window and the device form alike.
    ''' </summary>
    <Theory>
    <InlineData(EnumOutputForm.WindowForm)>
    <InlineData(EnumOutputForm.SmartDevice)>
    Public Sub Delete_ReadsAKeyShownInAnotherControl(ByVal outputType As EnumOutputForm)
        Dim settings As CommonProperty = m_oStandIn.NewSettings(outputType, EnumLanguage.CSharp, EnumTemplate.GridOnTop)
        For Each wrapper As ControlWrapper In settings.Controls
            If wrapper.Control.Name = "txtProductID" Then wrapper.Control = New Label With {.Name = "lblProductIDValue"}
        Next
        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(Generate(settings), "ProductsForm.cs"))
        Assert.Contains("obj_ProductsData.ProductID = int.Parse(lblProductIDValue.Text);", Method(code, "btnDelete_Click"))
    End Sub

    ''' <summary>
    ''' The web form takes its values from the DataRow: a null dropdown value reads as "", and
    ''' RefreshForm clears a check box without touching its caption.
    ''' </summary>
    <Fact>
    Public Sub WebForm_NullDropdownClearsItsSelection_RefreshUnchecksCheckBoxes()
        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(Generate(m_oStandIn.NewSettings(EnumOutputForm.WebForm, EnumLanguage.CSharp, EnumTemplate.GridOnTop)), "ProductsForm.aspx.cs"))
        Assert.Contains("if ((dr[3].ToString() == """")) {", Method(code, "PopulateForm"))
        Assert.Contains("chkDiscontinued.Checked = false;", Method(code, "RefreshForm"))
        Assert.DoesNotContain("chkDiscontinued.Text", Method(code, "RefreshForm"))
    End Sub
End Class
