''' <summary>
''' Runs PostgreSqlDataBaseProvider against the live PostgreSQL database that the shared "Servers"
''' fixture builds once for the collection. Each test creates its own provider from
''' Servers.PostgreSqlElement, so tests share only the database, never provider state. The checks
''' mirror MySqlTests and add what differs here: schema-qualified names, a second schema holding
''' composite keys, and the exact text of wrapped failures.
''' </summary>
<Collection("Servers")>
Public Class PostgreSqlTests

    Private Shared Function Provider() As PostgreSqlDataBaseProvider
        Return New PostgreSqlDataBaseProvider With {.ConnectionElement = Servers.PostgreSqlElement()}
    End Function

    <Fact>
    Public Sub TestConnection_OpensAndReportsAWrongPassword()
        ' The message is preset to "unset" so the test proves that a successful TestConnection
        ' sets it to Nothing.
        Dim message As String = "unset"
        Assert.True(Provider().TestConnection(message))
        Assert.Null(message)

        Dim wrong As New PostgreSqlDataBaseProvider With {.ConnectionElement = Servers.PostgreSqlElement("wrong")}
        Assert.False(wrong.TestConnection(message))
        Assert.StartsWith("Could not connect to PostgreSql data source.", message)
        Assert.Contains("password authentication failed", message)
    End Sub

    <Fact>
    Public Sub GetSchemaTable_ListsTablesAndTheView()
        ' Filtering on TABLE_SCHEMA = 'public' leaves out the tables of the other schemas, such as
        ' parts.
        Dim rows = Provider().GetSchemaTable().Select("TABLE_SCHEMA = 'public'", "TABLE_NAME")
        Assert.Equal({"customer|TABLE", "customer_orders|VIEW", "orders|TABLE"},
                     rows.Select(Function(r) r("TABLE_NAME") & "|" & r("TABLE_TYPE")).ToArray())
    End Sub

    <Fact>
    Public Sub GetTableColumnList_DescribesATable()
        ' The table may be passed schema-qualified. The result reports table "orders" and schema
        ' "public" separately.
        Dim columns = Provider().GetTableColumnList("public", "public.orders", Nothing)
        Assert.Equal({"id", "customer_id", "amount"}, columns.Select(Function(c) c.name).ToArray())
        Dim amount = columns(2)
        Assert.Equal(2, amount.ordinalPosition)
        ' A numeric(10,2) column maps to Decimal here, where the MySQL provider reports Numeric.
        Assert.Equal(OleDb.OleDbType.Decimal, amount.dataType)
        Assert.Equal(10, amount.numericPrecision)
        Assert.Equal(2, amount.numbericScale)
        Assert.Equal("orders", amount.table)
        Assert.Equal("public", amount.schema)
    End Sub

    <Fact>
    Public Sub GetTableColumnList_DescribesAnSqlSource()
        Dim columns = Provider().GetTableColumnList(Nothing, "names", "SELECT name, joined FROM customer")
        Assert.Equal({"name", "joined"}, columns.Select(Function(c) c.name).ToArray())
        Assert.Equal(OleDb.OleDbType.VarChar, columns(0).dataType)
        Assert.Equal(40UL, columns(0).characterMaxLength)
        ' A date column maps to DBDate, where MySQL's provider gives Date.
        Assert.Equal(OleDb.OleDbType.DBDate, columns(1).dataType)
    End Sub

    <Fact>
    Public Sub GetRelations_GivesOrdersToCustomer()
        ' No database argument is passed. The relation's full names carry the schema, as in
        ' "public.customer".
        Dim relation = Assert.Single(Provider().GetRelations(Of DataBaseRelation)().Where(Function(r) r.fkTable = "orders"))
        Assert.Equal("customer", relation.pkTable)
        Assert.Equal("public.customer", relation.pkFullTableName)
        Dim key = Assert.Single(relation.keyColumns)
        Assert.Equal("id", key.pkColumn)
        Assert.Equal("customer_id", key.fkColumn)
    End Sub

    <Fact>
    Public Sub GetRelations_PairsTheColumnsOfEachConstraint()
        ' Both relations in schema parts point to parts.line. They are sorted by fk table because
        ' the provider's order is not asserted.
        Dim relations = Provider().GetRelations(Of DataBaseRelation)().Where(Function(r) r.fkSchema = "parts").OrderBy(Function(r) r.fkTable).ToArray()
        Assert.Equal({"parts.line_note", "parts.line_part"}, relations.Select(Function(r) r.fkFullTableName).ToArray())
        For Each relation In relations
            Assert.Equal("parts.line", relation.pkFullTableName)
            ' Each constraint keeps its own two column pairs; neither relation takes the other's
            ' columns. KeyPairs sorts them for the comparison.
            Assert.Equal({"line_no=line_no", "order_id=order_id"}, Servers.KeyPairs(relation))
        Next
    End Sub

    <Fact>
    Public Sub RunQuery_GivesSchemaAndTestData()
        ' "1" fills the {0} placeholder. The Schema table lists the result columns in select
        ' order.
        Dim result = Provider().RunQuery("SELECT id, amount FROM orders WHERE customer_id = {0} ORDER BY id", "1")
        Assert.Equal({"id", "amount"}, result.Tables("Schema").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ColumnName"))).ToArray())
        Dim data = result.Tables("TestData")
        Assert.Equal(2, data.Rows.Count)
        Assert.Equal(7.25D, data.Rows(1)("amount"))
    End Sub

    <Fact>
    Public Sub Failures_NameTheProvider()
        ' Assert.Throws(Of Exception) requires exactly System.Exception. The provider must
        ' therefore wrap the driver's error, and its message names PostgreSQL and the missing
        ' table.
        Dim columns = Assert.Throws(Of Exception)(Function() Provider().GetTableColumnList("public", "missing", Nothing))
        Assert.StartsWith("Getting list of PostgreSQL columns failed.", columns.Message)
        Assert.Contains("missing", columns.Message)
        Dim query = Assert.Throws(Of Exception)(Function() Provider().RunQuery("SELECT nothing FROM orders", Nothing))
        ' Query failures carry the prefix "Running PostgreSQL query failed - " ahead of the
        ' driver's text.
        Assert.StartsWith("Running PostgreSQL query failed - ", query.Message)
    End Sub

    <Fact>
    Public Sub GetDefaultSchema_IsEmpty()
        ' The default schema comes back empty even though the tables live in "public".
        Assert.Equal(String.Empty, Provider().GetDefaultSchema())
    End Sub

End Class
