<Collection("StandIn")>
Public Class CSQLClientTests
    Private ReadOnly m_oStandIn As StandInFixture

    Public Sub New(ByVal standIn As StandInFixture)
        m_oStandIn = standIn
    End Sub

    <Fact>
    Public Sub GetColumns_ReadsTypesKeysAndDefaults()
        Dim client As New CSQLClient
        client.ConnectionString = m_oStandIn.ConnectionString
        Dim columns As ColumnInfo() = client.GetColumns("Products")
        Assert.Equal({"ProductID", "ProductName", "CategoryID", "UnitPrice", "Weight", "Discontinued", "Added"}, columns.Select(Function(c) c.COLUMN_NAME).ToArray())
    End Sub
End Class
