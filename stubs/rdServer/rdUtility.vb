' Stand-in for the reporting server's utility class: the two helpers the builder calls.
Public Class rdUtility

    ''' <summary>
    ''' An XPath 1.0 string literal for any text: wrapped in the quote kind it lacks, or built
    ''' with concat() when it holds both.
    ''' </summary>
    Public Shared Function XPathQuote(ByVal sValue As String) As String
        If sValue Is Nothing Then sValue = ""
        If Not sValue.Contains("'") Then Return "'" & sValue & "'"
        If Not sValue.Contains("""") Then Return """" & sValue & """"
        Return "concat('" & sValue.Replace("'", "',""'"",'") & "')"
    End Function

    Public Shared Function GetFullExceptionMessage(ByVal ex As Exception) As String
        Dim lstMessages As New List(Of String)
        While ex IsNot Nothing
            lstMessages.Add(ex.Message)
            ex = ex.InnerException
        End While
        Return String.Join(" ", lstMessages)
    End Function

End Class
