Imports System.Data

''' <summary>
''' Tests in the StandIn collection share one StandInFixture, which xUnit passes to the constructor,
''' and xUnit runs them one after another rather than in parallel.
''' </summary>
<Collection("StandIn")>
Public Class CSQLClientTests
    Private ReadOnly m_oStandIn As StandInFixture

    Public Sub New(ByVal standIn As StandInFixture)
        m_oStandIn = standIn
    End Sub

    ''' <summary>
    ''' Each call builds a new client pointed at the fixture's connection string, so no test leans
    ''' on state left by another.
    ''' </summary>
    Private Function Columns(ByVal tableName As String) As ColumnInfo()
        Dim client As New CSQLClient
        client.ConnectionString = m_oStandIn.ConnectionString
        Return client.GetColumns(tableName)
    End Function

    <Fact>
    Public Sub GetColumns_ReadsTypesKeysAndDefaultsInOrdinalOrder()
        Dim cols As ColumnInfo() = Columns("Products")

        Assert.Equal({"ProductID", "ProductName", "SupplierID", "CategoryID", "UnitPrice", "Weight", "Discontinued", "Added"}, cols.Select(Function(c) c.COLUMN_NAME).ToArray())
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8}, cols.Select(Function(c) c.ORDINAL_POSITION).ToArray())
        Assert.Equal({SqlDbType.Int, SqlDbType.NVarChar, SqlDbType.Int, SqlDbType.Int, SqlDbType.Money, SqlDbType.Decimal, SqlDbType.Bit, SqlDbType.DateTime}, cols.Select(Function(c) c.SqlDBType).ToArray())
        Assert.Equal({GetType(Integer), GetType(String), GetType(Integer), GetType(Integer), GetType(Decimal), GetType(Decimal), GetType(Boolean), GetType(DateTime)}, cols.Select(Function(c) c.CLRType).ToArray())

        Assert.True(cols(0).IS_IDENTITY AndAlso cols(0).PRIMARY_KEY AndAlso Not cols(0).IS_NULLABLE)
        Assert.False(cols.Skip(1).Any(Function(c) c.IS_IDENTITY OrElse c.PRIMARY_KEY))

        Assert.Equal(40, cols(1).MAXIMUM_LENGTH)
        Assert.False(cols(1).IS_NULLABLE)
        Assert.True(cols(3).IS_NULLABLE)
        ' These differ from the decimal default of 18 and 0, so they must come from the arguments
        ' of the declared type.
        Assert.Equal(10, cols(5).NUMERIC_PRECISION)
        Assert.Equal(2, cols(5).NUMERIC_SCALE)

        Assert.True(cols(6).HAS_DEFAULT)
        Assert.Contains("0", cols(6).DEFAULT_VALUE)
        Assert.False(cols(7).HAS_DEFAULT)

        ' Foreign keys in COleDbClient's form: lowercased, the table bracketed.
        Assert.True(cols(3).FOREIGN_KEY)
        Assert.Equal("categories", cols(3).FOREIGN_KEY_TABLE_NAME)
        Assert.Equal("categoryid", cols(3).FOREIGN_KEY_COLUMN_NAME)
        Assert.Equal("select categoryid from [categories]", cols(3).FOREIGN_KEY_QUERY)
        Assert.Equal("suppliers", cols(2).FOREIGN_KEY_TABLE_NAME)
        Assert.False(cols(1).FOREIGN_KEY)
    End Sub

    <Fact>
    Public Sub GetColumns_TableThatDoesNotExist_Throws()
        ' Assert.Throws passes only when the exception is exactly ArgumentException, so a subclass
        ' such as ArgumentNullException would fail the test.
        Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() Columns("NoSuchTable"))
        Assert.Contains("NoSuchTable", ex.Message)
    End Sub
End Class
