Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

''' <summary>
''' Registered as a global filter, HttpsValidator runs before every action, and the route sends
''' RewardsCard/7 to RewardsCardController.Get with id "7".
''' </summary>
Public Class HttpsValidatorTests

    <Fact>
    Public Sub RequestsNotMadeOverHttpsAreRefused()
        Dim config As New HttpConfiguration()
        config.Filters.Add(New ZentaNo.HttpsValidator())
        config.Routes.MapHttpRoute(name:="DefaultApi", routeTemplate:="{controller}/{id}")
        ' HttpServer answers in memory, so the scheme is only what the URI says; no socket or
        ' certificate is involved.
        Using client As New HttpClient(New HttpServer(config))
            Assert.Equal(HttpStatusCode.Forbidden, client.GetAsync("http://127.0.0.1:8000/RewardsCard/7").Result.StatusCode)
            Assert.Equal("Marcus 7", client.GetStringAsync("https://127.0.0.1:8000/RewardsCard/7").Result)
        End Using
    End Sub

End Class
