''' <summary>
''' Writes timestamped trace lines to a numbered log file in the application folder, opening and
''' closing the file for each line. StartTrace chooses the file and the detail level on its first
''' call and writes a start banner. TraceEvent and TraceEvent2 drop lines whose level exceeds the
''' detail level, prefix the event type, and write only while the drive has more than 5120 free
''' bytes. StopTrace writes a footer and resets the started flag, so the next StartTrace chooses a
''' new file. PathToLog, SourceName, DetailLevel and TraceStarted2Log are state shared by every
''' routine in the module.
''' </summary>
Module TraceLog

    ''' <summary>
    ''' This is the default Level of TraceEvent, so lines logged without a level appear only when
    ''' the detail level is 10 or more.
    ''' </summary>
    Public Const MAX_DEPTH_DETAIL_LEVEL As Integer = 10

    Private PathToLog As String
    Private SourceName As String
    ''' <summary>
    ''' This is the ANSI entry point, and its 64-bit Long parameters receive byte counts.
    ''' </summary>
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Long
    Private Declare Function PathStripToRoot Lib "shlwapi.dll" Alias "PathStripToRootA" (ByVal pszPath As String) As Integer
    ''' <summary>
    ''' The flag is True from the first StartTrace until StopTrace, and while it is True StartTrace
    ''' reopens SourceName instead of choosing a new file.
    ''' </summary>
    Private TraceStarted2Log As Boolean = False

    Public Enum EventTypeEnum As Byte
        vbLogEventTypeError = 0 'EVENTLOG_ERROR_TYPE
        vbLogEventTypeWarning = 1 'EVENTLOG_WARNING_TYPE
        vbLogEventTypeInformation = 2 'EVENTLOG_INFORMATION_TYPE
    End Enum

    ''' <summary>
    ''' A line is written when Level &lt;= DetailLevel. The value stays 0 until StartTrace sets it,
    ''' so before then only level 0 lines pass, and that first call sets it to 1 by default.
    ''' Example: with DetailLevel 1, levels 0 and 1 are written and level 10 is dropped.
    ''' </summary>
    Dim DetailLevel As Byte = 0

    ''' <summary>
    ''' Every accepted line opens the file through StartTrace and closes it again, so no handle
    ''' stays open between calls.
    ''' </summary>
    Public Sub TraceEvent(ByVal Text As String, Optional ByVal Level As Byte = MAX_DEPTH_DETAIL_LEVEL, Optional ByVal EventType As EventTypeEnum = EventTypeEnum.vbLogEventTypeInformation)
        Dim Num2Write As Integer

        On Error GoTo ErrorHandler

        If Not Level > DetailLevel Then
            Num2Write = StartTrace()

            ' Values outside the enum get no prefix, and their text is not trimmed.
            Select Case EventType
                Case EventTypeEnum.vbLogEventTypeError
                    Text = "ERROR" & vbTab & vbTab & vbTab & Trim(Text)
                Case EventTypeEnum.vbLogEventTypeWarning
                    Text = "WARNING" & vbTab & vbTab & Trim(Text)
                Case EventTypeEnum.vbLogEventTypeInformation
                    Text = "INFORMATION" & vbTab & Trim(Text)
            End Select
            ' Compares the free bytes from GetDiskFreeSpace. When space is short, the trace is
            ' stopped, so the next call starts a new numbered file.
            If GetDiskFreeSpace(PathToLog) > 5 * 1024 Then
                PrintLine(Num2Write, Now.ToString("dd/MM/yyyy HH:mm:ss.ffff") & vbTab & Text)
            Else
                PrintLine(Num2Write, Now.ToString("dd/MM/yyyy HH:mm:ss.ffff") & vbTab, "Not enought disk space to write this log. Diskspace: " & GetDiskFreeSpace(PathToLog))
                ' The file is closed before StopTrace, which reopens the same file with write
                ' locking to add the footer.
                FileClose(Num2Write)
                StopTrace()
            End If
            FileClose(Num2Write)
        End If

        Exit Sub

' Closes the file, then raises the same error number and description again to the caller.
ErrorHandler:
        FileClose(Num2Write)
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' Follows the same steps as TraceEvent, but every argument is required and EventType is a
    ''' plain byte whose values 0, 1 and 2 match the enum.
    ''' </summary>
    Public Sub TraceEvent2(ByVal Text As String, ByVal Level As Byte, ByVal EventType As Byte)
        Dim Num2Write As Integer

        On Error GoTo ErrorHandler

        If Not Level > DetailLevel Then
            Num2Write = StartTrace()

            Select Case EventType
                Case 0
                    Text = "ERROR" & vbTab & vbTab & vbTab & Trim(Text)
                Case 1
                    Text = "WARNING" & vbTab & vbTab & Trim(Text)
                Case 2
                    Text = "INFORMATION" & vbTab & Trim(Text)
            End Select
            If GetDiskFreeSpace(PathToLog) > 5 * 1024 Then
                PrintLine(Num2Write, Now.ToString("dd/MM/yyyy HH:mm:ss.ffff") & vbTab & Text)
            Else
                PrintLine(Num2Write, Now.ToString("dd/MM/yyyy HH:mm:ss.ffff") & vbTab, "Not enought disk space to write this log. Diskspace: " & GetDiskFreeSpace(PathToLog))
                FileClose(Num2Write)
                StopTrace()
            End If
            FileClose(Num2Write)
        End If

        Exit Sub

ErrorHandler:
        FileClose(Num2Write)
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' On the first call after start or stop, searches for the lowest unused number: if
    ''' _TraceLog_1.log exists, it tries _2, and so on, and writes the start banner. Later calls
    ''' reopen the same file. The caller closes the returned file number.
    ''' </summary>
    Public Function StartTrace(Optional ByVal TraceDetailLevel As Byte = 1) As Integer
        Dim Num2Write As Integer
        Dim i As Long

        On Error GoTo ErrorHandler

        ' FreeFile gives an unused file number on each call, and the caller is responsible for
        ' closing it.
        Num2Write = FreeFile()
        If TraceStarted2Log = False Then
            ' The detail level is taken only on the first call after a start or stop, and the
            ' arguments of later calls are ignored.
            DetailLevel = TraceDetailLevel
            If PathToLog = String.Empty Then
                PathToLog = App_Path()
            End If

            Do
                i = i + 1
                ' PathToLog is joined directly to the file name, so it relies on ending with a
                ' path separator.
                SourceName = PathToLog & App_EXEName() & "_TraceLog_" & CStr(i) & ".log"
            Loop While System.IO.File.Exists(SourceName)
        End If

        ' On the first call the search loop leaves a name that does not exist, so Output creates
        ' the file, and later calls append to it.
        If System.IO.File.Exists(SourceName) Then
            ' LockWrite keeps other writers out while this handle is open.
            FileOpen(Num2Write, SourceName, OpenMode.Append, OpenAccess.Default, OpenShare.LockWrite)
        Else
            FileOpen(Num2Write, SourceName, OpenMode.Output, OpenAccess.Default, OpenShare.LockWrite)
        End If

        If TraceStarted2Log = False Then
            PrintLine(Num2Write, "--------------------------------------------------------------------------------------------")
            ' The banner shows the assembly file name with its major, minor and build numbers.
            PrintLine(Num2Write, "--- Start trace " & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileName & " version " & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart)
            PrintLine(Num2Write, "--------------------------------------------------------------------------------------------")
            TraceStarted2Log = True
        End If

        StartTrace = Num2Write

        Exit Function

