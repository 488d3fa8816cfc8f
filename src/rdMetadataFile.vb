' Wraps an XML metadata document whose root element holds Table and JoinRelation children. Each
' child is exposed through a wrapper class derived from rdMetadataBase that reads and writes the
' element's attributes. rdMetadataFile owns the XmlDocument, finds tables and joins by XPath
' relative to the root, and reconciles the document with database schema lists. MergeSourceTables
' matches tables by name and schema, deletes unmatched ones and appends new ones hidden;
' MergeSourceJoins adds each missing join in both directions and both join kinds. The table and
' join classes override OnBeforeChange and OnAfterChange to validate names and to keep friendly
' names, details and saved columns in step when attributes change.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

'****************************************************************************
Partial Public Class rdMetadataFile
    Inherits rdMetadataBase

    ''' <summary>
    ''' The owning document: NewTable and the merge methods create elements through it, and Save
    ''' writes it to sFilename.
    ''' </summary>
    Private xmlDoc As XmlDocument
    Private _sFilename As String
    Private _sID As String

    Public Property MetadataBuilder() As String
        Get
            ' A fallback value is passed to GetString here, so Save's self-assignment can write
            ' that value into a document that lacks the attribute.
            Return GetString("MetadataBuilder", "Garlanix Metadata Builder")
        End Get
        Set(ByVal value As String)
            SetString("MetadataBuilder", value)
        End Set
    End Property

    Public Property BuilderVersion() As String
        Get
            Return GetString("BuilderVersion")
        End Get
        Set(ByVal value As String)
            SetString("BuilderVersion", value)
        End Set
    End Property

    Public Property sFilename() As String
        Get
            Return _sFilename
        End Get
        Friend Set(ByVal value As String)
            _sFilename = value
        End Set
    End Property

    Public Property sID() As String
        Get
            Return _sID
        End Get
        Friend Set(ByVal value As String)
            _sID = value
        End Set
    End Property

    Public Sub New(ByVal xmlDoc As XmlDocument, ByVal sFilename As String, ByVal sID As String)
        ' The root element becomes this wrapper's Element, so every relative path used below, such
        ' as Table or JoinRelation, is evaluated against the root's direct children.
        MyBase.New(xmlDoc.DocumentElement)
        Me.xmlDoc = xmlDoc
        Me._sFilename = sFilename
        Me._sID = sID
    End Sub

    Public Sub Save()
        Me.MetadataBuilder = Me.MetadataBuilder ' Ensure attribute exists
        ' Version of the assembly holding this class. The attribute is rewritten only when it
        ' differs from the stored text, so an unchanged version leaves the document untouched.
        Dim sCurrentVB As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        If Not sCurrentVB.Equals(Me.BuilderVersion) Then
            Me.BuilderVersion = sCurrentVB
        End If

        ' Runs after both stamps, so every saved file carries the current builder name and
        ' version.
        XmlHelper.SaveFormattedXml(Me.xmlDoc, Me.sFilename)
    End Sub

    ''' <summary>
    ''' Returns the first Table in document order that matches either form of the name. A null or
    ''' empty full name returns Nothing before any query runs.
    ''' </summary>
    Public Function FindTable(ByVal sFullTableName As String, ByVal sSchema As String, ByVal sTableName As String) As rdMetadataTable
        If sFullTableName Is Nothing OrElse sFullTableName = "" Then Return Nothing

        ' Example: a full name dbo.Orders with schema dbo and table Orders finds an element stored
        ' as TableName="dbo.Orders", and also one stored as Schema="dbo" TableName="Orders".
        Dim sXPath As String = String.Format("Table[@TableName={0} or (@Schema={1} and @TableName={2})]", rdUtility.XPathQuote(sFullTableName), rdUtility.XPathQuote(sSchema), rdUtility.XPathQuote(sTableName))
        Return SelectTable(sXPath)
    End Function

    ''' <summary>
    ''' Picks the first visible Table that has at least one Column child and is not the named table,
    ''' as a candidate partner for a join. With no name given, any visible table with columns
    ''' qualifies; Nothing comes back when none exists.
    ''' </summary>
    Public Function FindTableToJoin(ByVal sTableName As String) As rdMetadataTable
        Dim eleTable As XmlElement
        Dim sXPath As String
        If Not sTableName Is Nothing AndAlso sTableName <> "" Then
            sXPath = String.Format("Table[not(@TableName={0}) and not(@HideTable='True') and Column]", rdUtility.XPathQuote(sTableName))
        Else
            sXPath = "Table[not(@HideTable='True') and Column]"
        End If
        eleTable = DirectCast(Me.Element.SelectSingleNode(sXPath), XmlElement)
        If Not eleTable Is Nothing Then Return New rdMetadataTable(eleTable) Else Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the first element the path selects under the root, or returns Nothing; used by
    ''' FindTable.
    ''' </summary>
    Private Function SelectTable(ByVal sXPath As String) As rdMetadataTable
        Dim eleTable As XmlElement = DirectCast(Me.Element.SelectSingleNode(sXPath), XmlElement)
        If Not eleTable Is Nothing Then Return New rdMetadataTable(eleTable) Else Return Nothing
    End Function

    Public Function FindJoinRelation(ByVal sJoinRelationID As String) As rdMetadataJoinRelation
        Dim eleJoin As XmlElement
        ' A null or empty ID returns Nothing before any XPath runs.
        If String.IsNullOrEmpty(sJoinRelationID) Then Return Nothing
        eleJoin = DirectCast(Me.Element.SelectSingleNode(String.Format("JoinRelation[@JoinRelationID='{0}']", sJoinRelationID)), XmlElement)
        If Not eleJoin Is Nothing Then Return New rdMetadataJoinRelation(eleJoin) Else Return Nothing
    End Function

    ''' <summary>
    ''' Finds the details row under the first join with this ID whose from and to column names both
    ''' match; a null or empty ID returns Nothing.
    ''' </summary>
    Public Function FindJoinRelationDetails(ByVal sJoinRelationID As String, ByVal sFromColumnName As String, ByVal sToColumnName As String) As rdMetadataJoinRelationDetails
        If String.IsNullOrEmpty(sJoinRelationID) Then Return Nothing
        Dim eleDetails As XmlElement = DirectCast(Me.Element.SelectSingleNode(String.Format("JoinRelation[@JoinRelationID='{0}']/JoinRelationDetails[@FromColumnName='{1}' and @ToColumnName='{2}']", sJoinRelationID, sFromColumnName, sToColumnName)), XmlElement)
        If Not eleDetails Is Nothing Then Return New rdMetadataJoinRelationDetails(eleDetails) Else Return Nothing
    End Function

    ''' <summary>
    ''' Reconciles the non-SQL Table elements with the provider's list, and consumes that list. Each
    ''' matched entry is removed from it, so after the first loop it holds only tables that are new
    ''' to the metadata, and the second loop appends those.
    ''' </summary>
    Public Sub MergeSourceTables(ByVal tables As List(Of MetadataProviders.TableInfo))
        Dim bFound As Boolean
        Dim eleLastTable As XmlElement

        ' Custom tables, which have a non-empty SqlSource, are excluded here and are therefore
        ' neither merged nor deleted.
        Dim rdTables As List(Of rdMetadataTable) = XmlHelper.CreateList(Of rdMetadataTable)(Me.Element.SelectNodes("Table[not(@SqlSource) or @SqlSource='']"))
        Dim rdTable As rdMetadataTable
        Dim srcTable As MetadataProviders.TableInfo
        Dim i As Integer, j As Integer

        ' Walks backwards so that RemoveAt(i) on rdTables does not shift the indexes still to be
        ' visited.
        For i = rdTables.Count - 1 To 0 Step -1
            rdTable = rdTables(i)
            bFound = False
            For j = 0 To tables.Count - 1
                srcTable = tables(j)
                ' The first match wins and is removed from tables at once. When two metadata
                ' tables share a name and schema but the source lists them once, the one this
                ' backward loop visits first keeps the entry and the other is deleted.
                If rdTable.Matches(srcTable) Then
                    bFound = True
                    rdTable.MergeFromTableInfo(srcTable)
                    tables.RemoveAt(j)
                    Exit For
                End If
            Next
            If Not bFound Then
                ' Detaches only the Table element; rdMetadataTable.Remove, which also removes
                ' related joins, is not called here.
                Me.Element.RemoveChild(rdTable.Element)
                rdTables.RemoveAt(i)
            End If
        Next

        ' New tables go right after the current last Table, and each new element becomes the
        ' anchor for the next one, so they keep source order. When no Table exists, eleLastTable
        ' is Nothing and NewTable inserts the first one at the front.
        eleLastTable = DirectCast(xmlDoc.DocumentElement.SelectSingleNode("Table[last()]"), XmlElement)
        For Each srcTable In tables
            rdTable = Me.NewTable(eleLastTable)
            ' Because HideTable is True before the merge, MergeFromTableInfo skips column
            ' generation for new tables. Change events are turned off before the merge writes its
            ' attributes.
            rdTable.HideTable = True
            rdTable.EnableChangeEvents = False
            rdTable.MergeFromTableInfo(srcTable)
            eleLastTable = rdTable.Element
        Next
    End Sub

    ''' <summary>
    ''' The FirstChild test only tells whether the root is empty. If the root holds only
    ''' JoinRelation children, eleLastTable is Nothing and the overload inserts the table before
    ''' them.
    ''' </summary>
    Public Function NewTable() As rdMetadataTable
        Dim ele As XmlElement
        If Not Me.Element.FirstChild Is Nothing Then
            Dim eleLastTable As XmlElement = DirectCast(xmlDoc.DocumentElement.SelectSingleNode("Table[last()]"), XmlElement)
            Return Me.NewTable(eleLastTable)
        Else
            ' Metadata has no Tables at all; create a first table
            ele = xmlDoc.CreateElement("Table")
            Me.Element.AppendChild(ele)
            Return New rdMetadataTable(ele)
        End If
    End Function

    ''' <summary>
    ''' lastTable is the anchor for insertion. Nothing means the table goes before all existing
    ''' children, which keeps tables ahead of joins when no table exists yet.
    ''' </summary>
    Public Function NewTable(ByVal lastTable As XmlElement) As rdMetadataTable
        Dim eleNewTable As XmlElement = xmlDoc.CreateElement("Table")
        If Me.Element.FirstChild Is Nothing Then
            ' Empty metadata; don't insert before FirstChild, 'cause that's null
            Me.Element.AppendChild(eleNewTable)
        ElseIf lastTable Is Nothing Then
            ' Insert new table as first element inside the Metadata element
            Me.Element.InsertBefore(eleNewTable, Me.Element.FirstChild)
        Else
            ' Insert new table right after last Table element in xml
            Me.Element.InsertAfter(eleNewTable, lastTable)
        End If
        Return New rdMetadataTable(eleNewTable)
    End Function

    ''' <summary>
    ''' rdJoins is built once and grows as joins are added, so a relation added earlier in this call
    ''' counts as existing for later ones and is not duplicated.
    ''' </summary>
    Friend Sub MergeSourceJoins(ByVal joins As List(Of JoinWithTables))
        Dim rdJoins As List(Of rdMetadataJoinRelation) = XmlHelper.CreateList(Of rdMetadataJoinRelation)(Me.Element.SelectNodes("JoinRelation"))
        Dim join As JoinWithTables
        For Each join In joins
            MergeSourceJoin(join, rdJoins)
        Next
    End Sub

    ''' <summary>
    ''' Each database relation can yield up to four JoinRelation elements: an outer join and an
    ''' inner join in the original direction, then both again after SwapTables reverses it. The join
    ''' object is not swapped back afterwards.
    ''' </summary>
    Private Sub MergeSourceJoin(ByVal join As JoinWithTables, ByVal rdJoins As List(Of rdMetadataJoinRelation))
        MergeSourceJoin(join, "Left Outer Join", rdJoins)
        MergeSourceJoin(join, "Inner Join", rdJoins)

        join.SwapTables()
        MergeSourceJoin(join, "Left Outer Join", rdJoins)
        MergeSourceJoin(join, "Inner Join", rdJoins)
    End Sub

    Private Sub MergeSourceJoin(ByVal join As JoinWithTables, ByVal sRelation As String, ByVal rdJoins As List(Of rdMetadataJoinRelation))
        Dim eleNewJoin As XmlElement
        Dim rdJoin As rdMetadataJoinRelation

        If join Is Nothing Then Return
        ' Self-referencing relations, where both keys name the same full table, are never added.
        If join.fkFullTableName = join.pkFullTableName Then Return

        For Each rdJoin In rdJoins
            ' A join that already matches on tables, relation kind and detail columns means there
            ' is nothing to add.
            If rdJoin.Matches(join, sRelation) Then Exit Sub
        Next
        eleNewJoin = Me.xmlDoc.CreateElement("JoinRelation")
        ' Appended at the end of the root, after the Table elements, and given HideJoin True.
        Me.Element.AppendChild(eleNewJoin)
        rdJoin = New rdMetadataJoinRelation(eleNewJoin)
        rdJoin.HideJoin = True
        ' This assigns a fresh GUID as JoinRelationID and builds one details row per key column
        ' pair.
        rdJoin.MergeFromDataBaseRelation(join, sRelation)
        ' Kept in the shared list so that the remaining calls for this relation, and for later
        ' ones, can match it.
        rdJoins.Add(rdJoin)
    End Sub

    ''' <summary>
    ''' Checks a prospective metadata file name. sError carries the message on failure and is set to
    ''' Nothing on success; the position is 1-based, so a '*' as the fifth character reports
    ''' position 5. Directory separators are among the invalid file name characters, so the argument
    ''' must be a bare name.
    ''' </summary>
    Public Shared Function NewMetadataFileWouldBeValid(ByVal sNewFilename As String, ByRef sError As String) As Boolean
        Dim iIndex As Integer
        iIndex = sNewFilename.IndexOfAny(Path.GetInvalidFileNameChars())
        If iIndex >= 0 Then
            sError = String.Format("Invalid character in metadata ID at position {0}", iIndex + 1)
            Return False
        End If
        ' A bare name is resolved against the current working directory.
        If File.Exists(sNewFilename) Then
            sError = String.Format("A metadata file already exists with the given ID: {0}", sNewFilename)
            Return False
        End If
        sError = Nothing
        Return True
    End Function

    ' Remove tables that have been hidden as a result of merging metadata with source tables and columns
    ' See MergeSourceTables()
    ' Do NOT call Compact() in the same edit transaction as MergeSourceTables(); too many swiss cheese gaps at the end of rdMetadataFile.xml result
    Public Sub Compact()
        Dim tables As List(Of rdMetadataTable)
        ' Every hidden Table goes, whatever hid it. Remove on each one also deletes the
        ' JoinRelations that name that table.
        tables = XmlHelper.CreateList(Of rdMetadataTable)(Me.Element.SelectNodes("Table[@HideTable='True']"))
        Dim table As rdMetadataTable
        For Each table In tables
            table.Remove()
        Next
    End Sub

    Public Function GetVisibleTableNames() As List(Of String)
        ' Lists only tables whose HideTable attribute is literally 'False'; a table that has no
        ' HideTable attribute is left out.
        Return GetTableNames("Table[@HideTable='False']")
    End Function

    Public Function GetTables() As List(Of rdMetadataTable)
        Return GetTables("Table")
    End Function

    Private Function GetTables(ByVal sXPath As String) As List(Of rdMetadataTable)
        Return XmlHelper.CreateList(Of rdMetadataTable)(Me.Element.SelectNodes(sXPath))
    End Function

    Private Function GetTableNames(ByVal sXPath As String) As List(Of String)
        Dim tables As List(Of rdMetadataTable) = Me.GetTables(sXPath)

        ' The list is pre-sized to the number of matched tables, with one name per table.
        Dim sNames As List(Of String) = New List(Of String)(tables.Count)
        For Each table As rdMetadataTable In tables
            sNames.Add(table.TableName)
        Next
        Return sNames
    End Function

