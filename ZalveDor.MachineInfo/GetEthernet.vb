' Reads the first network adapter's hardware address or first IP address through the IP Helper
' API, and declares the constants, structures and entry points that API needs. EthAddr and IpAddr
' follow the same sequence: ask GetAdaptersInfo for the required size with no buffer, allocate
' that many bytes, call again to fill the buffer, then copy its start into an IPAdapterInfo with
' RtlMoveMemory. Only that first adapter record is read, because NextPointer is never followed. On
' any error code the method writes the code to the console and returns Nothing.
Option Strict On

Imports System
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Module GetEthernet
    ' Retreive first ethernet adapter physical address
    Public Function EthAddr() As String
        ' Declare a dynamically sized array
        Dim buffer() As Byte
        Dim size As Integer

        ' First call to GetNetworkParams() yields required array size
        Dim errcode As Integer = LibWrap.GetNetworkParams(Nothing, size)

        ' Without a buffer the call normally reports ERROR_BUFFER_OVERFLOW along with the needed
        ' size, so that code counts as success here; any other nonzero code aborts.
        If (errcode <> 0) And (errcode <> IPConfigConst.ERROR_BUFFER_OVERFLOW) Then
            Console.WriteLine("Error invoking GetNetworkParams() : " & errcode)
            Return Nothing
        End If

        ReDim buffer(size)

        ' First call to GetAdaptersInfo() yields required array size
        size = 0
        ' size is reset so that the adapter query reports its own required length rather than the
        ' network-parameters length.
        errcode = LibWrap.GetAdaptersInfo(Nothing, size)

        If (errcode <> 0) And (errcode <> IPConfigConst.ERROR_BUFFER_OVERFLOW) Then
            Console.WriteLine("Error invoking GetAdaptersInfo() : " & errcode)
            Return Nothing
        End If

        ' New Byte(size) {} holds size + 1 bytes, one more than the API asked for.
        Dim pAdapterInfoBuffer As Byte() = New Byte(size) {}
        Dim pAdapterInfo As IPAdapterInfo = New IPAdapterInfo()
        ' Now we can safely call GetAdaptersInfo() 
        errcode = LibWrap.GetAdaptersInfo(pAdapterInfoBuffer, size)

        ' Unlike the sizing calls, ERROR_BUFFER_OVERFLOW now counts as failure, because the buffer
        ' is expected to be large enough.
        If (errcode <> 0) Then
            Console.WriteLine("Error invoking GetAdaptersInfo() : " & errcode)
            Return Nothing
        Else
            ' RtlMoveMemory copies Marshal.SizeOf(IPAdapterInfo) bytes from the start of the
            ' buffer; because dest is ByRef, the marshaler turns those raw bytes into the managed
            ' fields, including the fixed strings and the address array.
            LibWrap.CopyMemoryIPAdapterInfo(pAdapterInfo, pAdapterInfoBuffer, Marshal.SizeOf(pAdapterInfo))
        End If

        ' Only AddressLength of the eight Address bytes are used. Hex does not pad, so the bytes
        ' 00, 1A, 2B give "01A2B" rather than "001A2B".
        For i As Integer = 0 To pAdapterInfo.AddressLength - 1
            ' Format as an hexadecimal string
            EthAddr += Hex(pAdapterInfo.Address(i))
        Next

        ' If AddressLength is zero the loop never runs and the result is Nothing.
        Return EthAddr
    End Function

    ''' <summary>
    ''' Uses the same sizing and copy sequence as EthAddr and returns the first entry of the first
    ''' adapter's IPAddressList, which is embedded in IPAdapterInfo by value, so no pointer has to
    ''' be followed.
    ''' </summary>
    Public Function IpAddr() As String
        Dim size As Integer

        ' First call to GetNetworkParams() yields required array size
        Dim errcode As Integer = LibWrap.GetNetworkParams(Nothing, size)

        If (errcode <> 0) And (errcode <> IPConfigConst.ERROR_BUFFER_OVERFLOW) Then
            Console.WriteLine("Error invoking GetNetworkParams() : " & errcode)
            Return Nothing
        End If

        Dim pFixedInfoBuffer(size) As Byte

        ' First call to GetAdaptersInfo() yields required array size
        size = 0
        errcode = LibWrap.GetAdaptersInfo(Nothing, size)

        If (errcode <> 0) And (errcode <> IPConfigConst.ERROR_BUFFER_OVERFLOW) Then
            Console.WriteLine("Error invoking GetAdaptersInfo() : " & errcode)
            Return Nothing
        End If

        Dim pAdapterInfoBuffer(size) As Byte
        Dim pAdapterInfo As IPAdapterInfo = New IPAdapterInfo()
        ' Now we can safely call GetAdaptersInfo() 
        errcode = LibWrap.GetAdaptersInfo(pAdapterInfoBuffer, size)

        If errcode <> 0 Then
            Console.WriteLine("Error invoking GetAdaptersInfo() : " & errcode)
            Return Nothing
        Else
            LibWrap.CopyMemoryIPAdapterInfo(pAdapterInfo, pAdapterInfoBuffer, Marshal.SizeOf(pAdapterInfo))
        End If
        ' Note: if the iptool hasn't the rights on the system,
        ' it will display "0.0.0.0" for any IP address of the system.
        Return pAdapterInfo.IPAddressList.IPAddressString
    End Function

    ''' <summary>
    ''' Sizes and status codes that mirror IP Helper header values; several structure fields below
    ''' add 4 to them because the native arrays are declared that way.
    ''' </summary>
    Public Class IPConfigConst
        Public Const MAX_ADAPTER_NAME As Integer = 128
        Public Const MAX_HOSTNAME_LEN As Integer = 128
        Public Const MAX_DOMAIN_NAME_LEN As Integer = 128
        Public Const MAX_SCOPE_ID_LEN As Integer = 256
        Public Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
        Public Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
        Public Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
        Public Const DEFAULT_MINIMUM_ENTITIES As Integer = 32
        ''' <summary>
        ''' The sizing calls return this code when no buffer, or too small a buffer, is given; see
        ''' the checks in EthAddr and IpAddr.
        ''' </summary>
        Public Const ERROR_BUFFER_OVERFLOW As Integer = 111
        Public Const ERROR_SUCCESS As Integer = 0
    End Class

    ''' <summary>
    ''' Interface type codes that can be compared with IPAdapterInfo.Type.
    ''' </summary>
    Public Class IPAdapterTypes
        Public Const MIB_IF_TYPE_OTHER As Integer = 1
        Public Const MIB_IF_TYPE_ETHERNET As Integer = 6
        Public Const MIB_IF_TYPE_TOKENRING As Integer = 9
        Public Const MIB_IF_TYPE_FDDI As Integer = 15
        Public Const MIB_IF_TYPE_PPP As Integer = 23
        Public Const MIB_IF_TYPE_LOOPBACK As Integer = 24
        Public Const MIB_IF_TYPE_SLIP As Integer = 28
    End Class

    '***** Structures *****
    <StructLayout(LayoutKind.Sequential)> _
    Public Class FixedInfo
        ' 132
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(IPConfigConst.MAX_HOSTNAME_LEN + 4))> _
        Public HostName As String
        ''' <summary>
        ''' Each ByValTStr field is an inline native character array of SizeConst characters, so
        ''' these sizes fix the offset of every later field.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(IPConfigConst.MAX_DOMAIN_NAME_LEN + 4))> _
        Public DomainName As String
        ''' <summary>
        ''' Kept as a raw IntPtr, while DnsServerList below is embedded by value.
        ''' </summary>
        Public CurrentServerList As IntPtr
        Public DnsServerList As IPAddrString
        Public NodeType As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(IPConfigConst.MAX_SCOPE_ID_LEN + 4))> _
        Public ScopeId As String
        Public EnableRouting As Integer
        Public EnableProxy As Integer
        Public EnableDns As Integer
    End Class

    ''' <summary>
    ''' Each CopyMemory declaration binds the same RtlMoveMemory entry point to a different
    ''' destination type, which lets the marshaler shape raw bytes into that type.
    ''' </summary>
    Public Class LibWrap
        ' Functions
        'note: replace the dll file's name by an absolute path if needed
        <DllImport("Iphlpapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function GetNetworkParams(ByVal PFixedInfoBuffer As Byte(), ByRef size As Integer) As Integer
        End Function
        <DllImport("Iphlpapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function GetAdaptersInfo(ByVal PAdapterInfoBuffer As Byte(), ByRef size As Integer) As Integer
        End Function
        <DllImport("Iphlpapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function GetInterfaceInfo(ByVal PIfTableBuffer As Byte(), ByRef size As Integer) As Integer
        End Function

        ''' <summary>
        ''' FixedInfo is a class, so it already travels by reference; &lt;Out()&gt; makes the
        ''' marshaler copy the native bytes back into its fields after the call.
        ''' </summary>
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryFixedInfo(<Out()> ByVal dest As FixedInfo, ByVal source As Byte(), ByVal size As Integer)
        End Sub
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryIPAddrString(ByRef dest As IPAddrString, ByVal source As IntPtr, ByVal size As Integer)
        End Sub
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryIPAdapterInfo(ByRef dest As IPAdapterInfo, ByVal source As Byte(), ByVal size As Integer)
        End Sub
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryIPAdapterInfoP(ByRef dest As IPAdapterInfo, ByVal source As IntPtr, ByVal size As Integer)
        End Sub
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryInt(ByRef dest As Integer, ByRef source As Byte, ByVal size As Integer)
        End Sub
        <DllImport("Kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub CopyMemoryIPAdapterIndexMap(ByRef dest As IPAdapterIndexMap, ByRef source As Byte, ByVal size As Integer)
        End Sub

        <DllImport("Iphlpapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function IpReleaseAddress(ByRef AdapterInfo As IPAdapterIndexMap) As Integer
        End Function
        <DllImport("Iphlpapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function IpRenewAddress(ByRef AdapterInfo As IPAdapterIndexMap) As Integer
        End Function
    End Class

    ''' <summary>
    ''' Layout of one interface-map entry: an index followed by a name of MAX_ADAPTER_NAME
    ''' characters.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure IPAdapterIndexMap
        Public Index As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=IPConfigConst.MAX_ADAPTER_NAME)> _
        Public Name As String
    End Structure

    ''' <summary>
    ''' Only one Adapter entry is declared, so marshaling this structure reads just the first of
    ''' NumAdapters entries.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure IPInterfaceInfo
        Public NumAdapters As Integer
        Public Adapter As IPAdapterIndexMap
    End Structure

    ''' <summary>
    ''' Field order and sizes must match the native adapter record exactly, because RtlMoveMemory
    ''' copies it by byte offset with no field names involved.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure IPAdapterInfo
        ' Pointer to the next element. Must be set to IntPtr.Zero in the last one.
        Public NextPointer As IntPtr
        ' Adapter index
        Public ComboIndex As Integer
        ' Readable name for the adapter (not MAC address). e.g.:
        ' "Local Area Connection" on win2k+
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(IPConfigConst.MAX_ADAPTER_NAME_LENGTH + 4))> _
        Public AdapterName As String
        ' Name of the adapter. e.g.: "Realtek RTL***"
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=(IPConfigConst.MAX_ADAPTER_DESCRIPTION_LENGTH + 4))> _
        Public Description As String
        ' Length of the address followed below
        Public AddressLength As Integer
        ' Store the adapter MAC address. One should consider the length to read
        ' the good amount of octets.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=IPConfigConst.MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address As Byte()
        ' Adapter index
        Public Index As Integer
        ' One may consider the type to detect dial-up adapters
        Public Type As Integer
        ' 0 indicates a non-DHCP-enabled ethernet adapter.
        Public DhcpEnabled As Integer
        ''' <summary>
        ''' A raw pointer, unlike IPAddressList, which is embedded by value.
        ''' </summary>
        Public CurrentIPAddress As IntPtr
        Public IPAddressList As IPAddrString
        Public GatewayList As IPAddrString
        Public DhcpServer As IPAddrString
        ' 1 indicates a WINS-enabled connexion.
        Public HaveWins As Boolean
        Public PrimaryWinsServer As IPAddrString
        Public SecondaryWinsServer As IPAddrString
        Public LeaseObtained As Integer
        Public LeaseExpires As Integer
    End Structure

    '***** Structures *****
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure IPAddrString
        ''' <summary>
        ''' NextPointer links further addresses that IpAddr never follows. The 16-character fields
        ''' fit a dotted address of up to 15 characters plus the terminating null, for example
        ''' 255.255.255.255.
        ''' </summary>
        Public NextPointer As IntPtr
        ' struct _IP_ADDR_STRING* Next; 
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IPAddressString As String
        ' char IpAddress [16];
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IPMaskString As String
        ' char IpMask [16];
        Public Context As Integer
        'DWORD Context;
    End Structure

End Module
