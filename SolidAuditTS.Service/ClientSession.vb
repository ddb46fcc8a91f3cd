' Holds a snapshot of one Terminal Services session: its identity, client display and network
' details, connection state, timestamps and a collection of processes. SimpleState turns the
' detailed WTS connection state into one of three icon indexes from ImageListEnum for display.
Imports System.ComponentModel

''' <summary>
''' Members follow the order of the Windows WTS_CONNECTSTATE_CLASS enumeration, WTSActive 0 through
''' WTSInit 9, so a numeric state from the API can be cast straight to this type.
''' </summary>
Public Enum WTS_CONNECTSTATE_CLASS
    WTSActive = 0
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


''' <summary>
''' Image indexes of the session icons the admin console shows.
''' </summary>
Public Enum ImageListEnum
    Booked = 0
    Quoted = 1
    Sold = 2
End Enum


Public Class ClientSession
    Private mSessionID As Integer
    Private mWinStationName As String
    Public Username As String
    Public ComputerName As String
    Public ColorDepth As String
    Public ScreenResolution As String
    Public EncryptionLevel As String
    Public ClientType As String
    Public ClientBuildNumber As String
    Public ClientDirectory As String
    Public ClientIpAddress As String
    Public State As WTS_CONNECTSTATE_CLASS
    Public ConnectTime As DateTime
    Public DisconnectTime As DateTime
    Public LastInputTime As DateTime
    Public LoginTime As DateTime
    Public CurrentTime As DateTime
    Public SourceIpAddress As String
    Public SourcePort As Integer
    Private mStartTime As DateTime

    ''' <summary>
    ''' Connected maps to Quoted (1), Active to Booked (0) and Disconnected to Sold (2). Every other
    ''' state, such as WTSIdle or WTSListen, falls back to Booked and so shows the same icon as an
    ''' active session.
    ''' </summary>
    ReadOnly Property SimpleState() As Integer
        Get
            Select Case State
                Case WTS_CONNECTSTATE_CLASS.WTSConnected
                    Return ImageListEnum.Quoted
                Case WTS_CONNECTSTATE_CLASS.WTSActive
                    Return ImageListEnum.Booked
                Case WTS_CONNECTSTATE_CLASS.WTSDisconnected
                    Return ImageListEnum.Sold
                Case Else
                    Return ImageListEnum.Booked
            End Select
        End Get
    End Property

    Property SessionID() As Integer
        Get
            Return mSessionID
        End Get

        Set(ByVal Value As Integer)
            mSessionID = Value
        End Set
    End Property

    Property WinStationName() As String
        Get
            Return mWinStationName
        End Get

        Set(ByVal Value As String)
            mWinStationName = Value
        End Set
    End Property

    Property StartTime() As DateTime
        Get
            Return mStartTime
        End Get

        Set(ByVal Value As DateTime)
            mStartTime = Value
        End Set
    End Property

    ''' <summary>
    ''' A Microsoft.VisualBasic Collection created empty with each instance; its items are indexed
    ''' from 1.
    ''' </summary>
    Public Processes As New Collection
End Class
