Imports System.IO
Imports System.Net.Http
Imports Microsoft.Win32

Public Class StartTests

    <Fact>
    Public Sub StartShowsItsLinesAndOpensTheWebApi()
        ' Form() starts the program once and waits for its service line, so these startup lines
        ' are already listed.
        Form()
        Assert.True(ListHas("Starting Service...."))
        Assert.True(ListHas("Service Started!!"))
        Assert.True(ListHas("Connection Open, Port: 8000"))
        Using client As New HttpClient()
            ' The root has no controller segment, and Web API's own "No HTTP resource was found"
            ' answer shows the host and routing are running.
            Dim answer = client.GetAsync("http://127.0.0.1:8000/").Result
            Assert.Contains("No HTTP resource was found", answer.Content.ReadAsStringAsync().Result)
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartCreatesTheDefaultsAndTheServerBoxSavesTheName()
        Dim f = Form()
        OnUi(Sub()
                 ' With the key deleted, read_regs writes the defaults: Port as a string, while
                 ' Interval and https are numbers.
                 Registry.CurrentUser.DeleteSubKeyTree(KeyPath)
                 f.read_regs()
             End Sub)
        Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
            Assert.Equal(System.Net.Dns.GetHostName(), key.GetValue("SQLSvrName"))
            Assert.Equal("8000", key.GetValue("Port"))
            Assert.Equal(15000, key.GetValue("Interval"))
            Assert.Equal(0, key.GetValue("https"))
        End Using
        ' Typing in the server box saves the name at once, so the key is read without a wait.
        OnUi(Sub() f.txbServer.Text = "sqlhost")
        Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
            Assert.Equal("sqlhost", key.GetValue("SQLSvrName"))
        End Using
    End Sub

    <Fact>
    Public Sub QueuedLinesReachTheListCountAndFileAndCEmptiesTheList()
        Dim f = Form()
        ' lstLog is drained by the form on its own schedule, hence the wait; each line gets a
        ' timestamp and " >> /> : ".
        ZentaNo.vars.lstLog.Add("queued line")
        WaitFor(Function() ListHas("queued line"))
        Dim top As String = OnUi(Function() f.ListBox1.Items(0))
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d:\d{4}  >> /> : queued line$", top)
        Assert.Equal(OnUi(Function() f.ListBox1.Items.Count.ToString()), OnUi(Function() f.LblCount.Text))
        ' The log file takes the name of the running executable and is written in the current
        ' folder.
        Assert.Contains(top, File.ReadAllText(Path.Combine(Directory.GetCurrentDirectory(), "xunit.console.log")))

        OnUi(Sub() f.Button2.PerformClick())
        ' After Button2, only the port line is left, and LblCount follows it at 1.
        Assert.Equal(1, OnUi(Function() f.ListBox1.Items.Count))
        Assert.True(ListHas("Connection Open, Port: 8000"))
        Assert.Equal("1", OnUi(Function() f.LblCount.Text))
    End Sub

End Class
