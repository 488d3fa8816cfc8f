Imports System.Data.Common

''' <summary>
''' The tests' tables on MariaDB and PostgreSQL (tests/databases.sh makes the user and database):
''' customers, orders with a foreign key to customers, a view, and on PostgreSQL a second schema
''' and owners and pets, keyed on a column whose name holds an apostrophe.
''' </summary>
Public Class SourceDatabases
    ''' <summary>
    ''' As a class fixture this runs before the test class's tests. Each batch drops its objects
    ''' first, so every run starts from the same tables whatever a previous run left behind.
    ''' </summary>
    Public Sub New()
        ' The view is dropped before the tables because it reads orders. orders is listed before
        ' customers because orders holds the foreign key to customers.
        Run(New MySqlConnector.MySqlConnection(),
            "DROP VIEW IF EXISTS big_orders; DROP TABLE IF EXISTS orders, customers;" &
            "CREATE TABLE customers (customer_id int PRIMARY KEY, customer_name varchar(50), joined date);" &
            "CREATE TABLE orders (order_id int PRIMARY KEY, customer_id int, amount decimal(10,2), placed datetime, paid boolean, FOREIGN KEY (customer_id) REFERENCES customers (customer_id));" &
            "CREATE VIEW big_orders AS SELECT * FROM orders WHERE amount > 100;")
        ' CASCADE on the sales schema removes sales.targets, which references public.customers,
        ' before customers is dropped. In the VB string, "" yields the double quotes PostgreSQL
        ' needs around the identifier that holds an apostrophe.
        Run(New Npgsql.NpgsqlConnection(),
            "DROP SCHEMA IF EXISTS sales CASCADE; DROP VIEW IF EXISTS big_orders; DROP TABLE IF EXISTS orders, customers, pets, owners;" &
            "CREATE TABLE customers (customer_id int PRIMARY KEY, customer_name varchar(50), joined date);" &
            "CREATE TABLE orders (order_id int PRIMARY KEY, customer_id int REFERENCES customers, amount numeric(10,2), placed timestamp, paid boolean);" &
            "CREATE VIEW big_orders AS SELECT * FROM orders WHERE amount > 100;" &
            "CREATE SCHEMA sales; CREATE TABLE sales.targets (target_id int PRIMARY KEY, customer_id int REFERENCES public.customers);" &
            "CREATE TABLE owners (""owner's id"" int PRIMARY KEY); CREATE TABLE pets (pet_id int PRIMARY KEY, ""owner's id"" int REFERENCES owners);")
    End Sub

    ''' <summary>
    ''' Takes ownership of the connection, so the caller's object is disposed when the batch ends.
    ''' The one connection string serves both providers, and the whole semicolon-separated batch
    ''' goes out as a single command.
    ''' </summary>
    Private Shared Sub Run(ByVal conn As DbConnection, ByVal sSql As String)
        Using conn
            conn.ConnectionString = "Server=127.0.0.1;Database=rdmd_test;User ID=rdmd;Password=rdmd"
            conn.Open()
            Using cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit build SourceDatabases before this class's tests run, so the source
