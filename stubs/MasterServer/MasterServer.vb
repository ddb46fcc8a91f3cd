' Stand-in for the ZalveDor master server (licensing and error reports), which can't be had here.
' It listens on 127.0.0.1:24300 and answers the requests of ZalveDor.MasterServer.Conn, one line of
' comma-joined fields each: EHLO gets WELCOME; it REFUSES every licence request (ACTIVATE_SESSION,
' LICENSE_STATUS, ACTIVATE_STATUS) with an ERROR line; REPORT_ERROR is accepted and printed with its
' Base64 fields decoded. It serves connection after connection until the process is stopped.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module MasterServer

    Private Const SERVER_PORT As Integer = 24300
    Private Const REFUSED_CODE As Integer = 7001
    Private Const UNKNOWN_COMMAND_CODE As Integer = 7002
    Private ReadOnly m_Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    ' REPORT_ERROR fields that the client sends Base64-encoded.
    Private ReadOnly m_EncodedReportFields() As Integer = {8, 12, 20, 21, 22, 23, 24, 25, 26, 27, 28}

    Sub Main()
        Dim oListener As New TcpListener(IPAddress.Loopback, SERVER_PORT)
        oListener.Start()
        Console.WriteLine("Master server stand-in listening on 127.0.0.1:" & SERVER_PORT)
        Do
            Dim oClient As Socket = oListener.AcceptSocket()
            Dim oThread As New Thread(AddressOf Serve)
            oThread.IsBackground = True
            oThread.Start(oClient)
        Loop
    End Sub

    Private Sub Serve(ByVal Client As Object)
        Dim oClient As Socket = CType(Client, Socket)
        Dim Buffer(65535) As Byte
        Try
            Do
                Dim Count As Integer = oClient.Receive(Buffer)
                If Count = 0 Then Exit Do
                Dim sAnswer As String = Answer(m_Encoding.GetString(Buffer, 0, Count))
                oClient.Send(m_Encoding.GetBytes(sAnswer))
            Loop
        Catch ex As SocketException
        Finally
            oClient.Close()
        End Try
    End Sub

    Private Function Answer(ByVal Request As String) As String
        Dim Fields() As String = Split(Request, ",")
        Select Case Fields(0)
            Case "EHLO"
                Console.WriteLine("EHLO from " & If(Fields.Length > 1, Fields(1), "?"))
                Return "WELCOME"
            Case "ACTIVATE_SESSION", "LICENSE_STATUS", "ACTIVATE_STATUS"
                Console.WriteLine(Fields(0) & " refused")
                Return ErrorLine(Fields(0), REFUSED_CODE, "Licence request refused: this master server grants no licence.")
            Case "REPORT_ERROR"
                For Each i As Integer In m_EncodedReportFields
                    If i < Fields.Length Then Fields(i) = Decode(Fields(i))
                Next
                Console.WriteLine("REPORT_ERROR " & Join(Fields, "|"))
                Return "REPORT_ERROR"
            Case Else
                Console.WriteLine("Unknown command " & Fields(0))
                Return ErrorLine(Fields(0), UNKNOWN_COMMAND_CODE, "Unknown command.")
        End Select
    End Function

    ' The text goes Base64-encoded, as the client's Cl_Error decodes it.
    Private Function ErrorLine(ByVal Command As String, ByVal Number As Integer, ByVal Text As String) As String
        Return "ERROR," & Command & "," & Number & "," & Convert.ToBase64String(m_Encoding.GetBytes(Text))
    End Function

    Private Function Decode(ByVal Value As String) As String
        Try
            Return m_Encoding.GetString(Convert.FromBase64String(Value))
        Catch ex As FormatException
            Return Value
        End Try
    End Function

End Module
