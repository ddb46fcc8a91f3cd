' Appends text lines to a single log file using Visual Basic file-number I/O, and brackets each
' logging session with start and end banners. A shared flag marks an open session. StartTextLogger
' writes the start banner only while the flag is false, then sets it; later calls only open the
' file for append and return the handle. TextLoggerEvent writes only while the flag is set,
' opening and closing the file for each line. StopTextLogger writes the end banner and clears the
' flag.
Option Strict On
Option Explicit On

Imports System.IO

Public Class TextLogger

    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Long
    Private Declare Function PathStripToRoot Lib "shlwapi.dll" Alias "PathStripToRootA" (ByVal pszPath As String) As Integer
    ''' <summary>
    ''' Shared by all instances; true from the start banner until the end banner or until a low-disk
    ''' stop.
    ''' </summary>
    Private Shared TraceStarted2Log As Boolean = False
    Private Shared mPathToLog As String

    ''' <summary>
    ''' The setter appends the file name directly, so the folder needs a trailing separator:
    ''' "D:\Logs\" gives "D:\Logs\TextLogger.log".
    ''' </summary>
    Public Shared Property PathToLog() As String
        Get
            ' Both Nothing and an empty string count as unset, because Visual Basic string
            ' comparison treats Nothing as empty.
            If mPathToLog = Nothing Then
                mPathToLog = "C:\TextLogger.log"
            End If

            Return mPathToLog
        End Get
        Set(ByVal Value As String)
            mPathToLog = Value + "TextLogger.log"
        End Set
    End Property

    Public Sub TextLoggerEvent(ByVal Text As String)
        Dim LogFileNumber As Integer
        On Error GoTo Err
        If TraceStarted2Log = True Then
            LogFileNumber = StartTextLogger()
            ' At 5120 free bytes or fewer, the text is replaced by a timestamped notice, and the
            ' session is ended.
            If GetDiskFreeSpace(PathToLog) > 5120 Then
                PrintLine(LogFileNumber, Text)
            Else
                PrintLine(LogFileNumber, Now.ToString("HH:mm:ss.ffff") & vbTab, "Not enought disk space to write this log. Diskspace: " & CStr(GetDiskFreeSpace(PathToLog)))
                ' This handle is closed first, so StopTextLogger can open the log for the end
                ' banner. Later events are skipped until StartTextLogger runs again.
                FileClose(LogFileNumber)
                StopTextLogger()
            End If
            FileClose(LogFileNumber)
        Else
            Exit Sub
        End If
        Exit Sub
Err:
        ' Handlers close the handle and re-raise the error with the method name as its source.
        FileClose(LogFileNumber)
        Err.Raise(Err.Number, "TextLoggerEvent", Err.Description)
    End Sub

    Public Shared Function StartTextLogger() As Integer
        On Error GoTo Err
        StartTextLogger = FreeFile()
        ' Append keeps lines from earlier sessions; Output creates the file. LockWrite blocks
        ' other writers while it is open.
        If IO.File.Exists(PathToLog) Then
            FileOpen(StartTextLogger, PathToLog, OpenMode.Append, OpenAccess.Default, OpenShare.LockWrite)
        Else
            FileOpen(StartTextLogger, PathToLog, OpenMode.Output, OpenAccess.Default, OpenShare.LockWrite)
        End If

        ' When a session is already open, the handle stays open, and the caller writes to it and
        ' closes it.
        If TraceStarted2Log = False Then
            PrintLine(StartTextLogger, "--------------------------------------------------------------------------------------------")
            PrintLine(StartTextLogger, "--- Start SolidAuditTS logger                                                              -")
            PrintLine(StartTextLogger, "--------------------------------------------------------------------------------------------")
            FileClose(StartTextLogger)
            TraceStarted2Log = True
        End If

        Exit Function
Err:
        FileClose(StartTextLogger)
        Err.Raise(Err.Number, "StartTextLogger", Err.Description)
    End Function

    Public Sub StopTextLogger()
        Dim LogFileNumber As Integer
        On Error GoTo Err
        If TraceStarted2Log = True Then
            ' The flag is set here, so StartTextLogger returns an open append handle without
            ' writing a start banner.
            LogFileNumber = StartTextLogger()
            PrintLine(LogFileNumber, "--------------------------------------------------------------------------------------------")
            PrintLine(LogFileNumber, "--- End SolidAuditTS logger                                                                -")
            PrintLine(LogFileNumber, "--------------------------------------------------------------------------------------------")
            FileClose(LogFileNumber)
            TraceStarted2Log = False
        Else
            Exit Sub
        End If
        Exit Sub
Err:
        FileClose(LogFileNumber)
        Err.Raise(Err.Number, "StopTextLogger", Err.Description)
    End Sub

    ''' <summary>
    ''' Returns the bytes available to the caller on the volume holding Path, as reported by
    ''' GetDiskFreeSpaceEx.
    ''' </summary>
    Private Function GetDiskFreeSpace(ByVal Path As String) As Long
        PathStripToRoot(Path)
        Dim FreeBytesAvailable, TotalBytes, TotalFreeBytes As Long
        GetDiskFreeSpaceEx(Microsoft.VisualBasic.Left(Path, Len(Path) - 1), FreeBytesAvailable, TotalBytes, TotalFreeBytes)
        Return FreeBytesAvailable
    End Function
End Class
