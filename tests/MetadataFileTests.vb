Imports System.IO

''' <summary>
''' Tests in one xUnit collection never run in parallel with each other, and the constructor
''' receives the SharedHost, so every test here builds its own connection and metadata instead of
''' relying on another test's.
''' </summary>
<Collection("Host")>
Public Class MetadataFileTests
    ''' <summary>
    ''' Used by every helper and test to send commands and to read back the metadata and settings
    ''' files that those commands change.
    ''' </summary>
    Private ReadOnly _host As SharedHost

    ''' <summary>Two visible tables joined on customer_id, and a hidden table joined to orders.</summary>
    Private Const Layout As String =
        "<Metadata>" &
        "<Table TableName='customers' FriendlyName='Customers' HideTable='False' TableType='U'>" &
        "<Column ColumnName='customer_id' FriendlyName='Customer Id' DataType='Number'/><Column ColumnName='customer_name' FriendlyName='Customer Name' DataType='Text'/></Table>" &
        "<Table TableName='orders' FriendlyName='Orders' HideTable='False' TableType='U'>" &
        "<Column ColumnName='order_id' FriendlyName='Order Id' DataType='Number'/><Column ColumnName='customer_id' FriendlyName='Customer Id' DataType='Number'/></Table>" &
        "<Table TableName='archive' FriendlyName='Archive' HideTable='True' TableType='U'><Column ColumnName='order_id' DataType='Number'/></Table>" &
        "<JoinRelation JoinRelationID='j1' FromTableName='customers' ToTableName='orders' Relation='Left Outer Join' FriendlyName='Customers -> Orders' HideJoin='False'>" &
        "<JoinRelationDetails FromColumnName='customer_id' ToColumnName='customer_id'/><JoinRelationDetails FromColumnName='customer_name' ToColumnName='order_id'/></JoinRelation>" &
        "<JoinRelation JoinRelationID='j2' FromTableName='orders' ToTableName='archive' Relation='Inner Join' FriendlyName='Orders - Archive' HideJoin='False'/>" &
        "</Metadata>"

    Public Sub New(ByVal host As SharedHost)
        _host = host
    End Sub

    ''' <summary>A new connection's metadata, its file holding sLayout; answers its ID.</summary>
    Private Function NewMetadata(Optional ByVal sLayout As String = Layout) As String
        ' Each call adds a fresh connection, so every test gets its own metadata ID and file, and
        ' no two tests share edits. AnswerValue picks the named key out of the host's answer.
        Dim sID As String = BuilderHost.AnswerValue(_host.Send("AddConnection"), "ConnectionID")
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")
        ' Overwrites the file that belongs to the new metadata ID, so each test starts from the
        ' known Layout (or the sLayout it passes) rather than from the file as AddMetadata left
        ' it.
        File.WriteAllText(_host.MetadataPath(sMetadataID), sLayout)
        Return sMetadataID
    End Function

    ''' <summary>
    ''' The path is relative to the /Metadata root. It returns Nothing when no node matches, which
    ''' the removal tests rely on through Assert.Null. A match that is not an element, such as an
    ''' attribute, would make DirectCast throw.
    ''' </summary>
    Private Function Element(ByVal sMetadataID As String, ByVal sXPath As String) As XmlElement
        Return DirectCast(_host.Metadata(sMetadataID).SelectSingleNode("/Metadata/" & sXPath), XmlElement)
    End Function

    <Fact>
    Public Sub AddTable_AddsAHiddenCustomTableUnderTheNextFreeName()
        Dim sMetadataID As String = NewMetadata()
        ' The first AddTable takes the first free name. The second call, answered below, must
        ' therefore move on, and it gives NewTable2, since Layout holds no NewTable names.
        _host.Send("AddTable", "MetadataID", sMetadataID)

        Dim sAnswer As String = _host.Send("AddTable", "MetadataID", sMetadataID)

        Assert.Equal("TableName=NewTable2", sAnswer)
        Dim eleTable As XmlElement = Element(sMetadataID, "Table[@TableName='NewTable2']")
        Assert.Equal("True", eleTable.GetAttribute("HideTable"))
        ' A new custom table gets only the SELECT prefix as its SQL source, with no table after
        ' FROM, and it stays hidden until it is filled in and shown.
        Assert.Equal("SELECT * FROM ", eleTable.GetAttribute("SqlSource"))
        ' Assert.Same proves that the new element is the last Table child, so it is appended after
        ' every existing table (archive included) rather than merely present somewhere.
        Assert.Same(eleTable, eleTable.OwnerDocument.SelectSingleNode("/Metadata/Table[last()]"))
    End Sub

    <Fact>
    Public Sub RemoveTable_RemovesTheTable()
        Dim sMetadataID As String = NewMetadata()

        ' Only the Table element is checked here, not the joins j1 and j2, which both name orders.
        _host.Send("RemoveTable", "MetadataID", sMetadataID, "TableName", "orders")

        Assert.Null(Element(sMetadataID, "Table[@TableName='orders']"))
    End Sub

    <Fact>
    Public Sub TableSetValue_RenamesATableAndItsGeneratedFriendlyName()
        Dim sMetadataID As String = NewMetadata()

        ' Renaming through the TableName attribute also regenerates FriendlyName from the new
        ' name: "clients" becomes "Clients". Finding the element by its new name also proves that
        ' TableName itself changed.
        _host.Send("TableSetValue", "MetadataID", sMetadataID, "TableName", "customers", "Attribute", "TableName", "Value", "clients")

        Assert.Equal("Clients", Element(sMetadataID, "Table[@TableName='clients']").GetAttribute("FriendlyName"))
    End Sub

    <Fact>
    Public Sub TableSetValue_RefusesRenamingATableToAnotherTablesName()
        Dim sMetadataID As String = NewMetadata()

        ' orders already exists, so the rename is refused. The answer's Title names the table
        ' being renamed, and the check on customers below confirms that nothing was renamed.
        Dim sAnswer As String = _host.Send("TableSetValue", "MetadataID", sMetadataID, "TableName", "customers", "Attribute", "TableName", "Value", "orders")

        Assert.Equal("Error: Table customers", BuilderHost.AnswerValue(sAnswer, "Title"))
        Assert.Equal("Custom Tables require a unique Table Name. The name [orders] is already in use.", BuilderHost.AnswerValue(sAnswer, "Message"))
        Assert.NotNull(Element(sMetadataID, "Table[@TableName='customers']"))
    End Sub

    <Fact>
    Public Sub TableSetValue_SetsAValueOnEachNamedTable()
        Dim sMetadataID As String = NewMetadata()

        ' The plural key TableNames takes several names joined by ¿, and the single value is set
        ' on each one. A count of 2 means both customers and orders got "Sales", while archive
        ' kept its own FriendlyName.
        _host.Send("TableSetValue", "MetadataID", sMetadataID, "TableNames", "customers¿orders", "Attribute", "FriendlyName", "Value", "Sales")

        Assert.Equal(2, _host.Metadata(sMetadataID).SelectNodes("/Metadata/Table[@FriendlyName='Sales']").Count)
    End Sub

    <Fact>
    Public Sub ColumnSetValue_SetsOneColumnOrEachListedColumn()
        Dim sMetadataID As String = NewMetadata()

        ' The singular keys TableName and ColumnName address exactly one column.
        _host.Send("ColumnSetValue", "MetadataID", sMetadataID, "TableName", "customers", "ColumnName", "customer_name", "Attribute", "FriendlyName", "Value", "Client")
        ' The two lists are paired by position: customers/customer_id and orders/order_id. They do
        ' not form every table-by-column pair, as the check below shows.
        _host.Send("ColumnSetValue", "MetadataID", sMetadataID, "TableNames", "customers¿orders", "ColumnNames", "customer_id¿order_id", "Attribute", "HideColumn", "Value", "True")

        Assert.Equal("Client", Element(sMetadataID, "Table[@TableName='customers']/Column[@ColumnName='customer_name']").GetAttribute("FriendlyName"))
        ' Had every listed column been hidden on every listed table, orders' own customer_id would
        ' also appear, giving three values in document order. Exactly two prove the lists are
        ' paired.
        Assert.Equal({"customer_id", "order_id"}, _host.Metadata(sMetadataID).SelectNodes("//Column[@HideColumn='True']/@ColumnName").Cast(Of XmlAttribute)().Select(Function(a) a.Value))
    End Sub

    <Fact>
    Public Sub AddJoin_AddsAVisibleLeftOuterJoinWithOneColumnPair()
        Dim sMetadataID As String = NewMetadata()

        ' Given only a From table, AddJoin picks the rest itself. Here it links orders to
        ' customers, the other visible table, and names the join from both FriendlyNames with
        ' "->", the Left Outer Join separator.
        Dim sJoinID As String = BuilderHost.AnswerValue(_host.Send("AddJoin", "MetadataID", sMetadataID, "TableName", "orders"), "JoinRelationID")

        Dim eleJoin As XmlElement = Element(sMetadataID, "JoinRelation[@JoinRelationID='" & sJoinID & "']")
        Assert.Equal("orders customers Left Outer Join False Orders -> Customers", String.Join(" ", {"FromTableName", "ToTableName", "Relation", "HideJoin", "FriendlyName"}.Select(Function(s) eleJoin.GetAttribute(s))))
        ' The detail attributes are read in the order they sit on the element, so "order_id
        ' customer_id" means From order_id and To customer_id, in one row only.
        Assert.Equal("order_id customer_id", String.Join(" ", eleJoin.SelectNodes("JoinRelationDetails/@*").Cast(Of XmlAttribute)().Select(Function(a) a.Value)))
    End Sub

    <Fact>
    Public Sub AddJoin_OnMetadataWithoutTablesAnswersTheErrorPopup()
        ' The bare root element has no Table elements, so AddJoin has nothing to join and answers
        ' an error popup instead of a join.
        Dim sMetadataID As String = NewMetadata("<Metadata/>")

        Dim sAnswer As String = _host.Send("AddJoin", "MetadataID", sMetadataID, "TableName", "orders")

        Assert.Equal("Error", BuilderHost.AnswerValue(sAnswer, "Title"))
        Assert.Equal(String.Format("No tables found in metadata [{0}]", sMetadataID), BuilderHost.AnswerValue(sAnswer, "Message"))
        ' No join was created, so no JoinRelationID is answered.
        Assert.DoesNotContain("JoinRelationID", sAnswer)
    End Sub

    <Fact>
    Public Sub JoinRelationSetValue_ANewRelationRenamesTheJoin()
        Dim sMetadataID As String = NewMetadata()

        ' Changing Relation rewrites FriendlyName. The separator goes from "->" to " - ", so
        ' "Customers -> Orders" becomes "Customers - Orders".
        _host.Send("JoinRelationSetValue", "MetadataID", sMetadataID, "JoinRelationID", "j1", "Attribute", "Relation", "Value", "Inner Join")

        Assert.Equal("Customers - Orders", Element(sMetadataID, "JoinRelation[@JoinRelationID='j1']").GetAttribute("FriendlyName"))
    End Sub

    <Fact>
    Public Sub JoinRelationSetValue_ANewTableRenamesAndReDetailsTheJoin()
        Dim sMetadataID As String = NewMetadata()

        ' Changing ToTableName to archive renames the join and replaces both of its detail rows
        ' with a single one, which pairs customer_id with archive's only column, order_id.
        _host.Send("JoinRelationSetValue", "MetadataID", sMetadataID, "JoinRelationID", "j1", "Attribute", "ToTableName", "Value", "archive")

        Dim eleJoin As XmlElement = Element(sMetadataID, "JoinRelation[@JoinRelationID='j1']")
        Assert.Equal("Customers -> Archive", eleJoin.GetAttribute("FriendlyName"))
        Assert.Equal("customer_id order_id", String.Join(" ", eleJoin.SelectNodes("JoinRelationDetails/@*").Cast(Of XmlAttribute)().Select(Function(a) a.Value)))
    End Sub

    <Fact>
    Public Sub JoinRelationSetValue_SetsAValueOnEachListedJoin()
        Dim sMetadataID As String = NewMetadata()

        ' JoinRelationIDs takes a ¿-joined list, and the one HideJoin value is set on both j1 and
        ' j2.
        _host.Send("JoinRelationSetValue", "MetadataID", sMetadataID, "JoinRelationIDs", "j1¿j2", "Attribute", "HideJoin", "Value", "True")

        Assert.Equal(2, _host.Metadata(sMetadataID).SelectNodes("/Metadata/JoinRelation[@HideJoin='True']").Count)
    End Sub

    <Fact>
    Public Sub JoinRelationDetailsSetValue_SetsTheValueOfTheRow()
        Dim sMetadataID As String = NewMetadata()

        ' RowNr 2 is the customer_name to order_id row. After its ToColumnName becomes
        ' customer_id, both of j1's rows point at customer_id, which gives the count of 2.
        _host.Send("JoinRelationDetailsSetValue", "MetadataID", sMetadataID, "JoinRelationID", "j1", "RowNr", "2", "Attribute", "ToColumnName", "Value", "customer_id")

        Assert.Equal(2, _host.Metadata(sMetadataID).SelectNodes("//JoinRelation[@JoinRelationID='j1']/JoinRelationDetails[@ToColumnName='customer_id']").Count)
    End Sub

    <Fact>
    Public Sub AddJoinDetails_AddsAColumnPair()
        Dim sMetadataID As String = NewMetadata()

        ' A new detail row is appended, so j1 goes from two rows to three.
        _host.Send("AddJoinDetails", "MetadataID", sMetadataID, "JoinRelationID", "j1")

        Assert.Equal(3, _host.Metadata(sMetadataID).SelectNodes("//JoinRelation[@JoinRelationID='j1']/JoinRelationDetails").Count)
    End Sub

    <Fact>
    Public Sub RemoveJoin_RemovesTheJoin()
        Dim sMetadataID As String = NewMetadata()

        _host.Send("RemoveJoin", "MetadataID", sMetadataID, "JoinRelationID", "j1")

        Assert.Null(Element(sMetadataID, "JoinRelation[@JoinRelationID='j1']"))
    End Sub

    <Fact>
    Public Sub RemoveJoinDetails_RemovesTheRow()
        Dim sMetadataID As String = NewMetadata()

        ' RowNr 1 removes the customer_id row, leaving customer_name as the first and only row.
        ' The document-wide count below still works because j2 has no detail rows.
        _host.Send("RemoveJoinDetails", "MetadataID", sMetadataID, "JoinRelationID", "j1", "RowNr", "1")

        Assert.Equal("customer_name", Element(sMetadataID, "JoinRelation[@JoinRelationID='j1']/JoinRelationDetails").GetAttribute("FromColumnName"))
        Assert.Equal(1, _host.Metadata(sMetadataID).SelectNodes("//JoinRelationDetails").Count)
    End Sub

    <Fact>
    Public Sub CompactMetadata_RemovesHiddenTablesAndTheirJoins()
        Dim sMetadataID As String = NewMetadata()

        ' archive is hidden, so it is removed, and j2, which points at archive, goes with it.
        ' customers, orders and j1 remain in their original order.
        _host.Send("CompactMetadata", "MetadataID", sMetadataID)

        Assert.Equal("customers orders", String.Join(" ", _host.Metadata(sMetadataID).SelectNodes("/Metadata/Table/@TableName").Cast(Of XmlAttribute)().Select(Function(a) a.Value)))
        Assert.Equal("j1", String.Join(" ", _host.Metadata(sMetadataID).SelectNodes("/Metadata/JoinRelation/@JoinRelationID").Cast(Of XmlAttribute)().Select(Function(a) a.Value)))
    End Sub

    Private Function Cookie(ByVal sName As String) As String
        ' The cookie must exist: the collection's indexer gives Nothing for a missing name, and
        ' .Value would then throw.
        Return _host.Cookies.GetCookies(New Uri("http://127.0.0.1:18480/"))(sName).Value
    End Function

    <Fact>
    Public Sub UndoAndRedo_TakeBackAndPutBackAChangeToTheMetadataFile()
        ' Started before the first change, so the undo history and the rdMdAllowUndo/rdMdAllowRedo
        ' cookies read below reflect only this test's changes.
        _host.NewSession()
        Dim sMetadataID As String = NewMetadata()
        _host.Send("ColumnSetValue", "MetadataID", sMetadataID, "TableName", "orders", "ColumnName", "order_id", "Attribute", "FriendlyName", "Value", "Number")
        ' After one change, the cookies read "True False": there is something to undo and nothing
        ' to redo.
        Assert.Equal("True False", Cookie("rdMdAllowUndo") & " " & Cookie("rdMdAllowRedo"))

        ' Undo puts back Layout's "Order Id", and the two flags swap.
        _host.Send("Undo", "MetadataID", sMetadataID)
        Assert.Equal("Order Id", Element(sMetadataID, "Table/Column[@ColumnName='order_id']").GetAttribute("FriendlyName"))
        Assert.Equal("False True", Cookie("rdMdAllowUndo") & " " & Cookie("rdMdAllowRedo"))

        ' Redo reapplies "Number", and the flags swap back.
        _host.Send("Redo", "MetadataID", sMetadataID)
        Assert.Equal("Number", Element(sMetadataID, "Table/Column[@ColumnName='order_id']").GetAttribute("FriendlyName"))
        Assert.Equal("True False", Cookie("rdMdAllowUndo") & " " & Cookie("rdMdAllowRedo"))
    End Sub

    <Fact>
    Public Sub Undo_AfterEverythingIsUndoneANewChangeDropsTheUndoneOnes()
        _host.NewSession()
        Dim sMetadataID As String = NewMetadata()
        _host.Send("ColumnSetValue", "MetadataID", sMetadataID, "TableName", "orders", "ColumnName", "order_id", "Attribute", "FriendlyName", "Value", "Number")
        _host.Send("Undo", "MetadataID", sMetadataID)
        ' A new change made after an undo drops the undone "Number" change, so the history now
        ' holds only "Code".
        _host.Send("ColumnSetValue", "MetadataID", sMetadataID, "TableName", "orders", "ColumnName", "order_id", "Attribute", "FriendlyName", "Value", "Code")

        _host.Send("Undo", "MetadataID", sMetadataID)
        ' The first Undo takes back "Code". The second finds nothing left, because "Number" was
        ' dropped, so the value stays "Order Id" with only redo allowed.
        _host.Send("Undo", "MetadataID", sMetadataID)

        Assert.Equal("Order Id", Element(sMetadataID, "Table/Column[@ColumnName='order_id']").GetAttribute("FriendlyName"))
        Assert.Equal("False True", Cookie("rdMdAllowUndo") & " " & Cookie("rdMdAllowRedo"))
    End Sub

    <Fact>
    Public Sub UndoAndRedo_TakeBackAndPutBackAChangeToTheSettingsFile()
        _host.NewSession()
        Dim sID As String = BuilderHost.AnswerValue(_host.Send("AddConnection"), "ConnectionID")
        ' The Server value is stored on the settings file's Connection element as SqlServer, as
        ' the checks below read it.
        _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "Server", "Value", "db1")

        ' With no MetadataID, Undo works on the settings file. Only the Server change is taken
        ' back: the Connection element that AddConnection made still exists, or the DirectCast
        ' below would yield Nothing and HasAttribute would throw.
        _host.Send("Undo")
        Assert.False(DirectCast(_host.Settings().SelectSingleNode("//Connection[@ID='" & sID & "']"), XmlElement).HasAttribute("SqlServer"))

        _host.Send("Redo")
        Assert.Equal("db1", DirectCast(_host.Settings().SelectSingleNode("//Connection[@ID='" & sID & "']"), XmlElement).GetAttribute("SqlServer"))
    End Sub

End Class
