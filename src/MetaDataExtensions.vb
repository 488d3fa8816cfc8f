' Wraps a Connection XML element and its Metadata children as typed objects, and links them to a
' database provider for testing and reading schema. rdConnection builds a DatabaseConnection and
' then a provider from its element on first use and caches both. Table, column and relation reads
' go through that provider and report failures as text instead of throwing. Attribute writes
' translate generic names to type-specific ones and pass through change hooks that reject
' duplicate IDs and drop stale test results.
Option Strict On
Option Explicit On

Imports System.Text
Imports MetadataProviders
Imports rdMetadataProviders
Imports System.IO
Imports System.Xml


Public Class rdConnection
    Inherits rdMetadataBase

    Private _dbConn As DatabaseConnection
    Private _dbProvider As IDataBaseProvider

#Region " METADATA BASE CLASS PROPERTIES "
    Public Property ID As String
        Get
            Return GetString("ID")
        End Get
        Set(value As String)
            SetString("ID", value)
        End Set
    End Property

    Public Property TestMessage As String
        Get
            Return GetString("TestMessage")
        End Get
        Set(value As String)
            SetString("TestMessage", value)
        End Set
    End Property

    Public Property TestOk As Boolean
        Get
            Return GetBoolean("TestOk")
        End Get
        Set(value As Boolean)
            SetBoolean("TestOk", value)
        End Set
    End Property

    Public Property TestTime As Date
        Get
            Return GetDate("TestTime")
        End Get
        Set(value As Date)
            SetDate("TestTime", value)
        End Set
    End Property

    Public Property Type As String
        Get
            Return GetString("Type")
        End Get
        Set(value As String)
            SetString("Type", value)
        End Set
    End Property

    Public Property SqlSyntax As String
        Get
            Return GetString("SqlSyntax")
        End Get
        Set(value As String)
            SetString("SqlSyntax", value)
        End Set
    End Property

    ''' <summary>
    ''' Creates the connection from this element on first read and caches it. The getter does not
    ''' rebuild it when the element's attributes change later.
    ''' </summary>
    Public Property dbConn As DatabaseConnection
        Get
            If (_dbConn Is Nothing) Then
                _dbConn = DatabaseConnection.Create(Element, True)
            End If
            Return _dbConn
        End Get
        Set(value As DatabaseConnection)
            _dbConn = value
        End Set
    End Property

    Public ReadOnly Property ConnectionType As ConnectionType
        Get
            Return dbConn.dbConnectionType
        End Get
    End Property
