''' <summary>
''' Runs MySqlDataBaseProvider against the live MySQL database that the shared "Servers" fixture
''' prepares. The fixture runs its SQL scripts and registers the factories once for the whole
''' collection, before any test here. Each test builds a fresh provider from Servers.MySqlElement,
''' so no provider state carries over between tests. The expected tables, sizes and rows depend on
''' what those scripts create.
''' </summary>
<Collection("Servers")>
Public Class MySqlTests

    Private Shared Function Provider() As MySqlDataBaseProvider
        Return New MySqlDataBaseProvider With {.ConnectionElement = Servers.MySqlElement()}
    End Function

    <Fact>
    Public Sub TestConnection_OpensAndReportsAWrongPassword()
        ' The message is preset to "unset" so the test proves that a successful TestConnection
        ' resets it to Nothing.
        Dim message As String = "unset"
        Assert.True(Provider().TestConnection(message))
        Assert.Null(message)

        ' Only the password differs. The message must start with the provider's prefix and still
        ' contain the server's "Access denied" text.
        Dim wrong As New MySqlDataBaseProvider With {.ConnectionElement = Servers.MySqlElement("wrong")}
        Assert.False(wrong.TestConnection(message))
        Assert.StartsWith("Could not connect to MySql data source.", message)
        Assert.Contains("Access denied", message)
    End Sub

    <Fact>
    Public Sub GetSchemaTable_ListsTablesAndTheView()
        ' The rows are filtered to three names because the database holds other tables too. They
        ' are sorted by name so that the expected order is fixed.
        Dim rows = Provider().GetSchemaTable().Select("TABLE_NAME IN ('customer', 'orders', 'customer_orders')", "TABLE_NAME")
        Assert.Equal({"customer|TABLE", "customer_orders|VIEW", "orders|TABLE"},
                     rows.Select(Function(r) r("TABLE_NAME") & "|" & r("TABLE_TYPE")).ToArray())
    End Sub

    <Fact>
    Public Sub GetTableColumnList_DescribesATable()
        ' For MySQL the database name "mdtest" goes in the schema argument, and the table is given
        ' bare.
        Dim columns = Provider().GetTableColumnList("mdtest", "orders", Nothing)
        Assert.Equal({"id", "customer_id", "amount"}, columns.Select(Function(c) c.name).ToArray())
        Dim amount = columns(2)
        ' ordinalPosition is zero-based, so the third column, amount, has 2.
        Assert.Equal(2, amount.ordinalPosition)
        ' A MySQL decimal column maps to Numeric, and its nativeType text is "Numeric".
        ' PostgreSQL's provider maps the same column to Decimal.
        Assert.Equal(OleDb.OleDbType.Numeric, amount.dataType)
        Assert.Equal("Numeric", CStr(amount.nativeType))
        Assert.Equal(10, amount.numericPrecision)
        Assert.Equal(2, amount.numbericScale)
    End Sub

    <Fact>
    Public Sub GetTableColumnList_DescribesAnSqlSource()
        ' When SQL is given, the columns come from the query's result. "names" only labels that
        ' source and is not a real table.
        Dim columns = Provider().GetTableColumnList(Nothing, "names", "SELECT name, joined FROM customer")
        Assert.Equal({"name", "joined"}, columns.Select(Function(c) c.name).ToArray())
        Assert.Equal(OleDb.OleDbType.VarChar, columns(0).dataType)
        Assert.Equal("VarChar", CStr(columns(0).nativeType))
        Assert.Equal(40UL, columns(0).characterMaxLength)
        Assert.Equal(OleDb.OleDbType.Date, columns(1).dataType)
        Assert.Equal("Date", CStr(columns(1).nativeType))
    End Sub

    <Fact>
    Public Sub GetRelations_GivesOrdersToCustomer()
        ' Relations are read from the database named here. Each relation is looked up by its fk
        ' table, because the order of the list is not asserted.
        Dim relations = Provider().GetRelations(Of DataBaseRelation)("mdtest")
        Dim relation = Assert.Single(relations.Where(Function(r) r.fkTable = "orders"))
        Assert.Equal("customer", relation.pkTable)
        Dim key = Assert.Single(relation.keyColumns)
        Assert.Equal("id", key.pkColumn)
        Assert.Equal("customer_id", key.fkColumn)
        Dim composite = Assert.Single(relations.Where(Function(r) r.fkTable = "line_note"))
        Assert.Equal("line", composite.pkTable)
        ' KeyPairs sorts the pairs, so the two-column key matches whatever order the provider
        ' returns its columns in.
        Assert.Equal({"line_no=line_no", "order_id=order_id"}, Servers.KeyPairs(composite))
    End Sub

    <Fact>
    Public Sub RunQuery_GivesSchemaAndTestData()
        ' The {0} placeholder is filled with "1". Customer 1 has two orders, and the second one's
        ' amount is 7.25.
        Dim result = Provider().RunQuery("SELECT id, amount FROM orders WHERE customer_id = {0} ORDER BY id", "1")
        Assert.Equal({"id", "amount"}, result.Tables("Schema").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ColumnName"))).ToArray())
        Dim data = result.Tables("TestData")
        Assert.Equal(2, data.Rows.Count)
        Assert.Equal(7.25D, data.Rows(1)("amount"))
    End Sub

    <Fact>
    Public Sub GetDefaultSchema_IsEmpty()
        ' MySQL's provider reports an empty default schema rather than Nothing.
        Assert.Equal(String.Empty, Provider().GetDefaultSchema())
    End Sub

End Class
