' Stand-in for the reporting server's security: sign-in is not rebuilt, so the signed-in user's
' rights are the comma-separated IDs of the appSettings value "rdUserSecurityRightIDs".
Imports System.Configuration

Public Class rdSecurity

    Public Shared Function UserHasRight(ByVal sRightIDs As String) As Boolean
        If String.IsNullOrEmpty(sRightIDs) Then Return True
        Dim asUserRights As String() = If(ConfigurationManager.AppSettings("rdUserSecurityRightIDs"), "").Split(","c).Select(Function(s) s.Trim()).ToArray()
        Return sRightIDs.Split(","c).Any(Function(s) Array.IndexOf(asUserRights, s.Trim()) >= 0)
    End Function

End Class
