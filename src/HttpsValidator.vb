Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters

''' <summary>
''' Web API filter that refuses with 403 Forbidden every request not made over https.
''' </summary>
Public Class HttpsValidator
    Inherits AuthorizationFilterAttribute

    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        If actionContext.Request.RequestUri.Scheme <> Uri.UriSchemeHttps Then
            actionContext.Response = New HttpResponseMessage(HttpStatusCode.Forbidden) With {.ReasonPhrase = "HTTPS Required"}
        End If
    End Sub

End Class
