Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http

''' <summary>
''' The builder started by the README's start command over a temporary copy of web/, and a
''' browser session that sends it commands.
''' </summary>
Public Class BuilderHost
    Implements IDisposable

    ''' <summary>
    ''' Found by climbing from the test binaries' folder until a folder holding start.sh turns up,
    ''' so the tests can run from any build output depth below the repository.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    ''' <summary>
    ''' A fresh GUID per host gives each instance its own copy of web/, so hosts on different ports
    ''' never share settings or metadata files.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "rdmd-test-" & Guid.NewGuid().ToString("N"))
    Public Cookies As CookieContainer
    Private ReadOnly _port As Integer
    Private _client As HttpClient

    ''' <summary>
    ''' The copy is made and the optional setting written before start.sh runs, so the server reads
    ''' the changed Web.config from its first request. sSettingKey must already exist as an
    ''' appSettings add element; otherwise DirectCast yields Nothing and SetAttribute throws.
    ''' </summary>
    Public Sub New(ByVal iPort As Integer, Optional ByVal sSettingKey As String = Nothing, Optional ByVal sSettingValue As String = Nothing)
        _port = iPort
        CopyFolder(Path.Combine(RepoRoot, "web"), Root)
        If sSettingKey IsNot Nothing Then
            Dim xmlConfig As New XmlDocument()
            xmlConfig.Load(Path.Combine(Root, "Web.config"))
            DirectCast(xmlConfig.SelectSingleNode("/configuration/appSettings/add[@key='" & sSettingKey & "']"), XmlElement).SetAttribute("value", sSettingValue)
            xmlConfig.Save(Path.Combine(Root, "Web.config"))
        End If
        ' An empty argument starts the server.
        RunStartCommand("")
        NewSession()
    End Sub

    Private Shared Function FindRepoRoot() As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(sDir, "start.sh"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd("/"c))
        End While
        Return sDir
    End Function

    Private Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)))
        Next
        For Each sDir In Directory.GetDirectories(sFrom)
            CopyFolder(sDir, Path.Combine(sTo, Path.GetFileName(sDir)))
        Next
    End Sub

    Private Sub RunStartCommand(ByVal sArgument As String)
        ' The script learns the copy's folder and port only through these environment variables.
        Dim info As New ProcessStartInfo("bash", "start.sh " & sArgument) With {.WorkingDirectory = RepoRoot, .UseShellExecute = False}
        info.EnvironmentVariables("RDMD_ROOT") = Root
        info.EnvironmentVariables("RDMD_PORT") = _port.ToString()
        info.EnvironmentVariables("RDMD_BUILD") = "0"
        ' The constructor and Dispose block until start.sh returns. This is why Dispose deletes
        ' Root only after the stop command has finished.
        Using proc As Process = Process.Start(info)
            proc.WaitForExit()
        End Using
    End Sub

    ''' <summary>Starts a new browser session: new session cookie, new undo history.</summary>
    Public Sub NewSession()
        ' A new cookie container means the next request carries no session cookie, so the server
        ' opens a new session with an empty undo history.
        Cookies = New CookieContainer()
        _client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies})
    End Sub

    ''' <summary>Sends Command with name/value pairs; the answer's body, error pages included.</summary>
    Public Function Send(ByVal sCommand As String, ParamArray asNamesAndValues As String()) As String
        ' Only the values are escaped; the command and the parameter names go into the URL as
        ' given. The pairs must come in even numbers, since an odd count makes asNamesAndValues(i
        ' + 1) run past the end. For example, Send("RemoveConnection", "ConnectionID",
        ' "Connection2") requests ...?Command=RemoveConnection&ConnectionID=Connection2.
        Dim sUrl As String = String.Format("http://127.0.0.1:{0}/rdMetadata.aspx?Command={1}", _port, sCommand)
        For i As Integer = 0 To asNamesAndValues.Length - 1 Step 2
            sUrl &= "&" & asNamesAndValues(i) & "=" & Uri.EscapeDataString(asNamesAndValues(i + 1))
        Next
        ' The body is read whatever the status code, which lets tests look for error text in it.
        ' Result blocks until the reply arrives.
        Using response As HttpResponseMessage = _client.GetAsync(sUrl).Result
            Return response.Content.ReadAsStringAsync().Result
        End Using
    End Function

    ''' <summary>The value after "Key=" in an answer of Key=Value lines.</summary>
    Public Shared Function AnswerValue(ByVal sAnswer As String, ByVal sKey As String) As String
        ' The first line starting with "Key=" wins, and a trailing CR is cut off. For example,
        ' "Alert=x\nRevertValue=Connection3" with key "RevertValue" gives "Connection3". A missing
        ' key makes First throw.
        Return sAnswer.Split(ControlChars.Lf).First(Function(s) s.StartsWith(sKey & "=")).Substring(sKey.Length + 1).TrimEnd(ControlChars.Cr)
    End Function

    ''' <summary>
    ''' The settings are read from disk on each call, so callers always see the server's latest
    ''' save.
    ''' </summary>
    Public Function Settings() As XmlDocument
        Return LoadXml(Path.Combine(Root, "_Definitions", "_Settings.lgx"))
    End Function

    Public Function MetadataPath(ByVal sMetadataID As String) As String
        Return Path.Combine(Root, "_Metadata", sMetadataID & ".lgx")
    End Function

    Public Function Metadata(ByVal sMetadataID As String) As XmlDocument
        Return LoadXml(MetadataPath(sMetadataID))
    End Function

    Private Shared Function LoadXml(ByVal sFile As String) As XmlDocument
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(sFile)
        Return xmlDoc
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RunStartCommand("stop")
        Directory.Delete(Root, True)
    End Sub

End Class

''' <summary>One started host shared by the test classes of the collection "Host".</summary>
Public Class SharedHost
    Inherits BuilderHost
    ''' <summary>
    ''' The other hosts use ports 18481 to 18483, so they can run while this one is up.
    ''' </summary>
    Public Sub New()
        MyBase.New(18480)
    End Sub
End Class

''' <summary>
''' xUnit builds one SharedHost for every class in the "Host" collection, runs those classes one
''' after another and disposes the host at the end.
''' </summary>
<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of SharedHost)
End Class
