Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class LookupTests

    ''' <summary>
    ''' Plain http to port 8000, the port the started program opens; GetStringAsync throws on a
    ''' non-success status.
    ''' </summary>
    Private Shared Function [Get](path As String) As String
        Using client As New HttpClient()
            Return client.GetStringAsync("http://127.0.0.1:8000/" & path).Result
        End Using
    End Function

    <Fact>
    Public Sub AKnownCardGivesItsDecodedRecordAndTheLabelShowsTheConnection()
        Dim f = Form()
        Connect(f)
        ' The label is cleared so that the wait at the end sees what this lookup writes.
        OnUi(Sub() f.LblConn.Text = "")
        Dim card = JObject.Parse([Get]("GiftCard/1234"))
        Assert.Equal("1234", CStr(card("id")))
        Assert.True(CBool(card("success")))
        ' Amounts are stored in hundredths: 12550 gives "125.50", 15000 "150.00", 2450 "24.50" and
        ' 5000 "50.00"; activationdate drops the first two digits of its stored field.
        Assert.Equal("125.50", CStr(card("balance")))
        Assert.Equal("150.00", CStr(card("previousbalance")))
        Assert.Equal("24.50", CStr(card("redeemedlast")))
        Assert.Equal("50.00", CStr(card("cashout")))
        Assert.Equal("190228", CStr(card("activationdate")))
        ' Of card 1234's slots, the one with amount 0 and the all-zero padding are left out; 15000
        ' gives 150 and -2450 gives -24.5.
        Assert.Equal({"190228 150", "190315 -24.5"}, card("history").Select(Function(h) h("date").ToString() & " " & CDec(h("amount"))))
        WaitFor(Function() OnUi(Function() f.LblConn.Text) = "Closed")
    End Sub

    <Fact>
    Public Sub AnUnknownCardOrADownDatabaseGivesSuccessFalse()
        Dim f = Form()
        Connect(f)
        Assert.False(CBool(JObject.Parse([Get]("GiftCard/999"))("success")))
        ' _ is LIKE's one-character wildcard, so this checks that 123_ does not find card 1234.
        Assert.False(CBool(JObject.Parse([Get]("GiftCard/123_"))("success")))

        ' Timer1 is stopped so bolConn stays False for the lookup below, and it is restarted at
        ' the end for later tests.
        OnUi(Sub() f.Timer1.Stop())
        ZentaNo.vars.bolConn = False
        OnUi(Sub() f.LblConn.Text = "")
        Dim card = JObject.Parse([Get]("GiftCard/1234"))
        Assert.Equal("1234", CStr(card("id")))
        Assert.False(CBool(card("success")))
        Assert.Equal(JTokenType.Null, card("balance").Type)
        Assert.Equal(JTokenType.Null, card("history").Type)
        ' With the database marked down, the lookup leaves LblConn unchanged.
        Threading.Thread.Sleep(300)
        Assert.Equal("", OnUi(Function() f.LblConn.Text))
        OnUi(Sub() f.Timer1.Start())
    End Sub

    <Fact>
    Public Sub ARewardsCardGivesItsText()
        Form()
        Assert.Equal("Marcus 77", [Get]("RewardsCard/77"))
    End Sub

    <Fact>
    Public Sub GetBalanceSkipsEmptySlotsAndStopsAtTheEndOfAShortRecord()
        Connect(Form())
        ' Card 5678 has only two slots: 50000 and 100 give 500 and 1, and reading ends at the end
        ' of the record.
        Dim result As ZentaNo.Service.idDataStructure = New ZentaNo.Service().getBalance("5678")
        Assert.True(result.s_Status)
        Assert.Equal("500.00", result.s_Balance)
        Assert.Equal({500D, 1D}, result.s_history.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("amount"))))
    End Sub

End Class
