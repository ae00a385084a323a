Imports System.Net.Http
Imports System.Text
Imports System.Web.Http

''' <summary>
''' GET /GiftCard/{id}: the JSON of Service.SeekGC, as it is.
''' </summary>
Public Class GiftCardController
    Inherits ApiController

    Public Function [Get](id As String) As HttpResponseMessage
        Return New HttpResponseMessage() With {.Content = New StringContent(New Service().SeekGC(id), Encoding.UTF8, "application/json")}
    End Function

End Class

''' <summary>
''' GET /RewardsCard/{id}: the text of Service.SeekRW.
''' </summary>
Public Class RewardsCardController
    Inherits ApiController

    Public Function [Get](id As String) As HttpResponseMessage
        Dim response As New HttpResponseMessage() With {.Content = New StreamContent(New Service().SeekRW(id))}
        response.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("text/plain")
        Return response
    End Function

End Class
