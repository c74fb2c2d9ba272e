' Test helper: BelmeTec.exe and its library copied into a temp folder of their own, with an appinfo.ini that
' gives the service its own port, public key and data folder, started by mono-service as its users start it.
Public Class LicenseService
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BelmeTecTest" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly PublicKey As String = "TestKey" & Port
    Public ReadOnly Host As Process

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        For Each strFile In {"BelmeTec.exe", "BelmeTecLicensing.dll"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strFile), IO.Path.Combine(Folder, strFile))
        Next
        IO.File.WriteAllText(IO.Path.Combine(Folder, "appinfo.ini"), "PORT=" & Port & vbLf & "PUBLICKEY=" & PublicKey & vbLf & "DATAFOLDER=" & Folder & "\settings\" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "licenses.dat"), "notakey" & vbLf)
        Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Folder & "/lock " & Folder & "/BelmeTec.exe") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Host = Process.Start(psi)
        Dim Deadline As Date = Now.AddSeconds(30)
        Do Until Request("GetVersion").StartsWith("BelmeTecLicenseServer:")
            If Now > Deadline Then Throw New TimeoutException("The service did not answer on port " & Port)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ' The DATAFOLDER above, which appinfo.ini gives in the backslash form of the service's own paths.
    Public ReadOnly Property SettingsFolder As String
        Get
            Return Folder & "/settings/"
        End Get
    End Property

    Public Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ' Sends one raw message; returns all that the service sends back before it closes, "" when nothing comes.
    Public Function Send(ByVal Message As String) As String
        Try
            Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                Client.ReceiveTimeout = 2000
                Dim Bytes() As Byte = Text.Encoding.UTF8.GetBytes(Message)
                Client.GetStream().Write(Bytes, 0, Bytes.Length)
                Using Reader As New IO.StreamReader(Client.GetStream(), Text.Encoding.UTF8)
                    Return Reader.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function Request(ByVal Command As String) As String
        Return Send("BelmeTecLicenseServer:" & PublicKey & ":" & Command)
    End Function

    Public Function Log() As String
        Using Reader As New IO.StreamReader(New IO.FileStream(IO.Path.Combine(Folder, "debug.log"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Return Reader.ReadToEnd()
        End Using
    End Function

    Public Sub Signal(ByVal Name As String)
        Process.Start("kill", "-" & Name & " " & Host.Id).WaitForExit()
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Host.HasExited Then Host.Kill()
        Host.WaitForExit()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
