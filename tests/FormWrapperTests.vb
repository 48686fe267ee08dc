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
End Class
