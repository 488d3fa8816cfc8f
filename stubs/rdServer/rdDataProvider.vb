' Stand-in for the reporting server's data provider: the ADO.NET connection string of a
' Connection element.
Imports System.Data.Common

Public Class rdDataProvider

    ''' <summary>
    ''' Built from the attributes under the names rdConnection stores them (Type & "Server" and
    ''' so on, "SqlServer" for SqlServer). A ConnectionString attribute, when set, wins.
    ''' </summary>
    Public Function GetConnectionString(ByVal eleConnection As XmlElement, ByVal bForTest As Boolean) As String
        Dim sType As String = eleConnection.GetAttribute("Type")
        Dim sConnectionString As String = eleConnection.GetAttribute(If(sType = "JDBC" OrElse sType = "Redshift", "", sType) & "ConnectionString")
        If Not String.IsNullOrEmpty(sConnectionString) Then Return sConnectionString

        Dim builder As New DbConnectionStringBuilder()
        For Each sName In {"Server", "Database", "Port", "User", "Password"}
            Dim sValue As String = eleConnection.GetAttribute(If(sType = "SqlServer" AndAlso sName = "Server", "SqlServer", sType & sName))
            If Not String.IsNullOrEmpty(sValue) Then builder(If(sName = "User", "User ID", sName)) = sValue
        Next
        Return builder.ConnectionString
    End Function

End Class
