' Stand-in for the reporting server's request state: the application folder, the data cache
' folder, and the test values of session tokens used while a custom table's SQL is tried.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class rdState

    ' Session values that ApplyTestParameters replaced, put back by RemoveTestParameters.
    Private _savedSessionValues As New Dictionary(Of String, Object)

    Public Shared Function sGetPhysicalPath() As String
        Return HttpContext.Current.Request.PhysicalApplicationPath.TrimEnd("/"c, "\"c)
    End Function

    Public ReadOnly Property DataCacheLocation() As String
        Get
            Dim sFolder As String = sGetPhysicalPath() & "/rdDataCache"
            Directory.CreateDirectory(sFolder)
            Return sFolder
        End Get
    End Property

    Public Shared Sub DeleteDataCacheFile(ByVal sName As String)
        File.Delete(New rdState().DataCacheLocation & "/" & Path.GetFileName(sName))
    End Sub

    ''' <summary>
    ''' Test values are kept in the session as a Dictionary of token name to value under
    ''' "rdTestParameters", as the SQL Source Editor stores them.
    ''' </summary>
    Private Shared Function TestValues() As Dictionary(Of String, String)
        Return TryCast(HttpContext.Current.Session("rdTestParameters"), Dictionary(Of String, String))
    End Function

    Private Shared Function SessionTokenNames(ByVal sSql As String) As List(Of String)
        Return (From m As Match In Regex.Matches(sSql, "@Session\.([^~]+)~") Select m.Groups(1).Value).Distinct().ToList()
    End Function

    Public Function HasTestParameters(ByVal sSql As String) As Boolean
        Dim dictValues = TestValues()
        Return dictValues IsNot Nothing AndAlso SessionTokenNames(sSql).All(Function(s) dictValues.ContainsKey(s))
    End Function

    Public Sub ApplyTestParameters(ByVal sSql As String)
        Dim dictValues = TestValues()
        If dictValues Is Nothing Then Return
        For Each sName In SessionTokenNames(sSql).Where(Function(s) dictValues.ContainsKey(s))
            If Not _savedSessionValues.ContainsKey(sName) Then _savedSessionValues(sName) = HttpContext.Current.Session(sName)
            HttpContext.Current.Session(sName) = dictValues(sName)
        Next
    End Sub

    Public Sub RemoveTestParameters()
        For Each kv In _savedSessionValues
            HttpContext.Current.Session(kv.Key) = kv.Value
        Next
        _savedSessionValues.Clear()
    End Sub

    ''' <summary>
    ''' Replaces each @Session.Name~ token with the session's value. The builder passes no row,
    ''' prefix or encoding, so only session tokens are handled here.
    ''' </summary>
    Public Function sReplaceTokens(ByVal sText As String, ByVal bSqlEncode As Boolean, ByVal objRow As Object,
                                   ByVal sPrefix As String, ByVal bHtmlEncode As Boolean, ByVal objDataLayer As Object,
                                   ByVal bUrlEncode As Boolean, ByVal bJavaScriptEncode As Boolean, ByVal objOptions As Object) As String
        Return Regex.Replace(sText, "@Session\.([^~]+)~", Function(m) CStr(HttpContext.Current.Session(m.Groups(1).Value)))
    End Function

End Class
