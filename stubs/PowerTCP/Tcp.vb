' Stand-in for the Tcp and Segment classes of Dart PowerTCP SslSockets, a commercial library that no
' package registry serves. It holds only the members ZalveDor.MasterServer.Conn calls, over
' System.Net.Sockets; text travels as one byte a character (ISO-8859-1).
Imports System.Net
Imports System.Net.Sockets

Public Class Tcp

#Region " Declaration "
    Private m_Socket As Socket
    Private m_DoEvents As Boolean
    Private Shared ReadOnly m_Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
#End Region

    Public Sub New()
        m_Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    End Sub

    Public Property DoEvents() As Boolean
        Get
            Return m_DoEvents
        End Get
        Set(ByVal Value As Boolean)
            m_DoEvents = Value
        End Set
    End Property

    Public ReadOnly Property Socket() As Socket
        Get
            Return m_Socket
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return m_Socket.Connected
        End Get
    End Property

    Public ReadOnly Property LocalEndPoint() As IPEndPoint
        Get
            Return CType(m_Socket.LocalEndPoint, IPEndPoint)
        End Get
    End Property

    Public Sub Connect(ByVal Host As String, ByVal Port As Integer)
        m_Socket.Connect(Host, Port)
    End Sub

    Public Sub Send(ByVal Data As String)
        m_Socket.Send(m_Encoding.GetBytes(Data))
    End Sub

    ''' <summary>
    ''' Waits for data and returns what arrived; an empty segment means the peer closed.
    ''' </summary>
    Public Function Receive() As Segment
        Dim Buffer(65535) As Byte
        Dim Count As Integer = m_Socket.Receive(Buffer)
        Return New Segment(m_Encoding.GetString(Buffer, 0, Count), Count)
    End Function

    ''' <summary>
    ''' Closes the connection; the component can connect again afterwards.
    ''' </summary>
    Public Sub Close()
        m_Socket.Close()
        m_Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    End Sub

End Class

Public Class Segment

    Private m_Data As String
    Private m_Count As Integer

    Friend Sub New(ByVal Data As String, ByVal Count As Integer)
        m_Data = Data
        m_Count = Count
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Count
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_Data
    End Function

End Class
