' Stand-in for the reporting server's Ajax answers: each is written to the response as
' Key=Value lines, the style in which the builder answers its own commands.
Public Class rdScript

    Public Shared Sub AjaxAlertResponse(ByVal sMessage As String, Optional ByVal dictValues As Dictionary(Of String, String) = Nothing)
        WriteValue("Alert", sMessage)
        If dictValues Is Nothing Then Return
        For Each kv In dictValues
            WriteValue(kv.Key, kv.Value)
        Next
    End Sub

    Public Shared Sub AjaxPopupResponse(ByVal sPopupID As String, ByVal sTitle As String, ByVal sMessage As String)
        WriteValue("PopupID", sPopupID)
        WriteValue("Title", sTitle)
        WriteValue("Message", sMessage)
    End Sub

    Private Shared Sub WriteValue(ByVal sKey As String, ByVal sValue As String)
        HttpContext.Current.Response.Write(sKey & "=" & sValue & vbLf)
    End Sub

End Class
