' Runs as a Windows service that watches the Terminal Services sessions on the local machine and
' records their events through Common.gLogger. OnStart checks the licence, opens the database and
' a Terminal Server handle, and publishes a remoting object for the admin console. It then starts
' two threads. ThreadProc blocks on Terminal Server events and passes each one to
' ProcessSystemEvent. ThreadLicenseCheck ticks once a second to send stored errors to a master
' server and to re-check the licence. ProcessSystemEvent compares a fresh session list
' (Common.colClientSession) with the previous snapshot (Common.colClientSessionBack) to choose
' which connect, logon, disconnect, take-control or logoff entries to write, and then makes the
' fresh list the new snapshot, so each event is judged against the state left by the one before
' it.
Imports ZalveDor.License.Main

Imports System.ServiceProcess
Imports System.Threading
Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Configuration.Install

Partial Public Class SolidAuditTS
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    ''' <summary>
    ''' InitializeComponent sets the service name here, and it must stay equal to the literal name
    ''' that StopMe passes to ServiceController, or the service cannot stop itself.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SolidAuditTS}

        ' ServiceBase.Run blocks this thread until every service in the array has stopped. OnStart
        ' and OnStop are called by the service control manager, not from here.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'UserService
        '
        Me.ServiceName = "SolidAuditTS"

    End Sub

#End Region

    ' Where the admin console finds the remoting object: tcp://<server>:9950/SolidAuditTS.rem
    Private Const REMOTING_PORT As Integer = 9950
    Private Const REMOTING_URI As String = "SolidAuditTS.rem"

    ''' <summary>
    ''' Shared because ThreadProc and WaitSystemEvent are Shared. StopMainThread sets it, but
    ''' ThreadProc only reads it after a WaitSystemEvent call returns, so setting it alone does not
    ''' end a pending wait.
    ''' </summary>
    Shared bClossing As Boolean
    ''' <summary>
    ''' Started at the end of OnStart. OnStop waits for it to leave the Running state and aborts it
    ''' while it sleeps.
    ''' </summary>
    Dim oThreadLicenseCheck As Thread
    ''' <summary>
    ''' Runs ThreadProc. StopMainThread joins it before the Terminal Server handle it uses is
    ''' closed.
    ''' </summary>
    Dim oThreadProc As Thread

    Dim bClossingThreadLicenseCheck As Boolean
    ''' <summary>
    ''' Set on the first pass through the ten-second branch of ThreadLicenseCheck, so the startup
    ''' licence check happens once.
    ''' </summary>
    Dim FirstCheckLicenseStatus As Boolean
    ''' <summary>
    ''' Seconds counted by ThreadLicenseCheck, one for each one-second sleep. Every schedule in that
    ''' loop is derived from this value with Mod, so changing the increment changes all the
    ''' intervals.
    ''' </summary>
    Dim TimerCountSeconds As Long
    ''' <summary>
    ''' When True, ReportClientsErrToMasterServer reads nothing from the database and contacts no
    ''' server.
    ''' </summary>
    Private bSkipErrorReport As Boolean

    Public Delegate Sub MySubDelegate(ByVal x As Integer)

    ''' <summary>
    ''' Each pass blocks in WaitSystemEvent until the Terminal Server reports something. The loop
    ''' can only end when a wait returns after bClossing has been set, which is why StopMainThread
    ''' sends a flush event.
    ''' </summary>
    Shared Sub ThreadProc()
        TraceLog.TraceEvent("ThreadProc() Started...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Do Until bClossing
            WaitSystemEvent()
        Loop
        TraceLog.TraceEvent("ThreadProc() Stopped...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
    End Sub

    ''' <summary>
    ''' Runs the timed licence and error-report work on its own thread from the one-second counter.
    ''' Errors are sent every 300 s, trial time is charged every 900 s, the master server is asked
    ''' every 14400 s (four hours), and a one-time check runs at second 10.
    ''' </summary>
    Sub ThreadLicenseCheck()
        TraceLog.TraceEvent("ThreadLicenseCheck() Started...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        ' The state is read only while this thread is executing, never during its Sleep, so in
        ' practice the loop keeps running until OnStop aborts the thread.
        Do While Thread.CurrentThread.ThreadState = ThreadState.Running

            Try
                System.Threading.Thread.Sleep(1000)

                TimerCountSeconds += 1

                ' Example: at second 900, both 900 Mod 300 and 900 Mod 900 are 0, so that tick
                ' sends the error report and also charges trial time.
                If TimerCountSeconds Mod 300 = 0 Then
                    ReportClientsErrToMasterServer_Timer()
                End If

                If Common.LicenseInfo.Status = StatusEnum.isTrialModeSE Then

                    ' Charges 15 trial minutes every 900 seconds, so the trial used up tracks the
                    ' wall-clock time the service has been running.
                    If TimerCountSeconds Mod 900 = 0 Then
                        TrialCounter_Timer(15)
                    End If

                End If

                If TimerCountSeconds Mod 14400 = 0 Then
                    CheckLicenseStatusToMasterServer_Timer()
                End If

                ' The one-time startup check: a trial licence is charged 1 minute, and then the
                ' status is confirmed with the master server without waiting four hours.
                If TimerCountSeconds = 10 And Not FirstCheckLicenseStatus Then
                    FirstCheckLicenseStatus = True
                    If Common.LicenseInfo.Status = StatusEnum.isTrialModeSE Then
                        TrialCounter_Timer(1)
                    End If

                    CheckLicenseStatusToMasterServer_Timer()
                End If

            Catch ex As ThreadAbortException
                ' OnStop aborts this thread during its Sleep, which lands here.
                TraceLog.TraceEvent("ThreadLicenseCheck() Stopped...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            Catch ex As Exception
                ' Any other failure is reported, and the loop carries on with the next second
                ' instead of ending the thread.
                ExceptionHandler.HandleException(ex, "SolidAuditTS.ThreadLicenseCheck", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
            End Try
        Loop
        TraceLog.TraceEvent("ThreadLicenseCheck() Stopped...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
    End Sub

    ''' <summary>
    ''' Checks that the licence type fits this machine. It needs Common.bIsWinXP, set in OnStart,
    ''' and Common.LicenseInfo, filled by CheckLicenseProc, so it must run after both. Every refusal
    ''' is a VB6Exception that OnStart catches, after which the service stops itself.
    ''' </summary>
    Private Sub CheckLicenseMode()
        ' Stored in Common so the value read from the registry here is also the one reported in
        ' the trace line below.
        Common.bGetTSAppCompat = GetTSAppCompat()
        TraceLog.TraceEvent("Local computer GetTSAppCompat mode = " & Common.bGetTSAppCompat & ", oLicense.LicenseQty = " & Common.LicenseInfo.LicenseQty, 8, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        Select Case Common.LicenseInfo.LicenseQty
            Case ZalveDor.License.Main.LicenseEnum.isWinXPBasic
                ' The XP licence type is refused on any other Windows version.
                If Not Common.bIsWinXP Then
                    Throw New VB6Exception(678, Common.g_MainResource.Res.GetString("Message.License.TSWindowsXP"))
                End If

            Case ZalveDor.License.Main.LicenseEnum.isTSAppCompat
                ' The TSAppCompat licence type is refused when the TSAppCompat registry value is
                ' non-zero.
                If Common.bGetTSAppCompat Then
                    Throw New VB6Exception(679, Common.g_MainResource.Res.GetString("Message.License.TSAppCompat"))
                End If

            ' This licence type value is accepted with no machine check.
            Case 99 'Do Nothing
            Case Else
                ' Any licence type not listed is refused with code 680.
                Throw New VB6Exception(680, Common.g_MainResource.Res.GetString("Message.License.InternaError"))

        End Select

    End Sub

    ''' <summary>
    ''' Startup order: trace switch, machine facts for error reports, resources, then the licence
    ''' check. A refusal, like any other failure, is reported and the service stops itself, so
    ''' nothing that needs the database or Terminal Services runs. Then the database, the Terminal Server handle, the
    ''' remoting object for the admin console, the text log, the sessions already there and the two
    ''' threads that OnStop stops.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Runs first so that a -trace level given at start applies to the trace calls that
            ' follow.
            Call ParseStartupParameters(args)
            TraceLog.TraceEvent("OnStart() event --- START", 3, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

            ExceptionHandler.Init()
            ' The resources must exist before the licence checks, because their exceptions load
            ' their messages from it.
            Common.g_MainResource = New Resource.Main

            ' True only for platform Win32NT with version 5.1. CheckLicenseMode reads it.
            Common.bIsWinXP = (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 1)
            CheckLicenseProc()
            CheckLicenseMode()

            ' Gets 0 when the RDP-Tcp registry key or its PortNumber value is missing.
            Common.RdpListenPort = GetRdpListenPort()

            TraceLog.TraceEvent("Opening database " & Common.DBFullFileName, 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' Opened before the remoting object is filled in, because that object is given this
            ' same data layer.
            Common.gMainDatalayer = New DataLayer(Common.DBFullFileName, "Admin")
            Common.gMainDatalayer.Conn_Open()

            ' Both tables start empty. colClientSessionBack is the table that the remoting object
            ' first exposes and that LogConnectedSessions fills as the baseline.
            Common.colClientSession = New Hashtable
            Common.colClientSessionBack = New Hashtable
            ' The server handle is needed by LoadSessions and by ThreadProc, so it is opened
            ' before either of them runs.
            InitAttachProcToTS()

            ' The console object gets references to the shared session table, data layer and
            ' logger, not copies. ProcessSystemEvent must therefore reassign ClientSessions
            ' whenever it replaces the snapshot table.
            With Common.gRemotingMain
                .ClientSessions = Common.colClientSessionBack
                .MainDatalayer = Common.gMainDatalayer
                .Logger = Common.gLogger
                .StatusLicense = Common.LicenseInfo.Status
                .TraceLog = AddressOf TraceLog.TraceEvent2
            End With
            TraceLog.TraceEvent("RemotingServices.Marshal on tcp port " & REMOTING_PORT & ", URI " & REMOTING_URI, 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New System.Runtime.Remoting.Channels.Tcp.TcpChannel(REMOTING_PORT), False)
            ' Publishes this one existing instance at the URI, so every console call reaches the
            ' same object and sees the fields set above.
            RemotingServices.Marshal(Common.gRemotingMain, REMOTING_URI)

            ' Started before LogConnectedSessions, which writes the startup session listing
            ' through this logger.
            Common.gLogger.StartLog()
            ' Builds the baseline snapshot that the first ProcessSystemEvent call compares
            ' against.
            LogConnectedSessions()
            Common.gLogger.DB_Integrity(LogType.vbLogTS_DB_Integrity)

            ' The threads start last, so they only ever see the handle, tables, database and
            ' logger already set up.
            oThreadProc = New Thread(AddressOf ThreadProc)
            oThreadProc.Start()
            oThreadLicenseCheck = New Thread(AddressOf ThreadLicenseCheck)
            oThreadLicenseCheck.Start()

            TraceLog.TraceEvent("Service started successfully.", 1, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Catch ex As Exception
            ExceptionHandler.HandleException(ex, "SolidAuditTS.OnStart", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
            ' Any failure, including a licence refusal thrown above, is reported and then the
            ' service asks to be stopped.
            StopMe()
        End Try
    End Sub

    ''' <summary>
    ''' Shuts down in reverse order. The console is cut off first, then the event thread and the
    ''' licence thread are ended, and only then are the logger and the database closed, because both
    ''' threads write through them.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            TraceLog.TraceEvent("OnStop() event --- START", 3, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            TraceLog.TraceEvent("RemotingServices.Disconnect...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' Done first so the console cannot read sessions or the database while they are being
            ' torn down.
            RemotingServices.Disconnect(Common.gRemotingMain)

            TraceLog.TraceEvent("StopMainThread() Sub...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            StopMainThread()
            TraceLog.TraceEvent("oThreadLicenseCheck.ThreadState = " & oThreadLicenseCheck.ThreadState.ToString, 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

            ' Spins while the licence thread is in the middle of a tick. Once that tick ends, the
            ' thread goes back into its one-second Sleep and shows WaitSleepJoin.
            While oThreadLicenseCheck.ThreadState = ThreadState.Running
            End While

            If oThreadLicenseCheck.ThreadState = ThreadState.WaitSleepJoin Then
                TraceLog.TraceEvent("oThreadLicenseCheck.ThreadState = ThreadState.WaitSleepJoin sending .Abort()", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                ' Abort is sent only while the thread sleeps, and Join waits until it has actually
                ' ended before shared objects are closed.
                oThreadLicenseCheck.Abort()
                oThreadLicenseCheck.Join()
            End If

            Common.gLogger.StopLog()
            Common.gMainDatalayer.Conn_Close()

            TraceLog.TraceEvent("Service stopped successfully.", 1, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

            ' Tracing is stopped last so the messages above are still recorded.
            TraceLog.StopTrace()
        Catch ex As Exception
            ' A failure while stopping is reported but not rethrown.
            ExceptionHandler.HandleException(ex, "SolidAuditTS.OnStop", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the PortNumber value under the RDP-Tcp key, or 0 when the key or value is missing.
    ''' Registry errors are rethrown to OnStart, and the key is closed in Finally on every path.
    ''' </summary>
    Private Function GetRdpListenPort() As Int32
        Dim RdpListenPort As Int32
        Dim oRegistryKey As Microsoft.Win32.RegistryKey
        Try
            oRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Terminal Server\WinStations\RDP-Tcp")
            If Not oRegistryKey Is Nothing Then
                RdpListenPort = CInt(oRegistryKey.GetValue("PortNumber", 0))
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not oRegistryKey Is Nothing Then
                oRegistryKey.Close()
            End If
        End Try
        Return RdpListenPort
    End Function

    Private Function GetTSAppCompat() As Boolean
        Dim TSAppCompat As Boolean
        Dim oRegistryKey As Microsoft.Win32.RegistryKey
        Try
            'SYSTEM\CurrentControlSet\Control\Terminal Server /v TSAppCompat
            oRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Terminal Server")
            If Not oRegistryKey Is Nothing Then
                ' CBool turns any non-zero value into True. A missing value falls back to 0, which
                ' gives False.
                TSAppCompat = CBool(oRegistryKey.GetValue("TSAppCompat", 0))
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not oRegistryKey Is Nothing Then
                oRegistryKey.Close()
            End If
        End Try
        Return TSAppCompat
    End Function

    Private Sub InitAttachProcToTS()
        Dim ServerName As String = Environment.MachineName
        TraceLog.TraceEvent("Listening to " & ServerName, 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        ' Opens a handle to this machine by name. A handle of 0 means the call failed, and the
        ' error text is built from LastDllError through Common.GetErrorList.
        Common.hServer = WTS_Api.WTSOpenServer(ServerName)
        If Common.hServer = 0 Then
            Throw New VB6Exception(700, Common.GetErrorList(Err.LastDllError))
        End If
    End Sub

    ''' <summary>
    ''' The order matters. The flag is set first, then the flush wakes the waiting ThreadProc so it
    ''' can see the flag, then the join waits for it to finish, and only then is the handle closed.
    ''' </summary>
    Private Sub StopMainThread()
        TraceLog.TraceEvent("bClossing = True", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        bClossing = True

        TraceLog.TraceEvent("Sending WTS_EVENT_FLUSH event...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Dim EventFlags As Int32
        ' A flush makes pending waits on this handle return, so ThreadProc's loop reads bClossing
        ' again and exits.
        WTS_Api.WTSWaitSystemEvent(Common.hServer, WTS_Api.WTS_EVENT_FLUSH, EventFlags)

        ' Waits for ThreadProc to finish the events it is handling and leave its loop before the
        ' server handle it uses is closed.
        oThreadProc.Join()

        WTS_Api.WTSCloseServer(Common.hServer)
    End Sub

    ''' <summary>
    ''' Asks the service control manager to stop this service by name, which leads to OnStop. It is
    ''' Shared so OnStart and the licence timers can call it. If the request fails, the controller
    ''' is closed and End terminates the process at once.
    ''' </summary>
    Private Shared Sub StopMe()
        Dim serviceController As New ServiceController
        Try
            serviceController.ServiceName = "SolidAuditTS"
            serviceController.Stop()
            serviceController.Close()
        Catch ex As Exception
            serviceController.Close()
            End
        End Try

    End Sub

    ''' <summary>
    ''' Blocks for one batch of Terminal Server events and handles each flag that is set. When
    ''' several flags arrive together, they are handled in the order written here.
    ''' </summary>
    Private Shared Sub WaitSystemEvent()
        Dim Events As Int64
        Try
            TraceLog.TraceEvent("Waitting for MSTSC events...", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' Events is still 0 at this point, so 0 is passed in. The call fills EventFlags with
            ' the events that occurred.
            Dim EventFlags As Int32 = CInt(Events)
            WTS_Api.WTSWaitSystemEvent(Common.hServer, WTS_Api.WTS_EVENT_ALL, EventFlags)
            Events = EventFlags

            If ((Events) And WTS_Api.WTS_EVENT_STATECHANGE) = WTS_Api.WTS_EVENT_STATECHANGE Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_STATECHANGE", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

                ' A state change only refreshes the TCP connection list and does not compare
                ' sessions.
                Common.gTCPConn.Update_Connections()
            End If

            If ((Events) And WTS_Api.WTS_EVENT_CONNECT) = WTS_Api.WTS_EVENT_CONNECT Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_CONNECT", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Thread.Sleep(1000)
                ' After the first ProcessSystemEvent call for a batch, the snapshot already
                ' matches the current sessions. Later flags in the same batch therefore only see
                ' changes made since then.
                ProcessSystemEvent(WTS_Api.WTS_EVENT_CONNECT)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_LOGON) = WTS_Api.WTS_EVENT_LOGON Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_LOGON", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Thread.Sleep(1000)
                ProcessSystemEvent(WTS_Api.WTS_EVENT_LOGON)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_DISCONNECT) = WTS_Api.WTS_EVENT_DISCONNECT Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_DISCONNECT", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Thread.Sleep(1000)
                ProcessSystemEvent(WTS_Api.WTS_EVENT_DISCONNECT)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_LOGOFF) = WTS_Api.WTS_EVENT_LOGOFF Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_LOGOFF", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Thread.Sleep(1000)
                ProcessSystemEvent(WTS_Api.WTS_EVENT_LOGOFF)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_DELETE) = WTS_Api.WTS_EVENT_DELETE Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_DELETE", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                ' A delete event refreshes the TCP connections before the sessions are compared,
                ' unlike the other events.
                Common.gTCPConn.Update_Connections()
                Thread.Sleep(1000)
                ProcessSystemEvent(WTS_Api.WTS_EVENT_DELETE)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_CREATE) = WTS_Api.WTS_EVENT_CREATE Then
                ' Create and license events are only traced.
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_CREATE (Ignore Event)", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            End If

            If ((Events) And WTS_Api.WTS_EVENT_LICENSE) = WTS_Api.WTS_EVENT_LICENSE Then
                TraceLog.TraceEvent(">>> EventFlags= WTS_EVENT_LICENSE (Ignore Event)", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            End If

        Catch ex As Exception
            ' Failures are reported and the method returns, so ThreadProc simply waits again.
            ExceptionHandler.HandleException(ex, "SolidAuditTS.WaitSystemEvent", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one trace line per entry at level 10, with the session fields joined by commas. Every
    ''' value in the table must be a ClientSession, or the CType fails.
    ''' </summary>
    Private Shared Sub TraceClientSession(ByVal mHashtable As Hashtable, ByVal Prefix As String)
        Dim oDictionaryEntry As IDictionaryEnumerator

        oDictionaryEntry = mHashtable.GetEnumerator()
        While (oDictionaryEntry.MoveNext())
            Dim oClientSession As ClientSession = CType(oDictionaryEntry.Value, ClientSession)
            TraceLog.TraceEvent(Prefix & oClientSession.SessionID & "," & oClientSession.WinStationName & "," & oClientSession.SourceIpAddress & "," & oClientSession.ClientIpAddress & "," & oClientSession.Username & "," & oClientSession.State.ToString() & "," & oClientSession.ComputerName & "," & oClientSession.StartTime & "," & oClientSession.ColorDepth & "," & oClientSession.ScreenResolution & "," & oClientSession.ConnectTime & "," & oClientSession.LoginTime & "," & oClientSession.DisconnectTime & "," & oClientSession.LastInputTime & "," & oClientSession.CurrentTime, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        End While

    End Sub

    ''' <summary>
    ''' Reloads the live sessions and compares them with the previous snapshot. A known session
    ''' whose state changed is logged as a logon or a disconnect. A known session whose station name
    ''' changed is logged as a take-control. An unknown session is logged as a connect, or as a
    ''' logon for session 0. EventState only decides whether the logoff pass below runs.
    ''' </summary>
    Private Shared Sub ProcessSystemEvent(ByVal EventState As Int32)
        TraceLog.TraceEvent("ProcessSystemEvent() Start ============================================================", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        ' The old snapshot is traced before the current table is cleared and reloaded.
        TraceClientSession(Common.colClientSessionBack, "colClientSessionBack::")

        ' Dispose of the current set of client sessions, but preserve the object instance.
        Common.colClientSession.Clear()

        ' Recreate the client sessions.
        LoadSessions(Common.hServer, Common.colClientSession)

        ' Trace of the freshly loaded table, for comparison with the old snapshot traced above.
        TraceClientSession(Common.colClientSession, "colClientSession::")
        Common.oLogonArray.Trace("oLogonArray::")

        Dim bGoToLogOn As Boolean
        Dim oDictionaryEntry As IDictionaryEnumerator
        Dim oClientSession As ClientSession

        oDictionaryEntry = Common.colClientSession.GetEnumerator()
        While (oDictionaryEntry.MoveNext())
            oClientSession = CType(oDictionaryEntry.Value, ClientSession)

            ' A known session ID. It is compared with its previous copy by state, and otherwise by
            ' station name.
            If Common.colClientSessionBack.ContainsKey(oClientSession.SessionID) Then
                'Existing session -> Different state
                If Common.colClientSessionBack.Item(oClientSession.SessionID).State <> oClientSession.State Then
                    ' Only changes to Active or to Disconnected are logged. Moves to any other
                    ' state write nothing.
                    Select Case oClientSession.State
                        Case WTS_CONNECTSTATE_CLASS.WTSActive
                            With oClientSession
                                ' Keeps Common.oLogonArray in step. An entry for the same station
                                ' and IP that carries this session ID is removed, because its
                                ' logon has now arrived. An entry with another ID, or no entry at
                                ' all, leads to an Add for this session.
                                If Common.oLogonArray.Exists(.WinStationName, .ClientIpAddress) Then
                                    If Common.oLogonArray.Item(.WinStationName, .ClientIpAddress).SessionID = .SessionID Then
                                        Common.oLogonArray.Remove(.WinStationName, .ClientIpAddress)
                                    Else
                                        Common.oLogonArray.Add(.SessionID, .WinStationName, .ClientIpAddress)
                                    End If
                                Else
                                    Common.oLogonArray.Add(.SessionID, .WinStationName, .ClientIpAddress)
                                End If
                            End With
                            Logger_LogOn(oClientSession)

                        Case WTS_CONNECTSTATE_CLASS.WTSDisconnected
                            ' With VB string comparison, an empty user name also counts as
                            ' Nothing. In that case the current copy is logged. Otherwise the
                            ' previous copy is logged, which still holds the user's details.
                            If oClientSession.Username = Nothing Then
                                Logger_Disconnect(oClientSession)
                            Else
                                Logger_Disconnect(CType(Common.colClientSessionBack.Item(oClientSession.SessionID), ClientSession))
                            End If

                    End Select
                Else
                    'Take Control
                    If Common.colClientSessionBack.Item(oClientSession.SessionID).WinStationName <> oClientSession.WinStationName Then
                        ' The same session ID now shows another station name. The previous and
                        ' current copies are both logged, and bGoToLogOn skips the logoff pass for
                        ' this whole event.
                        Logger_TakeControl(oClientSession, CType(Common.colClientSessionBack.Item(oClientSession.SessionID), ClientSession))
                        If Common.oLogonArray.Exists(oClientSession.WinStationName, oClientSession.ClientIpAddress) Then
                            Common.oLogonArray.Remove(oClientSession.WinStationName, oClientSession.ClientIpAddress)
                        End If
                        bGoToLogOn = True
                    End If
                End If
            Else
                'New Session or LogOn session
                If oClientSession.SessionID = 0 And oClientSession.State = WTS_CONNECTSTATE_CLASS.WTSActive Then
                    ' A new session 0 that is active is logged as a logon. If the old snapshot had
                    ' a session with the same station name and IP, its pending logon-array entry
                    ' is also removed.
                    If ExistsClientSessionBack(oClientSession.WinStationName, oClientSession.ClientIpAddress) Then
                        Logger_LogOn(oClientSession)
                        If Common.oLogonArray.Exists(oClientSession.WinStationName, oClientSession.ClientIpAddress) Then
                            Common.oLogonArray.Remove(oClientSession.WinStationName, oClientSession.ClientIpAddress)
                        End If
                    Else
                        Logger_LogOn(oClientSession)
                    End If
                Else
                    ' Any other new session is recorded in the logon array and logged as a
                    ' connect.
                    Common.oLogonArray.Add(oClientSession.SessionID, oClientSession.WinStationName, oClientSession.ClientIpAddress)
                    Logger_Connect(oClientSession)
                End If
            End If

        End While

        ' Logoff pass, only for logoff and delete events. Example: with the old snapshot {1, 2}
        ' and the fresh list {1}, session 2 is logged off and removed from the logon array.
        If Not bGoToLogOn Then
            'Session LogOff
            If EventState = WTS_Api.WTS_EVENT_LOGOFF Or EventState = WTS_Api.WTS_EVENT_DELETE Then
                TraceLog.TraceEvent("ProcessSystemEvent(WTS_EVENT_LOGOFF)", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                oDictionaryEntry = Common.colClientSessionBack.GetEnumerator()
                While (oDictionaryEntry.MoveNext())
                    oClientSession = CType(oDictionaryEntry.Value, ClientSession)
                    If Not Common.colClientSession.ContainsKey(oClientSession.SessionID) Then
                        Logger_LogOff(oClientSession)
                        Common.oLogonArray.Remove(oClientSession.WinStationName, oClientSession.ClientIpAddress)
                    End If
                End While
            End If
        End If

        ' Hashtable.Clone gives a new table holding the same ClientSession objects. The console's
        ' reference must be reassigned, or it would keep showing the old table.
        Common.colClientSessionBack = CType(Common.colClientSession.Clone, Hashtable)
        Common.gRemotingMain.ClientSessions = Common.colClientSessionBack
        TraceLog.TraceEvent("ProcessSystemEvent() End   ============================================================", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
    End Sub

    ''' <summary>
    ''' Linear scan of the old snapshot, using late-bound member access on each value. It returns
    ''' True at the first entry whose station name and client IP both match, and otherwise falls off
    ''' the end with the default False.
    ''' </summary>
    Private Shared Function ExistsClientSessionBack(ByVal WinStationName As String, ByVal ClientIpAddress As String) As Boolean
        Dim oDictionaryEntry As IDictionaryEnumerator

        oDictionaryEntry = Common.colClientSessionBack.GetEnumerator()
        While (oDictionaryEntry.MoveNext())
            If oDictionaryEntry.Value.WinStationName = WinStationName And oDictionaryEntry.Value.ClientIpAddress = ClientIpAddress Then
                Return True
            End If

        End While
    End Function

    ''' <summary>
    ''' Writes two entries: the previous copy under one connect type and the current copy as the
    ''' take-control.
    ''' </summary>
    Private Shared Sub Logger_TakeControl(ByVal oClientSession As ClientSession, ByVal oClientSessionBack As ClientSession)
        TraceLog.TraceEvent("Logger_TakeControl()...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        TraceLog.TraceEvent(oClientSession.Username & " session is now controlled by remote client IP: " & oClientSession.ClientIpAddress, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        Common.gLogger.Trace(oClientSessionBack, LogType.vbLogTS_SessionConnectOk4)
        Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionConnectOk_TakeControl)
    End Sub

    ''' <summary>
    ''' Registers the TCP connection before logging. StartTime is stamped after the entry is
    ''' written, and because the snapshot clone shares this object, the snapshot keeps that time.
    ''' </summary>
    Private Shared Sub Logger_Connect(ByVal oClientSession As ClientSession)
        TraceLog.TraceEvent("Logger_Connect()...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Common.gTCPConn.NewTerminalServerConn(oClientSession.ClientIpAddress, oClientSession.SourceIpAddress, oClientSession.SourcePort)
        TraceLog.TraceEvent("Connection established with remote client IP: " & oClientSession.SourceIpAddress & " (" & oClientSession.ClientIpAddress & ")", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionConnectOk)
        oClientSession.StartTime = Now()
    End Sub

    Private Shared Sub Logger_LogOn(ByVal oClientSession As ClientSession)
        TraceLog.TraceEvent("Logger_LogOn()...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionLogOn_Ok)
    End Sub

    Private Shared Sub Logger_Disconnect(ByVal oClientSession As ClientSession)
        TraceLog.TraceEvent("Logger_Disconnect()...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionDisconnect_Ok)
    End Sub

    ''' <summary>
    ''' Picks the log type from the missing data. No user name (Nothing or empty) gives the
    ''' disconnect variant. A user but no station name gives the take-control variant. Anything else
    ''' is a plain logoff.
    ''' </summary>
    Private Shared Sub Logger_LogOff(ByVal oClientSession As ClientSession)
        TraceLog.TraceEvent("Logger_LogOff()...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        If oClientSession.Username = Nothing Then
            Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionLogOff_Disconnect_Ok)
        ElseIf oClientSession.WinStationName = Nothing Then
            Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionLogOff_TakeControl_Ok)
        Else
            Common.gLogger.Trace(oClientSession, LogType.vbLogTS_SessionLogOff_Ok)
        End If
    End Sub

    ''' <summary>
    ''' Fills the startup baseline into colClientSessionBack, the same table the remoting object was
    ''' given, and writes one listing entry per session according to its state.
    ''' </summary>
    Private Sub LogConnectedSessions()
        TraceLog.TraceEvent("LogConnectedSessions() Start ============================================================", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        ' TCP connections are refreshed before the sessions are loaded.
        Common.gTCPConn.Update_Connections()

        ' Recreate the client sessions.
        LoadSessions(Common.hServer, Common.colClientSessionBack)

        TraceClientSession(Common.colClientSessionBack, "LogConnectedSessions::")
        Dim oDictionaryEntry As IDictionaryEnumerator
        Dim oClientSession As ClientSession

        oDictionaryEntry = Common.colClientSessionBack.GetEnumerator()
        While (oDictionaryEntry.MoveNext())
            oClientSession = CType(oDictionaryEntry.Value, ClientSession)
            ' WTSDown sessions never get here because LoadSessions skips them. Any state other
            ' than the three listed is only traced as a warning.
            Select Case oClientSession.State
                Case WTS_CONNECTSTATE_CLASS.WTSConnected
                    Common.gLogger.Trace(oClientSession, LogType.vbLogTS_ListSessionConnected)
                Case WTS_CONNECTSTATE_CLASS.WTSActive
                    Common.gLogger.Trace(oClientSession, LogType.vbLogTS_ListSessionActive)
                Case WTS_CONNECTSTATE_CLASS.WTSDisconnected
                    Common.gLogger.Trace(oClientSession, LogType.vbLogTS_ListSessionDisconnected)
                Case Else
                    TraceLog.TraceEvent("LogConnectedSessions::myClientSession.State = " & oClientSession.State.ToString(), 10, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
            End Select
        End While

        TraceLog.TraceEvent("LogConnectedSessions() End   ============================================================", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
    End Sub

    ''' <summary>
    ''' Enumerates the sessions on hServer and adds one ClientSession per accepted session, keyed by
    ''' session ID. The caller must pass an empty table, because Hashtable.Add throws on a duplicate
    ''' key. ProcessSystemEvent clears its table first, and OnStart creates a fresh one.
    ''' </summary>
    Private Shared Sub LoadSessions(ByVal hServer As Int32, _
        ByVal colClientSession As Hashtable)


        ' Set by WTSEnumerateSessions to the number of entries in the returned list.
        Dim NumSessionsRead As Int32

        Dim oClientSession As ClientSession

        Dim NumSessionStates As Int32
        Dim ListSessionID As Int32
        Dim ListSessionInfo As Int32
        Dim SessionEntry As WTS_Api.WTS_SESSION_INFO
        Dim WTSConnectState As WTS_CONNECTSTATE_CLASS

        Const WTS_CURRENT_SESSION As Int32 = 0

        ' Retrieve list of sessions.
        If WTS_Api.WTSEnumerateSessions(hServer, WTS_CURRENT_SESSION, 1, ListSessionInfo, NumSessionsRead) <> 0 Then

            ' Want to loop for same number as enumeration done above returned.
            ListSessionID = ListSessionInfo

            ' Walks the returned list as consecutive structures. Example: with three sessions and
            ' a structure size s, reads happen at base, base + s and base + 2s.
            For NumSessionStates = 1 To NumSessionsRead
                ' Copies one entry from the current address into SessionEntry, so its fields can
                ' be read as managed values.
                Call WTS_Api.CopyMemorySessionsInfo(SessionEntry, ListSessionID, Len(SessionEntry))

                ' Entries with this ID are skipped entirely, and no ClientSession is built for
                ' them.
                If SessionEntry.SessionId <> 65536 Then ' If not current session...

                    ' Create new Client Session object and contruct based on information.
                    oClientSession = New ClientSession
                    With oClientSession
                        .SessionID = SessionEntry.SessionId
                        .State = CType(SessionEntry.State, WTS_CONNECTSTATE_CLASS)
                        .WinStationName = WTS_Api.GetStringFromLP(SessionEntry.pWinStationName)
                        .ComputerName = GetSessionInformationStringItem(SessionEntry.SessionId, WTS_Api.WTS_INFO_CLASS.WTSClientName)
                        .Username = GetSessionInformationStringItem(SessionEntry.SessionId, WTS_Api.WTS_INFO_CLASS.WTSUserName)
                        ' Nothing when the session has no IPv4 client address.
                        .ClientIpAddress = GetSessionInformationClientAddressItem(SessionEntry.SessionId)
                        .ClientDirectory = GetSessionInformationStringItem(SessionEntry.SessionId, WTS_Api.WTS_INFO_CLASS.WTSClientDirectory)

                        .ConnectTime = WTS_Api.GetWTS_Time(hServer, SessionEntry.SessionId, WTS_Api.GetWTS_TimeEnum.ConnectTimeGT)
                        .CurrentTime = WTS_Api.GetWTS_Time(hServer, SessionEntry.SessionId, WTS_Api.GetWTS_TimeEnum.CurrentTimeGT)
                        .LoginTime = WTS_Api.GetWTS_Time(hServer, SessionEntry.SessionId, WTS_Api.GetWTS_TimeEnum.LoginTimeGT)
                        .LastInputTime = WTS_Api.GetWTS_Time(hServer, SessionEntry.SessionId, WTS_Api.GetWTS_TimeEnum.LastInputTimeGT)
                        .DisconnectTime = WTS_Api.GetWTS_Time(hServer, SessionEntry.SessionId, WTS_Api.GetWTS_TimeEnum.DisconnectTimeGT)

                        ' Session 0 with no client address (Nothing or empty) is treated as the
                        ' local console: both addresses become loopback and the computer name
                        ' becomes this machine's name.
                        If .SessionID = 0 And .ClientIpAddress = Nothing Then
                            .ClientIpAddress = "127.0.0.1"
                            .SourceIpAddress = "127.0.0.1"
                            .ComputerName = Environment.MachineName
                        End If

                        ' Session 0 with no user is marked WTSDown so the Select below skips it.
                        If .SessionID = 0 And .Username = Nothing Then
                            .State = WTS_CONNECTSTATE_CLASS.WTSDown
                        End If

                        WTSConnectState = .State
                    End With

                    ' Down sessions are skipped with a trace. Any other session is kept only if it
                    ' has a client address, so a session without an IPv4 client address is never
                    ' added.
                    Select Case WTSConnectState     ' Ignore Connection entries that are extraneous.
                        Case WTS_CONNECTSTATE_CLASS.WTSDown
                            TraceLog.TraceEvent("LoadSessions::Skipping SessionID = " & oClientSession.SessionID & ", oClientSession.State = " & oClientSession.State.ToString, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        Case Else
                            ' No Client address, so was not created by a user logged on terminal.
                            If oClientSession.ClientIpAddress <> Nothing Then
                                colClientSession.Add(SessionEntry.SessionId, oClientSession)
                            End If
                    End Select
                End If

                ' Advances to the next entry by the size of one structure.
                ListSessionID = ListSessionID + Len(SessionEntry)

            Next NumSessionStates


            ' Free session information structure.
            Call WTS_Api.WTSFreeMemory(ListSessionInfo)

        End If

    End Sub

    ''' <summary>
    ''' Returns the client address as dotted text when the address family is 2. It returns Nothing
    ''' when the query fails or the family is anything else.
    ''' </summary>
    Private Shared Function GetSessionInformationClientAddressItem(ByVal SessionID As Int32) As String

        Dim BytesReturned As Int32
        Dim ClientAddressEntry As WTS_Api.WTS_CLIENT_ADDRESS
        Dim Buffer As Int32
        Dim Temp As String

        If WTS_Api.WTSQuerySessionInformation(Common.hServer, SessionID, WTS_Api.WTS_INFO_CLASS.WTSClientAddress, Buffer, BytesReturned) <> 0 Then
            ' The returned buffer is copied into the structure before it is freed below.
            WTS_Api.CopyMemoryClientAddress(ClientAddressEntry, Buffer, Len(ClientAddressEntry))

            ' Check for only IP address type.
            If ClientAddressEntry.AddressFamily = 2 Then   ' 2 = AF_INET
                ' Joins four address fields with dots, in this order.
                Temp = ClientAddressEntry.Address_2 & "." & ClientAddressEntry.Address_3 & "." & ClientAddressEntry.Address_4 & "." & ClientAddressEntry.Address_5
            End If

            ' All returned memory must be free by this API.
            Call WTS_Api.WTSFreeMemory(Buffer)
        End If

        Return Temp
    End Function

    ''' <summary>
    ''' Returns the requested text item for the session, or Nothing when the query fails. The text
    ''' is copied out before the buffer is freed, so the returned string does not depend on that
    ''' buffer.
    ''' </summary>
    Private Shared Function GetSessionInformationStringItem(ByVal SessionID As Int32, ByVal WTSInfoClass As WTS_Api.WTS_INFO_CLASS) As String
        Dim BytesReturned As Int32
        Dim Buffer As Int32
        Dim Temp As String

        If WTS_Api.WTSQuerySessionInformation(Common.hServer, SessionID, WTSInfoClass, _
            Buffer, BytesReturned) <> 0 Then

            Temp = WTS_Api.GetStringFromLP(Buffer)

            ' All returned memory must be free by this API.
            Call WTS_Api.WTSFreeMemory(Buffer)

        End If

        Return Temp
    End Function

    ''' <summary>
    ''' Scans every process on the server and adds to oClientSession.Processes those belonging to
    ''' SessionID, skipping any whose process ID is 0. It uses the same pointer walk and memory
    ''' release as LoadSessions. Debug.Write has effect only in debug builds.
    ''' </summary>
    Private Sub GetProcess(ByVal hServer As Int32, ByVal SessionID As Int32, ByVal oClientSession As ClientSession)
        Debug.Write("GetProcess() -> SessionID = " & SessionID)

        Dim NumProcessesRead As Int32 ' Must be set to number of sessions to be read.
        Dim i As Int32
        Dim ListProcessInfo As Int32
        Dim ListProcess As Int32
        Dim ProcessEntry As WTS_Api.WTS_PROCESS_INFO

        ' Retrieve list of processes.
        If WTS_Api.WTSEnumerateProcesses(hServer, 0, 1, ListProcessInfo, NumProcessesRead) <> 0 Then

            ' Want to loop for same number as enumeration done above returned.
            ListProcess = ListProcessInfo

            For i = 1 To NumProcessesRead
                Call WTS_Api.CopyMemoryProcessInfo(ProcessEntry, ListProcess, Len(ProcessEntry))
                If ProcessEntry.SessionId = SessionID Then
                    If ProcessEntry.ProcessID = 0 Then
                    Else
                        oClientSession.Processes.Add( _
                            New Process(ProcessEntry.ProcessID, WTS_Api.GetStringFromLP(ProcessEntry.pProcessName), _
                            WTS_Api.GetUserName(ProcessEntry.pUserSid)))
                    End If
                End If
                ' Advances to the next process entry by the size of one structure.
                ListProcess = ListProcess + Len(ProcessEntry)
            Next i

            ' Free process information structure.
            Call WTS_Api.WTSFreeMemory(ListProcessInfo)

        End If
    End Sub

    ''' <summary>
    ''' Reads the licence and stores its status and licence type for CheckLicenseMode and the
    ''' timers. Every refusal throws a VB6Exception with its own code. The product ID is stored only
    ''' when the licence is accepted, and the error reports send it.
    ''' </summary>
    Private Sub CheckLicenseProc()

        Dim vLicense As New ZalveDor.License.Main(ZalveDor.License.Main.ProductIdEnum.isSolidAudit_TS, "XXX", Nothing)

        Common.LicenseInfo.Status = vLicense.Status
        Common.LicenseInfo.LicenseQty = vLicense.LicenseQty

        Select Case Common.LicenseInfo.Status
            ' Both of these states are refused with the same code and message.
            Case StatusEnum.isWaitingAuthFloppyDiskSE, StatusEnum.isNotInitializedSE
                Throw New VB6Exception(666, Common.g_MainResource.Res.GetString("Message.License.NotInitialized"))
            Case StatusEnum.isBlockedSE
                Throw New VB6Exception(667, Common.g_MainResource.Res.GetString("Message.License.Blocked"))
            Case StatusEnum.isChangedCuidSE
                Throw New VB6Exception(668, Common.g_MainResource.Res.GetString("Message.License.ChangedCuid"))
            Case StatusEnum.isLicensedSE
                TraceLog.TraceEvent("oLicense.Status->isLicensedSE", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            Case StatusEnum.isTrialModeSE
                TraceLog.TraceEvent("oLicense.Status->isTrialModeSE", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            Case StatusEnum.isOutOfTrialSE
                TraceLog.TraceEvent("oLicense.Status->isOutOfTrialSE", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                ' An expired trial is traced and then refused with code 670, the same code
                ' TrialCounter_Timer uses.
                Throw New VB6Exception(670, Common.g_MainResource.Res.GetString("Message.License.isOutOfTrialSE"))
            Case Else
                Throw New VB6Exception(669, Common.g_MainResource.Res.GetString("Message.Service.InternaError"))
        End Select

        Common.LicenseInfo.ProductId = vLicense.ProductId

    End Sub

#Region " ReportClientsErrToMasterServer "
    ''' <summary>
    ''' Wraps the report so a failure is reported as coming from the timer, and the licence thread's
    ''' tick carries on with its other checks.
    ''' </summary>
    Private Sub ReportClientsErrToMasterServer_Timer()
        TraceLog.TraceEvent("ReportClientsErrToMasterServer_Timer...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        Try
            ReportClientsErrToMasterServer()

        Catch ex As Exception
            ExceptionHandler.HandleException(ex, "SolidAuditTS.ReportClientsErrToMasterServer_Timer", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Sends every error-log row returned by ErrorLog_F to the master server, one call per row, and
    ''' then marks the rows that were sent as reported.
    ''' </summary>
    Private Sub ReportClientsErrToMasterServer()

        If Not bSkipErrorReport Then

            Dim reader As OleDb.OleDbDataReader = Nothing
            Dim mMasterServerConn As ZalveDor.MasterServer.Conn.Main
            Dim colErrorLog As New Collection
            Try
                With Common.gMainDatalayer
                    reader = .ErrorLog_F(0, 0, 0)
                    ' The master server is connected to only when there is at least one row to
                    ' send.
                    If reader.HasRows Then

                        mMasterServerConn = New ZalveDor.MasterServer.Conn.Main("XXX")

                        TraceLog.TraceEvent(vbTab & "Connecting to Master Server...", 2, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        mMasterServerConn.Connect()

                        Do While reader.Read

                            TraceLog.TraceEvent(vbTab & "Reporting to Master Server...", 2, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                            With mMasterServerConn
                                ' Each report gets a new GUID as its ID, so a row that is sent
                                ' again later goes out under a different ID.
                                Dim vId_ErrorLog As String = System.Guid.NewGuid.ToString
                                Dim vProductId As String = Common.LicenseInfo.ProductId
                                Dim vId_ProductType As Int32 = Common.cnProductType
                                Dim vId_ProductSubType As Int32 = CType(reader.Item("Id_ProductSubType"), Int32)
                                Dim vId_ErrorType As Int32 = CType(reader.Item("Id_ErrorType"), Int32)
                                Dim vDateTime As Date = CType(reader.Item("DateTime"), Date)
                                Dim vNumber As Int32 = CType(reader.Item("Number"), Int32)
                                ' Nullable columns go through Common.ParseNull, while the others
                                ' are cast directly.
                                Dim vDescription As String = Common.ParseNull(reader.Item("Description"))
                                Dim vErrorProcedure As String = CType(reader.Item("ErrorProcedure"), String)
                                Dim vErrorSource As String = CType(reader.Item("ErrorSource"), String)
                                Dim vAppVersion As String = CType(reader.Item("AppVersion"), String)
                                Dim vComments As String = Common.ParseNull(reader.Item("Comments"))
                                Dim vCPU As String = CType(reader.Item("CPU"), String)
                                Dim vMemory As Int32 = CType(reader.Item("Memory"), Int32)
                                Dim vOS As String = Common.ParseNull(reader.Item("OS"))

                                .ReportError(vId_ErrorLog, vProductId, vId_ProductType, vId_ProductSubType, vId_ErrorType, vDateTime, vNumber, vDescription, vErrorProcedure, _
                                    vErrorSource, vAppVersion, vComments, vCPU, vMemory, vOS, CType(Common.ParseNull(reader.Item("IPAddress")), String), CType(reader.Item("InternetExplorer"), String), CType(reader.Item("MachineName"), String), _
                                    CType(reader.Item("Username"), String), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End With
                            ' A row's ID is recorded only after its ReportError call returns, so
                            ' only rows actually sent are marked.
                            colErrorLog.Add(CType(reader.Item("Id"), Int32))

                        Loop
                        reader.Close()

                    Else
                        TraceLog.TraceEvent(vbTab & "No errors to report to Master Server...", 2, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    End If

                End With

            Catch ex As System.Net.Sockets.SocketException
                If Not reader Is Nothing Then
                    reader.Close()
                End If
                ExceptionHandler.HandleException(ex, "SolidAuditTS.ReportClientsErrToMasterServer", ex.ErrorCode, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
            Catch ex As Exception
                If Not reader Is Nothing Then
                    reader.Close()
                End If
                ExceptionHandler.HandleException(ex, "SolidAuditTS.ReportClientsErrToMasterServer", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
            Finally
                If Not reader Is Nothing Then
                    reader.Close()
                End If

                ' Marking happens in Finally, so rows sent before a failure are still marked.
                ' Example: with five rows, if the call for the third throws, rows 1 and 2 are
                ' marked and rows 3 to 5 are sent on a later 300-second tick.
                If colErrorLog.Count > 0 Then
                    TraceLog.TraceEvent(vbTab & "Marking as Reported to Server...", 2, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    Dim Id_ErrorLog As Int32
                    For Each Id_ErrorLog In colErrorLog
                        MarkReportedToServer(Id_ErrorLog)
                    Next
                End If

                ' Disconnects only when a connection was created and is still open.
                If Not mMasterServerConn Is Nothing Then
                    If mMasterServerConn.Connected Then
                        TraceLog.TraceEvent(vbTab & "Disconnecting from Master Server...", 2, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        mMasterServerConn.Disconnect()
                    End If
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Marks one row as reported. A failure is reported here, so the loop in
    ''' ReportClientsErrToMasterServer goes on to the next ID.
    ''' </summary>
    Private Sub MarkReportedToServer(ByVal Id_ErrorLog As Int32)
        Try
            Common.gMainDatalayer.ErrorLog_UPReportedToMaster(CType(Id_ErrorLog, String), True)

        Catch ex As Exception
            ExceptionHandler.HandleException(ex, "SolidAuditTS.MarkReportedToServer", 666999, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
        End Try
    End Sub

#End Region

#Region " Licence timers "
    ''' <summary>
    ''' Uses up Minutes of the trial; once the trial is over the refusal is reported and the service
    ''' stops itself.
    ''' </summary>
    Private Sub TrialCounter_Timer(ByVal Minutes As Integer)
        TraceLog.TraceEvent("TrialCounter_Timer(" & Minutes & ")...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        Dim vLicense As New ZalveDor.License.Main(ZalveDor.License.Main.ProductIdEnum.isSolidAudit_TS, "XXX", Nothing)
        ' True from UpdateTrialPeriod is taken as the end of the trial.
        If vLicense.UpdateTrialPeriod(Minutes) Then
            Common.LicenseInfo.Status = StatusEnum.isOutOfTrialSE
            ' The console's copy of the status is updated before the service stops, so the console
            ' sees the expired state.
            Common.gRemotingMain.StatusLicense = Common.LicenseInfo.Status
            ExceptionHandler.HandleException(New VB6Exception(670, Common.g_MainResource.Res.GetString("Message.License.isOutOfTrialSE")), "SolidAuditTS.TrialCounter_Timer", 670, ExceptionHandler.ErrorTypeEnum.Fatal, Nothing)
            StopMe()
        End If
    End Sub

    ''' <summary>
    ''' Asks the master server for the licence status (a refusal is reported and the service goes on),
    ''' then reads the stored status again. Anything but licensed or in trial stops the service.
    ''' </summary>
    Private Sub CheckLicenseStatusToMasterServer_Timer()
        TraceLog.TraceEvent("CheckLicenseStatusToMasterServer_Timer...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        Dim vLicense As New ZalveDor.License.Main(ZalveDor.License.Main.ProductIdEnum.isSolidAudit_TS, "XXX", Nothing)
        Try
            ' The second argument tells the master server whether the service is currently in
            ' trial mode.
            vLicense.StatusMaster(StatusMasterEnum.ProductActivateIdStatus, Common.LicenseInfo.Status = StatusEnum.isTrialModeSE)
        Catch ex As Exception
            ExceptionHandler.HandleException(ex, "SolidAuditTS.CheckLicenseStatusToMasterServer_Timer", 666999, ExceptionHandler.ErrorTypeEnum.Warning, Nothing)
        End Try

        ' The status is read again even when StatusMaster threw, so the licence object's stored
        ' status decides what happens next.
        Common.LicenseInfo.Status = vLicense.Status
        Common.LicenseInfo.LicenseQty = vLicense.LicenseQty
        Common.gRemotingMain.StatusLicense = Common.LicenseInfo.Status
        TraceLog.TraceEvent("oLicense.Status->" & Common.LicenseInfo.Status.ToString, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

        ' Example: a blocked or expired status fails both comparisons and the service stops
        ' itself.
        If Common.LicenseInfo.Status <> StatusEnum.isLicensedSE And Common.LicenseInfo.Status <> StatusEnum.isTrialModeSE Then
            TraceLog.TraceEvent("Licence no longer valid (" & Common.LicenseInfo.Status.ToString & "), stopping the service...", 1, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
            StopMe()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Scans the start arguments for "-trace N". A numeric N above 0 and up to 10 starts tracing at
    ''' that level, and the result is False. A missing or invalid N ends the scan with True.
    ''' </summary>
    Private Function ParseStartupParameters(ByRef arg() As String) As Boolean
        'Enable Tracing

        Dim StrLcase As String
        Dim StrValueLcase As String

        Dim StartTraceValue As Boolean
        Dim StartTraceAllowed As Boolean
        ' With an empty argument array, UBound is -1, so the loop does not run and the result is
        ' False.
        For i As Int32 = 0 To UBound(arg)
            StrLcase = LCase(arg(i))
            Select Case StrLcase
                Case "-trace"
                    ' Once tracing has started, any later "-trace" is ignored.
                    If Not StartTraceAllowed Then
                        If i < (UBound(arg)) Then
                            StrValueLcase = arg(i + 1)
                            If IsNumeric(StrValueLcase) Then
                                ' CByte rounds half to even. Example: "2.5" is in range and starts
                                ' tracing at level 2, while "20" fails the range check and the
                                ' scan returns True.
                                If CDbl(StrValueLcase) > 0 And CDbl(StrValueLcase) <= 10 Then
                                    ' The value StartTrace returns is passed straight to
                                    ' FileClose.
                                    FileClose(TraceLog.StartTrace(CByte(StrValueLcase)))
                                    StartTraceAllowed = True
                                End If
                            End If
                        End If
                        If Not StartTraceAllowed Then
                            StartTraceValue = True
                            Exit For
                        End If
                    End If
            End Select
        Next

        Return StartTraceValue
    End Function

End Class
