Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as the tests meet it: FrmMain started on a first start (no settings yet), on a UI
''' thread of its own as My.Application runs it. Tests run with HOME in a scratch folder, so Mono's
''' registry there is not the user's.
''' </summary>
Module StartedProgram

    Public Const KeyPath As String = "Software\SJalsanix\GiftCard_WCF"
    Private started As ZentaNo.FrmMain

    Public Function Form() As ZentaNo.FrmMain
        If started Is Nothing Then
            Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
            Dim ui As New Thread(Sub()
                                     started = ZentaNo.My.MyProject.Forms.FrmMain
                                     Application.Run(started)
                                 End Sub)
            ui.IsBackground = True
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            WaitFor(Function() started IsNot Nothing AndAlso started.IsHandleCreated AndAlso ListHas("Connection Open, Service: http"))
        End If
        Return started
    End Function

    Public Function OnUi(Of T)(fn As Func(Of T)) As T
        Return CType(started.Invoke(fn), T)
    End Function

    Public Sub OnUi(action As Action)
        started.Invoke(action)
    End Sub

    Public Function ListHas(line As String) As Boolean
        Return OnUi(Function() started.ListBox1.Items.Cast(Of String).Any(Function(l) l.EndsWith(" : " & line)))
    End Function

    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

End Module
