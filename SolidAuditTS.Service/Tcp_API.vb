' Reads the system IPv4 TCP connection table through the IP Helper API. It copies each established
' connection whose local port is 3389 into a TcpConnectionClass. Refresh_TcpTables sizes and fills
' a byte buffer with GetTcpTable, pins it, and walks it as a 4-byte row count followed by
' fixed-size MIB_TCPROW records. Each address is turned into dotted text with inet_ntoa and each
' port into host order with ntohs.
Imports System.Runtime.InteropServices
Imports System.IntPtr
Imports System.Buffer

Module Tcp_Api
    ''' <summary>
    ''' Values of a row's dwState field; of these, only MIB_TCP_STATE_ESTAB is tested below.
    ''' </summary>
    Private Const MIB_TCP_STATE_CLOSED As Long = 1
    Private Const MIB_TCP_STATE_LISTEN As Long = 2
    Private Const MIB_TCP_STATE_SYN_SENT As Long = 3
    Private Const MIB_TCP_STATE_SYN_RCVD As Long = 4
    Private Const MIB_TCP_STATE_ESTAB As Long = 5
    Private Const MIB_TCP_STATE_FIN_WAIT1 As Long = 6
    Private Const MIB_TCP_STATE_FIN_WAIT2 As Long = 7
    Private Const MIB_TCP_STATE_CLOSE_WAIT As Long = 8
    Private Const MIB_TCP_STATE_CLOSING As Long = 9
    Private Const MIB_TCP_STATE_LAST_ACK As Long = 10
    Private Const MIB_TCP_STATE_TIME_WAIT As Long = 11
    Private Const MIB_TCP_STATE_DELETE_TCB As Long = 12
    ''' <summary>
    ''' GetTcpTable returns this when the buffer is smaller than bufsize, and it then sets bufsize
    ''' to the size it needs.
    ''' </summary>
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    ''' <summary>
    ''' Five 32-bit fields in table order, so Marshal.SizeOf gives 20 bytes, the step between rows
    ''' in the buffer.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure MIB_TCPROW
        Public dwState As Integer
        Public dwLocalAddr As Integer
        Public dwLocalPort As Integer
        Public dwRemoteAddr As Integer
        Public dwRemotePort As Integer
    End Structure

    ''' <summary>
    ''' Passing the first byte ByRef hands the native call the start of the buffer; bsort 1 asks for
    ''' rows sorted by address and port.
    ''' </summary>
    Private Declare Auto Function GetTcpTable Lib "iphlpapi.dll" ( _
        ByRef ptcptable As Byte, _
        ByRef pbufsize As Integer, _
        ByVal bsort As Integer) As Integer

    Private Declare Function inet_ntoa Lib "wsock32" ( _
        ByVal addr As Integer) As IntPtr

    Private Declare Function ntohs Lib "wsock32" _
        (ByVal addr As Integer) As Integer

    Public Function GetInetStrFromPtr(ByVal Address As Integer) As String
        ' inet_ntoa takes an address in network byte order and returns a pointer to an ANSI dotted
        ' string, which is copied into a managed String right away.
        Return GetStrFromPtrA(inet_ntoa(Address))
    End Function

    Public Function GetStrFromPtrA(ByVal lpszA As IntPtr) As String
        Return Marshal.PtrToStringAnsi(lpszA)
    End Function

    Public Sub Refresh_TcpTables(ByRef oTCP As TcpConnectionClass)
        Dim myTCPRow As New MIB_TCPROW
        Dim Start_Address As IntPtr
        Dim iRows As Integer
        Dim iReturn As Integer
        Dim bufsize As Integer = 0
        Dim structsize As Integer
        Dim TestArray(0) As Byte
        Dim TestArray2() As Byte
        Dim pinnedArray As GCHandle
        Dim i As Integer
        Dim LocalIP, RemoteIP As String
        Dim LocalPort, RemotePort As Integer
        Try
            'Code om de buffer te bepalen
            iReturn = GetTcpTable(TestArray(0), bufsize, 1)
            'Code om inhoud op te halen
            Do
                ReDim TestArray2(bufsize - 1)
                ' The first call, made with a zero size, only sets bufsize. This call fills the buffer
                ' sized from it, again with the new size if connections were added in between.
                iReturn = GetTcpTable(TestArray2(0), bufsize, 1)
            Loop While iReturn = ERROR_INSUFFICIENT_BUFFER
            ' Pinned so that the address taken below stays valid while Marshal reads rows out of
            ' the managed array.
            pinnedArray = GCHandle.Alloc(TestArray2, GCHandleType.Pinned)
            Start_Address = pinnedArray.AddrOfPinnedObject()
            'Bepaal het aantal rijen
            iRows = Marshal.ReadInt32(Start_Address, 0)
            'Bepaal de offset van een rij
            structsize = Marshal.SizeOf(myTCPRow)
            'Verhoog het adres met 4, zodat we de eerste rij behandelen
            Start_Address = New IntPtr(Start_Address.ToInt64 + 4%)
            For i = 1 To iRows
                myTCPRow = CType(Marshal.PtrToStructure(Start_Address, GetType(MIB_TCPROW)), MIB_TCPROW)
                LocalIP = GetInetStrFromPtr(myTCPRow.dwLocalAddr)
                ' Ports are stored in network byte order in the low 16 bits. For example, 3389
                ' (0x0D3D) is stored as bytes 0D 3D and read as 0x3D0D, and ntohs swaps it back to
                ' 3389.
                LocalPort = ntohs(myTCPRow.dwLocalPort)
                RemoteIP = GetInetStrFromPtr(myTCPRow.dwRemoteAddr)
                RemotePort = ntohs(myTCPRow.dwRemotePort)
                ' Keeps only established connections on local port 3389; listening sockets and
                ' every other state are skipped.
                If (myTCPRow.dwState = MIB_TCP_STATE_ESTAB) And (LocalPort = 3389) Then
                    oTCP.Add(LocalIP, LocalPort, RemoteIP, RemotePort)
                End If
                ' Moves forward by one record size to reach the next row.
                Start_Address = New IntPtr(Start_Address.ToInt64 + structsize)
            Next

            ' Releases the pin on the normal path; the Catch releases it before rethrowing.
            pinnedArray.Free()
        Catch ex As Exception
            pinnedArray.Free()
            Throw
        End Try
    End Sub

End Module