''' tables exist when the first request reaches the host.
''' </summary>
<Collection("Host")>
Public Class SourceDatabaseTests
    Implements IClassFixture(Of SourceDatabases)
    Private ReadOnly _host As SharedHost

    Public Sub New(ByVal host As SharedHost)
        _host = host
    End Sub

    ''' <summary>A connection of the type to the tests' database, and its metadata ID.</summary>
    Private Function NewMetadata(ByVal sType As String, Optional ByVal sPassword As String = "rdmd") As String()
        Dim sID As String = BuilderHost.AnswerValue(_host.Send("AddConnection"), "ConnectionID")
        ' Each connection attribute is set with its own request, with Type first. sPassword lets a
        ' test supply a wrong password.
        For Each asValue In {({"Type", sType}), ({"Server", "127.0.0.1"}), ({"Database", "rdmd_test"}), ({"User", "rdmd"}), ({"Password", sPassword})}
            _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", asValue(0), "Value", asValue(1))
        Next
        ' Metadata is added only after the connection is filled in. Element 0 is the connection ID
        ' and element 1 is the metadata ID, which is how callers index the result.
        Return {sID, BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")}
    End Function

    Private Function Table(ByVal sMetadataID As String, ByVal sTableName As String) As XmlElement
        ' sTableName goes inside a single-quoted XPath literal, so it must not contain an
        ' apostrophe. A schema-qualified name such as sales.targets works as it is.
        Return DirectCast(_host.Metadata(sMetadataID).SelectSingleNode("/Metadata/Table[@TableName='" & sTableName & "']"), XmlElement)
    End Function

    Private Function ConnectionElement(ByVal sID As String) As XmlElement
        Return DirectCast(_host.Settings().SelectSingleNode("//Connection[@ID='" & sID & "']"), XmlElement)
    End Function

    ''' <summary>
    ''' The inline values are the connection type strings as the host takes them, and the theory
    ''' runs once for each database.
    ''' </summary>
    <Theory, InlineData("MySQL"), InlineData("PostgreSql")>
    Public Sub ConnectionTest_StoresASucceededTest(ByVal sType As String)
        Dim sID As String = NewMetadata(sType)(0)

        _host.Send("ConnectionTest", "ConnectionID", sID)

        ' The outcome is read from the settings file's Connection element rather than from the
        ' answer.
        Assert.Equal("True", ConnectionElement(sID).GetAttribute("TestOk"))
        Assert.NotEmpty(ConnectionElement(sID).GetAttribute("TestTime"))
    End Sub

    <Fact>
    Public Sub ConnectionTest_StoresTheServersRefusal()
        ' The wrong password makes the PostgreSQL server refuse, and its refusal text is stored in
        ' TestMessage.
        Dim sID As String = NewMetadata("PostgreSql", "wrong")(0)

        _host.Send("ConnectionTest", "ConnectionID", sID)

        Assert.Equal("False", ConnectionElement(sID).GetAttribute("TestOk"))
        Assert.Contains("password authentication failed", ConnectionElement(sID).GetAttribute("TestMessage"))
    End Sub

    ''' <summary>
    ''' MariaDB reports the database name as the schema, and PostgreSQL reports its default schema,
    ''' public.
    ''' </summary>
    <Theory, InlineData("MySQL", "rdmd_test"), InlineData("PostgreSql", "public")>
    Public Sub CreateMetadata_AddsTheSourceTablesAndViewsHidden(ByVal sType As String, ByVal sSchema As String)
        Dim asIDs As String() = NewMetadata(sType)

        Dim sAnswer As String = _host.Send("CreateMetadata", "ConnectionID", asIDs(0), "MetadataID", asIDs(1))

        Assert.Equal("Success", BuilderHost.AnswerValue(sAnswer, "Title"))
        Assert.Equal(sSchema, Table(asIDs(1), "orders").GetAttribute("Schema"))
        Assert.Equal("U", Table(asIDs(1), "orders").GetAttribute("TableType"))
        Assert.Equal("V", Table(asIDs(1), "big_orders").GetAttribute("TableType"))
        ' Every source table and view arrives hidden: no Table element lacks HideTable='True'.
        Assert.Empty(_host.Metadata(asIDs(1)).SelectNodes("/Metadata/Table[not(@HideTable='True')]"))
    End Sub

    <Fact>
    Public Sub GetTablesFromSource_NamesAnotherSchemasTableWithItsSchema()
        Dim asIDs As String() = NewMetadata("PostgreSql")

        ' A table outside the default schema is named schema.table, while its Schema attribute
        ' holds only "sales".
        _host.Send("GetTablesFromSource", "ConnectionID", asIDs(0), "MetadataID", asIDs(1))

        Assert.Equal("sales", Table(asIDs(1), "sales.targets").GetAttribute("Schema"))
    End Sub

    <Theory, InlineData("MySQL"), InlineData("PostgreSql")>
    Public Sub GetColumnsFromSource_MergesColumnsAndJoinsAndShowsTheTable(ByVal sType As String)
        Dim asIDs As String() = NewMetadata(sType)
        _host.Send("CreateMetadata", "ConnectionID", asIDs(0), "MetadataID", asIDs(1))
        ' Fetching customers first means both ends of the orders foreign key have columns when
        ' orders is fetched. The PopupID is answered back unchanged, as the first check below
        ' shows.
        _host.Send("GetColumnsFromSource", "ConnectionID", asIDs(0), "MetadataID", asIDs(1), "TableName", "customers", "PopupID", "pup")

        Dim sAnswer As String = _host.Send("GetColumnsFromSource", "ConnectionID", asIDs(0), "MetadataID", asIDs(1), "TableName", "orders", "PopupID", "pup")

        Assert.Equal("pup", BuilderHost.AnswerValue(sAnswer, "PopupID"))
        Assert.Equal("Success", BuilderHost.AnswerValue(sAnswer, "Title"))
        Dim eleOrders As XmlElement = Table(asIDs(1), "orders")
        Assert.Equal("False", eleOrders.GetAttribute("HideTable"))
        Dim asCategories = eleOrders.SelectNodes("Column").Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("ColumnName") & ":" & e.GetAttribute("DataType"))
        ' int and decimal/numeric map to Number, datetime/timestamp to DateTime, and boolean to
        ' Boolean. That includes MariaDB, where boolean is tinyint(1). Columns keep their source
        ' order.
        Assert.Equal({"order_id:Number", "customer_id:Number", "amount:Number", "placed:DateTime", "paid:Boolean"}, asCategories)
        Assert.Equal("Date", DirectCast(Table(asIDs(1), "customers").SelectSingleNode("Column[@ColumnName='joined']"), XmlElement).GetAttribute("DataType"))
        ' The foreign key from orders to customers yields an Inner Join from customers to orders
        ' on customer_id.
        Dim eleJoin = _host.Metadata(asIDs(1)).SelectSingleNode("/Metadata/JoinRelation[@FromTableName='customers' and @ToTableName='orders' and @Relation='Inner Join']/JoinRelationDetails")
        Assert.Equal("customer_id", eleJoin.Attributes("FromColumnName").Value)
        ' The total is counted after both fetches, so the second fetch's joins were merged with
        ' the first fetch's joins.
        Assert.Equal(4, _host.Metadata(asIDs(1)).SelectNodes("/Metadata/JoinRelation").Count)
    End Sub

    <Fact>
    Public Sub GetColumnsFromSource_MergesKeyColumnsWithAnApostropheOnce()
        Dim asIDs As String() = NewMetadata("PostgreSql")
        _host.Send("CreateMetadata", "ConnectionID", asIDs(0), "MetadataID", asIDs(1))
        ' Showing the tables already generates their columns and joins, so the fetch below merges
        ' into columns and joins that already exist.
        _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableNames", "owners¿pets", "Attribute", "HideTable", "Value", "False")

        Dim sAnswer As String = _host.Send("GetColumnsFromSource", "ConnectionID", asIDs(0), "MetadataID", asIDs(1), "TableName", "pets", "PopupID", "pup")

        Assert.Equal("Success", BuilderHost.AnswerValue(sAnswer, "Title"))
        ' The apostrophe column appears once, after pet_id, even though it was both generated and
        ' fetched again.
        Assert.Equal({"pet_id", "owner's id"}, Table(asIDs(1), "pets").SelectNodes("Column/@ColumnName").Cast(Of XmlAttribute)().Select(Function(a) a.Value))
        ' The XPath literal is double-quoted because the value holds an apostrophe.
        Assert.Equal(4, _host.Metadata(asIDs(1)).SelectNodes("/Metadata/JoinRelation[JoinRelationDetails/@FromColumnName=""owner's id""]").Count)
    End Sub

    <Fact>
    Public Sub TableSetValue_ShowingTablesGeneratesColumnsAndFetchesJoins()
        Dim asIDs As String() = NewMetadata("PostgreSql")
        _host.Send("CreateMetadata", "ConnectionID", asIDs(0), "MetadataID", asIDs(1))

        ' Showing a table generates its columns and fetches its joins. sales.targets gets its two
        ' columns even though it lives in another schema.
        _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableNames", "customers¿sales.targets", "Attribute", "HideTable", "Value", "False")

        Assert.Equal(2, Table(asIDs(1), "sales.targets").SelectNodes("Column").Count)
        Assert.Equal(4, _host.Metadata(asIDs(1)).SelectNodes("/Metadata/JoinRelation[@ToTableName='sales.targets' or @FromTableName='sales.targets']").Count)
    End Sub

    <Fact>
    Public Sub TableSetValue_ACustomTablesColumnsComeFromItsSqlOrItsErrorIsAnswered()
        Dim asIDs As String() = NewMetadata("MySQL")
        Dim sTable As String = BuilderHost.AnswerValue(_host.Send("AddTable", "MetadataID", asIDs(1)), "TableName")

        ' The SQL source is set while the table is still hidden. Showing it afterwards takes the
        ' columns from the query's result, in select order.
        _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableName", sTable, "Attribute", "SqlSource", "Value", "SELECT customer_name, amount FROM orders JOIN customers USING (customer_id)")
        _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableName", sTable, "Attribute", "HideTable", "Value", "False")

        Assert.Equal("False", Table(asIDs(1), sTable).GetAttribute("HideTable"))
        Assert.Equal({"customer_name", "amount"}, Table(asIDs(1), sTable).SelectNodes("Column/@ColumnName").Cast(Of XmlAttribute)().Select(Function(a) a.Value))

        ' The table is already visible, so the new SQL is run at once. The server's error comes
        ' back in Message under "Success with Errors".
        Dim sAnswer As String = _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableName", sTable, "Attribute", "SqlSource", "Value", "SELECT nope FROM orders")

        Assert.Equal("Success with Errors", BuilderHost.AnswerValue(sAnswer, "Title"))
        Assert.Contains("Unknown column 'nope'", BuilderHost.AnswerValue(sAnswer, "Message"))
    End Sub

    <Fact>
    Public Sub TableSetValue_ACustomTableWithSessionTokensAndNoTestValuesStaysHidden()
        Dim asIDs As String() = NewMetadata("PostgreSql")
        Dim sTable As String = BuilderHost.AnswerValue(_host.Send("AddTable", "MetadataID", asIDs(1)), "TableName")
        ' The SQL holds a session token and the table has no test values, so its columns cannot be
        ' generated.
        _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableName", sTable, "Attribute", "SqlSource", "Value", "SELECT * FROM customers WHERE customer_name = '@Session.UserName~'")

        ' Showing the table fails with an error popup titled with the table name, and HideTable
        ' stays True, as the last check shows.
        Dim sAnswer As String = _host.Send("TableSetValue", "MetadataID", asIDs(1), "TableName", sTable, "Attribute", "HideTable", "Value", "False")

        Assert.Equal("Error: Table " & sTable, BuilderHost.AnswerValue(sAnswer, "Title"))
        Assert.StartsWith(String.Format("Error generating columns for table [{0}]", sTable), BuilderHost.AnswerValue(sAnswer, "Message"))
        Assert.Equal("True", Table(asIDs(1), sTable).GetAttribute("HideTable"))
    End Sub

End Class
