''' <summary>
''' Drives the manager's Form1 through its named controls as a user would, against three kinds of
''' peer: the license service that xUnit shares across this class, a local listener that answers
''' slowly, or a free port where nothing listens. Each test fills server name, port and public key,
''' clicks buttons by control name, then checks the status text box, the list view and whether
''' cmdAddLicense is enabled. InputBox prompts are answered by a timer that must be armed before the
''' click that opens them.
''' </summary>
Public Class ManagerTests
    Implements IClassFixture(Of LicenseService)

    Private ReadOnly Service As LicenseService
    Private ReadOnly IniFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "manager.ini")

    Public Sub New(ByVal Fixture As LicenseService)
        Service = Fixture
        ' xUnit builds a new instance for every test, so this runs before each one and every form
        ' starts without the settings an earlier test saved.
        IO.File.Delete(IniFile)
    End Sub

    ' A shown Form1 whose fields point at the given port and public key.
    Private Function OpenForm(ByVal Port As Integer, ByVal PublicKey As String) As BelmeTec_License_Server_Manager.Form1
        Dim Form As New BelmeTec_License_Server_Manager.Form1
        Form.Show()
        Form.Controls("txtServerName").Text = "localhost"
        Form.Controls("txtServerPort").Text = Port.ToString
        Form.Controls("txtPublicKey").Text = PublicKey
        Return Form
    End Function

    Private Sub Click(ByVal Form As Form, ByVal Name As String)
        CType(Form.Controls(Name), Button).PerformClick()
    End Sub

    ' Answers the next InputBox with the given text, from a timer that ticks inside its dialog loop.
    Private Sub AnswerInputBox(ByVal Answer As String)
        ' A Windows Forms timer ticks through the UI thread's message loop, so it still fires
        ' while the modal InputBox blocks inside PerformClick; that is why it is started before
        ' the click.
        Dim Timer As New Timer With {.Interval = 200}
        AddHandler Timer.Tick, Sub()
                                   For Each Dialog As Form In Application.OpenForms
                                       ' Any open form other than Form1 is taken to be the
                                       ' InputBox; its first text box gets the answer, and its
                                       ' accept button closes it.
                                       If Not TypeOf Dialog Is BelmeTec_License_Server_Manager.Form1 Then
                                           ' Stopped before answering, so a later tick cannot fill
                                           ' in a second dialog.
                                           Timer.Stop()
                                           Dialog.Controls.OfType(Of TextBox)().First().Text = Answer
                                           CType(Dialog.AcceptButton, Button).PerformClick()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        Timer.Start()
    End Sub

    <Fact>
    Public Sub OpensWithTitleVersionAndThisComputerAsServer()
        Using Form As New BelmeTec_License_Server_Manager.Form1
            Form.Show()
            Dim Version As Version = Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BelmeTecLicenseServerManager.exe")).Version
            Assert.Equal("BelmeTec License Server Manager v" & Version.ToString(3), Form.Text)
            Assert.Equal(Environment.MachineName, Form.Controls("txtServerName").Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesTheFieldsThatTheNextStartShows()
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(4711, "SavedKey")
            Click(Form, "Button1")
        End Using
        ' Save must write exactly these three key=value lines, in this order, for the next start
        ' to load them back.
        Assert.Equal({"ServerAddress=localhost", "ServerPort=4711", "ServerPublicKey=SavedKey"}, IO.File.ReadAllLines(IniFile))
        Using Form As New BelmeTec_License_Server_Manager.Form1
            Form.Show()
            Assert.Equal("localhost", Form.Controls("txtServerName").Text)
            Assert.Equal("4711", Form.Controls("txtServerPort").Text)
            Assert.Equal("SavedKey", Form.Controls("txtPublicKey").Text)
        End Using
        IO.File.Delete(IniFile)
    End Sub

    <Fact>
    Public Sub ConnectShowsVersionAndMachineIDThenTheEmptyProductList()
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(Service.Port, Service.PublicKey)
            Click(Form, "cmdConnect")
            ' Each answer is a prefix, a colon and then a value, so element 1 is the value the
            ' form should echo.
            Dim Version As String = Service.Request("GetVersion").Split(":"c)(1)
            Dim MachineID As String = Service.Request("GetMachineID").Split(":"c)(1)
            Assert.Equal("Sucessfully connected to server. Version=" & Version & vbCrLf & "MachineID=" & MachineID & vbCrLf, Form.Controls("TextBox1").Text)
            Assert.Equal(4, CType(Form.Controls("ListView1"), ListView).Columns.Count)
            Assert.Empty(CType(Form.Controls("ListView1"), ListView).Items)
            Assert.True(Form.Controls("cmdAddLicense").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectReadsAnswersThatArriveInParts()
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ' A peer that sends each answer in two parts, 300 ms apart, then closes as the service does.
        Task.Run(Sub()
                      For Each Answer In {"BelmeTecLicenseServer:1.0.0.0", "BelmeTecLicenseServer:12345-67890-12345", "BelmeTecLicenseServer:"}
                          Try
                              Using Client As Net.Sockets.Socket = Listener.AcceptSocket()
                                  ' The request is read only so the client's write completes; its
                                  ' content is not checked.
                                  Client.Receive(New Byte(1023) {})
                                  Client.Send(Text.Encoding.ASCII.GetBytes(Answer.Substring(0, 10)))
                                  Threading.Thread.Sleep(300)
                                  Client.Send(Text.Encoding.ASCII.GetBytes(Answer.Substring(10)))
                              End Using
                          Catch ex As Exception
                          End Try
                      Next
                  End Sub)
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port, "AnyKey")
            Click(Form, "cmdConnect")
            Assert.Equal("Sucessfully connected to server. Version=1.0.0.0" & vbCrLf & "MachineID=12345-67890-12345" & vbCrLf, Form.Controls("TextBox1").Text)
            Assert.True(Form.Controls("cmdAddLicense").Enabled)
        End Using
        ' Stopped after the form is gone; any accept that then fails is swallowed by the task's
        ' empty Catch.
        Listener.Stop()
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ConnectToAWrongKeyOrNoServerFailsPromptly(ByVal ServerRunning As Boolean)
        ' With False, a freshly freed port has no listener, so the connection is refused; with
        ' True, the real service answers, but its key is "TestKey" plus the port, not this one.
        ' Both cases must fail within five seconds.
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(If(ServerRunning, Service.Port, LicenseService.FreePort()), "MyCompanyName")
            Dim Watch As Stopwatch = Stopwatch.StartNew()
            Click(Form, "cmdConnect")
            Assert.InRange(Watch.ElapsedMilliseconds, 0, 5000)
            Assert.Equal("Failed to find license server at above address.", Form.Controls("TextBox1").Text)
            Assert.False(Form.Controls("cmdAddLicense").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ListProductsShowsNoRowWithoutLicences()
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(Service.Port, Service.PublicKey)
            Click(Form, "cmdConnect")
            ' The fixture's licenses.dat holds only "notakey", which never parses as a key, so the
            ' service has no product to list.
            Click(Form, "cmdListProducts")
            Assert.Empty(CType(Form.Controls("ListView1"), ListView).Items)
        End Using
    End Sub

    <Fact>
    Public Sub AddLicenseShowsTheRefusalAndSendsNothingWhenBlank()
        Using Form As BelmeTec_License_Server_Manager.Form1 = OpenForm(Service.Port, Service.PublicKey)
            Click(Form, "cmdConnect")
            AnswerInputBox("0123ABCD")
            Click(Form, "cmdAddLicense")
            Assert.Equal("Returned Failed", Form.Controls("TextBox1").Text)
            Assert.Empty(CType(Form.Controls("ListView1"), ListView).Items)

            ' The count of "AddLicense" in the service log before the blank attempt must be
            ' unchanged afterwards, which shows that the empty answer sent no request.
            Dim Requests As Integer = System.Text.RegularExpressions.Regex.Matches(Service.Log(), "AddLicense").Count
            AnswerInputBox("")
            Click(Form, "cmdAddLicense")
            Assert.Equal("Returned Failed", Form.Controls("TextBox1").Text)
            Assert.Equal(Requests, System.Text.RegularExpressions.Regex.Matches(Service.Log(), "AddLicense").Count)
        End Using
    End Sub
End Class
