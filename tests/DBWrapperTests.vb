Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports PROVIDER = Codestarter.DBWrapper.PROVIDER_TYPE
Imports SQL = Codestarter.DBWrapper.EnumSQLString

''' <summary>
''' The collection attribute hands every test here the one StandInFixture that xUnit creates for the
''' "StandIn" collection, so the server starts once and these tests do not run in parallel with the
''' other classes in that collection.
''' </summary>
<Collection("StandIn")>
Public Class DBWrapperTests
    Private ReadOnly m_oStandIn As StandInFixture

    Public Sub New(ByVal standIn As StandInFixture)
        m_oStandIn = standIn
    End Sub

    ''' <summary>
    ''' Builds SQL for the Products table through the SQL client provider; the desktop flag and its
    ''' negation go to the last two arguments, so one switch picks the bracketed desktop form (True)
    ''' or the plain device form (False), and a missing hidden list hides no column.
    ''' </summary>
    Private Function Query(ByVal kind As SQL, Optional ByVal hidden As String() = Nothing, Optional ByVal desktop As Boolean = True) As String
        Return DBWrapper.GetSQLQuery(PROVIDER.PROVIDER_SQLCLIENT, m_oStandIn.ConnectionString, kind, "Products", hidden, desktop, Not desktop)
    End Function

    Private Function Fill(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Dim adapter As New SqlDataAdapter(sql, m_oStandIn.ConnectionString)
        adapter.Fill(dt)
        Return dt
    End Function

    <Fact>
    Public Sub GetSQLQuery_EachStatementNamesItsColumnsAndKey()
        ' Insert and Update leave out the key ProductID from their column lists; Update, Delete
        ' and the criteria select name it only in the WHERE clause.
        Assert.Equal("INSERT INTO [Products] ([ProductName], [SupplierID], [CategoryID], [UnitPrice], [Weight], [Discontinued], [Added]) VALUES (@ProductName, @SupplierID, @CategoryID, @UnitPrice, @Weight, @Discontinued, @Added)", Query(SQL.Insert))
        Assert.Equal("UPDATE [Products] SET [ProductName] = @ProductName, [SupplierID] = @SupplierID, [CategoryID] = @CategoryID, [UnitPrice] = @UnitPrice, [Weight] = @Weight, [Discontinued] = @Discontinued, [Added] = @Added WHERE [ProductID] = @ProductID", Query(SQL.Update))
        Assert.Equal("DELETE FROM [Products] WHERE [ProductID] = @ProductID", Query(SQL.Delete))
        Assert.Equal("SELECT [ProductID], [ProductName], [SupplierID], [CategoryID], [UnitPrice], [Weight], [Discontinued], [Added] FROM [Products] WHERE [ProductID] = @ProductID", Query(SQL.SelectQueryWithCriteria))

        ' The plain select runs on the stand-in and gives the columns in ordinal order.
        Dim dt As DataTable = Fill(Query(SQL.SelectQuery))
        ' Column order here must be the table's ordinal order, ProductID first and Added last, for
        ' the join test's appended columns to line up.
        Assert.Equal("ProductID,ProductName,SupplierID,CategoryID,UnitPrice,Weight,Discontinued,Added", String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        Assert.Equal("Chai", dt.Rows(0)("ProductName"))
    End Sub

    <Fact>
    Public Sub GetSQLQuery_HiddenColumnsLeftOutOfInsertAndUpdate_DeviceNamesPlain()
        ' Both hidden names leave the column and the parameter lists, while the key ProductID
        ' still appears in Update's WHERE.
        Dim hidden As String() = {"Weight", "Added"}
        Assert.Equal("INSERT INTO Products (ProductName, SupplierID, CategoryID, UnitPrice, Discontinued) VALUES (@ProductName, @SupplierID, @CategoryID, @UnitPrice, @Discontinued)", Query(SQL.Insert, hidden, False))
        Assert.Equal("UPDATE Products SET ProductName = @ProductName, SupplierID = @SupplierID, CategoryID = @CategoryID, UnitPrice = @UnitPrice, Discontinued = @Discontinued WHERE ProductID = @ProductID", Query(SQL.Update, hidden, False))
    End Sub

    <Fact>
    Public Sub SelectQuery_JoinsEachForeignKeysDisplayMember_DesktopAndDeviceRunOnTheStandIn()
        ' The last argument holds one display member per foreign key, split on "|" and taken in
        ' key order: CompanyName for SupplierID, CategoryName for CategoryID; the two Boolean
        ' flags pick desktop (True, False) or device (False, True).
        Dim desktop As String = DBWrapper.SelectQuery(PROVIDER.PROVIDER_SQLCLIENT, m_oStandIn.ConnectionString, "Products", Nothing, True, False, "CompanyName|CategoryName")
        Dim device As String = DBWrapper.SelectQuery(PROVIDER.PROVIDER_SQLCLIENT, m_oStandIn.ConnectionString, "Products", Nothing, False, True, "CompanyName|CategoryName")

        ' The desktop form wraps the first join in parentheses before adding the second; the
        ' device form chains both joins without them.
        Assert.EndsWith("FROM ([Products] LEFT OUTER JOIN [suppliers] ON [Products].[SupplierID] = [suppliers].[supplierid]) LEFT OUTER JOIN [categories] ON [Products].[CategoryID] = [categories].[categoryid]", desktop)
        Assert.EndsWith("FROM Products LEFT OUTER JOIN suppliers ON Products.SupplierID = suppliers.supplierid LEFT OUTER JOIN categories ON Products.CategoryID = categories.categoryid", device)

        For Each sql As String In {desktop, device}
            Dim dt As DataTable = Fill(sql)
            Assert.Equal("ProductID,ProductName,SupplierID,CategoryID,UnitPrice,Weight,Discontinued,Added,CompanyName,CategoryName", String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            Assert.Equal({"Chai", "Exotic Liquids", "Beverages"}, {dt.Rows(0)("ProductName"), dt.Rows(0)("CompanyName"), dt.Rows(0)("CategoryName")})
        Next
    End Sub

    <Fact>
    Public Sub SelectQuery_ForeignKeyWithoutDisplayMember_IsNotJoined()
        ' An empty first segment gives SupplierID no display member, so no suppliers join is made,
        ' while the second segment still pairs CategoryName with CategoryID.
        Dim sql As String = DBWrapper.SelectQuery(PROVIDER.PROVIDER_SQLCLIENT, m_oStandIn.ConnectionString, "Products", Nothing, True, False, "|CategoryName")
        Assert.DoesNotContain("suppliers", sql)
        Assert.EndsWith("FROM [Products] LEFT OUTER JOIN [categories] ON [Products].[CategoryID] = [categories].[categoryid]", sql)
    End Sub

    ''' <summary>
    ''' Each generated Insert, Update and Delete adds exactly the parameters that its SQL names,
    ''' for the desktop and the device data-access classes, with a hidden column left out.
    ''' </summary>
    <Theory>
    <InlineData(EnumOutputForm.WindowForm)>
    <InlineData(EnumOutputForm.SmartDevice)>
    Public Sub GeneratedMethods_AddTheParametersTheirSqlNames(ByVal outputType As EnumOutputForm)
        ' Settings for a C# data class; the output type decides whether its SQL takes the desktop
        ' or the device form.
        Dim settings As CommonProperty = m_oStandIn.NewSettings(outputType, EnumLanguage.CSharp, EnumTemplate.GridOnTop)
        ' Weight is hidden in the generated class and, through the same array, in the expected SQL
        ' at the Query call below.
        settings.HiddenColumnNames = {"Weight"}
        ' With associated files off, only the data and form classes are written, which is all this
        ' test reads.
        Dim oTemplate As New Template With {.CommonProperty = settings, .Controls = settings.Controls, .BuildAssociatedFiles = False}
        oTemplate.GenerateOutput()
        Dim code As String = IO.File.ReadAllText(IO.Path.Combine(settings.Path, "ProductsData.cs"))
        ' Matches the SQL form to the output type: WindowForm expects bracketed desktop SQL and
        ' SmartDevice plain device SQL.
        Dim desktop As Boolean = outputType = EnumOutputForm.WindowForm

        For Each kind As SQL In {SQL.Insert, SQL.Update, SQL.Delete}
            ' The method name comes from the enum member's name (Insert, Update, Delete); the
            ' lazy, single-line match takes the body up to the first "return true;".
            Dim body As String = Regex.Match(code, "public virtual bool " & kind.ToString() & "\(\)(.*?)return true;", RegexOptions.Singleline).Groups(1).Value
            ' Collects each parameter name passed to a Parameter( call, such as "@ProductName".
            Dim added As String() = Regex.Matches(body, "Parameter\(""(@\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
            ' The expected names are taken from the SQL that GetSQLQuery gives for the same kind,
            ' hidden list and form.
            Dim named As String() = Regex.Matches(Query(kind, settings.HiddenColumnNames, desktop), "@\w+").Cast(Of Match).Select(Function(m) m.Value).ToArray()
            ' Fails at once if the method body was not found or adds no parameters, before the
            ' sorted comparison, which ignores order but still catches a name added twice or left
            ' out.
            Assert.NotEmpty(added)
            ' SQL Server binds by name: the desktop Update adds the key first, its SQL names it last.
            Assert.Equal(named.OrderBy(Function(n) n), added.OrderBy(Function(n) n))
        Next
    End Sub
End Class
