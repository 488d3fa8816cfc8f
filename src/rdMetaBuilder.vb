' Edits the metadata file for one metadata ID together with the shared settings document. It keeps
' lazily loaded caches of the settings XML, the metadata XML, its rdMetadataFile wrapper, and the
' connection element and connection that own the current ID. Public setters pass attribute changes
' to SetString on metadata objects, count successes and failures, and append messages to LastError
' instead of throwing. Merge methods read tables, columns and joins from the source database
' through rdConnection and keep only joins between imported, visible tables. Saving the metadata
' first stores an undo/redo copy, then writes the file, then drops the request's data cache.
Imports MetadataProviders
Imports System.Xml
Imports System.Web

Imports System.IO
Imports System.Text.RegularExpressions

Public Class rdMetaBuilder
    Public Const DisabledMessage As String = "The Web Metadata Builder is disabled"

    ''' <summary>
    ''' Changed only through the sMetadataID setter, which also decides whether the connection
    ''' caches must be dropped.
    ''' </summary>
    Private _sMetadataID As String
    ''' <summary>
    ''' Combined with the _Definitions folder under the application's physical path by
    ''' GetSettingsFilename.
    ''' </summary>
    Private Const sSettingsFilename = "_Settings.lgx"
    ''' <summary>
    ''' Built up by AddError, with one message per line.
    ''' </summary>
    Private sLastError As String
    ''' <summary>
    ''' Connection element and connection for the current metadata ID; both are cleared together
    ''' when the ID changes.
    ''' </summary>
    Private _connectionElement As XmlElement
    Private _rdConn As rdConnection ' database connection to source database
    Public ReadOnly Property LastError() As String
        Get
            Return sLastError
        End Get
    End Property

    Public Property sMetadataID() As String
        Get
            Return _sMetadataID
        End Get
        Private Set(ByVal value As String)
            ' The caches are cleared only on a real change. Nothing to "" keeps them, Nothing to
            ' "B" clears them, "A" to "" clears them, and "A" to "a" clears them because Equals is
            ' case-sensitive.
            Dim bClearCache = False
            If String.IsNullOrEmpty(_sMetadataID) Then
                bClearCache = Not String.IsNullOrEmpty(value)
            Else
                If String.IsNullOrEmpty(value) Then
                    bClearCache = True
                Else
                    bClearCache = Not _sMetadataID.Equals(value)
                End If
            End If
            _sMetadataID = value
            If bClearCache Then
                _connectionElement = Nothing
                _rdConn = Nothing
            End If
            ' Uses the backing field so that a wrapper not yet built is not created, and its file
            ' not loaded, just to receive the new ID.
            If Not (__metaData Is Nothing) Then _metaData.sID = value
        End Set
    End Property

    ''' <summary>
    ''' Cache of rdMetadataFile - don't access directly.
    ''' Call the _metaData property instead because that
    ''' will initialize the cache.
    ''' </summary>
    ''' <remarks></remarks>
    Private __metaData As rdMetadataFile

    Private __settings As XmlDocument
    Private __xmlMetadata As XmlDocument

    Private ReadOnly Property ConnectionElement() As XmlElement
        Get
            ' GetConnectionElement throws when no connection owns the ID, so a failed lookup
            ' leaves the cache empty and is tried again on the next access.
            If _connectionElement Is Nothing Then
                _connectionElement = GetConnectionElement()
            End If
            Return _connectionElement
        End Get
    End Property

    ''' <summary>
    ''' cached database connection to the source database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Private ReadOnly Property rdConn() As rdConnection
        Get
            If _rdConn Is Nothing Then
                ' A null ID makes FindConnection use ConnectionElement, the connection that holds
                ' the Metadata entry for the current ID.
                _rdConn = FindConnection(Nothing)
            End If
            Return _rdConn
        End Get
    End Property

    Private _sFilename As String
    Public Property sFilename() As String
        Get
            Return _sFilename
        End Get
        Private Set(ByVal value As String)
            _sFilename = value
            ' Like sMetadataID, this updates the wrapper only if it has already been built. The
            ' loaded XML is not reread from the new path.
            If Not (__metaData Is Nothing) Then _metaData.sFilename = value
        End Set
    End Property

    Public ReadOnly Property _metaData() As rdMetadataFile
        Get
            If __metaData Is Nothing Then
                ' The wrapper is built from the XML document, filename and ID as they are at first
                ' access. Later ID and filename changes reach it only through the property
                ' setters.
                __metaData = New rdMetadataFile(_xmlMetadata, sFilename, sMetadataID)
            End If
            Return __metaData
        End Get
    End Property

    Private ReadOnly Property _settings() As XmlDocument
        Get
            If __settings Is Nothing Then
                Dim xmlSettings As New XmlDocument
                Dim sFullSpec = GetSettingsFilename()
                Try
                    ' The settings file is read once from _Definitions\_Settings.lgx and then
                    ' shared by every connection and metadata query in this instance.
                    xmlSettings.Load(sFullSpec)
                Catch ex As Exception
                    ' The wrapped message carries the full settings path. Nothing is cached, so a
                    ' later call loads the file again.
                    Throw New Exception(String.Format("Error opening Settings file. {0}", sFullSpec), ex)
                End Try
                __settings = xmlSettings
            End If
            Return __settings
        End Get
    End Property

    Friend ReadOnly Property _xmlMetadata() As XmlDocument
        Get
            If __xmlMetadata Is Nothing Then
                __xmlMetadata = New XmlDocument()
                ' The file is read from the filename as it stands at first access. File.Exists
                ' returns False for a null or missing path, so an unknown or unset filename starts
                ' with an empty Metadata root instead of failing.
                If File.Exists(_sFilename) Then
                    __xmlMetadata.Load(_sFilename)
                Else
                    ' initialize a new data file
                    __xmlMetadata.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<Metadata>" & vbCrLf & "</Metadata>")
                End If
            End If
            Return __xmlMetadata
        End Get
    End Property

    ''' <summary>
    ''' Leaves the ID and filename unset, so the lazy metadata XML starts as an empty document.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal sMetadataID As String)
        Me.New()
        Dim sFilenameOrError As String = Nothing
        ' If the ID would resolve outside the _Metadata folder, the error text returned in the
        ' ByRef argument becomes the exception message.
        If Not GetMetadataFilename(sMetadataID, sFilenameOrError) Then
            Throw New Exception(sFilenameOrError)
        End If
        Me.sMetadataID = sMetadataID
        Me.sFilename = sFilenameOrError
    End Sub

#Region "Counters for estimates of results of batch import of metadata"
    ''' <summary>
    ''' Changed only by SetMetadataValue, so setters that bypass it are not counted.
    ''' </summary>
    Private _iFailureCnt As Integer = 0
    Private _iSuccessCnt As Integer = 0
    Public ReadOnly Property iFailureCnt() As Integer
        Get
            Return _iFailureCnt
        End Get
    End Property

    Public ReadOnly Property iSuccessCnt() As Integer
        Get
            Return _iSuccessCnt
        End Get
    End Property

