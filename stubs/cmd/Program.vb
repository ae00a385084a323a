' Stand-in for Windows' cmd.exe and netsh, for the one command line that ZentaNo runs:
'   /c netsh http add sslcert ipport=0.0.0.0:<Port> certhash=<thumbprint> appid={<guid>}
' On Mono, a certificate is bound to a port by Mono's httpcfg. This finds, in the folder it is run
' from, the certificate file (.cer, DER) whose SHA-1 thumbprint is certhash, and hands it to httpcfg
' with its key beside it (same name, .pvk).
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Module Program

    Function Main(args As String()) As Integer
        Dim port As String = args.First(Function(a) a.StartsWith("ipport=")).Split(":"c).Last()
        Dim hash As String = args.First(Function(a) a.StartsWith("certhash=")).Substring(9)
        For Each cer As String In Directory.GetFiles(Environment.CurrentDirectory, "*.cer")
            If New X509Certificate2(cer).Thumbprint.Equals(hash, StringComparison.OrdinalIgnoreCase) Then
                Dim httpcfg As Process = Process.Start(New ProcessStartInfo("httpcfg", $"-add -port {port} -cert ""{cer}"" -pvk ""{Path.ChangeExtension(cer, ".pvk")}""") With {.UseShellExecute = False})
                httpcfg.WaitForExit()
                If httpcfg.ExitCode <> 0 Then Return httpcfg.ExitCode
                Console.WriteLine("SSL Certificate successfully added")
                Return 0
            End If
        Next
        Console.Error.WriteLine($"SSL Certificate add failed: no certificate file (.cer) with thumbprint {hash} in {Environment.CurrentDirectory}")
        Return 1
    End Function

End Module
