' Declares Terminal Services, kernel and security API imports with the structures and enumerations
' they exchange, plus helpers that turn native data into .NET values. Pointers returned by the WTS
' calls are carried as Int32 values. The typed RtlMoveMemory aliases can copy structures from
' those pointers, GetStringFromLP reads strings from them, GetUserName resolves user SIDs, and
' WTSFreeMemory releases the buffers. GetWTS_Time reads one session's times with
' WinStationQueryInformationW into WINSTATIONINFORMATIONW, converts the chosen FILETIME to a local
' Date and logs the raw value through TraceLog. VB6Exception carries a numeric error code with its
' message.
Imports System.Runtime.InteropServices

Module WTS_Api

#Region "API Functions"

    ''' <summary>
    ''' In the WTS calls, zero stands for the local server.
    ''' </summary>
    Public Const WTS_CURRENT_SERVER_HANDLE As Long = 0

    ' Event Flags
    Public Const WTS_EVENT_NONE = &H0               ' return no event
    Public Const WTS_EVENT_CREATE = &H1             ' new WTS_Connectstate_Class created
    Public Const WTS_EVENT_DELETE = &H2             ' WTS_Connectstate_Class deleted
    Public Const WTS_EVENT_RENAME = &H4             ' renamed
    Public Const WTS_EVENT_CONNECT = &H8            ' WTS_Connectstate_Class connected
    Public Const WTS_EVENT_DISCONNECT = &H10        ' WTS_Connectstate_Class disconnected
    Public Const WTS_EVENT_LOGON = &H20             ' user logged on to existing WTS_Connectstate_Class
    Public Const WTS_EVENT_LOGOFF = &H40            ' user logged off
    Public Const WTS_EVENT_STATECHANGE = &H80       ' wts_Connectstate_Class state change
    Public Const WTS_EVENT_LICENSE = &H100          ' license state change
    ''' <summary>
    ''' Sets every bit except the top one, which is WTS_EVENT_FLUSH.
    ''' </summary>
    Public Const WTS_EVENT_ALL = &H7FFFFFFF         ' return all events
    ''' <summary>
    ''' As a Visual Basic literal this is the Integer -2147483648, so it fits the Int32 EventMask.
    ''' </summary>
    Public Const WTS_EVENT_FLUSH = &H80000000       ' unblock all waiters

    ' Wait for events from the Terminal Server and get the next event flag
    ' for the indicated Terminal Server server handle. 
    Public Declare Function WTSWaitSystemEvent Lib "wtsapi32.dll" _
    (ByVal hServer As Int32, _
    ByVal EventMask As Int32, _
    ByRef pEventFlags As Int32) As Int32

    ' Retrieve information about the processes on a Terminal Server session.
    Public Declare Function WTSEnumerateProcesses Lib "wtsapi32.dll" _
    Alias "WTSEnumerateProcessesA" _
    (ByVal hServer As Int32, _
    ByVal Reserved As Int32, _
    ByVal Version As Int32, _
    ByRef ppProcessInfo As Int32, _
    ByRef pCount As Int32) As Int32

    ' Retrieves a list of Terminal Server Sessions on a Terminal Server
    ' currently running on the system.
    Public Declare Function WTSEnumerateSessions Lib "wtsapi32.dll" _
    Alias "WTSEnumerateSessionsA" _
    (ByVal hServer As Int32, _
    ByVal Reserved As Int32, _
    ByVal Version As Int32, _
    ByRef ppSessionInfo As Int32, _
    ByRef pCount As Int32) As Int32

    ' Retrieves session information for the specified session on the
    ' Terminal Server
    Public Declare Function WTSQuerySessionInformation Lib "wtsapi32.dll" _
    Alias "WTSQuerySessionInformationA" _
    (ByVal hServer As Int32, _
    ByVal SessionId As Int32, _
    ByVal WTSInfoClass As WTS_INFO_CLASS, _
    ByRef ppBuffer As Int32, _
    ByRef pBytesReturned As Int32) As Int32

    ' Opens a handle to the specified Terminal Server
    Public Declare Function WTSOpenServer Lib "wtsapi32.dll" _
    Alias "WTSOpenServerA" _
    (ByVal pServerName As String) As Int32

    ' Closes an open Terminal Server handle
    Public Declare Function WTSCloseServer Lib "wtsapi32.dll" _
    (ByVal hServer As Int32) As Int32

    ' Frees memory allocated by a Terminal Server function
    Public Declare Sub WTSFreeMemory Lib "wtsapi32.dll" _
    (ByVal pMemory As Int32)
    ''' <summary>
    ''' This is a Unicode import that fills the structure passed by reference and returns True on
    ''' success.
    ''' </summary>
    Public Declare Unicode Function WinStationQueryInformationW Lib "WinSta.Dll" _
    (ByVal hServer As Int32, _
    ByVal LogonId As Int32, _
    ByVal WinStationInformationClass As Int32, _
    ByRef pWinStationInformation As WINSTATIONINFORMATIONW, _
    ByVal WinStationInformationLength As Int32, _
    ByRef pReturnLength As Int32) As Boolean

    ' Copies Windows Locals page to the given address
    Public Declare Sub CopyMemoryByte Lib "kernel32" _
    Alias "RtlMoveMemory" (ByRef Destination As Byte, _
    ByVal Source As Int32, _
    ByVal Length As Int32)
    ''' <summary>
    ''' Uses the same RtlMoveMemory entry point as CopyMemoryByte, typed so the bytes land directly
    ''' in a WTS_PROCESS_INFO, whose four Int32 fields make 16 bytes.
    ''' </summary>
    Public Declare Sub CopyMemoryProcessInfo Lib "kernel32" _
    Alias "RtlMoveMemory" (ByRef Destination As WTS_PROCESS_INFO, _
    ByVal Source As Int32, _
    ByVal Length As Int32)
    ''' <summary>
    ''' Typed for WTS_SESSION_INFO, whose three 4-byte fields make 12 bytes.
    ''' </summary>
    Public Declare Sub CopyMemorySessionsInfo Lib "kernel32" _
    Alias "RtlMoveMemory" (ByRef Destination As WTS_SESSION_INFO, _
    ByVal Source As Int32, _
    ByVal Length As Int32)
    ''' <summary>
    ''' Typed for WTS_CLIENT_ADDRESS, which is 24 bytes.
    ''' </summary>
    Public Declare Sub CopyMemoryClientAddress Lib "kernel32" _
    Alias "RtlMoveMemory" (ByRef Destination As WTS_CLIENT_ADDRESS, _
    ByVal Source As Int32, _
    ByVal Length As Int32)

    ''' <summary>
    ''' This is an ANSI import. The name buffers are String values whose sizes go in through cbName
    ''' and cbReferencedDomainName and come back as the lengths written.
    ''' </summary>
    Private Declare Function LookupAccountSid Lib "advapi32.dll" _
    Alias "LookupAccountSidA" (ByVal lpSystemName As String, _
    ByVal pSid As Int32, ByVal lpName As String, ByRef cbName As Integer, _
    ByVal ReferencedDomainName As String, ByRef cbReferencedDomainName As Integer, _
    ByRef peUse As Short) As Integer

#End Region

#Region "API Structures"
    ''' <summary>
    ''' Twenty single bytes instead of an array keep the structure a fixed size, so RtlMoveMemory
    ''' can copy 4 + 20 = 24 bytes into it.
    ''' </summary>
    Public Structure WTS_CLIENT_ADDRESS
        Dim AddressFamily As Int32   ' AF_INET, AF_IPX, AF_NETBIOS, AF_UNSPEC
        Dim Address_0 As Byte
        Dim Address_1 As Byte
        Dim Address_2 As Byte
        Dim Address_3 As Byte
        Dim Address_4 As Byte
        Dim Address_5 As Byte
        Dim Address_6 As Byte
        Dim Address_7 As Byte
        Dim Address_8 As Byte
        Dim Address_9 As Byte
        Dim Address_10 As Byte
        Dim Address_11 As Byte
        Dim Address_12 As Byte
        Dim Address_13 As Byte
        Dim Address_14 As Byte
        Dim Address_15 As Byte
        Dim Address_16 As Byte
        Dim Address_17 As Byte
        Dim Address_18 As Byte
        Dim Address_19 As Byte
    End Structure

    ''' <summary>
    ''' The name and SID are native pointers held as Int32. pProcessName suits GetStringFromLP, and
    ''' pUserSid suits GetUserName.
    ''' </summary>
    Public Structure WTS_PROCESS_INFO
        Dim SessionId As Int32
        Dim ProcessID As Int32
        Dim pProcessName As Int32
        Dim pUserSid As Int32
    End Structure

    ''' <summary>
    ''' State is an Int32-sized enum, so the native state value maps straight onto
    ''' WTS_CONNECTSTATE_CLASS.
    ''' </summary>
    Public Structure WTS_SESSION_INFO
        Dim SessionId As Int32
        Dim pWinStationName As Int32
        Dim State As WTS_CONNECTSTATE_CLASS
    End Structure

#End Region

#Region "API Enumerations"

    ' Session state used in a WTS_SESSION_INFO Structure
    Enum WTS_CONNECTSTATE_CLASS
        ''' <summary>
        ''' Values start at 0 in declared order, so this order must match the native enumeration.
        ''' </summary>
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum

    ' Information types returned by the WTSQuerySessionInformation function 
    Enum WTS_INFO_CLASS
        ''' <summary>
        ''' Values are counted from 0 by position, so WTSClientAddress is 14 and
        ''' WTSClientProtocolType is 16. Inserting a member shifts every later value passed to
        ''' WTSQuerySessionInformation.
        ''' </summary>
        WTSInitialProgram
        WTSApplicationName
        WTSWorkingDirectory
        WTSOEMId
        WTSSessionId
        WTSUserName
        WTSWinStationName
        WTSDomainName
        WTSConnectState
        WTSClientBuildNumber
        WTSClientName
        WTSClientDirectory
        WTSClientProductId
        WTSClientHardwareId
        WTSClientAddress
        WTSClientDisplay
        WTSClientProtocolType
    End Enum

#End Region

    ''' <summary>
    ''' Selects which FILETIME field GetWTS_Time converts.
    ''' </summary>
    Public Enum GetWTS_TimeEnum
        ConnectTimeGT
        DisconnectTimeGT
        LoginTimeGT
        CurrentTimeGT
        LastInputTimeGT
    End Enum

