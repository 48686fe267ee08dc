''' <summary>
''' Starts the SQL Server stand-in on a free port with the tests' own schema.sql, once for all
''' tests, and stops it afterwards. Each test writes into a folder of its own.
''' </summary>
Public NotInheritable Class StandInFixture
    Implements IDisposable

    Private ReadOnly m_oServer As SqlServerStandIn.TdsServer

    Public Sub New()
        m_oServer = New SqlServerStandIn.TdsServer(0, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        m_oServer.Start()
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return "Data Source=127.0.0.1," & m_oServer.Port & ";Initial Catalog=Shop;User ID=sa;Password=stand-in"
        End Get
    End Property

    ''' <summary>
    ''' Settings as the example fills them, for the Products table unless another is named,
    ''' writing into a new folder.
    ''' </summary>
    Public Function NewSettings(ByVal outputType As EnumOutputForm, ByVal language As EnumLanguage, ByVal template As EnumTemplate, Optional ByVal tableName As String = "Products") As CommonProperty
        Dim settings As New CommonProperty
        With settings
            .ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT
            .ConnectionString = ConnectionString
            .DataSource = "\Program Files\Sample\Products.sdf"
            .TableName = tableName
            .DALClassName = "ProductsData"
            .FormName = "ProductsForm"
            .ProjectFileName = "ProductsProject"
            .Path = IO.Path.Combine(IO.Path.GetTempPath(), "codestarter-" & Guid.NewGuid().ToString("N"))
            .OutputType = outputType
            .Language = language
            .Template = template
            .HideColumns = New Integer() {}
            .HideColumnsNewIndex = ""
            .Controls = Codestarter.Example.Program.BuildControls(ConnectionString, tableName)
        End With
        IO.Directory.CreateDirectory(settings.Path)
        Return settings
    End Function

    Public Shared Function Control(ByVal settings As CommonProperty, ByVal name As String) As System.Windows.Forms.Control
        For Each wrapper As ControlWrapper In settings.Controls
            If wrapper.Control.Name = name Then Return wrapper.Control
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compiles generated C# with Mono's C# compiler; the compiler's messages when it fails.
    ''' </summary>
    Public Shared Function CompileCSharp(ByVal references As String, ByVal ParamArray files As String()) As String
        Dim info As New ProcessStartInfo("mcs", "-target:library -nowarn:162,168,219 -out:" & IO.Path.GetTempFileName() & ".dll " & references & " """ & String.Join(""" """, files) & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using compiler As Process = Process.Start(info)
            Dim output As String = compiler.StandardOutput.ReadToEnd()
            compiler.WaitForExit()
            Return If(compiler.ExitCode = 0, "", output)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oServer.Stop()
    End Sub

End Class

<CollectionDefinition("StandIn")>
Public NotInheritable Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
