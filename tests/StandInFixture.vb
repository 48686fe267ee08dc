''' <summary>
''' Starts the SQL Server stand-in on a free port with the tests' own schema.sql, once for all
''' tests, and stops it afterwards.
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

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oServer.Stop()
    End Sub

End Class

<CollectionDefinition("StandIn")>
Public NotInheritable Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
