' Records failures in two places: every exception goes to the trace log, and, when the main data
' layer exists and its connection is open, also into an error-log row together with a snapshot of
' the host machine and the running build. Init must run first to fill that snapshot; until then
' the machine fields are still Nothing or 0 and are written that way. Failures while writing the
' error row are caught and traced rather than rethrown.
Imports System.Reflection

Public Module ExceptionHandler
    Private mCPU As String

    Private mMemory As Integer

    Private mOS As String

    Private mIPAddress As String

    Private mInternetExplorer As String

    Private mMachineName As String

    Private mUserName As String

    ''' <summary>
    ''' Reads the host details once and caches them in the module fields, so HandleException reuses
    ''' them for every error row instead of querying the machine per error; a speed of 2400 gives
    ''' "&lt;processor name&gt; (2400 Mhz)".
    ''' </summary>
    Public Sub Init()
        Dim oMachineInfo As New ZalveDor.MachineInfo.Main("XXX")
        mCPU = oMachineInfo.MachineInfo.GetCPU_GetProcessorName & " (" & CStr(oMachineInfo.MachineInfo.GetCPU_GetSpeed) & " Mhz)"
        mMemory = oMachineInfo.MachineInfo.GetWindows_GetMemoryTotal
        mOS = oMachineInfo.MachineInfo.GetWindows_OSVersion & " - " & oMachineInfo.MachineInfo.GetWindows_GetServicePackLevel
        mIPAddress = oMachineInfo.MachineInfo.GetEthernet_IpAddr
        mInternetExplorer = oMachineInfo.MachineInfo.GetWindows_IEVersion
        mMachineName = oMachineInfo.MachineInfo.GetWindows_GetMachineName
        mUserName = oMachineInfo.MachineInfo.GetWindows_GetUserName
    End Sub

    Public Enum ErrorTypeEnum
        Fatal = 1
        Warning = 2
        Information = 3
    End Enum

    Public Sub HandleException(ByVal ex As Exception, ByVal Procedure As String, Optional ByVal ErrorCode As Integer = 666999, Optional ByVal ErrorType As ErrorTypeEnum = ErrorTypeEnum.Fatal, Optional ByVal Comments As String = Nothing)
        TraceLog.TraceEvent(ex.ToString, 1, TraceLog.EventTypeEnum.vbLogEventTypeError)
        ' With no data layer there is nowhere to store the row, so the trace entry above is the
        ' only record of the exception.
        If Common.gMainDatalayer Is Nothing Then Exit Sub

        Try
            If Common.gMainDatalayer.State = ConnectionState.Open Then
                Comments = ex.ToString()
                Common.gMainDatalayer.ErrorLog_A(0, 1, CInt(ErrorType), Now, ErrorCode, ex.Message, Procedure, ex.Source, AppBuild(), mCPU, mMemory, mOS, mIPAddress, mInternetExplorer, mMachineName, mUserName, Comments)
            End If
        Catch exCatch As System.Exception
            TraceLog.TraceEvent(exCatch.ToString, 1, TraceLog.EventTypeEnum.vbLogEventTypeError)
        End Try
    End Sub

    Private Function AppBuild() As String
        Return CStr(FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location).FileMajorPart) & "." & CStr(FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location).FileMinorPart) & "." & CStr(FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location).FileBuildPart)
    End Function

End Module
