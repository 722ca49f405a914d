''' <summary>
''' The engines that have no server here, each on the stand-in that README names.
''' </summary>
<Collection("Servers")>
Public Class StandInTests

    ''' <summary>
    ''' Each call builds a new provider pointed at Servers.PostgreSqlConnectionString. It uses
    ''' either a connection XML element or a plain ConnectionString, so each theory below runs once
    ''' through each configuration path.
    ''' </summary>
    Private Shared Function Redshift(useElement As Boolean) As RedshiftDataBaseProvider
        If useElement Then
            Return New RedshiftDataBaseProvider With {.ConnectionElement = Servers.Element(
                "<Connection Type=""Redshift"" ConnectionString=""" & Servers.PostgreSqlConnectionString & """ />")}
        End If
        Return New RedshiftDataBaseProvider With {.ConnectionString = Servers.PostgreSqlConnectionString}
    End Function

    ''' <summary>
    ''' InlineData(True) and InlineData(False) make xUnit run this test twice, once with the
    ''' element-built provider and once with the string-built one.
    ''' </summary>
    <Theory, InlineData(True), InlineData(False)>
    Public Sub Redshift_ConnectsAndListsTables(useElement As Boolean)
        Dim message As String = Nothing
        ' TestConnection returns False and fills message with the reason, which then becomes the
        ' assertion's failure text.
        Assert.True(Redshift(useElement).TestConnection(message), message)
        ' DataTable.Select filters the schema rows, and Assert.Single requires exactly one match,
        ' so the view must be listed once under schema public with TABLE_TYPE VIEW.
        Assert.Single(Redshift(useElement).GetSchemaTable().Select("TABLE_SCHEMA = 'public' AND TABLE_NAME = 'customer_orders' AND TABLE_TYPE = 'VIEW'"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Redshift_GetRelations_PairsTheKeyColumns(useElement As Boolean)
        Dim relations = Redshift(useElement).GetRelations(Of DataBaseRelation)()
        ' Assert.Single checks that exactly one relation has orders as its foreign-key table and
        ' returns it for the checks that follow.
        Dim relation = Assert.Single(relations.Where(Function(r) r.fkTable = "orders"))
        Assert.Equal("public.customer", relation.pkFullTableName)
        Dim key = Assert.Single(relation.keyColumns)
        Assert.Equal("id", key.pkColumn)
        Assert.Equal("customer_id", key.fkColumn)
        ' The two expected entries, compared in order by Assert.Equal, show that the line_note
        ' relation carries a composite key of line_no and order_id.
        Assert.Equal({"line_no=line_no", "order_id=order_id"}, Servers.KeyPairs(Assert.Single(relations.Where(Function(r) r.fkTable = "line_note"))))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Redshift_ListsColumnsAndRunsAQuery(useElement As Boolean)
        ' A schema and table with Nothing for the query asks for a table's columns, and the names
        ' must come back in the exact order id, name, joined.
        Assert.Equal({"id", "name", "joined"}, Redshift(useElement).GetTableColumnList("public", "customer", Nothing).Select(Function(c) c.name).ToArray())
        ' RunQuery returns a DataSet whose rows are read from its TestData table, and ORDER BY id
        ' fixes the row order the next assertion compares.
        Dim data = Redshift(useElement).RunQuery("SELECT name FROM customer ORDER BY id", Nothing).Tables("TestData")
        Assert.Equal({"Ann", "Bob"}, data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Only the element form is used for this provider, with the connection string given in the
    ''' DataHubConnectionString attribute.
    ''' </summary>
    Private Shared Function DataHub() As DataHubDataBaseProvider
        Return New DataHubDataBaseProvider With {.ConnectionElement = Servers.Element(
            "<Connection Type=""DataHub"" DataHubConnectionString=""" & Servers.PostgreSqlConnectionString & """ />")}
    End Function

    <Fact>
    Public Sub DataHub_ListsViewsOnly()
        Dim tables = DataHub().GetSchemaTable()
        Assert.Single(tables.Select("TABLE_SCHEMA = 'public' AND TABLE_NAME = 'customer_orders'"))
        ' This filter matches any row that is not a view or is the base table customer, so an
        ' empty result shows only views are listed.
        Assert.Empty(tables.Select("TABLE_TYPE <> 'VIEW' OR TABLE_NAME = 'customer'"))
    End Sub

    <Fact>
    Public Sub DataHub_ListsColumnsAndNoRelations()
        ' Here the columns come from a query rather than a schema and table: names follow the
        ' SELECT order, and amount, the second, is expected as OleDbType.Decimal.
        Dim columns = DataHub().GetTableColumnList(Nothing, "x", "SELECT name, amount FROM customer_orders")
        Assert.Equal({"name", "amount"}, columns.Select(Function(c) c.name).ToArray())
        Assert.Equal(OleDb.OleDbType.Decimal, columns(1).dataType)
        Assert.Empty(DataHub().GetRelations(Of DataBaseRelation)())
    End Sub

    Private Shared Function Vertica() As VerticaDataBaseProvider
        ' Server, port, database, user and password are separate attributes here instead of one
        ' connection string.
        Return New VerticaDataBaseProvider With {.ConnectionElement = Servers.Element(
            "<Connection Type=""Vertica"" VerticaServer=""localhost"" VerticaPort=""5432"" VerticaDatabase=""mdtest"" VerticaUser=""mdtest"" VerticaPassword=""mdtest"" />")}
    End Function

    <Fact>
    Public Sub Vertica_ListsTablesAndViewsFromVCatalog()
        ' The second Select argument sorts by TABLE_NAME, so the expected "name|type" strings are
        ' in alphabetical order.
        Dim rows = Vertica().GetSchemaTable().Select("TABLE_SCHEMA = 'public'", "TABLE_NAME")
        Assert.Equal({"customer|TABLE", "customer_orders|VIEW", "orders|TABLE"},
                     rows.Select(Function(r) r("TABLE_NAME") & "|" & r("TABLE_TYPE")).ToArray())
    End Sub

    <Fact>
    Public Sub Vertica_GetRelations_PutsTheReferencedTableFirst()
        Dim relations = Vertica().GetRelations(Of DataBaseRelation)()
        Assert.Equal(2, Assert.Single(relations.Where(Function(r) r.fkTable = "line_note")).keyColumns.Count)
        Dim relation = Assert.Single(relations.Where(Function(r) r.fkTable = "orders"))
        Assert.Equal("public.customer", relation.pkFullTableName)
        Assert.Equal("id", relation.keyColumns(0).pkColumn)
        ' SwapTables exchanges the two sides: orders becomes the pk table, customer the fk table,
        ' and each key column's pk and fk names trade places.
        relation.SwapTables()
        Assert.Equal("public.orders", relation.pkFullTableName)
        Assert.Equal("public.customer", relation.fkFullTableName)
        Assert.Equal("customer_id", relation.keyColumns(0).pkColumn)
        Assert.Equal("id", relation.keyColumns(0).fkColumn)
    End Sub

    <Fact>
    Public Sub Vertica_ListsColumns()
        Dim columns = Vertica().GetTableColumnList("public", "orders", Nothing)
        Assert.Equal({"id", "customer_id", "amount"}, columns.Select(Function(c) c.name).ToArray())
        Assert.Equal(OleDb.OleDbType.Decimal, columns(2).dataType)
    End Sub

    Private Shared Function TenTenData() As _1010DataBaseProvider
        ' Type is ADO, and the SqlSyntax attribute picks this provider's dialect over
        ' Servers.MySqlConnectionString.
        Return New _1010DataBaseProvider With {.ConnectionElement = Servers.Element(
            "<Connection Type=""ADO"" SqlSyntax=""1010data"" AdoConnectionString=""" & Servers.MySqlConnectionString & """ />")}
    End Function

    <Fact>
    Public Sub TenTenData_ListsSysTablesAndNoRelations()
        ' An empty filter keeps every row, sorted by TABLE_NAME, and exactly shipment and the view
        ' are expected.
        Dim rows = TenTenData().GetSchemaTable().Select("", "TABLE_NAME")
        Assert.Equal({"customer_orders|VIEW", "shipment|TABLE"}, rows.Select(Function(r) r("TABLE_NAME") & "|" & r("TABLE_TYPE")).ToArray())
        ' The schema name mdtest is passed here, and the provider still must return no relations.
        Assert.Empty(TenTenData().GetRelations(Of DataBaseRelation)("mdtest"))
    End Sub

    <Fact>
    Public Sub TenTenData_MapsEnumToTextBitToIntegerAndTheRestToDecimal()
        Dim columns = TenTenData().GetTableColumnList("mdtest", "shipment", Nothing)
        ' Only status is expected with nativeType VarChar; id, fragile and note are all expected
        ' as Numeric.
        Assert.Equal({"id|Numeric", "status|VarChar", "fragile|Numeric", "note|Numeric"},
                     columns.Select(Function(c) c.name & "|" & CStr(c.nativeType)).ToArray())
        Assert.Equal(OleDb.OleDbType.VarChar, columns(1).dataType)
    End Sub

    Private Shared Function OpenEdge() As OpenEdgeDataBaseProvider
        ' The provider connects through an ODBC-style key=value string held in the
        ' OpenEdgeConnectionString attribute.
        Return New OpenEdgeDataBaseProvider With {.ConnectionElement = Servers.Element(
            "<Connection Type=""OpenEdge"" OpenEdgeConnectionString=""Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=mdtest;UID=mdtest;PWD=mdtest"" />")}
    End Function

    <Fact>
    Public Sub OpenEdge_ConnectsAndListsTablesAndViews()
        Dim message As String = Nothing
        Assert.True(OpenEdge().TestConnection(message), message)
        Dim rows = OpenEdge().GetSchemaTable().Select("", "TABLE_NAME")
        ' Rows are sorted by TABLE_NAME and rendered as "schema.name|type", which puts all three
        ' under PUB.
        Assert.Equal({"PUB.Customer|TABLE", "PUB.CustOrders|VIEW", "PUB.Order|TABLE"},
                     rows.Select(Function(r) r("TABLE_SCHEMA") & "." & r("TABLE_NAME") & "|" & r("TABLE_TYPE")).ToArray())
        Assert.Equal("PUB", OpenEdge().GetDefaultSchema())
    End Sub

    <Fact>
    Public Sub OpenEdge_GetRelations_PutsTheParentFirst()
        ' Exactly one relation is expected, with Customer on the parent (pk) side and Order on the
        ' child side.
        Dim relation = Assert.Single(OpenEdge().GetRelations(Of DataBaseRelation)())
        Assert.Equal("PUB.Customer", relation.pkFullTableName)
        Assert.Equal("PUB.Order", relation.fkFullTableName)
        Assert.Equal("CustNum", Assert.Single(relation.keyColumns).pkColumn)
    End Sub

    <Fact>
    Public Sub OpenEdge_ListsColumnsAndRunsAQuery()
        Dim columns = OpenEdge().GetTableColumnList("PUB", "Order", Nothing)
        Assert.Equal({"OrderNum", "CustNum", "OrderDate"}, columns.Select(Function(c) c.name).ToArray())
        Assert.Equal(OleDb.OleDbType.Integer, columns(0).dataType)
        ' Identifiers are double-quoted so their mixed case is kept and Order is read as a name.
        Dim result = OpenEdge().RunQuery("SELECT ""Name"" FROM ""PUB"".""Customer"" ORDER BY ""CustNum""", Nothing)
        ' The returned DataSet also holds a Schema table with one row per result column, whose
        ' name sits in ColumnName.
        Assert.Equal("Name", CStr(result.Tables("Schema").Rows(0)("ColumnName")))
        Assert.Equal({"Lift Tours", "Urpon Frisbee"}, result.Tables("TestData").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
