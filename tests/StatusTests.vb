''' <summary>
''' CheckDatabaseExists queries the server named in txbServer: the started TDS server lists SKU but
''' not Nowhere, and nothing listens on port 1.
''' </summary>
Public Class StatusTests

    <Fact>
    Public Sub CheckDatabaseExistsIsTrueOnlyWhenTheServerAnswersAndListsTheName()
        Dim f = Form()
        StandIn.Start()
        OnUi(Sub() f.txbServer.Text = "127.0.0.1")
        Assert.True(f.CheckDatabaseExists("SKU"))
        Assert.False(f.CheckDatabaseExists("Nowhere"))
        OnUi(Sub() f.txbServer.Text = "127.0.0.1,1")
        Assert.False(f.CheckDatabaseExists("SKU"))
        OnUi(Sub() f.txbServer.Text = "127.0.0.1")
    End Sub

End Class
