Imports System.IO

''' <summary>
''' Starts the SQL Server stand-in of stubs/ once, on a script written here: the database list and
''' two cards, 1234 with all 25 history slots (one of them empty) and 5678 with only two.
''' </summary>
Module StandIn

    Private server As Process

    ''' <summary>
    ''' A card record as getBalance reads it: 24 bytes, then little-endian 4-byte fields.
    ''' </summary>
    Public Function Record(ParamArray fields As Integer()) As String
        Return New String("0"c, 48) & String.Concat(fields.Select(Function(v) BitConverter.ToString(BitConverter.GetBytes(v)).Replace("-", "")))
    End Function

    Public Sub Start()
        If server IsNot Nothing Then Return
        Dim script As String = Path.GetTempFileName()
        File.WriteAllText(script, "CREATE TABLE sysdatabases (name TEXT); INSERT INTO sysdatabases VALUES ('master'), ('SKU');" &
            "CREATE TABLE SKU2 (SKU_INDEX TEXT, SKU_Record BLOB, ID_INDEX TEXT); INSERT INTO SKU2 VALUES " &
            $"('161234   5', X'{Record(20190228, 12550, 15000, 2450, 5000, 20190228, 15000, 20190301, 0, 20190315, -2450).PadRight(488, "0"c)}', '1'), " &
            $"('165678   5', X'{Record(20200110, 50000, 0, 0, 10000, 20200110, 50000, 20200111, 100)}', '2');")
        server = Process.Start(New ProcessStartInfo("mono", $"SqlServer.exe ""{script}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() server.Kill()
    End Sub

    ''' <summary>
    ''' Points the started program at the stand-in: 127.0.0.1 in the server box, then a connection test.
    ''' </summary>
    Public Sub Connect(f As ZentaNo.FrmMain)
        Start()
        WaitFor(Function() Not f.BgwTestConn.IsBusy)
        OnUi(Sub()
                 f.txbServer.Text = "127.0.0.1"
                 f.BgwTestConn.RunWorkerAsync()
             End Sub)
        WaitFor(Function() ZentaNo.vars.bolConn AndAlso Not f.BgwTestConn.IsBusy)
    End Sub

End Module
