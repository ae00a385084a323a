' Hosts a local Web API self-host server and runs as a tray-resident form that logs its activity
' and keeps checking a SQL Server connection. On load it writes embedded resource files into the
' current directory, reads settings from a per-user registry key (creating defaults first), then
' starts the timers, the background connection test and the HTTP or HTTPS listener. The connection
' test runs on BgwTestConn, passes its result through the shared bolConn and recolors a round
' status button when it finishes. Log text flows through AddLstbx into the list box and a log
' file, and Timer2 moves queued lstLog entries there each second. Closing only hides the form
' unless DoClose has been set, in which case the extracted files are removed.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Http.SelfHost
Public Class FrmMain
    ''' <summary>
    ''' Set to True only by the tray Exit item and by the Yes answer in Button1_Click; while it is
    ''' False, FormClosing cancels the close and hides the form to the tray.
    ''' </summary>
    Private DoClose As Boolean = False

    Dim strSQLServer As String
    ''' <summary>
    ''' These defaults are replaced by read_regs, where a missing Port value becomes an empty string
    ''' rather than 8000.
    ''' </summary>
    Dim strPort As String = "8000"
    ''' <summary>
    ''' Milliseconds between automatic connection tests; 15000 means one test every 15 seconds.
    ''' </summary>
    Dim intInterval As Integer = 15000
    ''' <summary>
    ''' 0 selects an http address; any other value gives an https address, but only 1 also adds the
    ''' HttpsValidator filter.
    ''' </summary>
    Dim intHttps As Integer = 0
    Dim regDat As Microsoft.Win32.RegistryKey
    Dim keyvalue As String
    Dim regval As Microsoft.Win32.RegistryKey
    Private btnConn As New Button

    ''' <summary>
    ''' Builds the status indicator: a 30x30 button clipped to a 15x15 circle at offset (4,4), so
    ''' only the dot is visible and clickable. It stays red until a connection test succeeds.
    ''' </summary>
    Public Sub addBtn()
        btnConn.Size = New Size(30, 30)
        btnConn.BackColor = Color.Red
        btnConn.Location = New Point(263, 12)
        Dim myPath As New System.Drawing.Drawing2D.GraphicsPath
        myPath.AddEllipse(New Rectangle(New Point(4, 4), New Size(15, 15)))
        btnConn.Region = New Region(myPath)
        AddHandler btnConn.Click, AddressOf btnConn_Click
        Me.Controls.Add(btnConn)
    End Sub

    ''' <summary>
    ''' Manual retest. The IsBusy check avoids calling RunWorkerAsync while a test is still running,
    ''' which BackgroundWorker rejects with an exception.
    ''' </summary>
    Private Sub btnConn_Click(sender As System.Object, e As System.EventArgs)
        If Not BgwTestConn.IsBusy Then
            BgwTestConn.RunWorkerAsync()
        End If
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DoClose Then
            ' Cancel the Close event
            e.Cancel = True

            ' Hide the form
            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False
            NotifyIcon1.Visible = True
        Else
            AddLstbx("Closing Service....")
            NotifyIcon1.Visible = False
            ' Running 7za processes are killed and awaited first, because the file of a running
            ' executable cannot be deleted. Both files written by getResources are then removed,
            ' and delete failures are ignored.
            Dim z7a() As Process = Process.GetProcessesByName("7za")
            For i As Integer = 0 To z7a.Count - 1
                z7a(i).Kill()
                z7a(i).WaitForExit()
            Next
            If File.Exists(CurDir() & "\7za.exe") Then
                Try
                    File.Delete(CurDir() & "\7za.exe")
                Catch ex As Exception

                End Try
            End If
            If File.Exists(CurDir() & "\Newtonsoft.Json.dll") Then
                Try
                    File.Delete(CurDir() & "\Newtonsoft.Json.dll")
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attaches the tray menu and shows the icon; if the form starts minimized it is hidden at
    ''' once, so only the tray icon remains.
    ''' </summary>
    Private Sub inicio_ni()
        NotifyIcon1.Visible = True
        NotifyIcon1.ContextMenu = ContextMenu1
        If Me.WindowState() = FormWindowState.Minimized Then
            ' Hide the form
            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False
            NotifyIcon1.Visible = True
        End If
    End Sub

    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        NotifyIcon1.Visible = False
    End Sub
    Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        NotifyIcon1.Visible = False
    End Sub
    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        DoClose = True
        Me.Close()
    End Sub

    Private Sub FrmMain_SizeChanged(sender As System.Object, e As System.EventArgs) Handles Me.SizeChanged
        ' Minimizing by any means sends the form to the tray instead of the taskbar.
        If Me.WindowState() = FormWindowState.Minimized Then
            ' Hide the form
            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False
            NotifyIcon1.Visible = True
        End If
    End Sub

    Private Async Sub FrmMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Dim dbd As New Date(2019, 2, 28)

        getResources()
        addBtn()
        inicio_ni()

        ' read_regs must run before the text box is filled, because setting txbServer.Text fires
        ' TextChanged, which saves strSQLServer back to the registry.
        read_regs()

        txbServer.Text = strSQLServer
        svrsql = strSQLServer
        ' Timer1 repeats the connection test every intInterval milliseconds, and Timer2 drains
        ' lstLog once a second.
        Timer1.Interval = intInterval
        Timer1.Start()
        Timer2.Interval = 1000
        Timer2.Start()

        AddLstbx("Starting Service....")
        If Not BgwTestConn.IsBusy Then
            BgwTestConn.RunWorkerAsync()
        End If
        Dim config As HttpSelfHostConfiguration

        Dim hostAddress As String
        Dim strSrv As String

        If intHttps = 0 Then
            ' Build the server address
            hostAddress = "http://127.0.0.1:" & strPort
            strSrv = "http"
        Else
            ' Build the server address
            hostAddress = "https://127.0.0.1:" & strPort
            strSrv = "https"
        End If

        ' Create the configuration
        config = New HttpSelfHostConfiguration(hostAddress)
        If intHttps = 1 Then
            config.Filters.Add(New HttpsValidator())
        End If

        ' CORS allows any origin, any header and any method.
        config.EnableCors(New EnableCorsAttribute("*", "*", "*"))

        ' Map the routes 
        config.MapHttpAttributeRoutes()
        ' Attribute routes are mapped first. The convention route then sends a path such as
        ' /items/5 to controller items with id 5, and /items alone to the same controller with no
        ' id.
        config.Routes.MapHttpRoute(name:="DefaultApi", routeTemplate:="{controller}/{id}",
                             defaults:=New With {.id = RouteParameter.Optional})

        ' Create and open the server
        Dim server As HttpSelfHostServer
        Try
            server = New HttpSelfHostServer(config)
            Await server.OpenAsync()
            AddLstbx("Service Started!!")
            AddLstbx("Connection Open, Port: " + strPort)
            AddLstbx("Connection Open, Service: " + strSrv)
        Catch ex As Exception
            ' AddLstbx inserts at the top of the list, so these lines are added in reverse order
            ' to read top to bottom in the list box.
            AddLstbx(ex.Message)
            AddLstbx("replacing machine\username with your machine name, and user name.")
            AddLstbx("netsh http add urlacl url=http://+:8000/ user=machine\username")
            AddLstbx("Another work around is to open a command prompt as administrator and type:")
            AddLstbx("")
            AddLstbx("Visual Studio icon, and selecting ""Run as Administrator""")
            AddLstbx("Try running Visual Studio as Administrator by right-clicking on the ")
            AddLstbx("")
            AddLstbx("is not running with elevated permissions.")
            AddLstbx("This error usually means that either this application or Visual Studio itself ")
            AddLstbx("")
            AddLstbx("Error opening server.")
        End Try

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' No hides the form to the tray; Yes sets DoClose so that FormClosing lets the close go
        ' through.
        Dim yn As Integer = MessageBox.Show("Desea Cerrar la Aplicacion?", "GiftCards WFC", MessageBoxButtons.YesNo)
        If yn = Windows.Forms.DialogResult.No Then
            ' Hide the form
            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False
            NotifyIcon1.Visible = True
        ElseIf yn = Windows.Forms.DialogResult.Yes Then
            DoClose = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Loads settings from the current user's key, creating the key with defaults when it is absent
    ''' and then reopening it read-only. On any failure a message is shown, and fields not yet read
    ''' keep their earlier values.
    ''' </summary>
    Public Sub read_regs()
        Try
            regDat = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SJalsanix\GiftCard_WCF", False)
            If regDat Is Nothing Then
                create_regs()
            End If

            regDat = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SJalsanix\GiftCard_WCF", False)
            strSQLServer = regDat.GetValue("SQLSvrName", "")
            strPort = regDat.GetValue("Port", "")
            intInterval = regDat.GetValue("Interval", 15000)
            intHttps = regDat.GetValue("https", 0)

            regDat.Close()
        Catch ex As Exception
            MsgBox("Error Reading Registry", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults are the local host name as server, port "8000", interval 15000 and https 0;
    ''' Interval and https are stored as integers.
    ''' </summary>
    Public Sub create_regs()
        Try
            regDat = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
            regDat.CreateSubKey("SJalsanix\GiftCard_WCF")
            regDat.Close()

            regDat = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SJalsanix\GiftCard_WCF", True)
            regDat.SetValue("SQLSvrName", System.Net.Dns.GetHostName)
            regDat.SetValue("Port", "8000")
            regDat.SetValue("Interval", 15000)
            regDat.SetValue("https", 0)
            regDat.Close()

        Catch ex As Exception
            MsgBox("Error Creating Registry", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Only the server name is written back; port, interval and https are read here but never
    ''' saved.
    ''' </summary>
    Public Sub save_regs()
        Try
            regval = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SJalsanix\GiftCard_WCF", True)
            regval.SetValue("SQLSvrName", strSQLServer)
            regval.Close()
        Catch ex As Exception
            MsgBox("Error Saving Registry", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub txbServer_TextChanged(sender As System.Object, e As System.EventArgs) Handles txbServer.TextChanged
        ' This runs on every keystroke, so each partial name is written to the registry, and the
        ' next timer test uses whatever the text is at that moment.
        strSQLServer = txbServer.Text
        save_regs()
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ListBox1.Items.Clear()
        AddLstbx("Connection Open, Port: " + strPort)
        LblCount.Text = ListBox1.Items.Count
    End Sub
    Private Sub BgwTestConn_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgwTestConn.DoWork
        ' This runs off the UI thread. The result goes through the shared bolConn and is applied
        ' in RunWorkerCompleted, which runs on the UI thread.
        svrsql = strSQLServer
        bolConn = CheckDatabaseExists("SKU")
    End Sub
    Private Sub BgwTestConn_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgwTestConn.RunWorkerCompleted
        If bolConn Then
            btnConn.BackColor = Color.Green
        Else
            btnConn.BackColor = Color.Red
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the server's sysdatabases table lists a database with the given name.
    ''' A failed connection, including the 10-second timeout, or a failed query returns False. For
    ''' example, when SKU exists the reader has one row, HasRows is True and the button turns green.
    ''' </summary>
    Function CheckDatabaseExists(ByVal dataBase As String) As Boolean

        Dim connString As String = _
          "Data Source=" & strSQLServer & ";Initial Catalog=master;" & _
          "uid=sa;pwd=<password>;Connection Timeout=10"
        Dim sqlQuery As String = _
          "SELECT * FROM master.dbo.sysdatabases " + _
          "WHERE name = @name"

        Dim retval As Boolean = False
        Using sqlConnection As New System.Data.SqlClient.SqlConnection(connString)
            Try
                sqlConnection.Open()
                Using sqlCommand As New System.Data.SqlClient.SqlCommand(sqlQuery, sqlConnection)
                    sqlCommand.Parameters.AddWithValue("@name", dataBase)
                    Using sqlDataReader As System.Data.SqlClient.SqlDataReader = sqlCommand.ExecuteReader()
                        retval = sqlDataReader.HasRows
                    End Using
                End Using
                sqlConnection.Close()
            Catch ex As Exception
                Return False
            End Try
        End Using

        Return retval

    End Function

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        If Not BgwTestConn.IsBusy Then
            BgwTestConn.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Writes each embedded resource to the current directory under its key with underscores
    ''' removed, skipping files that already exist. The extensionless names NewtonsoftJson and 7za
    ''' are renamed to their .dll and .exe names, after any existing file of that name is deleted.
    ''' The check runs inside the loop, and every error is ignored.
    ''' </summary>
    Public Sub getResources()
        Try
            For Each p As System.Collections.DictionaryEntry In My.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentCulture, True, True)
                If Not File.Exists(Microsoft.VisualBasic.CurDir() & "\" & p.Key.ToString.Replace("_", "")) Then
                    File.WriteAllBytes(Microsoft.VisualBasic.CurDir() & "\" & p.Key.ToString.Replace("_", ""), p.Value)
                End If
                Debug.Print(p.Key.ToString.Replace("_", ""))
                If IO.File.Exists(Microsoft.VisualBasic.CurDir() & "\" & "NewtonsoftJson") Then
                    Try
                        If IO.File.Exists(Microsoft.VisualBasic.CurDir() & "\" & "Newtonsoft.Json.dll") Then
                            Try
                                IO.File.Delete(Microsoft.VisualBasic.CurDir() & "\" & "Newtonsoft.Json.dll")
                            Catch ex As Exception
                            End Try
                        End If
                        My.Computer.FileSystem.RenameFile(Microsoft.VisualBasic.CurDir() & "\" & "NewtonsoftJson", "Newtonsoft.Json.dll")
                    Catch ex As Exception
                    End Try
                ElseIf IO.File.Exists(Microsoft.VisualBasic.CurDir() & "\" & "7za") Then
                    Try
                        If IO.File.Exists(Microsoft.VisualBasic.CurDir() & "\" & "7za.exe") Then
                            Try
                                IO.File.Delete(Microsoft.VisualBasic.CurDir() & "\" & "7za.exe")
                            Catch ex As Exception
                            End Try
                        End If
                        My.Computer.FileSystem.RenameFile(Microsoft.VisualBasic.CurDir() & "\" & "7za", "7za.exe")
                    Catch ex As Exception
                    End Try
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Because the method is Shared, it reaches the form through the default FrmMain instance. Each
    ''' line gets a dd/MM/yyyy HH:mm:ss:ffff timestamp, goes to the top of the list and updates the
    ''' count. It is also appended to a .log file named after the executable in the current
    ''' directory, using the system default encoding, and write errors are dropped.
    ''' </summary>
    Public Shared Sub AddLstbx(ByVal strSt As String)
        Dim logline As String = Date.Now.ToString("dd/MM/yyyy HH:mm:ss:ffff") & "  >> /> : " & strSt
        FrmMain.ListBox1.Items.Insert(0, logline)
        FrmMain.LblCount.Text = FrmMain.ListBox1.Items.Count.ToString()
        Try
            Dim str As New StreamWriter(Microsoft.VisualBasic.CurDir() + "\" + IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) + ".log", True, System.Text.Encoding.[Default])
            str.WriteLine(logline)
            str.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        ' Copies entries gathered in the shared lstLog into the list and log file, then empties
        ' lstLog. The tick runs on the UI thread, so the controls can be updated directly.
        For Each logline As String In lstLog
            AddLstbx(logline)
        Next
        lstLog.Clear()
    End Sub

    Private Sub Label2_Click(sender As System.Object, e As System.EventArgs) Handles Label2.Click
        Try
            ' The thumbprint must be non-empty hex. A cancelled prompt returns an empty string, so
            ' it fails the check and stops here.
            Dim thumbprint As String = InputBox("Certificate Thumbprint")
            If Not System.Text.RegularExpressions.Regex.IsMatch(thumbprint, "^[0-9A-Fa-f]+$") Then
                MsgBox("Invalid Certificate Thumbprint")
                Exit Sub
            End If

            Dim folderGUID As String = Assembly.GetEntryAssembly().GetCustomAttribute(Of System.Runtime.InteropServices.GuidAttribute)().Value.ToLower()

            Dim cmd As String = "/c netsh http add sslcert ipport=0.0.0.0:" + strPort + " certhash=" + thumbprint.ToUpper() & _
                                " appid={" + folderGUID + "}"

            Dim pcs As New Process()
            pcs.StartInfo.FileName = "cmd.exe"
            pcs.StartInfo.Arguments = cmd
            pcs.StartInfo.UseShellExecute = False
            pcs.StartInfo.RedirectStandardOutput = True
            pcs.StartInfo.RedirectStandardError = True
            pcs.StartInfo.Verb = "runas"
            pcs.Start()

            ' Output is read to the end before WaitForExit, so the redirected stream is drained;
            ' both streams are shown together after the command ends.
            Dim output As String = pcs.StandardOutput.ReadToEnd()
            Console.WriteLine(output)

            Dim [error] As String = pcs.StandardError.ReadToEnd()
            Console.WriteLine([error])

            pcs.WaitForExit()

            MsgBox("Output:" + vbCrLf + output + vbCrLf & _
                    "Error:" + vbCrLf + [error])

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
