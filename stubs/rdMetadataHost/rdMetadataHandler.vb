' Stand-in for the reporting server's part in a builder request: the application values and the
' undo history of a new session, then the request handed to rdUiService.
Imports System.Web.Configuration
Imports System.Web.SessionState

Public Class rdMetadataHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each sKey In {"rdDisableMetadataBuilder", "rdConstant-MetadataAdminSecurityRightIDs"}
            context.Application(sKey) = WebConfigurationManager.AppSettings(sKey)
        Next
        If context.Session.IsNewSession Then
            context.Session("rdMdUndoRedoKey") = context.Session.SessionID
            rdMetadata.rdMetadataUndoRedo.subInitUndoRedo()
        End If
        Call New rdMetadata.rdUiService().ServiceRequest()
    End Sub

End Class