#End Region

    Public Shared ReadOnly Property IsDisabled() As Boolean
        Get
            ' Needs a current HttpContext. A missing application entry means the builder is
            ' enabled, and only a value equal to "True" disables it.
            Dim sDisabled As Object = HttpContext.Current.Application("rdDisableMetadataBuilder")
            If Not IsNothing(sDisabled) Then
                If sDisabled = "True" Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True with the full path of &lt;physical path&gt;\_Metadata\&lt;ID&gt;.lgx, or False
    ''' with an error message in the same ByRef argument. Exceptions from path resolution, such as
    ''' invalid characters, also become a False result.
    ''' </summary>
    Public Shared Function GetMetadataFilename(ByVal sMetadataID As String, ByRef sFilenameOrError As String) As Boolean
        Try
            Dim sFolder As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(rdState.sGetPhysicalPath(), "_Metadata"))
            Dim sFullSpec As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(sFolder, sMetadataID & ".lgx"))
            ' The trailing separator stops a sibling folder from matching. An ID of
            ' "..\_MetadataOld\x" resolves to ...\_MetadataOld\x.lgx, which does not start with
            ' ...\_Metadata\, so the ID is rejected.
            Dim sFolderPrefix As String = sFolder.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            If Not sFullSpec.StartsWith(sFolderPrefix, StringComparison.OrdinalIgnoreCase) Then
                sFilenameOrError = String.Format("Invalid metadata ID [{0}].", sMetadataID)
                Return False
            End If
            sFilenameOrError = sFullSpec
            Return True
        Catch ex As Exception
            sFilenameOrError = rdUtility.GetFullExceptionMessage(ex)
            Return False
        End Try
    End Function

    Private Function GetSettingsFilename() As String
        ' Built fresh on each call from the current physical path, not cached.
        Dim sFilename As String = System.IO.Path.Combine(rdState.sGetPhysicalPath(), "_Definitions")
        sFilename = System.IO.Path.Combine(sFilename, sSettingsFilename)
        Return sFilename
    End Function

#Region "Public Methods that Return Classes"
    Public Function GetConnections() As List(Of rdConnection)
        ' Each Connection element in the settings is wrapped by XmlHelper.CreateList.
        Dim ndConns = _settings.SelectNodes("Setting/Connections/Connection")
        Return XmlHelper.CreateList(Of rdConnection)(ndConns)
    End Function
    Public Function FindTable(ByVal sFullTableName As String, ByVal sSchema As String, ByVal sTableName As String) As rdMetadataTable
        ' These finders delegate to the lazily loaded wrapper, so the first call loads the
        ' metadata file.
        Return _metaData.FindTable(sFullTableName, sSchema, sTableName)
    End Function

    Public Function FindTableToJoin(ByVal sTableName As String) As rdMetadataTable
        Return _metaData.FindTableToJoin(sTableName)
    End Function

    Public Function FindJoinRelation(ByVal sJoinRelationID As String) As rdMetadataJoinRelation
        Return _metaData.FindJoinRelation(sJoinRelationID)
    End Function

    Public Function FindJoinRelationDetails(ByVal sJoinRelationID As String, ByVal sFromColumnName As String, ByVal sToColumnName As String) As rdMetadataJoinRelationDetails
        Return _metaData.FindJoinRelationDetails(sJoinRelationID, sFromColumnName, sToColumnName)
    End Function

    Public Function FindConnection(ByVal sConnID As String) As rdConnection
        ' An empty ID resolves to the connection that owns the current metadata ID. An unknown ID
        ' raises an exception from GetConnectionElement.
        Dim eleConnection = GetConnectionElement(sConnID)
        If eleConnection Is Nothing Then Return Nothing
        Return New rdConnection(eleConnection)
    End Function

    Public Function FindConnectionMetadata(ByVal sConnectionID As String, ByVal sMetadataID As String) As rdConnectionMetadata
        ' The // step matches Metadata at any depth under the named connection, and both values
        ' are quoted with XPathQuote before they go into the expression.
        Dim eleMeta = DirectCast(_settings.SelectSingleNode( _
               String.Format("Setting/Connections/Connection[@ID={0}]//Metadata[@ID={1}]", rdUtility.XPathQuote(sConnectionID), rdUtility.XPathQuote(sMetadataID))), _
                    XmlElement)
        If eleMeta Is Nothing Then Return Nothing
        Return New rdConnectionMetadata(eleMeta)
    End Function

    Private Function FindOrCreateConnectionMetadata(ByVal sConnectionID As String, ByVal sMetadataID As String) As rdConnectionMetadata
        Dim rdConnMeta = FindConnectionMetadata(sConnectionID, sMetadataID)
        ' When the connection has no Metadata entry for this ID, one is created through the
        ' connection's NewMetadata. A missing connection raises an exception instead.
        If rdConnMeta Is Nothing Then
            Dim rdConnection = FindConnection(sConnectionID)
            If rdConnection Is Nothing Then Throw New Exception(String.Format("Could not find connection [{0}]", sConnectionID))
            rdConnMeta = rdConnection.NewMetadata
        End If
        Return rdConnMeta
    End Function

    Public Function FindConnectionMetadatas(ByVal sMetadataID As String) As List(Of rdConnectionMetadata)
        ' Matches Metadata entries that are direct children of any connection, so one ID can
        ' return several entries.
        Dim ndConnMetas = _settings.SelectNodes(
            String.Format("Setting/Connections/Connection/Metadata[@ID={0}]", rdUtility.XPathQuote(sMetadataID)))
        Return XmlHelper.CreateList(Of rdConnectionMetadata)(ndConnMetas)
    End Function
#End Region

#Region "Save methods"
    Public Sub SaveMetadata()
        ' The undo/redo copy is taken from the file on disk before Save overwrites it, so the
        ' saved copy holds the previous contents.
        Dim undoRedo As New rdMetadataUndoRedo(_sMetadataID)
        ' test hook for unit test and break point
        undoRedo.SaveForUndoRedo(_metaData.sFilename, False)
        ' end test hook
        _metaData.Save()
        ' must invalidate cache as other user in same session may be subsequent requesters
        ' of this metadata.
        InvalidateCache()
    End Sub

    Public Sub SaveSettings()
        ' Like SaveMetadata, it stores an undo copy of the current settings file before the
        ' formatted rewrite, here under an empty metadata ID.
        Dim sFilename As String = GetSettingsFilename()
        Dim undoRedo As New rdMetadataUndoRedo("")
        ' test hook for unit test and break point
        undoRedo.SaveForUndoRedo(sFilename, False)
        ' end test hook
        XmlHelper.SaveFormattedXml(_settings, sFilename)
    End Sub
#End Region

#Region "Methods that interact with the Source Database"
    Private Function MergeColumnsFromSource(ByVal sConnID As String, ByVal sTableName As String, ByRef sErrors As String) As Boolean
        ' Looks the table up by its full name only. A missing table throws instead of returning
        ' False.
        Dim table As rdMetadataTable = FindTable(sTableName, "", "")
        If table Is Nothing Then Throw New Exception(String.Format("Could not find table {0}.", sTableName))
        Return MergeColumnsFromSource(sConnID, table, sErrors)
    End Function

    Private Function MergeColumnsFromSource(ByVal sConnID As String, ByVal rdTable As rdMetadataTable, ByRef sErrors As String) As Boolean
        Dim sMsg As String = Nothing
        ' An empty message means success. The columns are merged and the table is made visible.
        Dim colList = GetSourceSchemaColumns(sConnID, rdTable.TableName, rdTable.TestSqlSource, sMsg)
        If String.IsNullOrEmpty(sMsg) Then
            rdTable.MergeColumns(colList)
            rdTable.HideTable = False
            Return True
        End If
        ' Errors build up across calls. If sErrors is "A" and this table fails with "B", sErrors
        ' becomes "A", a newline, then "B".
        If String.IsNullOrEmpty(sErrors) Then
            sErrors = sMsg
        Else
            sErrors = String.Format("{0}{1}{2}", sErrors, Environment.NewLine, sMsg)
        End If
        Return False

    End Function

    Public Sub GetColumns(ByVal table As rdMetadataTable)
        ' A null table is ignored. Column errors from the cached source connection are added to
        ' LastError instead of being thrown.
        If (table Is Nothing) Then Return
        Dim sbErrors As New System.Text.StringBuilder
        rdConn.GetAndMergeSourceColumns(table, sbErrors)
        If Not (sbErrors.Length = 0) Then AddError(sbErrors.ToString().Trim())
    End Sub

    Public Sub GetJoins()
        Dim sError As String = Nothing
        ' Any join error is recorded, but the merge still runs with whatever list came back.
        Dim list = GetSourceJoinsWithTables(sError)
        AddError(sError)
        _metaData.MergeSourceJoins(list)
    End Sub

    Private Function GetSourceJoinsWithTables(ByRef sError As String) As List(Of JoinWithTables)
        Dim joinEx As JoinWithTables
        ' Only joins whose tables already exist in this metadata and are visible can be used, so
        ' the rest are removed.
        Dim list = rdConn.GetSourceJoins(Of JoinWithTables)(sError)
        ' At this point we have all the joins in the source database and all the tables referred to by the joins
        ' however, we only can use joins that relate two tables that have been previously imported.
        For iJoin As Integer = list.Count - 1 To 0 Step -1
            joinEx = list(iJoin)
            ' The primary-key side becomes FromTable and the foreign-key side becomes ToTable. The
            ' join is dropped if either table is missing or hidden.
            joinEx.FromTable = FindTable( _
                        joinEx.pkFullTableName, joinEx.pkSchema, joinEx.pkTable)
            If joinEx.FromTable Is Nothing OrElse joinEx.FromTable.HideTable Then
                list.RemoveAt(iJoin)
                Continue For
            End If
            joinEx.ToTable = FindTable( _
                        joinEx.fkFullTableName, joinEx.fkSchema, joinEx.fkTable)
            If joinEx.ToTable Is Nothing OrElse joinEx.ToTable.HideTable Then
                list.RemoveAt(iJoin)
                Continue For
            End If
        Next iJoin
        Return list
    End Function

    Public Sub MergeTablesFromSource(ByVal sConnectionID As String, ByRef sErrors As String)
        ' This local connection, chosen by the ID argument, hides the cached rdConn for reading
        ' tables. The join step below still goes through the cached connection.
        Dim rdConn As rdConnection = FindConnection(sConnectionID)
        Dim TableList = _metaData.GetVisibleTableNames()
        Dim sb As New System.Text.StringBuilder
        ' The names of the currently visible tables are passed in, and messages from the source
        ' are collected in sb.
        Dim sTables = rdConn.GetSourceTables(sb, TableList, True)
        _metaData.MergeSourceTables(sTables)
        ' can't merge joins unless all tables have been imported so get tables and joins
        ' together here.
        Dim sJoinError As String = Nothing
        ' Joins are read only after the tables are merged, because join filtering depends on those
        ' tables being present.
        Dim joins = GetSourceJoinsWithTables(sJoinError)
        If Not String.IsNullOrEmpty(sJoinError) Then sb.Append(sJoinError)
        _metaData.MergeSourceJoins(joins)
        ' The metadata is saved even when messages were collected. sErrors is Nothing only when no
        ' table or join message arose.
        SaveMetadata()
        If sb.Length > 0 Then
            sErrors = sb.ToString.Trim
        Else
            sErrors = Nothing
        End If
    End Sub

#End Region
#Region "Private methods used by Public methods"
#Region "Properties that are Frequently Used Elements in the Settings File"
    Private Function GetConnectionElement() As XmlElement
        ' Finds the first Metadata entry with the current ID, then climbs to its enclosing
        ' Connection element.
        Dim eleConnection = DirectCast(_settings.SelectSingleNode( _
            String.Format("Setting/Connections/Connection/Metadata[@ID={0}]", rdUtility.XPathQuote(sMetadataID))), XmlElement)
        While Not (eleConnection Is Nothing OrElse eleConnection.Name.Equals("Connection"))
            eleConnection = DirectCast(eleConnection.ParentNode, XmlElement)
        End While
        If eleConnection Is Nothing Then Throw New Exception( _
                String.Format("Could not find Connection element for Metadata with ID [{0}]", sMetadataID))
        Return eleConnection
    End Function

    Private Function GetConnectionElement(ByVal sConnID As String) As XmlElement
        ' An empty ID uses the cached element that owns the current metadata ID.
        If String.IsNullOrEmpty(sConnID) Then Return ConnectionElement
        Dim eleConnection = DirectCast(_settings.SelectSingleNode( _
            String.Format("Setting/Connections/Connection[@ID={0}]", rdUtility.XPathQuote(sConnID))), XmlElement)
        If eleConnection Is Nothing Then Throw New Exception( _
                String.Format("Could not find Connection element with ID [{0}]", sConnID))
        Return eleConnection
    End Function

    Private Function GetConnectionMetadatas(ByVal sMetadataID As String) As List(Of rdConnectionMetadata)
        Dim nodes = _settings.SelectNodes( _
            String.Format("Setting/Connections/Connection/Metadata[@ID='{0}']", sMetadataID))
        Return XmlHelper.CreateList(Of rdConnectionMetadata)(nodes)
    End Function
#End Region

#Region "Methods that Access the Source Database"
    Private Function GetDatabaseConnection(ByVal sConnID As String) As DatabaseConnection
        Dim eleConnection = GetConnectionElement(sConnID)
        Return DatabaseConnection.Create(eleConnection, True)
    End Function

    Private Function GetSourceSchemaColumns(ByVal sConnID As String, ByVal sTableName As String, ByVal sSqlSource As String, ByRef sErrors As String) As List(Of DataBaseColumn)
        Dim eleConnection = GetConnectionElement(sConnID)
        Return GetSourceSchemaColumns(eleConnection, sTableName, sSqlSource, sErrors)
    End Function

    Private Function GetSourceSchemaColumns(ByVal eleConnection As XmlElement, ByVal sTableName As String, ByVal sSqlSource As String, ByRef sErrors As String) As List(Of DataBaseColumn)
        ' A new rdConnection is built for each call instead of using the cached one.
        Dim rdConn As New rdConnection(eleConnection)
        ' Without a provider, the method returns an empty list with a message, so callers tell
        ' failure from an empty table by the message.
        If rdConn.DbProvider Is Nothing Then
            sErrors = String.Format("Could not create metadata provider for connection: {0}", rdConn.ID)
            Return New List(Of DataBaseColumn)(0)
        End If

        Dim sSchema As String = Nothing
        ' SplitOutSchema separates any schema prefix from the table name and passes it back
        ' through sSchema.
        sTableName = rdMetadataTable.SplitOutSchema(sTableName, sSchema)
        Try
            Dim ColList = rdConn.DbProvider.GetTableColumnList(sSchema, sTableName, sSqlSource)
            ' The message is cleared on success, which is the signal MergeColumnsFromSource tests.
            sErrors = Nothing
            Return ColList
        Catch ex As Exception
            ' try to retrieve an error message that is suitable
            ' to return to the caller
            sErrors = rdUtility.GetFullExceptionMessage(ex)
            Return New List(Of DataBaseColumn)(0)
        End Try
    End Function
#End Region

#End Region

    Private Sub InvalidateCache()
        ' must invalidate cache as other user in same session may be subsequent requesters
        ' of this metadata.
        If Web.HttpContext.Current Is Nothing Then Exit Sub     ' only way could save metadata could be w/o a web context is someone running a unit test
        ' The request value rdDataCache names the cache to delete. No value means no cache file is
        ' removed.
        Dim sCache = Web.HttpContext.Current.Request("rdDataCache")
        If Not String.IsNullOrEmpty(sCache) Then
            rdState.DeleteDataCacheFile(sCache)
        End If
    End Sub

#Region "Public table and column maintenance methods that return objects other than simple values (string, boolean, etc..."

    Public Sub ResetJoinFriendlyName(ByVal rdJoin As rdMetadataJoinRelation)
        rdJoin.ResetFriendlyName(False)
    End Sub

    Public Function NewJoin() As rdMetadataJoinRelation
        ' The element is created in the metadata document under a new GUID ID and appended to the
        ' wrapper's root element. Nothing is saved here.
        Dim ele = _xmlMetadata.CreateElement("JoinRelation")
        ele.SetAttribute("ID", Guid.NewGuid.ToString)
        _metaData.Element.AppendChild(ele)
        Return New rdMetadataJoinRelation(ele)
    End Function

    Public Function NewTable() As rdMetadataTable
        Dim sName As String = Nothing
        Dim i As Integer = 1
        ' Takes the first unused name. If NewTable1 and NewTable2 exist, the new table is
        ' NewTable3.
        Do
            sName = "NewTable" & i
            If FindTable(sName, "", "") Is Nothing Then
                Exit Do
            End If
            i += 1
        Loop
        Dim table = _metaData.NewTable()
        table.TableType = "U"
        table.SqlSource = "SELECT * FROM "
        ' The new table starts hidden, with a SQL stub and an empty security right, so it stays
        ' out of the visible list until it is edited.
        table.HideTable = True
        table.SecurityRightID = ""

        table.TableName = sName
        Return table
    End Function

#End Region

#Region "Public Code to issue Update commands using string commands and parameters"


    Private Function SetMetadataAttribute(ByVal sConnectionID As String, ByVal sMetadataID As String, _
                    sAttribute As String, ByVal sValue As String, ByRef sError As String) As Boolean
        ' Looks the entry up by connection ID and metadata ID, then applies the same handling as
        ' the overload below.
        Dim rdConnMeta As rdConnectionMetadata = FindConnectionMetadata(sConnectionID, sMetadataID)
        Return SetMetadataAttribute(rdConnMeta, sAttribute, sValue, sError)
    End Function

    Private Function SetMetadataAttribute(ByVal rdConMeta As rdConnectionMetadata, ByVal sAttribute As String, ByVal sValue As String, ByRef sError As String) As Boolean
        Dim sOldConnMetaID = rdConMeta.ID
        ' Renaming a metadata ID updates every settings entry with the old ID, writes the file
        ' under the new name and deletes the old file.
        If sAttribute.Equals("ID") Then
            ' changing the PrivateID changes the filename of the metadata and the ID on each ConnMeta that references it.
            ' Therefore, changing the ID is not just a matter of setting a new value but rather a much larger project.
            If sOldConnMetaID.Equals(sValue) Then
                sError = Nothing
                Return True
            End If
            ' verify new ID is unique
            If Not (MetadataIdIsAvailable(sValue, sError)) Then Return False
            ' Set new value in all _Settings.lgx file (in memory)
            Dim list = FindConnectionMetadatas(sOldConnMetaID)
            ' At this point the settings change only in memory.
            For Each connMeta In list
                connMeta.ID = sValue
            Next
            ' Create new lgx file (in memory)
            ' Delete old lgx file
            Dim sOldFilename As String = Nothing
            If Not GetMetadataFilename(sOldConnMetaID, sOldFilename) Then
                sError = sOldFilename
                Return False
            End If
            Dim sNewFilename As String = Nothing
            If Not GetMetadataFilename(sValue, sNewFilename) Then
                sError = sNewFilename
                Return False
            End If
            ' The XML must be loaded from the old filename before sFilename changes. Otherwise the
            ' first access would read the new path, find no file, and start an empty document.
            LoadMetadata()
            sMetadataID = sValue
            sFilename = sNewFilename
            ' Steps run in order. The new metadata file is written, then the settings, and only
            ' then is the old file deleted. An exception partway returns False with the earlier
            ' steps already applied.
            Try

                SaveMetadata()
                SaveSettings()
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sOldFilename)
            Catch ex As Exception
                sError = rdUtility.GetFullExceptionMessage(ex)
                Return False
            End Try
            ' Save _Settings.lgx (done)
            sError = Nothing
            Return True
        End If
        ' set the value and let it do newvalue validation
        Return SetAttributeWithValidation(rdConMeta, sAttribute, sValue, sError, False)
    End Function

    Public Function SetAttributeWithValidation(ByVal rdObj As rdMetadataBase, _
    ByVal sAttribute As String, ByVal sValue As String, _
                   ByRef sError As String) As Boolean
        ' Passing True sends connection metadata objects to SetMetadataAttribute, where an ID
        ' change also renames the file.
        Return SetAttributeWithValidation(rdObj, sAttribute, sValue, sError, True)
    End Function

    Private Function SetAttributeWithValidation(ByVal rdObj As rdMetadataBase, _
            ByVal sAttribute As String, ByVal sValue As String, _
            ByRef sError As String, ByVal bCheckTypes As Boolean _
        ) As Boolean
        If bCheckTypes Then
            Dim rdConMeta As rdConnectionMetadata = TryCast(rdObj, rdConnectionMetadata)
            If Not rdConMeta Is Nothing Then
                Return SetMetadataAttribute(rdConMeta, sAttribute, sValue, sError)
            End If
        End If
        ' Failures here are returned through sError only. Unlike SetMetadataValue, they are not
        ' counted or added to LastError.
        If Not rdObj.SetString(sAttribute, sValue) Then
            sError = rdObj.sLastError
            Return False
        End If
        sError = Nothing
        Return True
    End Function

    Private Function MetadataIdIsAvailable(ByVal sNewMetadataID As String, ByRef sError As String) As Boolean
        ' search all connections for a metadata with the new id
        If String.IsNullOrEmpty(sNewMetadataID) Then
            sError = "MetadataID not specified."
            Return False
        End If
        ' The // step finds the ID under any connection at any depth.
        If Not _settings.SelectSingleNode( _
                    String.Format("Setting/Connections/Connection//Metadata[@ID={0}]", rdUtility.XPathQuote(sNewMetadataID)) _
                    ) Is Nothing Then
            sError = String.Format("The metadata ID [{0}] is already taken.", sNewMetadataID)
            Return False
        End If
        Dim sFilename As String = Nothing
        Dim bOK As Boolean = GetMetadataFilename(sNewMetadataID, sFilename)
        If Not bOK Then
            sError = sFilename
            Return False
        End If
        If Not rdMetadataFile.NewMetadataFileWouldBeValid(sNewMetadataID, sError) Then Return False
        sError = Nothing
        Return True
    End Function

    Private Sub LoadMetadata()
        ' Reading the property is enough to build the wrapper and load the XML from the current
        ' filename.
        Dim metadata = _metaData  ' auto load
    End Sub
#End Region

#Region "Public Code to set data values using friendly identifiers"
    Public Function FindColumn(ByVal sTableName As String, ByVal sColumnName As String) As rdMetadataColumn
        ' Returns Nothing when either the table or the column is not found.
        Dim rdTable = _metaData.FindTable(sTableName, "", "")
        If rdTable Is Nothing Then Return Nothing
        Return rdTable.FindColumn(sColumnName)
    End Function

    Public Function SetColumnValues(ByVal aTableNames() As String, ByVal aColumnNames() As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        ' Names are paired by index. A length mismatch throws before any column is changed.
        If aTableNames.Length <> aColumnNames.Length Then
            Throw New Exception(String.Format("Count of table names does not match count of column names. [{0},{1}]", aTableNames.Length, aColumnNames.Length))
        End If
        Dim bAllOk As Boolean = True
        Dim bOk As Boolean
        For i As Integer = 0 To aTableNames.Length - 1
            Dim column As rdMetadataColumn = FindColumn(aTableNames(i), aColumnNames(i))
            ' A column that is not found makes the result False but is not counted in iFailureCnt
            ' or added to LastError, because AndAlso skips SetMetadataValue.
            bOk = column IsNot Nothing AndAlso SetMetadataValue(column, sAttribute, sValue)
            ' Remaining columns are still processed after a failure or a name that is not found.
            ' The result is False if any one failed.
            If Not bOk Then bAllOk = False
        Next
        Return bAllOk
    End Function

    ''' <summary>
    ''' bNewVisible, bAllTrue, sConnID and sErrors are shared across the caller's loop through
    ''' ByRef.
    ''' </summary>
    Private Sub __setTableValues(ByVal table As rdMetadataTable, ByVal bCheckHideTable As Boolean, _
      ByVal sAttribute As String, ByVal sValue As String, _
          ByRef bNewVisible As Boolean, ByRef bAllTrue As Boolean, _
          ByRef sConnID As String, ByRef sErrors As String)
        ' When hide checks are off, the old value is forced to False, so neither branch below can
        ' fire.
        Dim bOldHideValue As Boolean = If(bCheckHideTable, table.HideTable, False)
        If SetMetadataValue(table, sAttribute, sValue) Then
            ' bNewVisible is set when a hidden table becomes visible, and stays True once set.
            If Not bNewVisible AndAlso bOldHideValue AndAlso Not table.HideTable Then
                bNewVisible = True
            ElseIf bCheckHideTable AndAlso Not bOldHideValue AndAlso _
               sAttribute.Equals("SqlSource") AndAlso table.HideTable Then
                ' The connection ID is read from the element that owns the current metadata at
                ' most once per loop, then reused.
                If sConnID Is Nothing Then sConnID = ConnectionElement.GetAttribute("ID")
                ' If the new SqlSource left a visible table hidden, its columns are merged again.
                ' On success MergeColumnsFromSource makes it visible again.
                If Not MergeColumnsFromSource(sConnID, table, sErrors) Then bAllTrue = False
            End If
        Else
            bAllTrue = False
        End If
    End Sub

    Public Function SetTableValues(ByVal aTableNames() As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        Dim bAllOk As Boolean = True
        Dim bGetNewJoins As Boolean = False
        ' Hide tracking is on only for SqlSource, or for HideTable set to exactly "False".
        Dim bCheckHideTable As Boolean = sAttribute.Equals("SqlSource") OrElse _
                                         (sAttribute.Equals("HideTable") AndAlso sValue IsNot Nothing AndAlso sValue.Equals(Boolean.FalseString))
        Dim sConnID As String = Nothing
        Dim sErrors As String = Nothing
        ' A null array applies the value to every table in the metadata.
        If aTableNames Is Nothing Then
            ' This is the case where we are setting a property of all tables
            Dim oTables = _metaData.GetTables()
            For Each table In oTables
                __setTableValues(table, bCheckHideTable, sAttribute, sValue, bGetNewJoins, bAllOk, sConnID, sErrors)
            Next
        Else
            For Each sTable In aTableNames
                Dim rdTable = FindTable(sTable, "", "")
                ' Unknown table names are skipped without counting as failures.
                If rdTable Is Nothing Then Continue For
                __setTableValues(rdTable, bCheckHideTable, sAttribute, sValue, bGetNewJoins, bAllOk, sConnID, sErrors)
            Next
        End If
        ' Tables that became visible may allow new joins, so source joins are merged once after
        ' all tables are set.
        If bGetNewJoins Then GetJoins()
        AddError(sErrors)
        Return bAllOk
    End Function

    Public Function SetJoinRelationValues(ByVal aJoinRelationIDs() As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        Dim bAllOk As Boolean = True
        Dim bOk As Boolean
        For Each sID In aJoinRelationIDs
            ' Each ID is looked up and set in turn. One failure makes the result False but the
            ' remaining IDs are still processed.
            Dim rdJoinRelation = FindJoinRelation(sID)
            bOk = SetMetadataValue(rdJoinRelation, sAttribute, sValue)
            If Not bOk Then
                bAllOk = False
            End If
        Next
        Return bAllOk
    End Function

    Public Function SetMetadataValue(ByVal rdEle As rdMetadataBase, ByVal sAttribute As String, ByVal sValue As String) As Boolean
        ' Passes this builder to SetString. A failure adds the object's message to LastError and
        ' increments the failure counter.
        If Not rdEle.SetString(sAttribute, sValue, Me) Then
            AddError(rdEle.sLastError)
            _iFailureCnt += 1
            Return False
        End If
        _iSuccessCnt += 1
        Return True
    End Function

#End Region

#Region "Compact Metadata file: Delete all hidden columns and hidden tables"

    Public Sub CompactMetadata()
        ' Compacts in memory, then saves with the usual undo copy and cache invalidation.
        _metaData.Compact()
        SaveMetadata()
    End Sub
#End Region

#Region "Overall Methods that combine source database calls and metadata methods"
    Private Function MergeJoinsFromSource(ByVal sConnID As String, ByRef sError As String) As Boolean
        Dim rdConn As rdConnection = FindConnection(sConnID)
        ' Joins are merged only when GetSourceJoinsWithTables reports no error.
        Dim list = GetSourceJoinsWithTables(sError)
        If String.IsNullOrEmpty(sError) Then
            _metaData.MergeSourceJoins(list)
            Return True
        End If
        Return False
    End Function

    Public Function MergeColumnsAndJoinsFromSource(ByVal sConnectionID As String, ByVal sTableName As String, ByRef sErrors As String) As Boolean
        ' Stops at the first failure without saving. The metadata is saved only when both merges
        ' succeed.
        If Not MergeColumnsFromSource(sConnectionID, sTableName, sErrors) Then Return False
        If Not MergeJoinsFromSource(sConnectionID, sErrors) Then Return False
        SaveMetadata()
        Return True
    End Function

#End Region

#Region "Methods moved from rdMetadataFile.vb"
    Public Function CreateNewJoin(ByVal sFromTableName As String) As rdMetadataJoinRelation
        ' try to find the table in this metadata
        Dim fromTable As rdMetadataTable = FindTable(sFromTableName, "", "")
        ' If the name is not found, any table that can be joined is used as the starting table
        ' instead.
        If fromTable Is Nothing Then
            ' if it is not here then look for any table that can be joined
            fromTable = FindTableToJoin(sFromTableName)
            If fromTable Is Nothing Then
                AddError(String.Format("No tables found in metadata [{0}]", sMetadataID))
                Return Nothing
            End If
        End If
        Dim toTable As rdMetadataTable = FindTableToJoin(fromTable.TableName)
        ' With no other table to join, the join is made from the table to itself.
        If toTable Is Nothing Then toTable = fromTable
        Dim join = rdMetadataJoinRelation.CreateNewJoin(fromTable, toTable)
        ' The new join is saved at once.
        SaveMetadata()
        Return join
    End Function

#End Region

    ''' <summary>
    ''' is this executing report a metadata builder report?
    ''' </summary>
    ''' <param name="rdReport"></param>
    ''' <returns></returns>
    Public Shared Function IsMetadataBuilderReport(ByVal rdReport As String) As Boolean
        If String.IsNullOrEmpty(rdReport) Then Return False
        ' Slashes become dots and the text is lower-cased. "rdTemplate/rdMetadata/Tables" becomes
        ' "rdtemplate.rdmetadata.tables", so it matches.
        Return rdReport.Replace("/", ".").ToLowerInvariant.StartsWith("rdtemplate.rdmetadata.")
    End Function

    Private Sub AddError(ByVal sErrorMessage As String)
        ' Null or whitespace-only messages are dropped. Others are trimmed and added on a new line
        ' after any earlier message.
        If String.IsNullOrEmpty(sErrorMessage) Then Exit Sub
        sErrorMessage = sErrorMessage.Trim()
        If sErrorMessage.Length = 0 Then Exit Sub
        If String.IsNullOrEmpty(sLastError) Then
            sLastError = sErrorMessage
        Else
            sLastError = String.Format("{0}{1}{2}", sLastError, Environment.NewLine, sErrorMessage)
        End If
    End Sub

End Class
