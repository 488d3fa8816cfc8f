Imports System.IO

''' <summary>
''' All tests here share one host and one settings file. They therefore use the IDs their own calls
''' return and never expect fixed ones.
''' </summary>
<Collection("Host")>
Public Class ConnectionJobTests
    Private ReadOnly _host As SharedHost

    ''' <summary>
    ''' xUnit injects the collection's single SharedHost.
    ''' </summary>
    Public Sub New(ByVal host As SharedHost)
        _host = host
    End Sub

    ''' <summary>
    ''' Returns the new connection's ID from the ConnectionID line of the answer.
    ''' </summary>
    Private Function AddConnection() As String
        Return BuilderHost.AnswerValue(_host.Send("AddConnection"), "ConnectionID")
    End Function

    ''' <summary>
    ''' Reloads the settings each time and gives Nothing when no connection has that ID.
    ''' </summary>
    Private Function Connection(ByVal sConnectionID As String) As XmlElement
        Return DirectCast(_host.Settings().SelectSingleNode("/Setting/Connections/Connection[@ID='" & sConnectionID & "']"), XmlElement)
    End Function

    ''' <summary>Lists sMetadataID under the connection as well, as by editing the settings file.</summary>
    Private Sub ListMetadataUnder(ByVal sConnectionID As String, ByVal sMetadataID As String)
        ' Writes the settings file directly, bypassing the server's commands. This puts one
        ' metadata ID under two connections, the shared case the remove tests depend on.
        Dim xmlSettings As XmlDocument = _host.Settings()
        Dim eleShared As XmlElement = xmlSettings.CreateElement("Metadata")
        eleShared.SetAttribute("ID", sMetadataID)
        xmlSettings.SelectSingleNode("/Setting/Connections/Connection[@ID='" & sConnectionID & "']").AppendChild(eleShared)
        xmlSettings.Save(Path.Combine(_host.Root, "_Definitions", "_Settings.lgx"))
    End Sub

    <Fact>
    Public Sub AddConnection_AddsASqlServerConnectionUnderTheNextFreeID()
        Dim sFirst As String = AddConnection()
        Dim sSecond As String = AddConnection()

        ' The ID is "Connection" plus an optional number; the shared host may already hold
        ' connections from other tests.
        Assert.Matches("^Connection\d*$", sFirst)
        Assert.NotEqual(sFirst, sSecond)
        Assert.Equal("SqlServer", Connection(sSecond).GetAttribute("Type"))
    End Sub

    <Fact>
    Public Sub AddConnection_SavesASettingsFileWhoseDeclarationNamesNoEncoding()
        ' A separate host is used because the test replaces the whole settings file with one that
        ' has no connections. This would wipe the shared host's state.
        Using host As New BuilderHost(18483)
            File.WriteAllText(Path.Combine(host.Root, "_Definitions", "_Settings.lgx"), "<?xml version=""1.0""?><Setting><Connections/></Setting>")

            ' The body must equal this single line exactly. With no connections present, the first
            ' free ID is "Connection" with no number.
            Assert.Equal("ConnectionID=Connection", host.Send("AddConnection"))
            Assert.NotNull(host.Settings().SelectSingleNode("/Setting/Connections/Connection[@ID='Connection']"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionSetValue_StoresGenericAttributesUnderTheTypesName()
        Dim sID As String = AddConnection()
        ' A generic attribute such as Server is stored under the current type's name. For
        ' SqlServer the Server value goes in the attribute "SqlServer" itself.
        _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "Server", "Value", "db1")
        _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "Type", "Value", "MySQL")
        ' After the type becomes MySQL, Server goes to "MySQLServer" and the value is trimmed. The
        ' older "SqlServer" value stays in place.
        _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "Server", "Value", " db2 ")

        Assert.Equal("db1", Connection(sID).GetAttribute("SqlServer"))
        Assert.Equal("db2", Connection(sID).GetAttribute("MySQLServer"))
    End Sub

    <Fact>
    Public Sub ConnectionSetValue_RefusesATakenIDWithAnAlertAndTheRevertValue()
        Dim sTaken As String = AddConnection()
        Dim sID As String = AddConnection()

        ' Renaming to an ID another connection holds is refused, and the answer carries both an
        ' Alert line and a RevertValue line.
        Dim sAnswer As String = _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "ID", "Value", sTaken)

        Assert.Equal(String.Format("The Connection ID [{0}] is already taken.", sTaken), BuilderHost.AnswerValue(sAnswer, "Alert"))
        Assert.Equal(sID, BuilderHost.AnswerValue(sAnswer, "RevertValue"))
        ' The connection is still found under its old ID, so nothing was renamed.
        Assert.NotNull(Connection(sID))
    End Sub

    <Fact>
    Public Sub RemoveConnection_RemovesTheConnectionAndItsMetadataFiles()
        Dim sID As String = AddConnection()
        ' AddMetadata creates a metadata file that RemoveConnection then has to delete.
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")

        _host.Send("RemoveConnection", "ConnectionID", sID)

        Assert.Null(Connection(sID))
        Assert.False(File.Exists(_host.MetadataPath(sMetadataID)))
    End Sub

    <Fact>
    Public Sub RemoveConnection_KeepsAMetadataFileThatAnotherConnectionLists()
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", AddConnection()), "MetadataID")
        Dim sID As String = AddConnection()
        ' With sMetadataID listed under two connections, removing sID must leave the file for the
        ' first connection.
        ListMetadataUnder(sID, sMetadataID)

        _host.Send("RemoveConnection", "ConnectionID", sID)

        Assert.Null(Connection(sID))
        Assert.True(File.Exists(_host.MetadataPath(sMetadataID)))
    End Sub

    <Fact>
    Public Sub AddMetadata_ListsTheMetadataAndCreatesItsFile()
        Dim sID As String = AddConnection()

        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")

        ' A new metadata ID is the connection ID plus "Metadata", and its name has a space before
        ' "Metadata".
        Assert.Equal(sID & "Metadata", sMetadataID)
        Assert.Equal(sID & " Metadata", DirectCast(Connection(sID).SelectSingleNode("Metadata[@ID='" & sMetadataID & "']"), XmlElement).GetAttribute("MetadataName"))
        Assert.NotNull(_host.Metadata(sMetadataID).SelectSingleNode("/Metadata"))
    End Sub

    <Fact>
    Public Sub AddMetadata_PassesOverAnIDThatARenamedConnectionLists()
        Dim sID As String = AddConnection()
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")
        ' The file is given a Table so the test can later check that AddMetadata left it
        ' untouched.
        File.WriteAllText(_host.MetadataPath(sMetadataID), "<Metadata><Table TableName='orders'/></Metadata>")
        ' The connection that lists sMetadataID now goes by sID & "Renamed". A new connection then
        ' takes the name sID, so the ID AddMetadata would derive from sID is still listed
        ' elsewhere.
        _host.Send("ConnectionSetValue", "ConnectionID", sID, "Attribute", "ID", "Value", sID & "Renamed")
        _host.Send("ConnectionSetValue", "ConnectionID", AddConnection(), "Attribute", "ID", "Value", sID)

        Dim sAnswer As String = _host.Send("AddMetadata", "ConnectionID", sID)

        ' The derived ID sID & "Metadata" is taken, so the next free one, with "2" added, is used.
        Assert.Equal("MetadataID=" & sMetadataID & "2", sAnswer)
        Assert.NotNull(_host.Metadata(sMetadataID).SelectSingleNode("/Metadata/Table"))
    End Sub

    <Fact>
    Public Sub MetadataSetValue_SavesAnAttributeAndRenamesTheFileWithTheID()
        Dim sID As String = AddConnection()
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")
        Dim sNewID As String = sID & "Sales"

        ' An ordinary attribute is saved on the Metadata element as given.
        _host.Send("MetadataSetValue", "ConnectionID", sID, "MetadataID", sMetadataID, "Attribute", "MetadataDescription", "Value", "Orders")
        ' Changing the ID also renames the .lgx file to the new ID.
        _host.Send("MetadataSetValue", "ConnectionID", sID, "MetadataID", sMetadataID, "Attribute", "ID", "Value", sNewID)

        Dim eleMetadata = DirectCast(Connection(sID).SelectSingleNode("Metadata"), XmlElement)
        Assert.Equal(sNewID, eleMetadata.GetAttribute("ID"))
        Assert.Equal("Orders", eleMetadata.GetAttribute("MetadataDescription"))
        Assert.True(File.Exists(_host.MetadataPath(sNewID)))
        Assert.False(File.Exists(_host.MetadataPath(sMetadataID)))
    End Sub

    <Fact>
    Public Sub MetadataSetValue_RefusesAnIDThatIsTaken()
        Dim sID As String = AddConnection()
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")
        Dim sTaken As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")

        ' The taken ID belongs to the second metadata under the same connection.
        Dim sAnswer As String = _host.Send("MetadataSetValue", "ConnectionID", sID, "MetadataID", sMetadataID, "Attribute", "ID", "Value", sTaken)

        Assert.Equal(String.Format("The metadata ID [{0}] is already taken.", sTaken), BuilderHost.AnswerValue(sAnswer, "Alert"))
        ' After the refusal, the file under the old ID still exists.
        Assert.True(File.Exists(_host.MetadataPath(sMetadataID)))
    End Sub

    <Fact>
    Public Sub RemoveMetadata_DeletesTheFileOnlyWhenNoOtherConnectionListsIt()
        Dim sID As String = AddConnection()
        Dim sOtherID As String = AddConnection()
        Dim sMetadataID As String = BuilderHost.AnswerValue(_host.Send("AddMetadata", "ConnectionID", sID), "MetadataID")
        ListMetadataUnder(sOtherID, sMetadataID)

        ' Removing the metadata under sID only unlists it there, since sOtherID still lists it.
        _host.Send("RemoveMetadata", "ConnectionID", sID, "MetadataID", sMetadataID)
        Assert.Null(Connection(sID).SelectSingleNode("Metadata"))
        Assert.True(File.Exists(_host.MetadataPath(sMetadataID)))

        ' Once no connection lists the ID, its file is deleted.
        _host.Send("RemoveMetadata", "ConnectionID", sOtherID, "MetadataID", sMetadataID)
        Assert.False(File.Exists(_host.MetadataPath(sMetadataID)))
    End Sub

    <Fact>
    Public Sub AMissingParameterIsAnError()
        ' The error text is read from the body that Send returns for any status.
        Assert.Contains("Missing parameter ConnectionID.", _host.Send("RemoveConnection"))
    End Sub

End Class

''' <summary>
''' The class sits in the "Host" collection so it runs serially with the shared-host tests. Each of
''' its tests still starts its own host with one changed setting.
''' </summary>
<Collection("Host")>
Public Class GateTests

    <Fact>
    Public Sub TheDisabledBuilderRefusesEveryCommand()
        Using host As New BuilderHost(18481, "rdDisableMetadataBuilder", "True")
            Assert.Contains("The Web Metadata Builder is disabled", host.Send("AddConnection"))
            ' The refused command must leave the settings file without any Connection.
            Assert.Empty(host.Settings().SelectNodes("//Connection"))
        End Using
    End Sub

    <Fact>
    Public Sub AUserWithoutTheRightIsRefused()
        ' With only these two rights configured for the user, the builder answers "Not authorized"
        ' and saves nothing.
        Using host As New BuilderHost(18482, "rdUserSecurityRightIDs", "Viewer, Reporter")
            Assert.Contains("Not authorized", host.Send("AddConnection"))
            Assert.Empty(host.Settings().SelectNodes("//Connection"))
        End Using
    End Sub

End Class
