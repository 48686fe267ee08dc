''' <summary>
''' One test per job, through Template.GenerateOutput as the example drives it.
''' </summary>
<Collection("StandIn")>
Public Class TemplateTests
    Private ReadOnly m_oStandIn As StandInFixture

    Public Sub New(ByVal standIn As StandInFixture)
        m_oStandIn = standIn
    End Sub

    ''' <summary>
    ''' Runs a full generation for Products into a fresh folder and returns that folder; with
    ''' buildAssociatedFiles left True, project and configuration files are written beside the class
    ''' files.
    ''' </summary>
    Private Function Generate(ByVal outputType As EnumOutputForm, ByVal language As EnumLanguage, ByVal template As EnumTemplate, Optional ByVal buildAssociatedFiles As Boolean = True) As String
        Dim settings As CommonProperty = m_oStandIn.NewSettings(outputType, language, template)
        Dim oTemplate As New Template
        oTemplate.CommonProperty = settings
        oTemplate.Controls = settings.Controls
        oTemplate.BuildAssociatedFiles = buildAssociatedFiles
        oTemplate.GenerateOutput()
        Return settings.Path
    End Function

    ''' <summary>
    ''' Bare file names in sorted order, so the listing can be compared with a fixed array whatever
    ''' order the directory returns.
    ''' </summary>
    Private Shared Function Files(ByVal path As String) As String()
        Return IO.Directory.GetFiles(path).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Shared Function Read(ByVal path As String, ByVal file As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(path, file))
    End Function

    <Fact>
    Public Sub WindowsFormsProject_CSharp_CompilesWithItsDataClass()
        Dim path As String = Generate(EnumOutputForm.WindowForm, EnumLanguage.CSharp, EnumTemplate.GridOnTop)
        ' Three files: the data class, the form and the C# project.
        Assert.Equal({"ProductsData.cs", "ProductsForm.cs", "ProductsProject.csproj"}, Files(path))

        Dim data As String = Read(path, "ProductsData.cs")
        Assert.Contains("public class ProductsData", data)
        ' The desktop data class uses SqlClient parameters and bracketed SQL, and joins categories
        ' for its display member.
        Assert.Contains("new System.Data.SqlClient.SqlParameter(""@ProductName"", SqlDbType.NVarChar)", data)
        Assert.Contains("string sSql = ""DELETE FROM [Products] WHERE [ProductID] = @ProductID"";", data)
        Assert.Contains("LEFT OUTER JOIN [categories] ON [Products].[CategoryID] = [categories].[categoryid]", data)
        Assert.Contains("public virtual System.Data.DataSet GetRecords(bool usejoinquery, string criteria)", data)
        Assert.Contains("public virtual System.Data.DataSet GetRecord(int ProductID)", data)

        Dim form As String = Read(path, "ProductsForm.cs")
        ' The form fills its grid from the join query with empty criteria, so every row is listed.
        Assert.Contains("ds = obj_ProductsData.GetRecords(true, """");", form)
        Assert.Contains("static void Main()", form)

        Dim project As String = Read(path, "ProductsProject.csproj")
        Assert.Contains("<CSHARP>", project)
        Assert.Contains("StartupObject=""Sample.ProductsForm""", project)
        Assert.Contains("<File RelPath=""ProductsForm.cs"" SubType=""Form"" BuildAction=""Compile"" />", project)
        Assert.Contains("<File RelPath=""ProductsData.cs"" SubType=""Code"" BuildAction=""Compile"" />", project)

        ' An empty result means mcs exited with code 0; otherwise the compiler's messages appear
        ' in the failure.
        Assert.Equal("", StandInFixture.CompileCSharp("-r:System.Data.dll -r:System.Drawing.dll -r:System.Windows.Forms.dll", IO.Path.Combine(path, "ProductsData.cs"), IO.Path.Combine(path, "ProductsForm.cs")))

        ' The data class runs against the stand-in: no criteria, Nothing or empty, adds no where.
        Dim compiled As CodeDom.Compiler.CompilerResults = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromFile(New CodeDom.Compiler.CompilerParameters({"System.dll", "System.Data.dll", "System.Xml.dll"}), IO.Path.Combine(path, "ProductsData.cs"))
        ' A second, in-process compile of the data class alone needs only System, System.Data and
        ' System.Xml; the instance is created by its full name in the Sample namespace.
        Dim dataObject As Object = compiled.CompiledAssembly.CreateInstance("Sample.ProductsData")
        ' Late-bound call on Object: both Nothing and "" as criteria must add no WHERE clause, so
        ' the first product row comes back.
        For Each criteria As String In {Nothing, ""}
            Dim ds As Data.DataSet = dataObject.GetRecords(False, criteria)
            Assert.Equal("Chai", ds.Tables(0).Rows(0)("ProductName"))
        Next
    End Sub

    <Fact>
    Public Sub WebFormsProject_CSharp_CompilesAndIsConfigured()
        ' A web project writes six files: the page, its code-behind, the data class, the project,
        ' its webinfo and web.config.
        Dim path As String = Generate(EnumOutputForm.WebForm, EnumLanguage.CSharp, EnumTemplate.GridOnTab)
        Assert.Equal({"ProductsData.cs", "ProductsForm.aspx", "ProductsForm.aspx.cs", "ProductsProject.csproj", "ProductsProject.csproj.webinfo", "web.config"}, Files(path))

        Dim project As String = Read(path, "ProductsProject.csproj")
        Assert.Contains("<CSHARP ProjectType=""Web"">", project)
        Assert.Contains("<File RelPath=""ProductsForm.aspx.cs"" DependentUpon=""ProductsForm.aspx"" SubType=""ASPXCodeBehind"" BuildAction=""Compile"" />", project)
        Assert.Contains("<File RelPath=""ProductsData.cs"" SubType=""Code"" BuildAction=""Compile"" />", project)
        Assert.Contains("<Reference Name=""System.Web"" AssemblyName=""System.Web"" />", project)
        Assert.Contains("URLPath=""http://localhost/ProductsProject/ProductsProject.csproj""", Read(path, "ProductsProject.csproj.webinfo"))
        Assert.Contains("<compilation debug=""true"" defaultLanguage=""c#"" />", Read(path, "web.config"))
        ' Lower-case "language" is raised before the check, so the page directive passes whichever
        ' case it writes.
        Assert.Contains("Language=""C#""", Read(path, "ProductsForm.aspx").Replace("language", "Language"))

        ' The data class and code-behind compile together against System.Web, with no Windows
        ' Forms reference.
        Assert.Equal("", StandInFixture.CompileCSharp("-r:System.Data.dll -r:System.Drawing.dll -r:System.Web.dll", IO.Path.Combine(path, "ProductsData.cs"), IO.Path.Combine(path, "ProductsForm.aspx.cs")))
    End Sub

    <Fact>
    Public Sub PocketPcProject_VB_UsesSqlServerCe()
        ' A VB device project writes a .vbdproj instead of a desktop project file.
        Dim path As String = Generate(EnumOutputForm.SmartDevice, EnumLanguage.VBDotNet, EnumTemplate.GridOnTop)
        Assert.Equal({"ProductsData.vb", "ProductsForm.vb", "ProductsProject.vbdproj"}, Files(path))

        Dim data As String = Read(path, "ProductsData.vb")
        Assert.Contains("Imports System.Data.SqlServerCe", data)
        ' The device connection string is the DataSource file path from the settings, not the
        ' server connection string.
        Assert.Contains("m_sConnectionString = ""\Program Files\Sample\Products.sdf""", data)
        Assert.Contains("New SqlCeParameter(""@ProductName"", SqlDbType.NVarChar)", data)
        ' Device SQL keeps names plain, with no brackets.
        Assert.Contains("Dim sSql As String = ""DELETE FROM Products WHERE ProductID = @ProductID""", data)
        Assert.Contains("If (String.IsNullOrEmpty(criteria) = false) Then", data)

        Assert.Contains("Public Class ProductsForm", Read(path, "ProductsForm.vb"))

        Dim project As String = Read(path, "ProductsProject.vbdproj")
        Assert.Contains("<EVisualBasic>", project)
        Assert.Contains("<Config Name=""Debug|Pocket PC"" />", project)
        Assert.Contains("Name=""System.Data.SqlServerCe""", project)
        ' The device project references SqlServerCe and must not reference InTheHand.
        Assert.DoesNotContain("InTheHand", project)
        Assert.Contains("<File RelPath=""ProductsForm.vb"" SubType=""Form"" BuildAction=""Compile"" />", project)
    End Sub

    <Fact>
    Public Sub WithoutAssociatedFiles_WritesTheClassFilesOnly()
        ' With associated files off, only the data class and the form are written, with no project
        ' file.
        Dim path As String = Generate(EnumOutputForm.WindowForm, EnumLanguage.VBDotNet, EnumTemplate.GridOnTab, False)
        Assert.Equal({"ProductsData.vb", "ProductsForm.vb"}, Files(path))
    End Sub
End Class
