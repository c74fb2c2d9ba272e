Imports System.ServiceProcess
Imports System.Timers
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports BelmeTecLicensing.BelmeTec

''' <summary>
''' Windows service that answers license and settings requests over TCP. OnStart reads settings,
''' loads clsLicenseManagement and opens a TcpListener on all interfaces. ListenerHelper ticks every
''' 100 ms and hands any pending connection to ProcessRequest, which reads one request, checks its
''' prefix and public key, and passes the colon-separated fields to ProcessNetRequest.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Starts True in OnStart so that settings parsing is logged. It is then replaced by the
    ''' DEBUGMODE setting, or set False when there is no appinfo.ini.
    ''' </summary>
    Private DebugMode As Boolean
    ''' <summary>
    ''' Stopped and started only when not Nothing. Its Elapsed handler runs DoWork behind the
    ''' _DoingWork flag.
    ''' </summary>
    Private WithEvents WorkerTimer As System.Timers.Timer
    ''' <summary>
    ''' Polling timer for the listener, created in OnStart with a 100 ms interval. Because it is a
    ''' System.Timers.Timer, Elapsed is raised on thread-pool threads.
    ''' </summary>
    Private WithEvents ListenerHelper As System.Timers.Timer
    ''' <summary>
    ''' Re-entrancy flag for WorkerTimer_Elapsed, so a tick that arrives while DoWork is still
    ''' running is skipped.
    ''' </summary>
    Private _DoingWork As Boolean
    ''' <summary>
    ''' Delay in milliseconds. It defaults to 30000 and can be replaced by the TIMERDELAY setting.
    ''' </summary>
    Private TimerDelay As Integer
    ''' <summary>
    ''' Folder for settings files. GetSettingFilePath appends file names to it directly, so it is
    ''' expected to end with a backslash, as the default does.
    ''' </summary>
    Private _DataFolder As String
    ''' <summary>
    ''' Must equal the second colon field of every request. It defaults to the machine name when
    ''' appinfo.ini is missing.
    ''' </summary>
    Private _PublicKey As String
    ''' <summary>
    ''' TCP port, 32758 unless PORT is set in appinfo.ini.
    ''' </summary>
    Private _Port As Integer
    Private _Listener As TcpListener
    ''' <summary>
    ''' Joined for up to one second in OnStop, then aborted if it is still alive.
    ''' </summary>
    Private _Thread As Thread
    ''' <summary>
    ''' Gate for ListenerHelper_Elapsed. It is set just before the listener starts and cleared on
    ''' stop or when polling the listener fails.
    ''' </summary>
    Private _CanRun As Boolean
    ''' <summary>
    ''' Ends the ProcessRequest read loop. It is set by OnStop or when the client socket is no
    ''' longer connected.
    ''' </summary>
    Private StopListener As Boolean
    ''' <summary>
    ''' Appending writer for debug.log beside the executable. It is opened in OnStart and disposed
    ''' in OnStop.
    ''' </summary>
    Private DebugLog As System.IO.StreamWriter
    ''' <summary>
    ''' License store that answers every license command in ProcessNetRequest.
    ''' </summary>
    Private myManager As clsLicenseManagement

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees the base class is disposed even if disposing the container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts a single service instance.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks until the service control manager stops every service in the array.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.AutoLog = False
        Me.CanHandleSessionChangeEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "BelmeTec Licensing Service"

    End Sub

    ''' <summary>
    ''' Sends one message to three sinks: debug.log, the service event log and any attached Debug
    ''' listeners. Each sink has its own empty Catch, so a failing sink never stops the others or
    ''' the caller. The method is also attached to myManager.LogEvent, so its parameters must match
    ''' that event.
    ''' </summary>
    Private Sub LogEvent(ByVal Message As String, Optional ByVal Type As EventLogEntryType = EventLogEntryType.Information)
        Dim SType As String

        Try
            If Not DebugLog Is Nothing Then
                ' Maps the entry type to the file label. Information is written as
                ' "Informational"; the other types use their own names.
                Select Case Type
                    Case EventLogEntryType.Information
                        SType = "Informational"
                    Case EventLogEntryType.Error
                        SType = "Error"
                    Case EventLogEntryType.FailureAudit
                        SType = "FailureAudit"
                    Case EventLogEntryType.SuccessAudit
                        SType = "SuccessAudit"
                    Case EventLogEntryType.Warning
                        SType = "Warning"
                End Select
                ' Fields are tab-separated. In the time, seconds and milliseconds run together, so
                ' 9.123 seconds appears as "09123", followed by AM or PM on a 12-hour clock.
                DebugLog.WriteLine(SType & vbTab & Now.ToString("MM/dd/yyyy hh:mm:ssfff tt") & vbTab & Message)
                DebugLog.Flush()
            End If
        Catch ex As Exception

        End Try

        Try
            ' AutoLog is False, so the only event log entries are those written here.
            Me.EventLog.WriteEntry(Message, Type)
        Catch ex As Exception

        End Try
        Try
            ' Debug output is only attempted when at least one trace listener is attached.
            If Debug.Listeners.Count > 0 Then
                Debug.WriteLine(Type.ToString & vbTab & Now.ToString("MM/dd/yyyy hh:mm:ssfff tt") & vbTab & Message)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Startup runs in a fixed order: defaults, debug log, settings, data folder, LoadData, license
    ''' manager, endpoint, polling timer, listener. Each failure sets its own ExitCode, calls Stop
    ''' and returns. The codes are -1 for settings or data folder, -2 for LoadData, -7 for the
    ''' license manager, -5 for the address, -3 for the timer and -6 for the socket.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Set some defaults
        DebugMode = True
        _DoingWork = False
        TimerDelay = 30000
        _Port = 32758

        ' Get there data folder
        _DataFolder = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\data\"

        ' The log is opened before the first LogEvent call; until then LogEvent skips the file and
        ' only writes to the event log.
        DebugLog = New System.IO.StreamWriter(My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\debug.log", True)

        ' Basic Startup logging.
        LogEvent("BelmeTec License Server sent Start command. Loading Service.", EventLogEntryType.Information)

        Dim SettingsFile As IO.StreamReader = Nothing

        ' Try and load the application.... if there is one.
        Try
            ' Whether appinfo.ini exists decides between reading settings and applying the
            ' built-in defaults.
            If IO.File.Exists(My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\appinfo.ini") Then
                If DebugMode Then LogEvent("Loading settings from file: " & My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\appinfo.ini", EventLogEntryType.Information)
                Dim MyLine As String
                Dim SetArray() As String

                SettingsFile = New IO.StreamReader(My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\appinfo.ini")

                While Not SettingsFile.EndOfStream
                    MyLine = SettingsFile.ReadLine()
                    ' Lines starting with an apostrophe and blank lines are skipped. Split with a
                    ' limit of 2 keeps later equals signs in the value, so "PUBLICKEY=a=b" gives
                    ' the value "a=b".
                    If Not MyLine.StartsWith("'") AndAlso MyLine.Trim.Length > 0 Then
                        If MyLine.Contains("=") Then
                            SetArray = MyLine.Split(New Char() {"="c}, 2)
                            ' An empty value leaves the earlier default in place.
                            If SetArray(1).Trim.Length <> 0 Then
                                ' Keys are upper-cased but not trimmed, so "PORT =" matches no
                                ' case. Values are kept untrimmed for DATAFOLDER and PUBLICKEY.
                                Select Case SetArray(0).ToUpper
                                    Case "DATAFOLDER"
                                        _DataFolder = SetArray(1)
                                        If DebugMode Then LogEvent("Data Folder set to: " & _DataFolder, EventLogEntryType.Information)
                                    Case "DEBUGMODE"
                                        ' CBool accepts "True", "False" or a number. Setting lines
                                        ' before DEBUGMODE=False are still logged, because
                                        ' DebugMode starts True.
                                        DebugMode = CBool(SetArray(1))
                                        If DebugMode Then LogEvent("Debug Mode Turned On", EventLogEntryType.Information)
                                    Case "TIMERDELAY"
                                        ' Integer.Parse throws on a non-numeric value, which lands
                                        ' in the outer Catch and stops the service with exit code
                                        ' -1.
                                        TimerDelay = Integer.Parse(SetArray(1))
                                        If DebugMode Then LogEvent("Timer Delay set to: " & TimerDelay.ToString, EventLogEntryType.Information)
                                    Case "PUBLICKEY"
                                        _PublicKey = SetArray(1)
                                        If DebugMode Then LogEvent("Public Key set to: " & _PublicKey, EventLogEntryType.Information)
                                    Case "PORT"
                                        _Port = Integer.Parse(SetArray(1))
                                        If DebugMode Then LogEvent("Monitor Port set to: " & _Port.ToString(), EventLogEntryType.Information)
                                End Select
                            End If
                        End If
                    End If
                End While

            Else
                ' No AppInfo.INI file.... So we need to create our Properties.
                _DataFolder = My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\data\"

                ' Check for our Data Folder.
                If Not IO.Directory.Exists(_DataFolder) Then
                    ' Creating the default data folder is the only step in this branch that can
                    ' fail. A failure stops the service with exit code -1.
                    Try
                        IO.Directory.CreateDirectory(_DataFolder)
                    Catch ex As Exception
                        LogEvent("Failed to create data folder. Description=" & ex.Message, EventLogEntryType.Information)
                        ' Ok we have a problem here....
                        ExitCode = -1
                        Me.Stop()
                        Exit Sub
                    End Try
                End If
                ' Defaults used without an ini file. Debug logging is switched off here.
                _Port = 32758
                _PublicKey = My.Computer.Name
                TimerDelay = 30000
                DebugMode = False
                LogEvent("No AppInfo.INI file found. Accepting connections using port " & _Port.ToString() & " with public key: " & _PublicKey, EventLogEntryType.Information)
            End If
        Catch ex As Exception
            LogEvent("Failed to load settings. Description=" & ex.Message & vbCrLf & "Stack: " & ex.StackTrace, EventLogEntryType.Error)
            ExitCode = -1
            Me.Stop()
            Exit Sub
        Finally
            ' Runs on every path, including the Exit Sub in the Catch, so the ini reader is always
            ' released.
            If Not SettingsFile Is Nothing Then
                SettingsFile.Close()
                SettingsFile.Dispose()
            End If
        End Try

        ' Also covers a DATAFOLDER taken from the ini, which the first branch never checks for.
        Try
            If Not IO.Directory.Exists(_DataFolder) Then
                IO.Directory.CreateDirectory(_DataFolder)
            End If
        Catch ex As Exception
            LogEvent("Exception occured accessing data folder: " & _DataFolder, EventLogEntryType.Error)
            ' Ok we have a problem here....
            ExitCode = -1
            Me.Stop()
            Exit Sub
        End Try

        ' LoadData as shown always returns True, so startup continues to the license manager.
        If Not LoadData() Then
            LogEvent("LoadData returned false. Please check your data files.", EventLogEntryType.Error)
            ' Kill it
            ExitCode = -2
            Me.Stop()
        Else
            ' Ok now we need to start our LicenseManagement
            Try
                ' The handler is attached before LoadData, so messages raised while loading reach
                ' this service's logs.
                myManager = New clsLicenseManagement
                AddHandler myManager.LogEvent, AddressOf LogEvent
                myManager.LoadData(My.Application.Info.DirectoryPath)

                ' I wanted to list the license data during debug for my testing.. and maybe not anymore.
                If DebugMode Then
                    LogEvent("License Manager has been loaded.", EventLogEntryType.Information)
                    ' In debug mode every licensed product and its features are logged. The
                    ' feature loop runs to FeatureCount - 1, while the guard checks
                    ' Features.Count.
                    Dim strLicenseList() As String = myManager.GetLicensedProducts
                    If Not strLicenseList Is Nothing Then
                        For Each strLicense As String In strLicenseList

                            ' In Visual Basic, comparing a string with Nothing by value treats ""
                            ' as equal, so both Nothing and empty entries are skipped.
                            If DebugMode AndAlso strLicense <> Nothing Then
                                Dim LicenseDetails As clsLicenseManagement.LicenseData
                                LogEvent("Found license for product: " & strLicense, EventLogEntryType.Information)

                                LicenseDetails = myManager.GetLicenseDetails(strLicense)
                                LogEvent("  Feature Count: " & LicenseDetails.FeatureCount.ToString, EventLogEntryType.Information)
                                If Not LicenseDetails.Features Is Nothing AndAlso LicenseDetails.Features.Count > 0 Then
                                    For iC = 0 To LicenseDetails.FeatureCount - 1
                                        LogEvent("  Feature: " & LicenseDetails.Features(iC) & " - Expires: " & LicenseDetails.FeatureExpire(iC).ToString & " - Users: " & LicenseDetails.FeatureTimes(iC).ToString, EventLogEntryType.Information)
                                    Next
                                End If
                            End If
                        Next
                    Else
                        If DebugMode Then LogEvent("No licenses found.", EventLogEntryType.Information)
                    End If
                End If

            Catch ex As Exception
                LogEvent("Failed to load settings. Description=" & ex.Message & vbCrLf & "Stack: " & ex.StackTrace, EventLogEntryType.Error)
                ExitCode = -7
                Me.Stop()
                Exit Sub
            End Try

            Dim myLocalEndPoint As IPEndPoint

            Try
                ' The lookup result is discarded; only a resolution failure matters, and it stops
                ' startup with -5. The endpoint binds every local interface.
                Dns.GetHostEntry("localhost")
                myLocalEndPoint = New IPEndPoint(IPAddress.Any, _Port)
            Catch ex As Exception
                LogEvent("Failed to resolve server address. Description=" & ex.Message, EventLogEntryType.Error)
                ' Ok we have a problem here....
                ExitCode = -5
                Me.Stop()
                Exit Sub
            End Try

            ' Set up our Watcher
            Try
                ' The timer starts before the listener exists. Early ticks return at once because
                ' _CanRun is still False.
                ListenerHelper = New System.Timers.Timer
                ' Set the timer interval to 100 milliseconds
                ListenerHelper.Interval = 100
                ListenerHelper.Start()
            Catch ex As Exception
                LogEvent("Failed to start network listener. Description=" & ex.Message, EventLogEntryType.Error)
                ' Ok we have a problem here....
                ExitCode = -3
                Me.Stop()
                Exit Sub
            End Try

            Try
                ' Only a SocketException is caught here. _CanRun is set before Start, so a tick
                ' can poll a listener that is not started yet.
                _Listener = New TcpListener(myLocalEndPoint)
                If DebugMode Then LogEvent("Network connection now open on port " & _Port.ToString(), EventLogEntryType.Information)
                _CanRun = True
                _Listener.Start()
            Catch ex As System.Net.Sockets.SocketException
                LogEvent("Failed to create port. Description=" & ex.Message, EventLogEntryType.Error)
                ' Ok we have a problem here....
                ExitCode = -6
                Me.Stop()
                Exit Sub
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Custom commands are accepted but only logged.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        If DebugMode Then LogEvent("Custom Command [" & command.ToString & "] called on BelmeTec Licensing Service, but not implemented.", EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' The timers are stopped first so that no new request handling begins. Stopping the listener
    ''' then unblocks any AcceptSocket call. The debug log is closed last, so the shutdown messages
    ''' still reach the file; later LogEvent calls hit the disposed writer, and the empty Catch
    ''' swallows the error.
    ''' </summary>
    Protected Overrides Sub OnStop()
        If DebugMode Then LogEvent("Shutting down BelmeTec Licensing Service.", EventLogEntryType.Information)
        If Not WorkerTimer Is Nothing AndAlso WorkerTimer.Enabled Then WorkerTimer.Stop()
        If Not ListenerHelper Is Nothing AndAlso ListenerHelper.Enabled Then ListenerHelper.Stop()
        ' Shut down the listener thread
        StopListener = True
        _CanRun = False
        If Not _Listener Is Nothing Then _Listener.Stop()

        ' The thread gets one second to end on its own before it is aborted.
        If Not _Thread Is Nothing AndAlso _Thread.IsAlive Then
            If DebugMode Then LogEvent("Waiting for threads to finish.", EventLogEntryType.Information)
            ' Let it die a graceful death...
            _Thread.Join(1000)
            ' I tried... for you. 
            If _Thread.IsAlive Then _Thread.Abort()
        End If

        If DebugMode Then LogEvent("Closing debug log and exiting.", EventLogEntryType.Information)
        If Not DebugLog Is Nothing Then
            DebugLog.Flush()
            DebugLog.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Only the polling stops. The listener keeps running, so new connections wait in its backlog
    ''' until OnContinue restarts the timer.
    ''' </summary>
    Protected Overrides Sub OnPause()
        If DebugMode Then LogEvent("Pausing BelmeTec Licensing Service", EventLogEntryType.Information)
        If Not WorkerTimer Is Nothing Then WorkerTimer.Stop()
        ListenerHelper.Enabled = False
    End Sub

    Protected Overrides Sub OnContinue()
        If DebugMode Then LogEvent("Resuming BelmeTec Licensing Service", EventLogEntryType.Information)
        If Not WorkerTimer Is Nothing Then WorkerTimer.Start()
        ListenerHelper.Start()
    End Sub

    ''' <summary>
    ''' The _DoingWork flag makes overlapping ticks return at once. Finally clears the flag even
    ''' when DoWork throws.
    ''' </summary>
    Private Sub WorkerTimer_Elapsed(ByVal sender As Object, _
            ByVal e As System.Timers.ElapsedEventArgs) _
            Handles WorkerTimer.Elapsed
        If _DoingWork Then Exit Sub
        _DoingWork = True
        Try
            If DebugMode Then LogEvent("BelmeTec Licensing Service - WorkerTimer Fired.", EventLogEntryType.Information)
            DoWork()
        Catch ex As Exception
            LogEvent("Exception occured during worker timer. Description=" & ex.Message, EventLogEntryType.Error)
        Finally
            _DoingWork = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs every 100 ms. A pending connection is handled inline on this timer thread by
    ''' ProcessRequest.
    ''' </summary>
    Private Sub ListenerHelper_Elapsed(ByVal sender As Object, _
            ByVal e As System.Timers.ElapsedEventArgs) _
            Handles ListenerHelper.Elapsed
        If Not _CanRun Then Exit Sub
        Try
            ' Pending throws when the listener is not running. This path treats any such failure
            ' as an unusable port: it clears _CanRun so later ticks return immediately, stops the
            ' listener and disposes the service.
            If _Listener.Pending = False Then Exit Sub
        Catch ex As Exception
            _CanRun = False
            _Listener.Stop()
            LogEvent("BelmeTec Licensing Service - Specified port is already in use.", EventLogEntryType.Error)
            MyBase.Dispose()
            Exit Sub
        End Try
        If DebugMode Then LogEvent("BelmeTec Licensing Service - Network Request Detected.", EventLogEntryType.Information)

        ProcessRequest()
    End Sub

    ''' <summary>
    ''' Returns True with no checks.
    ''' </summary>
    Private Function LoadData() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Builds the path of one settings file as the data folder, then the setting name, a dot and
    ''' the product code. Name "Layout" with code "ABC" gives "Layout.ABC" in _DataFolder. Nothing
    ''' becomes an empty string. Any character that GetInvalidFileNameChars reports, which includes
    ''' path separators, raises ArgumentException; every caller turns that into a failure reply.
    ''' </summary>
    Private Function GetSettingFilePath(ByVal SettingName As String, ByVal ProductCode As String) As String
        Dim strName As String = If(SettingName, "")
        Dim strCode As String = If(ProductCode, "")
        Dim InvalidChars() As Char = IO.Path.GetInvalidFileNameChars()
        If strName.IndexOfAny(InvalidChars) >= 0 OrElse strCode.IndexOfAny(InvalidChars) >= 0 Then
            Throw New ArgumentException("Invalid settings name.")
        End If
        Return _DataFolder & strName & "." & strCode
    End Function

    ''' <summary>
    ''' Body of the worker timer tick; it does nothing.
    ''' </summary>
    Private Sub DoWork()

    End Sub

    ''' <summary>
    ''' Serves one accepted connection. AcceptSocket returns at once because it is only called after
    ''' Pending was True. The loop polls the socket without sleeping until data arrives, the
    ''' two-second deadline passes, or the socket disconnects. Every path through the data branch
    ''' leaves the loop, so each connection carries one request and at most one reply.
    ''' </summary>
    Protected Sub ProcessRequest()
        ' The deadline is counted from before the accept, in milliseconds of
        ' Environment.TickCount.
        Dim EndTime As Long = Environment.TickCount + 2000
        Dim MySocket As Socket = _Listener.AcceptSocket()
        Dim KillConnection As Boolean

        While Not StopListener
            If MySocket.Available > 0 Then
                Dim Request As String
                Dim Response As String
                ' Anything over 64000 waiting bytes is refused without a reply, and the socket is
                ' closed.
                If MySocket.Available > 64000 Then
                    ' Damn MS hackers wanting to do a buffer overflow... We could use a firewall, but hey... it is easy to do here.
                    LogEvent("Invalid request made. Too much data received", EventLogEntryType.FailureAudit)
                    Exit While
                Else
                    Dim bytes As Byte()
                    ' A Visual Basic array bound is the last index, so this buffer is one byte
                    ' longer than Available. With 10 bytes waiting the buffer has 11 slots,
                    ' Receive returns 10, and the decoded 11-character string is cut back to 10.
                    bytes = New [Byte](MySocket.Available) {}

                    Try
                        Dim Bytes2Read As Integer
                        Bytes2Read = MySocket.Receive(bytes, bytes.Length, SocketFlags.None)
                        ' Encoding.Default is the system code page; the reply is encoded the same
                        ' way before it is sent.
                        Request = System.Text.Encoding.Default.GetString(bytes)
                        Request = Request.Remove(Bytes2Read, Len(Request) - Bytes2Read)

                        If DebugMode Then
                            If Request.Length > 1000 Then
                                LogEvent("Network Received (truncated to 1000 bytes): " & Request.Substring(0, 999), EventLogEntryType.Information)
                            Else
                                LogEvent("Network Received (" & Request.Length.ToString() & " bytes): " & Request, EventLogEntryType.Information)
                            End If
                        End If

                        ' The prefix must match exactly and is case-sensitive. Otherwise the
                        ' connection is closed without a reply.
                        If Not Request.StartsWith("BelmeTecLicenseServer:") OrElse Request.Length > 4194304 Then
                            LogEvent("Invalid request made.", EventLogEntryType.FailureAudit)
                            ' junk... dump it.
                            Exit While
                        End If

                        ' The limit of 6 gives prefix, key, command, two arguments, and a last
                        ' field that keeps any further colons. So
                        ' "...:SaveSettings:ABC:Layout:a:b" passes "a:b" as the content. A command
                        ' whose argument fields are missing fails with an index error inside
                        ' ProcessNetRequest.
                        Dim RequestArray() As String = Request.Split(New Char() {":"c}, 6)

                        If RequestArray.Count < 3 Then
                            ' Ok.. we will assume we have a problem with the format..
                            ' shoot ... uknown.. I'm done with you dude.
                            LogEvent("Invalid request made.", EventLogEntryType.FailureAudit)
                            Exit While
                        End If

                        ' At this point I am going to say.. well.. get a public key request in place.
                        If RequestArray(1) <> _PublicKey Then
                            LogEvent("Invalid request made. Public Key test failed.", EventLogEntryType.FailureAudit)
                            Exit While
                        End If

                        If DebugMode Then LogEvent("Connection accepted from: " & MySocket.RemoteEndPoint.Serialize.ToString, EventLogEntryType.Information)

                        ' ProcessNetRequest always returns a reply starting with the request
                        ' prefix, even on failure.
                        Response = ProcessNetRequest(RequestArray, KillConnection)
                        bytes = System.Text.Encoding.Default.GetBytes(Response)
                        MySocket.Send(bytes, bytes.Count, SocketFlags.None)
                        If KillConnection Then
                            Exit While
                        End If

                    Catch e As SocketException
                        LogEvent("An error occured while recieving data." & vbCrLf & e.Message, EventLogEntryType.Information)
                        Request = ""
                    Catch ex As Exception
                        LogEvent("An error occured while recieving data." & vbCrLf & ex.Message, EventLogEntryType.Information)
                        Request = ""
                    End Try
                    Exit While
                End If
            ElseIf EndTime < Environment.TickCount Then
                LogEvent("Network connection timed out.", EventLogEntryType.FailureAudit)
                Exit While
            ElseIf Not MySocket.Connected Then
                ' If socket connection closes.... then we are done.... roll over and die.
                StopListener = True
            End If
        End While
        ' Closes the client socket on every exit from the loop.
        MySocket.Close()

    End Sub


    ''' <summary>
    ''' Dispatches on the third field, which holds the case-sensitive command name. InData(3)
    ''' usually holds a product code or ID, InData(4) a second argument such as a setting name, and
    ''' InData(5) content or a target name. CloseConnection is set True on every path. An unknown
    ''' command leaves strResult as Nothing, so the reply is the bare prefix.
    ''' </summary>
    Private Function ProcessNetRequest(ByVal InData() As String, ByRef CloseConnection As Boolean) As String
        Dim strResult As String


        Dim MsgPrefix As String = "BelmeTecLicenseServer:"

        CloseConnection = True

        Try
            Select Case InData(2)
                Case "GetVersion"
                    strResult = My.Application.Info.Version.ToString
                Case "GetMachineID"
                    ' When the machine ID is numeric, Format pads it to fifteen digits in three
                    ' dash-separated groups, so 123 becomes "00000-00000-00123".
                    strResult = Format(BelmeTecLicensing.BelmeTec.Common.GetMachineID, "00000-00000-00000")
                Case "GetLicenseData"
                    Dim LicenseData = myManager.GetLicenseData(InData(3))
                    ' Reply fields are joined with colons, and the expiration date uses the
                    ' current culture's short date format.
                    strResult = LicenseData.ProductName & ":" & LicenseData.ExpirationDate.ToShortDateString() & ":" & LicenseData.CurrentUsage & ":" & LicenseData.MaxUsage
                Case "GetLicenseDataByID"
                    ' The ByID commands first translate the third argument through
                    ' LookupProductCode, then behave like their plain counterparts.
                    Dim LicenseData = myManager.GetLicenseData(myManager.LookupProductCode(InData(3)))
                    strResult = LicenseData.ProductName & ":" & LicenseData.ExpirationDate.ToShortDateString() & ":" & LicenseData.CurrentUsage & ":" & LicenseData.MaxUsage
                Case "GetLicenseString"
                    strResult = myManager.GetLicenseString(InData(3))
                Case "RequestLicense"
                    Dim Result = myManager.RequestLicense(InData(3), InData(4))
                    strResult = Result.ToString
                Case "ReleaseLicense"
                    Dim Result = myManager.ReleaseLicense(InData(3), InData(4))
                    strResult = Result.ToString
                Case "Heartbeat"
                    Dim Result = myManager.UpdateHeartbeat(InData(3), InData(4))
                    strResult = Result.ToString
                Case "GetLicensedProducts"
                    strResult = ""
                    Dim strArray() As String = myManager.GetLicensedProducts
                    ' Products are joined with colons and the trailing separator is trimmed. An
                    ' empty list gives an empty string; a Nothing array throws and becomes the
                    ' general failure reply.
                    For Each strProduct As String In strArray
                        strResult &= strProduct & ":"
                    Next
                    strResult = strResult.TrimEnd(":"c)
                ' Lists the setting names for one product code by matching files with that code as
                ' their extension and stripping the last extension, so "Layout.ABC" gives
                ' "Layout". No matching files gives an empty result.
                Case "GetListOfSettings"
                    Try
                        Dim strFileList() As String
                        Try
                            strFileList = IO.Directory.GetFiles(_DataFolder, "*." & InData(3))
                            strResult = ""
                            If Not strFileList Is Nothing AndAlso strFileList.Length > 0 AndAlso Not strFileList(0) Is Nothing Then
                                For Each strFile As String In strFileList
                                    If Not strFile Is Nothing AndAlso strFile.Length > _DataFolder.Length Then
                                        If DebugMode Then LogEvent("Found settings file:" & strFile, EventLogEntryType.Information)
                                        Dim KeyVal As String = IO.Path.GetFileName(strFile)
                                        KeyVal = KeyVal.Substring(0, KeyVal.LastIndexOf("."))
                                        strResult &= KeyVal & ":"
                                    End If
                                Next
                                strResult = strResult.TrimEnd(":"c)
                            End If

                        Catch ex As Exception
                            strResult = "Failed: Reason=" & ex.Message
                        End Try
                    Catch ex As Exception

                    End Try
                Case "GetListOfSettingsByID"
                    Try
                        Dim strFileList() As String
                        Try
                            ' Same listing as GetListOfSettings, with the product code taken from
                            ' LookupProductCode.
                            strFileList = IO.Directory.GetFiles(_DataFolder, "*." & myManager.LookupProductCode(InData(3)))
                            strResult = ""
                            If Not strFileList Is Nothing AndAlso strFileList.Length > 0 AndAlso Not strFileList(0) Is Nothing Then
                                For Each strFile As String In strFileList
                                    If Not strFile Is Nothing AndAlso strFile.Length > _DataFolder.Length Then
                                        If DebugMode Then LogEvent("Found settings file:" & strFile, EventLogEntryType.Information)
                                        Dim KeyVal As String = IO.Path.GetFileName(strFile)
                                        KeyVal = KeyVal.Substring(0, KeyVal.LastIndexOf("."))
                                        strResult &= KeyVal & ":"
                                    End If
                                Next
                                strResult = strResult.TrimEnd(":"c)
                            End If

                        Catch ex As Exception
                            strResult = "Failed: Reason=" & ex.Message
                        End Try
                    Catch ex As Exception

                    End Try
                Case "GetSettings"
                    Try
                        ' The setting name is the fourth field and the product code the third. The
                        ' reply is "True:" followed by the file text or "False:" followed by a
                        ' reason, so clients split on the first colon after the prefix.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), InData(3))
                        If IO.File.Exists(SettingSourceFile) Then
                            Dim ReadFile As New IO.StreamReader(SettingSourceFile)
                            strResult = "True:" & ReadFile.ReadToEnd()
                            ReadFile.Close()
                            ReadFile.Dispose()
                        Else
                            strResult = "False:" & "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "False:" & "Failed. Reason=" & ex.Message
                    End Try
                Case "GetSettingsByID"
                    Try
                        ' Same as GetSettings, with the product code taken from LookupProductCode.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), myManager.LookupProductCode(InData(3)))
                        If IO.File.Exists(SettingSourceFile) Then
                            Dim ReadFile As New IO.StreamReader(SettingSourceFile)
                            strResult = "True:" & ReadFile.ReadToEnd()
                            ReadFile.Close()
                            ReadFile.Dispose()
                        Else
                            strResult = "False:" & "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "False:" & "Failed. Reason=" & ex.Message
                    End Try
                Case "SaveSettings"
                    Try
                        ' Only overwrites a setting that already exists; a missing file gets a
                        ' failure reply instead of being created. New settings therefore come from
                        ' CloneSettings.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), InData(3))
                        If IO.File.Exists(SettingSourceFile) Then
                            ' False opens the file for overwrite, replacing the whole content with
                            ' the sixth field.
                            Dim WriteFile As New IO.StreamWriter(SettingSourceFile, False)
                            WriteFile.Write(InData(5))
                            WriteFile.Flush()
                            WriteFile.Close()
                            WriteFile.Dispose()
                            strResult = "Success."
                        Else
                            strResult = "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "SaveSettingsByID"
                    Try
                        ' Same as SaveSettings, with the product code taken from
                        ' LookupProductCode.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), myManager.LookupProductCode(InData(3)))
                        If IO.File.Exists(SettingSourceFile) Then
                            Dim WriteFile As New IO.StreamWriter(SettingSourceFile, False)
                            WriteFile.Write(InData(5))
                            WriteFile.Flush()
                            WriteFile.Close()
                            WriteFile.Dispose()
                            strResult = "Success."
                        Else
                            strResult = "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "DeleteSettings"
                    Try
                        ' Deletes one existing settings file; a missing file gets a failure reply.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), InData(3))
                        If IO.File.Exists(SettingSourceFile) Then
                            IO.File.Delete(SettingSourceFile)
                            strResult = "Success"
                        Else
                            strResult = "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "DeleteSettingsByID"
                    Try
                        ' Same as DeleteSettings, with the product code taken from
                        ' LookupProductCode.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), myManager.LookupProductCode(InData(3)))
                        If IO.File.Exists(SettingSourceFile) Then
                            IO.File.Delete(SettingSourceFile)
                            strResult = "Success"
                        Else
                            strResult = "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "CloneSettings"
                    Try
                        ' Copies setting InData(4) to the name in InData(5) under the same product
                        ' code. File.Copy does not overwrite, so an existing target raises an
                        ' error that becomes the failure reply.
                        Dim SettingSourceFile As String = GetSettingFilePath(InData(4), InData(3))
                        If IO.File.Exists(SettingSourceFile) Then
                            IO.File.Copy(SettingSourceFile, GetSettingFilePath(InData(5), InData(3)))
                            strResult = "Success"
                        Else
                            strResult = "Failed. Reason=Settings do not exist."
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "AddLicense"
                    Try
                        Dim Result As Boolean
                        ' StoreLicense runs only after the manager accepts the license, so a
                        ' rejected license is never stored.
                        Result = myManager.AddLicense(InData(3))
                        If Result = True Then
                            strResult = "Success"
                            myManager.StoreLicense(InData(3))
                        Else
                            strResult = "Failed"
                        End If
                    Catch ex As Exception
                        strResult = "Failed. Reason=" & ex.Message
                    End Try
                Case "RemoveLicense"
                    Dim Result As Boolean
                    ' There is no local Try here; an exception falls to the outer Catch and the
                    ' general failure reply.
                    Result = myManager.RemoveLicense(InData(3))
                    If Result = True Then
                        strResult = "Success"
                        myManager.StoreLicense(InData(3))
                    Else
                        strResult = "Failed"
                    End If
                Case "GetActiveUsers"
                    ' Users are separated by colons and their fields by tildes. The times use dots
                    ' rather than colons so they cannot be mistaken for the outer separator; they
                    ' are on a 12-hour clock with AM or PM.
                    Dim UserList As clsLicenseManagement.CurrentLicense() = myManager.GetActiveUsers(InData(3))
                    strResult = ""
                    For Each Usr In UserList
                        strResult &= Usr.RemoteAddress & "~" & Usr.CheckoutTime.ToString("yyyy-MM-dd hh.mm.ss tt") & "~" & Usr.LastHeartbeatTime.ToString("yyyy-MM-dd hh.mm.ss tt") & ":"
                    Next
                    strResult = strResult.TrimEnd(":"c)
            End Select
        Catch ex As Exception
            ' Failures are logged as Information, and the client still receives a prefixed failure
            ' message.
            LogEvent("Failed to process network request. Description=" & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Information)
            strResult = "Failed to process network request. Description=" & ex.Message
            CloseConnection = True
        End Try
        Return MsgPrefix & strResult
    End Function
End Class