#Region "API Structures"
    ''' <summary>
    ''' The reserved byte arrays pad the layout so each time field sits at a fixed offset:
    ''' ConnectTime at 80, DisconnectTime at 88, LastInputTime at 96, LoginTime at 104 and
    ''' CurrentTime at 1208. The total size is 1216 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Unicode)> _
    Structure WINSTATIONINFORMATIONW
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=72)> _
        Dim Reserved1() As Byte
        Dim SessionId As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Dim Reserved2() As Byte
        Dim ConnectTime As FILETIME
        Dim DisconnectTime As FILETIME
        Dim LastInputTime As FILETIME
        Dim LoginTime As FILETIME
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1096)> _
        Dim Reserved3() As Byte
        Dim CurrentTime As FILETIME
    End Structure
#End Region

    ''' <summary>
    ''' Reads an ANSI, zero-terminated string one byte at a time, turning each byte into a character
    ''' with Chr. Example: the hex bytes 41 42 00 give "AB". If the first byte is zero, rString is
    ''' never assigned and Nothing is returned.
    ''' </summary>
    Public Function GetStringFromLP(ByVal StrPtr As Int32) As String
        Dim tmpBuffer As Byte
        Dim rString As String
        Dim tmpS As String
        Dim iEnd As Boolean

        iEnd = False
        Do While iEnd = False
            ' Copies one byte from the address in StrPtr into tmpBuffer.
            CopyMemoryByte(tmpBuffer, StrPtr, 1)
            If tmpBuffer = 0 Then
                iEnd = True
            Else
                tmpS = Chr(tmpBuffer)
                rString = rString + tmpS
                StrPtr = StrPtr + 1
            End If
        Loop
        GetStringFromLP = rString
    End Function

    Public Function GetUserName(ByVal sID As Integer) As String
        Dim ret As Integer
        Dim usrs As String
        Dim usr As String
        Dim domn As String
        Dim ulen As Integer
        Dim dlen As Integer
        Dim snu As Short

        ' Each buffer holds 255 characters, and that size is passed in. On success the API
        ' replaces it with the length actually written.
        usr = New String(Chr(0), 255)
        ulen = 255
        domn = New String(Chr(0), 255)
        dlen = 255
        ' Passing Nothing as the system name asks the local system.
        usrs = Nothing

        ret = LookupAccountSid(usrs, sID, usr, ulen, domn, dlen, snu)
        If ret = 0 Then Return ""

        ' Cuts each buffer to its returned length before joining domain and user with a backslash.
        Return domn.Substring(0, dlen).Trim & "\" & usr.Substring(0, ulen).Trim
    End Function

    ''' <summary>
    ''' Returns Date's default value when the query fails, because the result is then never
    ''' assigned. It also returns the default when the chosen time is zero.
    ''' </summary>
    Public Function GetWTS_Time(ByVal hServer As Int32, ByVal SessionId As Int32, ByVal Time As GetWTS_TimeEnum) As Date
        Dim SessionInfo As New WINSTATIONINFORMATIONW
        Dim Length As Int32
        Dim lDate As Long
        Dim dDate As Date
        ' Marshal.SizeOf gives 1216 here. The same variable is passed by value as the buffer size
        ' and by reference for the returned length.
        Length = System.Runtime.InteropServices.Marshal.SizeOf(SessionInfo)

        If (WinStationQueryInformationW(hServer, SessionId, 8, SessionInfo, Length, Length) = True) Then

            Select Case Time
                Case GetWTS_TimeEnum.ConnectTimeGT
                    ' Joins the two 32-bit halves into one 64-bit count. The low half is a signed
                    ' Int32, so it is masked to stay positive. Example: high 1 and low -1 give
                    ' 4294967296 + 4294967295 = 8589934591.
                    lDate = Convert.ToInt64(SessionInfo.ConnectTime.dwHighDateTime) * Convert.ToInt64(Math.Pow(2, 32)) + (Convert.ToInt64(SessionInfo.ConnectTime.dwLowDateTime) And &HFFFFFFFFL)
                Case GetWTS_TimeEnum.CurrentTimeGT
                    lDate = Convert.ToInt64(SessionInfo.CurrentTime.dwHighDateTime) * Convert.ToInt64(Math.Pow(2, 32)) + (Convert.ToInt64(SessionInfo.CurrentTime.dwLowDateTime) And &HFFFFFFFFL)
                Case GetWTS_TimeEnum.DisconnectTimeGT
                    lDate = Convert.ToInt64(SessionInfo.DisconnectTime.dwHighDateTime) * Convert.ToInt64(Math.Pow(2, 32)) + (Convert.ToInt64(SessionInfo.DisconnectTime.dwLowDateTime) And &HFFFFFFFFL)
                Case GetWTS_TimeEnum.LoginTimeGT
                    lDate = Convert.ToInt64(SessionInfo.LoginTime.dwHighDateTime) * Convert.ToInt64(Math.Pow(2, 32)) + (Convert.ToInt64(SessionInfo.LoginTime.dwLowDateTime) And &HFFFFFFFFL)
                Case GetWTS_TimeEnum.LastInputTimeGT
                    lDate = Convert.ToInt64(SessionInfo.LastInputTime.dwHighDateTime) * Convert.ToInt64(Math.Pow(2, 32)) + (Convert.ToInt64(SessionInfo.LastInputTime.dwLowDateTime) And &HFFFFFFFFL)
            End Select
            ' Level 10 means the raw value is logged only at detail level 10 or higher.
            TraceLog.TraceEvent("WTS_Api::GetWTS_Time::lDate = " & lDate.ToString, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' FromFileTime reads the count as UTC and returns local time. A negative count makes
            ' it throw.
            dDate = DateTime.FromFileTime(lDate)
            ' A zero FILETIME converts to the same value as FromFileTime(0), and in that case
            ' Date's default value is returned instead.
            If Date.Compare(dDate, DateTime.FromFileTime(0)) = 0 Then
                GetWTS_Time = CType(Nothing, DateTime)
            Else
                GetWTS_Time = dDate
            End If

        End If

    End Function

End Module

''' <summary>
''' An exception that carries a numeric error code along with its message.
''' </summary>
Public Class VB6Exception
    Inherits ApplicationException

    Private m_ErrorCode As Integer
    Private m_Message As String

    ReadOnly Property ErrorCode() As Integer
        Get
            Return m_ErrorCode
        End Get
    End Property

    ''' <summary>
    ''' The base constructor receives no message, so Message is overridden to return the stored one.
    ''' </summary>
    Sub New(ByVal ErrorCode As Integer, ByVal Message As String)
        m_ErrorCode = ErrorCode
        m_Message = Message
    End Sub

    Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property
End Class
