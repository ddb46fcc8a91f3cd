' Keeps a snapshot of established TCP connections on local port 3389, read from the system table,
' and hands them out as terminal-server connections. Update_Connections replaces the snapshot with
' a fresh read from Tcp_Api.Refresh_TcpTables. For each connection that is still listed, it
' carries over the TerminalServerConn flag and the CreateDate, so it must run before the other
' methods can see new connections. MarkTerminalServerConn and NewTerminalServerConn then set that
' flag on entries of the shared mTCPConnection collection, and later refreshes keep the flag while
' the connection stays listed.
Option Strict On
Imports SolidAuditTS.TextLogger

Public Class TCPConnClass
    ''' <summary>
    ''' Current snapshot; only Update_Connections changes which entries it holds, by clearing it and
    ''' refilling it from a fresh read.
    ''' </summary>
    Private mTCPConnection As New Global.SolidAuditTS.Service.TcpConnectionClass
    Public Sub New()
    End Sub
    Public Sub Update_Connections()
        Dim mTCPConnectionNew As New Global.SolidAuditTS.Service.TcpConnectionClass
        Global.SolidAuditTS.Service.Tcp_Api.Refresh_TcpTables(mTCPConnectionNew)
        ' Bijwerken
        Dim myTcp As Global.SolidAuditTS.Service.TcpConnectionClass.TCPConnItem
        For Each myTcp In mTCPConnectionNew
            ' Connections are matched on local address, remote address and remote port only. The
            ' local port is not part of the key, which works because every entry read by
            ' Refresh_TcpTables has local port 3389.
            If mTCPConnection.ExistsKey(myTcp.LocalAddress, myTcp.RemoteAddress, myTcp.RemotePort) Then
                myTcp.TerminalServerConn = mTCPConnection.ItemByKey(myTcp.LocalAddress, myTcp.RemoteAddress, myTcp.RemotePort).TerminalServerConn
                myTcp.CreateDate = mTCPConnection.ItemByKey(myTcp.LocalAddress, myTcp.RemoteAddress, myTcp.RemotePort).CreateDate
                myTcp.NewConn = False
            Else
                TraceLog.TraceEvent("Update_Connections::NewConn-> " & myTcp.LocalAddress & ", " & myTcp.LocalPort & ", " & myTcp.RemoteAddress & ", " & myTcp.RemotePort, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                ' A connection first seen in this refresh is stamped with the current time; a
                ' matched one keeps the stamp copied from the previous snapshot.
                myTcp.CreateDate = Now
            End If
        Next
        ' Afhandelen van beëindigde verbindingen
        For Each myTcp In mTCPConnection
            ' Connections missing from the fresh read are only logged here; they drop out when the
            ' snapshot is cleared below.
            If Not mTCPConnectionNew.ExistsKey(myTcp.LocalAddress, myTcp.RemoteAddress, myTcp.RemotePort) Then
                TraceLog.TraceEvent("Update_Connections::DeleteConn-> " & myTcp.LocalAddress & ", " & myTcp.LocalPort & ", " & myTcp.RemoteAddress & ", " & myTcp.RemotePort, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            End If
        Next
        ' Swaps in the fresh set, so flags and dates carried over above are kept and entries of
        ' ended connections are gone.
        mTCPConnection.Clear()
        For Each myTcp In mTCPConnectionNew
            mTCPConnection.AddByVal(myTcp)
        Next
    End Sub
    Public Sub MarkTerminalServerConn(ByVal RemoteIP As String, ByVal RemotePort As Integer)
        Dim myTcp As Global.SolidAuditTS.Service.TcpConnectionClass.TCPConnItem
        Dim i As Integer
        ' Walks every entry by index from Count down to 1 and flags all that match the remote
        ' address and port, not just the first.
        For i = mTCPConnection.Count To 1 Step -1
            myTcp = mTCPConnection.Item(i)
            If (myTcp.RemoteAddress = RemoteIP) And (myTcp.RemotePort = RemotePort) Then
                myTcp.TerminalServerConn = True
                TraceLog.TraceEvent("TCPConnClass::MarkTerminalServerConn: myTcp.TerminalServerConn = True", 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            End If
        Next
    End Sub
    Public Sub NewTerminalServerConn(ByVal ClientIPAddress As String, ByRef RemoteIP As String, ByRef RemotePort As Integer)
        Dim myTcp As Global.SolidAuditTS.Service.TcpConnectionClass.TCPConnItem
        ' Holds indices into mTCPConnection in the order ArrayOrderByDate gives; both passes below
        ' fetch their items through these indices.
        Dim myArray As Array = mTCPConnection.ArrayOrderByDate
        Dim i As Integer
        TraceLog.TraceEvent("NewTerminalServerConn::Count-> " & mTCPConnection.Count, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        ' First pass picks the first unflagged connection in that order whose remote address is
        ' the client's own address.
        For i = 0 To myArray.Length - 1
            myTcp = mTCPConnection.Item(CInt(myArray.GetValue(i)))
            TraceLog.TraceEvent("NewTerminalServerConn::myTcp.TerminalServerConn-> " & myTcp.TerminalServerConn, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            If (Not myTcp.TerminalServerConn) And (myTcp.RemoteAddress = ClientIPAddress) Then
                myTcp.TerminalServerConn = True
                myTcp.NewConn = False
                RemoteIP = myTcp.RemoteAddress
                RemotePort = myTcp.RemotePort
                TraceLog.TraceEvent("NewTerminalServerConn::Found-> " & myTcp.LocalAddress & ", " & myTcp.LocalPort & ", " & myTcp.RemoteAddress & ", " & myTcp.RemotePort, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Exit Sub
            End If
        Next
        ' Fallback for when no unflagged connection comes from ClientIPAddress: takes the first
        ' unflagged connection from any address. If every entry is already flagged, RemoteIP and
        ' RemotePort come back unchanged.
        For i = 0 To myArray.Length - 1
            myTcp = mTCPConnection.Item(CInt(myArray.GetValue(i)))
            TraceLog.TraceEvent("NewTerminalServerConn::myTcp.TerminalServerConn-> " & myTcp.TerminalServerConn, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            If Not myTcp.TerminalServerConn Then
                myTcp.TerminalServerConn = True
                myTcp.NewConn = False
                RemoteIP = myTcp.RemoteAddress
                RemotePort = myTcp.RemotePort
                TraceLog.TraceEvent("NewTerminalServerConn::Found-> " & myTcp.LocalAddress & ", " & myTcp.LocalPort & ", " & myTcp.RemoteAddress & ", " & myTcp.RemotePort, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
                Exit Sub
            End If
        Next
    End Sub
End Class