ErrorHandler:
        FileClose(Num2Write)
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    ''' <summary>
    ''' Does nothing unless a trace is started. The footer goes to the current file because
    ''' StartTrace reopens it while the flag is still True.
    ''' </summary>
    Public Sub StopTrace()
        Dim Num2Write As Integer

        On Error GoTo ErrorHandler
        If TraceStarted2Log = True Then

            Num2Write = StartTrace()
            PrintLine(Num2Write, "--------------------------------------------------------------------------------------------")
            ' Now.Date has a midnight time part, so only the date is written.
            PrintLine(Num2Write, "--- Trace stopped at " & CStr(Now.Date))
            PrintLine(Num2Write, "--------------------------------------------------------------------------------------------")
            FileClose(Num2Write)
            TraceStarted2Log = False
        End If

        Exit Sub
ErrorHandler:
        ' Raises the error again with its source set to CloseEventLog.
        Err.Raise(Err.Number, "CloseEventLog", Err.Description)

    End Sub

    ''' <summary>
    ''' Reduces Path to its drive root and passes it, minus its last character, to the API to get
    ''' the bytes free to the caller. The API result is not checked, so a failed call leaves 0,
    ''' which the trace routines treat as too little space.
    ''' </summary>
    Private Function GetDiskFreeSpace(ByVal Path As String) As Long
        Dim FreeBytesAvailable As Long
        Dim TotalBytes As Long
        Dim TotalFreeBytes As Long

        PathStripToRoot(Path)
        GetDiskFreeSpaceEx(Left(Path, Len(Path) - 1), FreeBytesAvailable, TotalBytes, TotalFreeBytes)
        GetDiskFreeSpace = FreeBytesAvailable

    End Function

    ''' <summary>
    ''' Uses the InternalName from the assembly's version resource as the prefix of the log file
    ''' name.
    ''' </summary>
    Private Function App_EXEName() As String
        Return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).InternalName
    End Function

    ''' <summary>
    ''' Returns the folder the application was loaded from, which becomes the default PathToLog.
    ''' </summary>
    Private Function App_Path() As String
        Return System.AppDomain.CurrentDomain.BaseDirectory
    End Function

End Module
