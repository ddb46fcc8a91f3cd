' Turns terminal-session events into audit records: Trace resolves a description for the event,
' then hands one shared timestamp to the database writer and the text logger. The database path
' finds or creates a connection row per session and appends event rows, login data and end dates
' according to the event number. Connection IDs touched in this run are kept in oConnections so
' DB_Integrity can later close every row the data layer reports that the run never saw. StartLog
' must run before Trace records anything, and StopLog switches recording off again.
Imports SolidAuditTS.Remoting.Main

Public Class Logger
    Dim mTextLogger As New TextLogger.TextLogger
    ''' <summary>
    ''' Column separator for TextTrace lines, tab by default; public so callers can change it.
    ''' </summary>
    Public SeparatorChar As Char = vbTab
    ''' <summary>
    ''' Gate for Trace: set by StartLog, cleared by StopLog; while False every event is dropped.
    ''' </summary>
    Private TraceStarted2Log As Boolean
    ''' <summary>
    ''' Connection IDs found or written since the last DB_Integrity, each stored with its string
    ''' form as key.
    ''' </summary>
    Private oConnections As New Collection

    ''' <summary>
    ''' Only an IOException from starting the text logger is caught and reported; the flag is still
    ''' set afterwards, so database tracing starts even when the text log could not.
    ''' </summary>
    Public Sub StartLog()
        If Common.gRemotingMain.EventLoggerMode(EventLoggerTypeEnum.TextLoggerELT) Then
            Try
                StartModule(EventLoggerTypeEnum.TextLoggerELT)
            Catch ex As System.IO.IOException
                TraceLog.TraceEvent("Failed to Start module: Text Logger Skipped...", 5, TraceLog.EventTypeEnum.vbLogEventTypeError)
                ExceptionHandler.HandleException(ex, "Logger.StartLog")
            End Try
        Else
            TraceLog.TraceEvent("Skipped Start module: Text Logger...", 2, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
        End If

        TraceStarted2Log = True
    End Sub

    ''' <summary>
    ''' Mirrors StartLog; once the flag is cleared Trace ignores events until StartLog runs again.
    ''' </summary>
    Public Sub StopLog()
        If Common.gRemotingMain.EventLoggerMode(EventLoggerTypeEnum.TextLoggerELT) Then
            StopModule(EventLoggerTypeEnum.TextLoggerELT)
        Else
            TraceLog.TraceEvent("Skipped Stop module: Text Logger...", 2, TraceLog.EventTypeEnum.vbLogEventTypeWarning)
        End If

        TraceStarted2Log = False
    End Sub

    ''' <summary>
    ''' Only the text logger type is handled, any other value does nothing; PathToLog is assigned
    ''' before StartTextLogger so the logger starts on the configured path.
    ''' </summary>
    Public Sub StartModule(ByVal EventTypeLog As EventLoggerTypeEnum)
        Select Case EventTypeLog
            Case EventLoggerTypeEnum.TextLoggerELT
                TextLogger.TextLogger.PathToLog = Common.gRemotingMain.TextEventLoggerPath
                TraceLog.TraceEvent("Starting module: Text Logger...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                TextLogger.TextLogger.StartTextLogger()
                TraceLog.TraceEvent("Started module: Text Logger (Path: " & TextLogger.TextLogger.PathToLog & " )", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        End Select
    End Sub

    Public Sub StopModule(ByVal EventTypeLog As EventLoggerTypeEnum)
        Select Case EventTypeLog
            Case EventLoggerTypeEnum.TextLoggerELT
                TraceLog.TraceEvent("Stopping module: Text Logger...", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                mTextLogger.StopTextLogger()
                TraceLog.TraceEvent("Stopped module: Text Logger (Path: " & TextLogger.TextLogger.PathToLog & " )", 5, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the description once and takes one timestamp so the database and text records of an
    ''' event carry the same time and text; an exception escaping AccessTrace stops the text line
    ''' from being written.
    ''' </summary>
    Public Sub Trace(ByVal oClientSession As ClientSession, ByVal EventType As Integer)
        If TraceStarted2Log Then
            Dim Description As String = ParseEvent(EventType, oClientSession)
            Dim DateTime As Date = Now
            AccessTrace(DateTime, oClientSession, EventType, Description)
            SQLTrace(DateTime, oClientSession, EventType, Description)
            TextTrace(DateTime, oClientSession, EventType, Description)
        End If
    End Sub

    ''' <summary>
    ''' Linear scan of the 1-based Visual Basic Collection; the comparison is late-bound because
    ''' AccessId is Object, so an Integer ID matches a stored Integer of the same value.
    ''' </summary>
    Private Function ExistsConnection(ByVal AccessId As Object) As Boolean
        Dim i As Integer
        For i = 1 To oConnections.Count
            If oConnections.Item(i) = AccessId Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Closes every connection row returned by ConnectionIntegrity_F whose ID this run has not
    ''' recorded: each gets end date Now and an event row carrying the resource text for EventId. If
    ''' the reader returns 5 and 8 and oConnections holds 8, only 5 is closed.
    ''' </summary>
    Public Sub DB_Integrity(ByVal EventId As Integer)
        Dim oData As System.Data.OleDb.OleDbDataReader
        oData = Common.gMainDatalayer.ConnectionIntegrity_F()
        ' Same resource key scheme as ParseEvent ("Event" plus the ID), but the placeholders are
        ' not replaced here.
        Dim ClosingDescription As String = Common.g_MainResource.Res.GetString("Event" & EventId)
        Dim ConnectionsToClose As New Collection
        While oData.Read()
            Dim Id As Integer = CInt(oData("Id"))
            If Not ExistsConnection(Id) Then
                ConnectionsToClose.Add(Id)
            End If
        End While

        ' IDs are gathered first and the reader is closed before any update runs, so no update
        ' happens while the result set is still open.
        oData.Close()

        For Each Connection As Integer In ConnectionsToClose
            TraceLog.TraceEvent("AccessTraceOnStart::EventType: " & EventId & " - AccessId = " & Connection, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            Common.gMainDatalayer.ConnectionEndDate_UP(Connection, Now)
            Common.gMainDatalayer.ConnectionEvents_A(Connection, Now, EventId, ClosingDescription)
        Next

        ' After the clear, a following call treats no ID as seen in this run.
        oConnections.Clear()
    End Sub

    ''' <summary>
    ''' Handles events 1004, 1005 and 1006: finds the session's existing connection row by session
    ''' ID, tells gTCPConn whether to mark an existing TCP connection or register a new one, and
    ''' creates a new row when no usable one is found (mAccessId 0). The resulting ID is recorded in
    ''' oConnections so DB_Integrity skips it.
    ''' </summary>
    Private Sub AccessTraceOnStart(ByVal DateTime As Date, ByVal oClientSession As ClientSession, ByVal EventType As Integer, ByVal Description As String)
        Dim mAccessId As Integer
        'If our events comes from the sessionconnect, sessiondisconnect or sessionlock we already have the data on
        Dim mConnectDate As Date
        Dim mWinStationName As String
        Dim mSourceIpAddress As String
        Dim mSourcePort As Integer
        Try
            Select Case EventType
                Case 1004 'SESSION CONNECT
                    ' Besides the ID, the lookup leaves the stored connect date, station name and
                    ' TCP source address and port in the locals; a nonzero ID counts as True in
                    ' the If below.
                    mAccessId = Common.gMainDatalayer.Connection1005_F(CStr(oClientSession.SessionID), mConnectDate, mWinStationName, mSourceIpAddress, mSourcePort)
                    If mAccessId Then
                        'YES! There exists an Access ID with a TCP connection
                        'MARK IT WITH USER
                        Common.gTCPConn.MarkTerminalServerConn(mSourceIpAddress, mSourcePort)
                    Else
                        'NO exists but right now
                        'Check if some connection must be created
                        Common.gTCPConn.NewTerminalServerConn(oClientSession.ClientIpAddress, oClientSession.SourceIpAddress, oClientSession.SourcePort)
                    End If
                    'UPDATE REPOSITORY Always
                    Common.oLogonArray.Add(oClientSession.SessionID, oClientSession.WinStationName, oClientSession.ClientIpAddress)
                    'SESSION DISCONNECT
                Case 1005
                    ' Same lookup and TCP marking as 1004, but the session is not added to
                    ' oLogonArray here.
                    mAccessId = Common.gMainDatalayer.Connection1005_F(CStr(oClientSession.SessionID), mConnectDate, mWinStationName, mSourceIpAddress, mSourcePort)
                    If mAccessId Then
                        'YES! There exists an Access ID with a TCP connection
                        'MARK IT WITH USER
                        Common.gTCPConn.MarkTerminalServerConn(mSourceIpAddress, mSourcePort)
                    Else
                        'NO exists but right now
                        'Check if some connection must be created
                        Common.gTCPConn.NewTerminalServerConn(oClientSession.ClientIpAddress, oClientSession.SourceIpAddress, oClientSession.SourcePort)
                    End If
                    If mAccessId Then
                        ' Connect date and login time are compared as formatted strings and
                        ' station names after trimming; if either differs, e.g. stored RDP-Tcp#4
                        ' against session RDP-Tcp#7, the stored row belongs to an earlier
                        ' connection.
                        If Not (mConnectDate.ToString = oClientSession.LoginTime.ToString And mWinStationName.Trim = oClientSession.WinStationName.Trim) Then
                            'If we are in this, It means we have a long time DISCONNECT
                            'And We're receiving a 1005
                            'But It's that a RDP connetion is open
                            TraceLog.TraceEvent("AccessTraceOnStart::EventType: 1005 BAD Integrity - ConnectionEndDate_UP with AccessId " & mAccessId & ", DisconnectTime = " & oClientSession.DisconnectTime, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                            ' A Date equal to Nothing is the default 1/1/0001, meaning no
                            ' disconnect time is known, and then the old row keeps no end date.
                            If oClientSession.DisconnectTime <> Nothing Then
                                Common.gMainDatalayer.ConnectionEndDate_UP(mAccessId, oClientSession.DisconnectTime)
                            End If
                            ' Resetting to 0 sends the flow into the insert below, so a fresh row
                            ' is made for the current connection.
                            mAccessId = 0
                            Common.gTCPConn.NewTerminalServerConn(oClientSession.ClientIpAddress, oClientSession.SourceIpAddress, oClientSession.SourcePort)
                        End If
                    End If
                    'SESSION LOCK
                Case 1006
                    Dim mEndDate As Date
                    ' This lookup returns the row's end date instead of TCP data; an end date
                    ' still at its default means the row is open.
                    mAccessId = Common.gMainDatalayer.Connection1006_F(CStr(oClientSession.SessionID), mConnectDate, mEndDate)
                    TraceLog.TraceEvent("AccessTraceOnStart::EventType: 1006 - AccessId " & mAccessId & ", mEndDate = " & mEndDate, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    If mAccessId Then
                        If mEndDate = Nothing Then
                            TraceLog.TraceEvent("AccessTraceOnStart::EventType: 1006 - ConnectionEndDate_UP with AccessId " & mAccessId & ", DisconnectTime = " & oClientSession.DisconnectTime, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                            If oClientSession.DisconnectTime <> Nothing Then
                                Common.gMainDatalayer.ConnectionEndDate_UP(mAccessId, oClientSession.DisconnectTime)
                                TraceLog.TraceEvent("AccessTraceOnStart::EventType: " & EventType & " - ConnectionEvents_A with AccessId " & mAccessId, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                                ' Only an open row gets its end date and a 1006 event here; a row
                                ' already ended gets neither.
                                Common.gMainDatalayer.ConnectionEvents_A(mAccessId, DateTime, EventType, Description)
                            End If
                        End If
                    End If
            End Select

            TraceLog.TraceEvent("AccessTraceOnStart::EventType: " & EventType & " - AccessId = " & mAccessId, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' Reached with 0 when no row was found or the 1005 check discarded it; the new row
            ' takes the session's own ConnectTime as connect time.
            If mAccessId = 0 Then
                TraceLog.TraceEvent("AccessTraceOnStart::EventType: " & EventType & " - Connection_A", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)

                Common.gMainDatalayer.Connection_A(mAccessId, _
                                                   oClientSession.ConnectTime, _
                                                   oClientSession.ClientIpAddress, _
                                                   oClientSession.WinStationName, _
                                                   oClientSession.Username, _
                                                   oClientSession.ComputerName, _
                                                   oClientSession.ColorDepth, _
                                                   oClientSession.ScreenResolution, _
                                                   oClientSession.EncryptionLevel, _
                                                   oClientSession.ClientType, _
                                                   oClientSession.ClientBuildNumber, _
                                                   oClientSession.ClientDirectory, _
                                                   oClientSession.SessionID, _
                                                   oClientSession.ConnectTime, _
                                                   oClientSession.DisconnectTime, _
                                                   oClientSession.LoginTime, _
                                                   oClientSession.LastInputTime, _
                                                   oClientSession.SourceIpAddress, _
                                                   oClientSession.SourcePort)

                TraceLog.TraceEvent("AccessTraceOnStart::EventType: " & EventType & " - ConnectionEvents_A with AccessId " & mAccessId, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Common.gMainDatalayer.ConnectionEvents_A(mAccessId, DateTime, EventType, Description)
                ' For 1006 the freshly inserted row is closed at once with the session's
                ' disconnect time.
                If EventType = 1006 Then
                    TraceLog.TraceEvent("AccessTraceOnStart::EventType: 1006 - ConnectionEndDate_UP with AccessId " & mAccessId & ", DisconnectTime = " & oClientSession.DisconnectTime, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    Common.gMainDatalayer.ConnectionEndDate_UP(mAccessId, oClientSession.DisconnectTime)
                End If
            End If
            ' The check prevents the duplicate-key error a second Add with the same string key
            ' would raise.
            If Not ExistsConnection(mAccessId) Then
                oConnections.Add(mAccessId, CStr(mAccessId))
            End If
        Catch ex As System.Data.OleDb.OleDbException
            ' Only database errors are caught; one raised before the end leaves the ID out of
            ' oConnections.
            ExceptionHandler.HandleException(ex, "SolidAuditTS.AccessTraceOnStart")
        End Try
    End Sub

    ''' <summary>
    ''' Writes any event to the database. With the data layer closed the event is traced as lost and
    ''' dropped; 1004 to 1006 go to AccessTraceOnStart; every other event finds its connection row,
    ''' creates one if none exists, appends an event row (except for 1008) and then applies login or
    ''' end-date updates by event number.
    ''' </summary>
    Private Sub AccessTrace(ByVal DateTime As Date, ByVal oClientSession As ClientSession, ByVal EventType As Integer, ByVal Description As String)
        If Common.gMainDatalayer.State = ConnectionState.Closed Then TraceLog.TraceEvent("AccessTrace::Fail lost info, database is closed", 1, TraceLog.EventTypeEnum.vbLogEventTypeWarning) : Exit Sub
        Select Case EventType
            Case 1004, 1005, 1006
                AccessTraceOnStart(DateTime, oClientSession, EventType, Description)
                Exit Sub
        End Select
        ' The lookups below run outside the Try, so any exception they raise leaves AccessTrace
        ' and Trace.
        Dim mConnection As Integer = 0
        Select Case EventType
            ' 1036 is found by session ID through Connection1006_F; it serves to identify the
            ' session's row, and the end-date step below skips it.
            Case 1036
                Dim mConnectTime As Date
                Dim mEndDate As Date
                mConnection = Common.gMainDatalayer.Connection1006_F(CStr(oClientSession.SessionID), mConnectTime, mEndDate)
                TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " gMainDatalayer.Connection1005_F Id= " & mConnection & _
                                                                     "  oClientSession.SessionID=" & oClientSession.SessionID, _
                                                                        10, _
                                                                        TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            Case Else
                ' 1007 on systems other than XP, and any event whose station name is Nothing or
                ' empty (a VB string compared with Nothing also matches ""), are found by session
                ' ID; all others by client IP and station name through Connection_F.
                If EventType = 1007 And Common.bIsWinXP = False Then
                    Dim mConnectTime As Date = #1/1/1900# '599266080000000000
                    Dim mWinStationName, mSourceIpAddress As String
                    Dim mSourcePort As Integer
                    mConnection = Common.gMainDatalayer.Connection1005_F(CStr(oClientSession.SessionID), mConnectTime, mWinStationName, mSourceIpAddress, mSourcePort)
                    TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " gMainDatalayer.Connection1005_F Id= " & mConnection & _
                                                                         "  oClientSession.SessionID=" & oClientSession.SessionID, _
                                                                            10, _
                                                                            TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    'la 1000 ahora solo aporta el WinstationName
                ElseIf oClientSession.WinStationName = Nothing Then
                    Dim mConnectTime As Date = #1/1/1900# '599266080000000000
                    Dim mWinStationName, mSourceIpAddress As String
                    Dim mSourcePort As Integer
                    mConnection = Common.gMainDatalayer.Connection1005_F(CStr(oClientSession.SessionID), mConnectTime, mWinStationName, mSourceIpAddress, mSourcePort)
                    TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " gMainDatalayer.Connection1005_F Id= " & mConnection, _
                                                                            10, _
                                                                            TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Else
                    mConnection = Common.gMainDatalayer.Connection_F(oClientSession.ClientIpAddress, oClientSession.WinStationName, Nothing, 0)
                    TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " gMainDatalayer.Connection_F Id= " & mConnection, _
                                                                            10, _
                                                                            TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                End If
        End Select

        Try
            ' No row found: one is inserted using the event time as connect time, unlike
            ' AccessTraceOnStart, which uses the session's ConnectTime.
            If mConnection = 0 Then
                'No existe mConnection nos lo babeamos
                TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " - Connection_A", _
                                    10, _
                                    TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Common.gMainDatalayer.Connection_A(mConnection, _
                                                   DateTime, _
                                                   oClientSession.ClientIpAddress, _
                                                   oClientSession.WinStationName, _
                                                   oClientSession.Username, _
                                                   oClientSession.ComputerName, _
                                                   oClientSession.ColorDepth, _
                                                   oClientSession.ScreenResolution, _
                                                   oClientSession.EncryptionLevel, _
                                                   oClientSession.ClientType, _
                                                   oClientSession.ClientBuildNumber, _
                                                   oClientSession.ClientDirectory, _
                                                   oClientSession.SessionID, _
                                                   oClientSession.ConnectTime, _
                                                   oClientSession.DisconnectTime, _
                                                   oClientSession.LoginTime, _
                                                   oClientSession.LastInputTime, _
                                                   oClientSession.SourceIpAddress, _
                                                   oClientSession.SourcePort)
            End If

            ' 1008 gets no event row; it only closes the connection in the Select below.
            If EventType <> 1008 Then
                TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " - ConnectionEvents_A with AccessId " & mConnection, _
                                   10, _
                                   TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Common.gMainDatalayer.ConnectionEvents_A(mConnection, _
                                                         DateTime, _
                                                         EventType, _
                                                         Description)
            End If


            Select Case EventType
                ' On XP, 1007 supplies the user name and login time; otherwise 1010 does, in the
                ' next case.
                Case 1007
                    If Common.bIsWinXP Then
                        'USERLOGIN EN WINDOWS XP ES EL DATO DE CONNECTIONUSERNAME
                        TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " - ConnectionUsername_UP with AccessId " & mConnection & ", username = " & oClientSession.Username, _
                                           10, _
                                           TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        Common.gMainDatalayer.ConnectionUsername_UP(mConnection, oClientSession.Username)

                        TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " - ConnectionLoginTime_UP with AccessId " & mConnection & ", LoginTime = " & oClientSession.LoginTime, _
                                           10, _
                                           TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        Common.gMainDatalayer.ConnectionLoginTime_UP(mConnection, oClientSession.LoginTime)
                    End If
                Case 1010
                    'USERLOGIN EN WINDOWS 2000 VA ANTES QUE EL CONNECTIONUSERNAME
                    TraceLog.TraceEvent("AccessTrace::EventType: 1010 - ConnectionUsername_UP with AccessId " & mConnection & ", username = " & oClientSession.Username, _
                                       10, _
                                       TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    Common.gMainDatalayer.ConnectionUsername_UP(mConnection, oClientSession.Username)

                    TraceLog.TraceEvent("AccessTrace::EventType: 1010 - ConnectionLoginTime_UP with AccessId " & mConnection & ", LoginTime = " & oClientSession.LoginTime, _
                                       10, _
                                       TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                    Common.gMainDatalayer.ConnectionLoginTime_UP(mConnection, oClientSession.LoginTime)
                ' 1008 and 1020 through 1040 end the connection at the event time; 1036 falls in
                ' that range but is excluded.
                Case 1008, 1020 To 1040
                    If EventType <> 1036 Then
                        '1036 Lo recibo para sacar el SessionID y conocer que usuario es
                        TraceLog.TraceEvent("AccessTrace::EventType: " & EventType & " - ConnectionEndDate_UP with AccessId " & mConnection & _
                                                                                           ", endate = " & DateTime, _
                                                                                            10, _
                                                                                            TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                        Common.gMainDatalayer.ConnectionEndDate_UP(mConnection, DateTime)
                    End If
            End Select

        Catch ex As System.Data.OleDb.OleDbException
            ExceptionHandler.HandleException(ex, "SolidAuditTS.AccessTrace")
        End Try

    End Sub

    Private Sub SQLTrace(ByVal DateTime As Date, ByVal oClientSession As ClientSession, ByVal EventType As Integer, ByVal Description As String)

    End Sub

    ''' <summary>
    ''' Writes one line: current date, event time to ten-thousandths of a second, session ID,
    ''' station name, event number and description, joined by SeparatorChar, e.g. date,
    ''' 14:03:07.1234, 2, RDP-Tcp#3, 1007 and the text, separated by tabs by default. The date part
    ''' is taken from Now, not from DateTime.
    ''' </summary>
    Private Sub TextTrace(ByVal DateTime As Date, ByVal oClientSession As ClientSession, ByVal EventType As Integer, ByVal Description As String)
        Dim sToLog As String


        sToLog = Now.Date & SeparatorChar & _
                 DateTime.ToString("HH:mm:ss.ffff") & SeparatorChar & _
                 CStr(oClientSession.SessionID) & SeparatorChar & _
                 oClientSession.WinStationName & SeparatorChar & _
                 EventType & SeparatorChar & _
                 Description

        mTextLogger.TextLoggerEvent(sToLog)
    End Sub

    ''' <summary>
    ''' Loads the resource string named "Event" plus the ID (1007 gives "Event1007") and substitutes
    ''' the session's user name and client IP for %Username% and %IP%; Replace compares
    ''' case-sensitively here, so %username% stays as written.
    ''' </summary>
    Public Function ParseEvent(ByVal EventId As Integer, ByVal oClientSession As ClientSession) As String
        Dim ParsedText As String = Common.g_MainResource.Res.GetString("Event" & EventId)

        ParsedText = Replace(ParsedText, "%Username%", oClientSession.Username)
        ParsedText = Replace(ParsedText, "%IP%", oClientSession.ClientIpAddress)

        Return ParsedText
    End Function
End Class
