' Looks up a gift card by number in a SQL Server table and returns its balance details and
' transaction history as indented JSON. SeekGC checks the shared connection flag in vars, calls
' getBalance, copies the returned idDataStructure into a giftcard object and logs the outcome
' through AddLstLog. getBalance reads one hex-encoded record, slices it at fixed offsets and turns
' each little-endian slice into a number with VarsFunc.ConvertPOSRHextoDec. A failed open clears
' vars.bolConn, so later SeekGC calls skip the database.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.HttpStatusCode
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Text
Imports Newtonsoft.Json

Public Class Service

    ''' <summary>
    ''' Carries one card from getBalance to SeekGC; money fields are already formatted text such as
    ''' "12.50", and s_history has a date column and an amount column.
    ''' </summary>
    Structure idDataStructure
        Dim s_Status As Boolean
        Dim s_Balance As String
        Dim s_PreviousBalance As String
        Dim s_RedeemedLast As String
        Dim s_CashOut As String
        Dim s_history As DataTable
        Dim s_ActivationDate As String
    End Structure

    Public resetevent As New System.Threading.ManualResetEvent(False)

    Private svrbd, svrpass As String
    Dim strSKU, strIDX, strID As String

    'GIFT CARD
    Public Function SeekGC(ByVal GCNum As String) As String

        Dim idEstructura As idDataStructure = New idDataStructure

        ' success starts False, so a call made while vars.bolConn is off returns only the card
        ' number.
        Dim valor As New giftcard
        valor.id = GCNum
        valor.success = False

        If vars.bolConn Then

            idEstructura = getBalance(GCNum)

            valor.balance = idEstructura.s_Balance
            valor.success = idEstructura.s_Status
            valor.history = idEstructura.s_history
            valor.previousbalance = idEstructura.s_PreviousBalance
            valor.redeemedlast = idEstructura.s_RedeemedLast
            valor.cashout = idEstructura.s_CashOut
            valor.activationdate = idEstructura.s_ActivationDate

        End If

        ' When the lookup was skipped, the logged status is the structure's default, False.
        AddLstLog("R: GiftCard " & GCNum & ", " & idEstructura.s_Status)

        Return JsonConvert.SerializeObject(valor, Formatting.Indented)

    End Function

    Public Function getBalance(ByVal strCard As String) As Object

        Dim idEstructura As idDataStructure = New idDataStructure

        Dim myData As New DataTable
        Dim myAdapter1 As SqlDataAdapter
        Dim tmpCad, strSQL As String

        ' The key is wrapped before matching, so "1234" becomes "161234   5". LIKE then matches
        ' any SKU_INDEX that starts with it. Wildcards in the key are bracketed to match only themselves.
        strCard = "16" & strCard.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "   5"

        ' CONVERT with style 2 turns the binary SKU_Record into hex text without a 0x prefix, so
        ' every later offset counts hex characters, two per byte.
        strSQL = "SELECT [SKU_INDEX],CONVERT(VARCHAR(MAX),SKU_Record,2),[ID_INDEX] FROM dbo.SKU2 WHERE [SKU_INDEX] LIKE @card + '%'"

        Dim connection As SqlConnection = New SqlConnection("Server=" & vars.svrsql & ";uid=<db_user>;pwd=<db_password>;database=SKU;Connection Timeout=10")

        ' Attached before Open so the label follows both Open and Close; it is removed again in
        ' Finally.
        AddHandler connection.StateChange, AddressOf OnConnectionStateChange
        Try
            idEstructura.s_Status = False
            Try
                connection.Open()
            Catch ex As Exception
                ' Nothing in this class sets bolConn back to True, so after one failed open SeekGC
                ' stops calling this method.
                vars.bolConn = False
                idEstructura.s_Status = "false"
            End Try

            myData = New DataTable
            myAdapter1 = New SqlDataAdapter(strSQL, connection)
            myAdapter1.SelectCommand.Parameters.AddWithValue("@card", strCard)
            myAdapter1.Fill(myData)
            connection.Close()

            ' A LIKE prefix can match several rows; each row overwrites the same fields, so the
            ' last one wins, and with no rows s_Status stays False.
            For Each row As DataRow In myData.Rows

                Dim decMonto As Decimal

                ' If the hex text is shorter than a slice needs, Substring throws and the outer
                ' Catch marks the lookup as failed.
                tmpCad = CStr(row(1))

                'BALANCE
                tmpCad = tmpCad.Substring(56, 8)
                ' The slice is little-endian: "10270000" becomes 10000, and dividing by 100 gives
                ' "100.00"; an unparsable result leaves decMonto at 0.
                tmpCad = VarsFunc.ConvertPOSRHextoDec(tmpCad)

                Decimal.TryParse(tmpCad, decMonto)
                decMonto /= 100
                idEstructura.s_Balance = decMonto.ToString("##0.00")
                idEstructura.s_Status = True

                'PREVIOUS BALANCE
                tmpCad = CStr(row(1))
                tmpCad = tmpCad.Substring(64, 8)
                tmpCad = VarsFunc.ConvertPOSRHextoDec(tmpCad)

                Decimal.TryParse(tmpCad, decMonto)
                decMonto /= 100
                idEstructura.s_PreviousBalance = decMonto.ToString("##0.00")

                'REDEEMED LAST BALANCE
                tmpCad = CStr(row(1))
                tmpCad = tmpCad.Substring(72, 8)
                tmpCad = VarsFunc.ConvertPOSRHextoDec(tmpCad)

                Decimal.TryParse(tmpCad, decMonto)
                decMonto /= 100
                idEstructura.s_RedeemedLast = decMonto.ToString("##0.00")

                'CASHOUT LIMIT
                tmpCad = CStr(row(1))
                tmpCad = tmpCad.Substring(80, 8)
                tmpCad = VarsFunc.ConvertPOSRHextoDec(tmpCad)

                Decimal.TryParse(tmpCad, decMonto)
                decMonto /= 100
                idEstructura.s_CashOut = decMonto.ToString("##0.00")

                'ACTIVATION DATE
                tmpCad = CStr(row(1))
                ' Six characters are kept from index 2 of the decimal text, so "12345678" gives
                ' "345678"; fewer than eight digits throws and leaves s_ActivationDate unset.
                tmpCad = tmpCad.Substring(48, 8)
                tmpCad = VarsFunc.ConvertPOSRHextoDec(tmpCad)

                Try

                    idEstructura.s_ActivationDate = tmpCad.Substring(2, 6)

                Catch ex As Exception

                End Try

                Dim dtData As DataTable

                Dim strDATE As String
                Dim strAMOUNT As String
                Dim decAMOUNT As Decimal

                dtData = New DataTable

                dtData.Columns.Add("date", GetType([String]))
                dtData.Columns.Add("amount", GetType([Decimal]))

                ' 25 slots of 16 hex characters, from offset 88 through 472: eight for the date,
                ' then eight for the amount in cents.
                For i As Integer = 88 To 472 Step 16

                    ' A slot past the end of the record, or one that fails to convert, is skipped
                    ' without stopping the loop.
                    Try

                        tmpCad = CStr(row(1))
                        tmpCad = tmpCad.Substring(i, 16)

                        strDATE = VarsFunc.ConvertPOSRHextoDec(tmpCad.Substring(0, 8))

                        Decimal.TryParse(VarsFunc.ConvertPOSRHextoDec(tmpCad.Substring(8, 8)), decAMOUNT)

                        ' A zero amount marks an empty slot and adds no row.
                        If decAMOUNT <> 0 Then
                            decAMOUNT /= 100
                            strAMOUNT = decAMOUNT.ToString("##0.00")
                            Dim row2 As DataRow = dtData.NewRow()

                            ' A date shorter than eight digits leaves the cell DBNull, but the
                            ' amount row is still added.
                            Try
                                row2("date") = strDATE.Substring(2, 6)
                            Catch ex As Exception

                            End Try
                            row2("amount") = strAMOUNT
                            dtData.Rows.Add(row2)
                        End If

                    Catch ex As Exception

                    End Try

                Next

                idEstructura.s_history = dtData

            Next
        Catch ex As Exception

            ' Any failure while reading sets s_Status to False, while fields already filled stay
            ' in the result.
            idEstructura.s_Status = "false"

        Finally

            connection.Close()
            connection.Dispose()

            RemoveHandler connection.StateChange, AddressOf OnConnectionStateChange

        End Try

        Return idEstructura

    End Function

    ''' <summary>
    ''' Returns fixed text plus the card number as a UTF-8 stream, with no database lookup.
    ''' </summary>
    Public Function SeekRW(ByVal RWNum As String) As System.IO.Stream

        AddLstLog("Request: RewardsCard " & RWNum)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes("Marcus " & RWNum))

    End Function

#Region "Connected"

    Private Sub OnConnectionStateChange(ByVal sender As Object, ByVal e As StateChangeEventArgs)
        ' Lookups run on the Web API's threads: the label is set on the open window, on its own thread.
        For Each frm As FrmMain In Application.OpenForms.OfType(Of FrmMain)()
            frm.BeginInvoke(Sub() frm.LblConn.Text = e.CurrentState.ToString)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Appends to the list shared through vars.lstLog.
    ''' </summary>
    Public Sub AddLstLog(str)

        vars.lstLog.Add(str)

    End Sub

End Class