#End Region

    Public Sub New(ByVal ele As XmlElement)
        MyBase.New(ele)
        ' Change hooks are turned on for connections, so every typed setter runs OnBeforeChange
        ' and OnAfterChange below.
        EnableChangeEvents = True
    End Sub

    ''' <summary>
    ''' Appends an empty Metadata child. The wrapper's constructor must then find this element as
    ''' its Connection ancestor, so this element has to be named Connection.
    ''' </summary>
    Public Function NewMetadata() As rdConnectionMetadata
        Dim eleMeta As XmlElement = Element.OwnerDocument.CreateElement("Metadata")
        Element.AppendChild(eleMeta)

        Return New rdConnectionMetadata(eleMeta)
    End Function

    ''' <summary>
    ''' Built once from dbConn's connection type and reused for every later provider call in this
    ''' class.
    ''' </summary>
    Public ReadOnly Property DbProvider As IDataBaseProvider
        Get
            If (_dbProvider Is Nothing) Then
                _dbProvider = CreateProvider(dbConn.dbConnectionType, Element)

            End If

            Return _dbProvider
        End Get
    End Property

    ''' <summary>
    ''' Reads go through the same name translation as SetString, so on a SqlServer connection
    ''' GetAttribute("Server") reads the SqlServer attribute. GetString, GetBoolean and GetDate are
    ''' not overridden here and read names untranslated.
    ''' </summary>
    Public Overrides Function GetAttribute(sAttribute As String) As String
        sAttribute = TranslateConnectionAttribute(sAttribute)

        Return MyBase.GetAttribute(sAttribute)
    End Function
    Public Overrides Function SetString(sAttribute As String, sValue As String) As Boolean
        sAttribute = TranslateConnectionAttribute(sAttribute)

        Return MyBase.SetString(sAttribute, sValue)
    End Function

    ''' <summary>
    ''' Maps a generic connection setting to the attribute used by the current Type by prefixing the
    ''' type name. For example, Type Oracle with Server gives OracleServer. SqlServer with Server
    ''' becomes SqlServer, and JDBC or Redshift with ConnectionString stay ConnectionString. Names
    ''' outside the seven generic ones pass through unchanged.
    ''' </summary>
    Private Function TranslateConnectionAttribute(sAttribute As String) As String
        If (String.IsNullOrEmpty(Type)) Then Return sAttribute 'Unspecified type, we can't do anything.
        If ((sAttribute = "Server") OrElse (sAttribute = "Database") OrElse (sAttribute = "Port") OrElse (sAttribute = "User") OrElse (sAttribute = "Password") OrElse (sAttribute = "Driver") OrElse (sAttribute = "ConnectionString")) Then
            'Translate generic attributes into specific attributes appropriate to type
            sAttribute = Type & sAttribute
            If (sAttribute = "SqlServerServer") Then
                sAttribute = "SqlServer"
            ElseIf (sAttribute = "JDBCConnectionString") Then
                sAttribute = "ConnectionString"
            ElseIf (sAttribute = "RedshiftConnectionString") Then
                sAttribute = "ConnectionString"
            End If
        End If

        Return sAttribute
    End Function


    ''' <summary>
    ''' Rejects an ID change when a Connection under Setting/Connections already has the new ID,
    ''' returning False with the reason in sLastError. The path is evaluated from the document node,
    ''' so it only finds connections when the root element is Setting.
    ''' </summary>
    Public Overrides Function OnBeforeChange(sAttribute As String, sPrev As String, sNew As String) As Boolean
        If (sAttribute = "ID") Then
            If (Element.OwnerDocument.SelectSingleNode(String.Format("Setting/Connections/Connection[@ID={0}]", rdUtility.XPathQuote(sNew))) IsNot Nothing) Then
                sLastError = String.Format("The Connection ID [{0}] is already taken.", sNew)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' A change to the ID or to a test attribute leaves the stored test result alone. Any other
    ''' change, including Type, removes TestOk, TestTime and TestMessage.
    ''' </summary>
    Public Overrides Sub OnAfterChange(sAttribute As String, sPrev As String, sNew As String)
        If (sAttribute = "ID") Then
            'OK, nothing do
        ElseIf (sAttribute = "TestOk") Then
            'Does not change connection
        ElseIf (sAttribute = "TestTime") Then
            'Does not change connection
        ElseIf (sAttribute = "TestMessage") Then
            'Does not change connection
        Else
            ' JDBC gets Oracle syntax only when none is set, and DataHub keeps Vertica but clears
            ' any other syntax. Setting SqlSyntax here re-enters this method for that attribute,
            ' which only clears the test attributes again.
            If (sAttribute = "Type") Then
                If (Not String.IsNullOrEmpty(sNew)) Then
                    If (sNew = "JDBC") Then
                        If (String.IsNullOrEmpty(SqlSyntax)) Then SqlSyntax = "Oracle"
                    ElseIf sNew = "DataHub" Then
                        If SqlSyntax <> "Vertica" Then SqlSyntax = ""
                    End If
                End If
            End If
            Element.RemoveAttribute("TestOk")
            Element.RemoveAttribute("TestTime")
            Element.RemoveAttribute("TestMessage")
        End If
    End Sub

    ''' <summary>
    ''' Stores the outcome in TestOk, TestTime and TestMessage. Those setters raise change events,
    ''' but OnAfterChange skips these three names, so storing the result does not erase it.
    ''' NotImplementedException is stored and then rethrown; any other exception becomes a failed
    ''' result with its message.
    ''' </summary>
    Public Function TestConnection() As Boolean 'Returns false AND sets sLastError if test failed
        Dim sMessage As String = Nothing
        Try
            TestOk = DbProvider.TestConnection(sMessage)
            TestTime = Now()

        Catch ex As NotImplementedException
            TestOk = False
            TestTime = Now()
            TestMessage = DbProviderBase.GetTestConnectionErrorMessage(Type.ToString, ex)
            Throw
        Catch ex As Exception
            TestOk = False
            TestTime = Now()
            sMessage = DbProviderBase.GetTestConnectionErrorMessage(Type.ToString, ex)
        End Try

        If (TestOk) Then
            TestMessage = Nothing
        Else
            TestMessage = sMessage
        End If

        Return TestOk
    End Function

    Public Function WorksWithMetadataBuilder() As Boolean
        Return WorksWithMetadataBuilder(dbConn.dbConnectionType)
    End Function
    ''' <summary>
    ''' ExcelFileSpec and the ten listed types give True. Sqlite, both Hana types, JDBC and any type
    ''' not listed give False.
    ''' </summary>
    Public Shared Function WorksWithMetadataBuilder(connType As ConnectionType) As Boolean
        Select Case (connType)

            Case MetadataProviders.ConnectionType.ExcelFileSpec
                Return True

            Case MetadataProviders.ConnectionType.SqlServer, _
                 MetadataProviders.ConnectionType.OleDb, _
                 MetadataProviders.ConnectionType.Oracle, _
                 MetadataProviders.ConnectionType.OracleOdp, _
                 MetadataProviders.ConnectionType.OracleODPc, _
                 MetadataProviders.ConnectionType.VSVerticaDotNetCore, _
                 MetadataProviders.ConnectionType.CSVFolder_DotNetCore, _
                 MetadataProviders.ConnectionType.Odbc, _
                 MetadataProviders.ConnectionType.SchemaOnly_DotNetCore, _
                 MetadataProviders.ConnectionType.WebTable_DotNetCore

                Return True

            Case MetadataProviders.ConnectionType.Sqlite, _
                 MetadataProviders.ConnectionType.HanaDotNet, _
                 MetadataProviders.ConnectionType.HanaOdbc

                Return False

            Case MetadataProviders.ConnectionType.JDBC
                Return False

            Case Else
                'Might be ok now, but back when metadata builder was only ever SqlServer, the check for that
                'type was on construction, which is pre-checked at every call to switch type (imitating previous behavior)
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Lists source tables and loads columns only for the names in sTablesThatNeedColumns. When
    ''' bKeepAll is set and no names are given, the whole list returns without column queries. A
    ''' named table whose column lookup fails is dropped and reported, and tables not named are
    ''' dropped unless bKeepAll is set. Example: tables A, B, C with names {B} and bKeepAll False
    ''' return only B, with its columns.
    ''' </summary>
    Public Function GetSourceTables(ByRef sbErrors As StringBuilder, ByVal sTablesThatNeedColumns As List(Of String), ByVal bKeepAll As Boolean) As List(Of TableInfo)
        Dim tbl As TableInfo
        Dim lst As List(Of TableInfo) = GetTables(dbConn, DbProvider)

        If (bKeepAll) Then
            If ((sTablesThatNeedColumns Is Nothing) OrElse (sTablesThatNeedColumns.Count = 0)) Then
                Return lst
            End If
        End If
        ' Walks backward so that RemoveAt does not shift the indexes still to be visited.
        For i As Integer = lst.Count - 1 To 0 Step -1
            tbl = lst.Item(i)
            If ((sTablesThatNeedColumns IsNot Nothing) AndAlso sTablesThatNeedColumns.Contains(tbl.ObjectName)) Then
                Try
                    tbl.Columns = DbProvider.GetTableColumnList(tbl.ObjectSchema, tbl.ObjectName, Nothing)
                Catch ex As Exception
                    lst.RemoveAt(i)
                    ' Each entry is the type, the bracketed name and the full message, followed by
                    ' two line breaks. sbErrors must not be Nothing once a lookup fails.
                    sbErrors.AppendFormat("{0}: [{1}] {2}{3}{3}", tbl.ObjectType, tbl.ObjectName, rdUtility.GetFullExceptionMessage(ex), System.Environment.NewLine)
                End Try
            ElseIf (Not bKeepAll) Then
                lst.RemoveAt(i)
            End If
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Fetches the table's columns, passing its test SQL source, and merges them into the metadata
    ''' table. An empty or missing list leaves the table untouched, and a failure is appended to
    ''' sbErrors in the GetSourceTables format instead of being thrown.
    ''' </summary>
    Public Sub GetAndMergeSourceColumns(ByRef table As rdMetadataTable, ByRef sbErrors As StringBuilder)
        Try
            Dim lstCols As List(Of DataBaseColumn) = DbProvider.GetTableColumnList(table.Schema, table.TableName, table.TestSqlSource)
            If ((lstCols Is Nothing) OrElse (lstCols.Count = 0)) Then
                Return
            End If
            table.MergeColumns(lstCols)
        Catch ex As Exception
            sbErrors.AppendFormat("{0}: [{1}] {2}{3}{3}", table.TableTypeDescription, table.TableName, rdUtility.GetFullExceptionMessage(ex), System.Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Only MySql narrows the relation search, to the connection's database name; other types pass
    ''' Nothing. On failure the list is empty and sError holds the message. On success sError is set
    ''' to Nothing.
    ''' </summary>
    Public Function GetSourceJoins(Of T As DataBaseRelation)(ByRef sError As String) As List(Of T)
        Dim lst As List(Of T)
        Try
            If (dbConn.DatabaseType = DatabaseType.MySql) Then
                lst = DbProvider.GetRelations(Of T)(dbConn.DataBaseName)          'MySql as database container => same as schema container
            Else
                lst = DbProvider.GetRelations(Of T)(Nothing)
            End If
            sError = Nothing
        Catch ex As Exception
            lst = New List(Of T)(0)
            sError = rdUtility.GetFullExceptionMessage(ex)
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Searches only direct Metadata children, and XPathQuote wraps the ID so that quotes inside it
    ''' do not break the query.
    ''' </summary>
    Public Function ContainsMetadata(ByVal sMetadataID As String) As Boolean
        Return (Element.SelectSingleNode(String.Format("Metadata[@ID={0}]", rdUtility.XPathQuote(sMetadataID))) IsNot Nothing)
    End Function

End Class

''' <summary>
''' Wrapper for a Metadata element, which must sit somewhere below a Connection element.
''' </summary>
Public Class rdConnectionMetadata
    Inherits rdMetadataBase
    Private eleConnection As XmlElement

#Region " METADATA BASE CLASS PROPERTIES "
    Public Property ID As String
        Get
            Return GetString("ID")
        End Get
        Set(value As String)
            SetString("ID", value)
        End Set
    End Property

    Public Property MetadataDescription As String
        Get
            Return GetString("MetadataDescription")
        End Get
        Set(value As String)
            SetString("MetadataDescription", value)
        End Set
    End Property

    Public Property MetadataName As String
        Get
            Return GetString("MetadataName")
        End Get
        Set(value As String)
            SetString("MetadataName", value)
        End Set
    End Property

    Public Property MetadataUrl As String
        Get
            Return GetString("MetadataUrl")
        End Get
        Set(value As String)
            SetString("MetadataUrl", value)
        End Set
    End Property

    Public Property SecurityRightID As String
        Get
            Return GetString("SecurityRightID")
        End Get
        Set(value As String)
            SetString("SecurityRightID", value)
        End Set
    End Property

    ''' <summary>
    ''' Read from the ancestor element on each call, so it reflects later changes to the
    ''' connection's ID.
    ''' </summary>
    Public ReadOnly Property sConnectionID As String
        Get
            Return eleConnection.GetAttribute("ID")
        End Get
    End Property
#End Region

    Public Sub New(ByVal ele As XmlElement)
        MyBase.New(ele)
        eleConnection = DirectCast(ele.ParentNode, XmlElement)
        ' Climbs one parent at a time until it reaches an element named Connection. A node without
        ' a parent leaves Nothing, which leads to the exception below.
        While ((eleConnection IsNot Nothing) AndAlso (Not eleConnection.Name.Equals("Connection")))
            eleConnection = DirectCast(eleConnection.ParentNode, XmlElement)
        End While
        If (eleConnection Is Nothing) Then
            Throw New Exception("Metadata element must have a Connection element ancestor")
        End If
    End Sub

End Class