End Class ' rdMetadataFile

'****************************************************************************
Partial Public Class rdMetadataJoinRelation
    Inherits rdMetadataBase

    ''' <summary>
    ''' Lazily resolved wrappers for the tables named by FromTableName and ToTableName;
    ''' OnAfterChange clears each one when its name attribute changes.
    ''' </summary>
    Private _fromTable As rdMetadataTable
    Private _toTable As rdMetadataTable

    Public Property FromTableName() As String
        Get
            Return GetString("FromTableName")
        End Get
        Set(ByVal value As String)
            SetString("FromTableName", value)
        End Set
    End Property

    Public Property ToTableName() As String
        Get
            Return GetString("ToTableName")
        End Get
        Set(ByVal value As String)
            SetString("ToTableName", value)
        End Set
    End Property

    Public Property Relation() As String
        Get
            Return GetString("Relation")
        End Get
        Set(ByVal value As String)
            SetString("Relation", value)
        End Set
    End Property

    Public Property FriendlyName() As String
        Get
            Return GetString("FriendlyName")
        End Get
        Set(ByVal value As String)
            SetString("FriendlyName", value)
        End Set
    End Property

    Public Property Explanation() As String
        Get
            Return GetString("Explanation")
        End Get
        Set(ByVal value As String)
            SetString("Explanation", value)
        End Set
    End Property

    Public Property JoinRelationID() As String
        Get
            Return GetString("JoinRelationID")
        End Get
        Set(ByVal value As String)
            SetString("JoinRelationID", value)
        End Set
    End Property

    Public Property SecurityRightID() As String
        Get
            Return GetString("SecurityRightID")
        End Get
        Set(ByVal value As String)
            SetString("SecurityRightID", value)
        End Set
    End Property

    Public Property HideJoin() As Boolean
        Get
            Return GetBoolean("HideJoin")
        End Get
        Set(ByVal value As Boolean)
            SetBoolean("HideJoin", value)
        End Set
    End Property

    Public ReadOnly Property FromTable() As rdMetadataTable
        Get
            ' Looks up by exact TableName under the root and caches the first hit, retrying on
            ' each call while unresolved. Renaming the table element itself, rather than this
            ' join's FromTableName, does not clear the cache.
            If _fromTable Is Nothing AndAlso Not String.IsNullOrEmpty(FromTableName) Then
                Dim eleTable As XmlElement = CType(DocumentElement.SelectSingleNode(String.Format("Table[@TableName={0}]", rdUtility.XPathQuote(FromTableName))), XmlElement)
                If Not eleTable Is Nothing Then
                    _fromTable = New rdMetadataTable(eleTable)
                End If
            End If
            Return _fromTable
        End Get
    End Property

    Public ReadOnly Property ToTable() As rdMetadataTable
        Get
            ' Same lazy lookup and caching as FromTable, keyed on ToTableName.
            If _toTable Is Nothing AndAlso Not String.IsNullOrEmpty(ToTableName) Then
                Dim eleTable As XmlElement = CType(DocumentElement.SelectSingleNode(String.Format("Table[@TableName={0}]", rdUtility.XPathQuote(ToTableName))), XmlElement)
                If Not eleTable Is Nothing Then
                    _toTable = New rdMetadataTable(eleTable)
                End If
            End If
            Return _toTable
        End Get
    End Property

    Public Sub New(ByVal ele As XmlElement)
        MyBase.New(ele)
        Me.EnableChangeEvents = True
    End Sub

    ''' <summary>
    ''' Appends a visible left outer join between the two tables at the end of the root. It gets a
    ''' new GUID ID, a forced friendly name and one details row pairing the first column of each
    ''' table. The table names must be set before ResetFriendlyName and AddFreshJoinRelationDetails,
    ''' because both read FromTable and ToTable.
    ''' </summary>
    Public Shared Function CreateNewJoin(ByVal fromTable As rdMetadataTable, ByVal toTable As rdMetadataTable) As rdMetadataJoinRelation
        Dim docMetadata As XmlElement = fromTable.Element.OwnerDocument.DocumentElement
        Dim eleNewJoin As XmlElement = DirectCast(docMetadata.AppendChild(docMetadata.OwnerDocument.CreateElement("JoinRelation")), XmlElement)
        Dim rdJoin As rdMetadataJoinRelation = New rdMetadataJoinRelation(eleNewJoin)
        rdJoin.HideJoin = False
        rdJoin.JoinRelationID = Guid.NewGuid().ToString()
        rdJoin.FromTableName = fromTable.TableName
        rdJoin.ToTableName = toTable.TableName
        rdJoin.Relation = "Left Outer Join"
        rdJoin.Explanation = ""
        rdJoin.SecurityRightID = ""
        rdJoin.ResetFriendlyName(True)
        rdJoin.AddFreshJoinRelationDetails(True)
        Return rdJoin
    End Function

    ''' <summary>
    ''' A Relation change only refreshes the friendly name. A change to either table name also drops
    ''' the cached table and replaces all children with a single first-column pairing, so
    ''' hand-edited details do not survive an endpoint change.
    ''' </summary>
    Public Overrides Sub OnAfterChange(ByVal sAttribute As String, sPrev As String, ByVal sNew As String)
        Select Case sAttribute
            Case "Relation"
                ResetFriendlyName(False)
            Case "FromTableName"
                ' Can't trust cached _fromTable if FromTableName has changed
                _fromTable = Nothing
                ResetFriendlyName(False)
                AddFreshJoinRelationDetails(True)
            Case "ToTableName"
                ' Can't trust cached _toTable if ToTableName has changed
                _toTable = Nothing
                ResetFriendlyName(False)
                AddFreshJoinRelationDetails(True)
        End Select
    End Sub

    ''' <summary>
    ''' Overwrites this join from a database relation: table names, relation kind, a fresh GUID and
    ''' the friendly name are set, then one details row is created per key column pair.
    ''' </summary>
    Public Sub MergeFromDataBaseRelation(ByVal join As JoinWithTables, ByVal sRelation As String)

        Me.FromTableName = join.FromTable.TableName
        Me.ToTableName = join.ToTable.TableName
        Me.Relation = sRelation
        Me.JoinRelationID = Guid.NewGuid().ToString()
        Me.ResetFriendlyName(False)

        ' Clearing InnerXml removes child nodes only, so the attributes written above stay. It
        ' also discards any details added when the table names were assigned.
        Me.Element.InnerXml = String.Empty ' Clear the element first
        Dim details As MetadataProviders.DataBaseRelationKeyColumns
        For Each details In join.keyColumns
            Dim eleDetails As XmlElement = Me.Element.OwnerDocument.CreateElement("JoinRelationDetails")
            Me.Element.AppendChild(eleDetails)
            Dim rdDetails As rdMetadataJoinRelationDetails = New rdMetadataJoinRelationDetails(eleDetails)
            rdDetails.MergeFromDataBaseRelationKeyColumns(details)
        Next
    End Sub

    ''' <summary>
    ''' Both column names go through rdUtility.XPathQuote before being embedded; the first row
    ''' matching both is returned.
    ''' </summary>
    Public Function FindJoinRelationDetails(ByVal sFromColumnName As String, ByVal sToColumnName As String) As rdMetadataJoinRelationDetails
        Dim eleDetails As XmlElement
        eleDetails = DirectCast(Me.Element.SelectSingleNode(String.Format("JoinRelationDetails[@FromColumnName={0} and @ToColumnName={1}]", rdUtility.XPathQuote(sFromColumnName), rdUtility.XPathQuote(sToColumnName))), XmlElement)
        If eleDetails Is Nothing Then Return Nothing
        Return New rdMetadataJoinRelationDetails(eleDetails)
    End Function

    Public Function DetailCount() As Integer
        ' Counts direct JoinRelationDetails children only.
        Return Me.Element.SelectNodes("JoinRelationDetails").Count
    End Function

    ''' <summary>
    ''' Compares table names only, not schemas. The from name, the to name and the relation string
    ''' must each be equal (case-sensitive), and the detail set must match; any missing table or
    ''' name on either side yields False.
    ''' </summary>
    Public Function Matches(ByVal join As JoinWithTables, ByVal sRelation As String) As Boolean

        If join Is Nothing Then Return False
        If join.FromTable Is Nothing OrElse join.ToTable Is Nothing Then Return False
        If String.IsNullOrEmpty(Me.FromTableName) OrElse String.IsNullOrEmpty(Me.ToTableName) Then Return False
        If String.IsNullOrEmpty(join.pkFullTableName) OrElse String.IsNullOrEmpty(join.fkFullTableName) Then Return False
        If Not join.FromTable.TableName.Equals(Me.FromTableName) Then Return False
        If Not join.ToTable.TableName.Equals(Me.ToTableName) Then Return False
        If Not Me.Relation.Equals(sRelation) Then Return False
        If Not DetailsMatch(join.keyColumns) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A match needs equal counts plus each key pair found as From=pkColumn, To=fkColumn. Keys
    ''' (ID,OrderID) and (Line,LineNo) match two details holding those pairs, but three details fail
    ''' on count; null keyColumns match only a join with no details.
    ''' </summary>
    Private Function DetailsMatch(ByVal keyColumns As List(Of MetadataProviders.DataBaseRelationKeyColumns)) As Boolean
        If keyColumns Is Nothing Then Return DetailCount().Equals(0)

        If keyColumns.Count <> DetailCount() Then Return False

        For Each details As MetadataProviders.DataBaseRelationKeyColumns In keyColumns
            If FindJoinRelationDetails(details.pkColumn, details.fkColumn) Is Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Inner joins use ' - ' and every other relation uses ' -&gt; ', so Orders and Customers give
    ''' 'Orders - Customers' or 'Orders -&gt; Customers'. The relation test ignores case.
    ''' </summary>
    Public Shared Function GenFriendlyName(ByVal sFromTableFriendlyName As String, ByVal sToTableFriendlyName As String, ByVal sRelation As String) As String
        If String.Equals(sRelation, "Inner Join", StringComparison.InvariantCultureIgnoreCase) Then Return String.Format("{0} - {1}", sFromTableFriendlyName, sToTableFriendlyName)

        Return String.Format("{0} -> {1}", sFromTableFriendlyName, sToTableFriendlyName)
    End Function

    ''' <summary>
    ''' Without bForce, a friendly name survives unless it is empty or looks generated. Both tables
    ''' must resolve, or nothing changes.
    ''' </summary>
    Public Sub ResetFriendlyName(ByVal bForce As Boolean)
        If Me.FromTable Is Nothing OrElse Me.ToTable Is Nothing Then Return
        If Not bForce AndAlso Not HasDefaultFriendlyNameFormat() Then Return
        Me.FriendlyName = GenFriendlyName(Me.FromTable.FriendlyName, Me.ToTable.FriendlyName, Me.Relation)
    End Sub

    Public Function HasDefaultFriendlyNameFormat() As Boolean
        If String.IsNullOrEmpty(Me.FriendlyName) Then Return True

        ' The pattern accepts text on both sides of ' - ' or ' -> ', the two forms GenFriendlyName
        ' produces. A custom name such as 'Sales - North' is therefore also treated as generated
        ' and gets overwritten.
        Return Regex.IsMatch(Me.FriendlyName.Trim(), ".+ ->? .+")
    End Function

    ''' <summary>
    ''' With bRemoveExisting, every child node is removed, not only the JoinRelationDetails. If
    ''' either table or its first column is missing, the join is left with no details at all.
    ''' </summary>
    Public Sub AddFreshJoinRelationDetails(ByVal bRemoveExisting As Boolean)
        If bRemoveExisting Then
            ' strip out pre-existing details
            While Me.Element.FirstChild IsNot Nothing
                Me.Element.RemoveChild(Me.Element.FirstChild)
            End While
        End If

        If Me.FromTable Is Nothing OrElse Me.ToTable Is Nothing Then Return
        ' Columns(0) selects the Column at XPath position 1, which is the table's first column.
        Dim fromCol As rdMetadataColumn = Me.FromTable.Columns(0)
        If fromCol Is Nothing Then Return
        Dim toCol As rdMetadataColumn = Me.ToTable.Columns(0)
        If toCol Is Nothing Then Return

        Dim eleDetails As XmlElement = Me.Element.OwnerDocument.CreateElement("JoinRelationDetails")
        Me.Element.AppendChild(eleDetails)
        Dim rdDetails As rdMetadataJoinRelationDetails = New rdMetadataJoinRelationDetails(eleDetails)
        rdDetails.FromColumnName = fromCol.ColumnName
        rdDetails.ToColumnName = toCol.ColumnName
    End Sub

End Class ' rdMetadataJoinRelation

'****************************************************************************
Public Class rdMetadataJoinRelationDetails
    Inherits rdMetadataBase

    Public Property FromColumnName() As String
        Get
            Return GetString("FromColumnName")
        End Get
        Set(ByVal value As String)
            SetString("FromColumnName", value)
        End Set
    End Property

    Public Property ToColumnName() As String
        Get
            Return GetString("ToColumnName")
        End Get
        Set(ByVal value As String)
            SetString("ToColumnName", value)
        End Set
    End Property

    Public Sub New(ByVal ele As XmlElement)
        MyBase.New(ele)
    End Sub

    Public Sub MergeFromDataBaseRelationKeyColumns(ByVal keyColumns As MetadataProviders.DataBaseRelationKeyColumns)
        ' The primary key column becomes the From column and the foreign key column becomes the To
        ' column, the same pairing DetailsMatch looks up.
        Me.FromColumnName = keyColumns.pkColumn
        Me.ToColumnName = keyColumns.fkColumn
    End Sub

End Class ' rdMetadataJoinRelationDetails

'****************************************************************************
Partial Public Class rdMetadataTable
    Inherits rdMetadataBase

    ''' <summary>
    ''' Column wrappers detached when SqlSource changes. MergeColumns reuses their elements by exact
    ''' name, so column settings return when the same columns are generated again.
    ''' </summary>
    Private SavedColumns As List(Of rdMetadataColumn)

    Public Property TableName() As String
        Get
            Return GetString("TableName")
        End Get
        Set(ByVal value As String)
            SetString("TableName", value)
        End Set
    End Property

    Public Property Schema() As String
        Get
            Return GetString("Schema")
        End Get
        Set(ByVal value As String)
            SetString("Schema", value)
        End Set
    End Property

    Public Property FriendlyName() As String
        Get
            Return GetString("FriendlyName")
        End Get
        Set(ByVal value As String)
            SetString("FriendlyName", value)
        End Set
    End Property

    Public Property TableType() As String
        Get
            Return GetString("TableType")
        End Get
        Set(ByVal value As String)
            SetString("TableType", value)
        End Set
    End Property

    ReadOnly Property TableTypeDescription() As String
        Get
            ' Computed from the stored abbreviation on each read; nothing is stored.
            Return MetadataUtility.GetTableType(TableType)
        End Get
    End Property

    Public Property HideTable() As Boolean
        Get
            Return GetBoolean("HideTable")
        End Get
        Set(ByVal value As Boolean)
            SetBoolean("HideTable", value)
        End Set
    End Property

    Public Property SecurityRightID() As String
        Get
            Return GetString("SecurityRightID")
        End Get
        Set(ByVal value As String)
            SetString("SecurityRightID", value)
        End Set
    End Property

    Public Property SqlSource() As String
        Get
            Return GetString("SqlSource")
        End Get
        Set(ByVal value As String)
            SetString("SqlSource", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns SqlSource with its tokens replaced while test parameters are applied; the apply,
    ''' replace and remove calls bracket a single replacement. A null or empty SqlSource is returned
    ''' as it is.
    ''' </summary>
    Public ReadOnly Property TestSqlSource() As String
        Get
            If String.IsNullOrEmpty(Me.SqlSource) Then Return Me.SqlSource
            State.ApplyTestParameters(Me.SqlSource)
            Dim sTest As String = State.sReplaceTokens(Me.SqlSource, False, Nothing, "", False, Nothing, False, False, Nothing)
            State.RemoveTestParameters()
            Return sTest
        End Get
    End Property

    Public Sub New(ByVal ele As XmlElement)
        MyBase.New(ele)
        Me.EnableChangeEvents = True
    End Sub

    Public ReadOnly Property NeedsTestParams() As Boolean
        Get
            If String.IsNullOrEmpty(Me.SqlSource) Then Return False
            ' True when the SQL holds a session token such as @Session.UserID~: the '@Session.'
            ' prefix, at least one non-tilde character, then '~'.
            Return Regex.IsMatch(Me.SqlSource, "@Session\.[^~]+~")
        End Get
    End Property

    Private ReadOnly Property IsCustomTable() As Boolean
        Get
            ' A table counts as custom exactly when it has SQL text. MergeFromTableInfo clears
            ' SqlSource, so merged tables are never custom.
            Return Not String.IsNullOrEmpty(Me.SqlSource)
        End Get
    End Property

    Public Overrides Sub OnAfterChange(ByVal sAttribute As String, sPrev As String, ByVal sNew As String)
        Select Case sAttribute
            Case "TableName"
                ' If FriendlyName is missing, generate it
                ' If FriendlyName equals the old friendly table name, adjust the friendly table name along with the table name.
                ' If FriendlyName can't be construed as the friendly version of the database TableName, leave FriendlyName alone

                If String.IsNullOrEmpty(sNew) Then Return

                If String.IsNullOrEmpty(Me.FriendlyName) Then
                    ' Custom tables take the name as typed; mapped tables go through
                    ' MetadataUtility.GetFriendlyName.
                    If Me.IsCustomTable Then
                        Me.FriendlyName = sNew
                    Else
                        Me.FriendlyName = MetadataUtility.GetFriendlyName(sNew)
                    End If
                    Return
                End If
                ' Reached only when a friendly name already exists, and an unchanged name stops
                ' here.
                If sNew.Equals(sPrev) Then Return

                Dim sPrevFriendlyTableName As String
                If Me.IsCustomTable Then
                    sPrevFriendlyTableName = sPrev
                Else
                    sPrevFriendlyTableName = MetadataUtility.GetFriendlyName(sPrev)
                End If
                ' For example, a mapped table renamed from A to B whose friendly name still equals
                ' GetFriendlyName(A) gets GetFriendlyName(B); a friendly name the user has edited
                ' is kept.
                If sPrevFriendlyTableName.Equals(Me.FriendlyName) Then
                    If Me.IsCustomTable Then
                        Me.FriendlyName = sNew
                    Else
                        Me.FriendlyName = MetadataUtility.GetFriendlyName(sNew)
                    End If
                End If

            Case "SqlSource"

                ' The condition is false only when both values are non-empty and equal. Otherwise
                ' every child node moves into SavedColumns and the table is hidden, so columns
                ' must be regenerated before it can be shown.
                If String.IsNullOrEmpty(sNew) OrElse String.IsNullOrEmpty(sPrev) OrElse Not sNew.Equals(sPrev) Then
                    ' Changing from a mapped table to a custom table or vice versa, or editing the custom table
                    Me.SavedColumns = New List(Of rdMetadataColumn)(Me.Element.ChildNodes.Count)
                    While (Me.Element.FirstChild IsNot Nothing)
                        Me.SavedColumns.Add(New rdMetadataColumn(DirectCast(Me.Element.FirstChild, XmlElement)))
                        Me.Element.RemoveChild(Me.Element.FirstChild)
                    End While
                    Me.HideTable = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returning False vetoes the change, and sLastError says why. For TableName, an empty-to-empty
    ''' change passes, clearing a set name fails, and a new name must not appear on any sibling
    ''' Table. For HideTable, only a change away from 'True' is checked, and it needs at least one
    ''' child node.
    ''' </summary>
    Public Overrides Function OnBeforeChange(ByVal sAttribute As String, ByVal sPrev As String, ByVal sNew As String) As Boolean
        Select Case sAttribute
            Case "TableName"
                If String.IsNullOrEmpty(sNew) Then
                    If String.IsNullOrEmpty(sPrev) Then Return True
                    Me.sLastError = "TableName is required."
                    Return False
                End If
                If sNew.Equals(sPrev) Then Return True
                ' sNew does not equal sPrev. Confirm that sNew is not a duplicate before assigning to TableName
                If Me.Element.ParentNode.SelectSingleNode(String.Format("Table[@TableName={0}]", rdUtility.XPathQuote(sNew))) IsNot Nothing Then
                    Me.sLastError = String.Format("Custom Tables require a unique Table Name. The name [{0}] is already in use.", sNew)
                    Return False
                End If
            Case "HideTable"
                If sNew = "True" Then Return True
                If sPrev <> "True" Then Return True
                If Me.Element.FirstChild Is Nothing Then
                    Me.sLastError = "Tables cannot be made visible until columns are generated"
                    Return False
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Unlike the HideTable veto, this lets a mapped table without columns pass; only a custom
    ''' table with no child nodes is refused.
    ''' </summary>
    Public Function CanBeMadeVisible(ByRef sError As String) As Boolean
        If Me.Element.FirstChild IsNot Nothing Then
            sError = Nothing
            Return True
        End If
        If String.IsNullOrEmpty(Me.SqlSource) Then
            sError = Nothing
            Return True
        End If
        sError = "Custom Tables cannot be made visible until columns have been generated."
        Return False
    End Function

    ''' <summary>
    ''' Returns the first Column whose ColumnName equals the argument exactly; a null or empty name
    ''' gives Nothing.
    ''' </summary>
    Public Function FindColumn(ByVal sColumnName As String) As rdMetadataColumn
        If String.IsNullOrEmpty(sColumnName) Then Return Nothing
        Dim eleColumn As XmlElement = DirectCast(Me.Element.SelectSingleNode(String.Format("Column[@ColumnName={0}]", rdUtility.XPathQuote(sColumnName))), XmlElement)
        If Not eleColumn Is Nothing Then Return New rdMetadataColumn(eleColumn)
        Return Nothing
    End Function

    Public Function Columns(ByVal index As Integer) As rdMetadataColumn
        ' The zero-based index becomes XPath's one-based position(), so index 0 selects
        ' Column[position()=1]. An out-of-range or negative index gives Nothing rather than an
        ' exception.
        Dim eleColumn As XmlElement = DirectCast(Me.Element.SelectSingleNode(String.Format("Column[position()={0}]", index + 1)), XmlElement)
        If eleColumn Is Nothing Then
            Return Nothing
        Else
            Return New rdMetadataColumn(eleColumn)
        End If
    End Function

    ''' <summary>
    ''' Works in two passes. First, each existing Column is merged with its matching source column
    ''' or deleted. Second, each usable source column without a Column gets one, reusing a saved
    ''' element of the same name where possible; surviving columns keep their places and additions
    ''' are appended in source order.
    ''' </summary>
    Friend Sub MergeColumns(ByVal srcColumns As List(Of MetadataProviders.DataBaseColumn))
        Dim xmlColumns As XmlNodeList = Me.Element.SelectNodes("Column")
        Dim rdColumns As List(Of rdMetadataColumn) = New List(Of rdMetadataColumn)(xmlColumns.Count)
        Dim rdColumn As rdMetadataColumn
        Dim bFound As Boolean
        Dim srcColumn As MetadataProviders.DataBaseColumn

        ' Remove any existing metadata columns that are not within the array that was passed in
        For Each eleColumn As XmlElement In xmlColumns
            rdColumn = New rdMetadataColumn(eleColumn)
            bFound = False
            For Each srcColumn In srcColumns
                If rdColumn.Matches(srcColumn) Then
                    bFound = True
                    rdColumn.MergeColumn(srcColumn)
                    Exit For
                End If
            Next
            If Not bFound Then Me.Element.RemoveChild(rdColumn.Element)
        Next

        ' Add any columns in the array which do not have a corresponding metadata column
        For Each srcColumn In srcColumns
            ' IUnknown-typed columns are never added. FindColumn also stops duplicates, so two
            ' source columns with the same name yield one Column.
            If srcColumn.dataType <> Data.OleDb.OleDbType.IUnknown AndAlso FindColumn(srcColumn.name) Is Nothing Then
                Dim eleColumn As XmlElement = Nothing
                ' Each saved element is reused at most once, because it is taken out of
                ' SavedColumns when claimed; names compare case-sensitively.
                If Not SavedColumns Is Nothing Then
                    For j As Integer = 0 To SavedColumns.Count - 1
                        Dim svdColumn As rdMetadataColumn = SavedColumns(j)
                        If svdColumn.ColumnName.Equals(srcColumn.name) Then
                            eleColumn = svdColumn.Element
                            SavedColumns.RemoveAt(j)
                            Exit For
                        End If
                    Next
                End If
                If eleColumn Is Nothing Then
                    eleColumn = Me.Element.OwnerDocument.CreateElement("Column")
                End If
                ' The element, reused or new, is passed with the source column to the two-argument
                ' rdMetadataColumn constructor, then appended to the table.
                rdColumn = New rdMetadataColumn(eleColumn, srcColumn)
                Me.Element.AppendChild(eleColumn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The friendly name is filled only when empty, preferring the description over the object
    ''' name. Schema, name and type are overwritten from the source, and SqlSource is cleared,
    ''' making the table a mapped one.
    ''' </summary>
    Friend Sub MergeFromTableInfo(ByVal table As MetadataProviders.TableInfo)
        If String.IsNullOrEmpty(Me.FriendlyName) Then
            If String.IsNullOrEmpty(table.ObjectDesc) Then
                ' FriendlyName is set before TableName, so the TableName hook sees a non-empty
                ' friendly name and renames it only if it still equals the generated form of the
                ' old name.
                Me.FriendlyName = MetadataUtility.GetFriendlyName(table.ObjectName)
            Else
                Me.FriendlyName = MetadataUtility.GetFriendlyName(table.ObjectDesc)
            End If
        End If

        Me.Schema = table.ObjectSchema
        Me.TableName = table.ObjectName
        Me.TableType = MetadataUtility.TableTypeToAbbreviation(table.ObjectType)
        Me.SqlSource = Nothing
        ' Ignore columns if HideTable is True; user must have explicitly chosen not to bother generating columns for this table
        If Not Me.HideTable AndAlso table.Columns IsNot Nothing AndAlso table.Columns.Count > 0 Then
            Me.MergeColumns(table.Columns)
        End If
    End Sub

    ''' <summary>
    ''' Name and schema compare case-sensitively. An empty schema on this side matches only a source
    ''' table with no schema: Orders with no schema matches the source pair (Orders, null) but not
    ''' (Orders, dbo).
    ''' </summary>
    Public Function Matches(ByVal table As MetadataProviders.TableInfo) As Boolean
        If table Is Nothing Then Return False
        If Me.TableName Is Nothing Then Return False
        If Not Me.TableName.Equals(table.ObjectName) Then Return False
        If String.IsNullOrEmpty(Me.Schema) Then
            If Not String.IsNullOrEmpty(table.ObjectSchema) Then Return False
        Else
            If Not Me.Schema.Equals(table.ObjectSchema) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits at the first dot. 'dbo.Orders' gives schema 'dbo' and returns 'Orders'; 'a.b.c' gives
    ''' 'a' and 'b.c'; '.Orders' gives no schema and 'Orders'. 'dbo.' gives 'dbo' and an empty name,
    ''' and a name without a dot comes back whole with schema Nothing.
    ''' </summary>
    Public Shared Function SplitOutSchema(ByVal sTableName As String, ByRef sSchema As String) As String
        Dim i As Integer
        If String.IsNullOrEmpty(sTableName) Then
            sSchema = Nothing
        Else
            i = sTableName.IndexOf("."c)
            If i = 0 Then
                sSchema = Nothing
                If sTableName.Length = 1 Then
                    sTableName = String.Empty
                Else
                    sTableName = sTableName.Substring(1)
                End If
            ElseIf i > 0 Then
                sSchema = sTableName.Substring(0, i)
                If i = sTableName.Length - 1 Then
                    sTableName = String.Empty
                Else
                    sTableName = sTableName.Substring(i + 1)
                End If
            Else
                sSchema = Nothing
            End If
        End If
        Return sTableName
    End Function

    Public Overrides Sub Remove()
        ' remove related joins (easy to make mistakes by accessing underlying metadata directly instead of through this IGarlanixMetadataFile interface)
        Dim joins As List(Of rdMetadataJoinRelation) = Me.GetRelatedJoins()
        For Each joinRelation As rdMetadataJoinRelation In joins
            joinRelation.Remove()
        Next

        MyBase.Remove()
    End Sub

    Public Function GetRelatedJoins() As List(Of rdMetadataJoinRelation)
        ' Matches on TableName alone at either end, so a self join is returned once, and joins to
        ' a same-named table in another schema are included.
        Dim joins As XmlNodeList = Me.Element.ParentNode.SelectNodes(String.Format("JoinRelation[@FromTableName={0} or @ToTableName={0}]", rdUtility.XPathQuote(Me.TableName)))
        Return XmlHelper.CreateList(Of rdMetadataJoinRelation)(joins)
    End Function

    Private Function HasColumnMetadata() As Boolean
        ' True only when a Column child exists; other child nodes do not count, unlike the
        ' FirstChild checks elsewhere in this class.
        Return Me.Element.SelectSingleNode("Column") IsNot Nothing
    End Function

    ''' <summary>
    ''' If the base write of HideTable fails while the table has no children, this tries to generate
    ''' columns and retries once. A table whose SQL needs unavailable session test values gets a
    ''' message pointing to the SQL editor. Otherwise, with a builder supplied, GetColumns runs and
    ''' the write is retried only if children appeared; every other failure returns False.
    ''' </summary>
    Public Overloads Overrides Function SetString(ByVal sAttribute As String, ByVal sValue As String, ByVal rdMdb As rdMetaBuilder) As Boolean
        If Not MyBase.SetString(sAttribute, sValue) Then
            If sAttribute.Equals("HideTable") AndAlso Me.Element.FirstChild Is Nothing Then
                If Me.NeedsTestParams AndAlso Not State.HasTestParameters(Me.SqlSource) Then
                    Me.sLastError = String.Format("Error generating columns for table [{0}]: Generate columns from the Custom Table SQL Source Editor to make this table visible.", Me.TableName)
                ElseIf rdMdb IsNot Nothing Then
                    Me.sLastError = Nothing
                    rdMdb.GetColumns(Me)
                    If Me.Element.FirstChild IsNot Nothing Then
                        Me.sLastError = Nothing
                        Return (MyBase.SetString(sAttribute, sValue))
                    Else
                        Me.sLastError = String.Format("No usable columns found for {0}", Me.TableName)
                    End If
                End If
            End If
            Return False
        End If
        Return True
    End Function

End Class ' rdMetadataTable
