''' <summary>
''' Tracks logons in a Hashtable keyed by window-station name and client IP joined with an
''' underscore, each entry holding a session ID and a count in State. Add creates an entry with
''' State 1 or increments State on an existing one. Remove drops the entry. Item and Exists look up
''' by the same key, and Trace writes every entry to TraceLog.
''' </summary>
Public Class LogonArray
    Public Class LogonArrayItems
        Public SessionID As Integer
        Public State As Integer
        Sub New(ByVal mSessionID As Integer, ByVal mState As Integer)
            State = mState
            SessionID = mSessionID
        End Sub
    End Class
    Private mLogonArray As Hashtable
    Public Sub New()
        mLogonArray = New Hashtable
    End Sub
    Public Sub Add(ByVal SessionID As Integer, ByVal WinStationName As String, ByVal ClientIpAddress As String)
        Dim IndexStr As String = WinStationName & "_" & ClientIpAddress
        If mLogonArray.Contains(IndexStr) Then
            ' A repeat Add keeps the first SessionID and only raises State, so two Adds for
            ' station "A" and IP "B" leave key "A_B" with State 2.
            mLogonArray(IndexStr).State += 1
        Else
            mLogonArray.Add(IndexStr, New LogonArrayItems(SessionID, 1))
        End If
        ' This runs after either branch, so it logs the updated count.
        TraceLog.TraceEvent("LogonArray::Add->" & CStr(SessionID) & "," & mLogonArray(IndexStr).State, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
    End Sub
    Public Sub Remove(ByVal WinStationName As String, ByVal ClientIpAddress As String)
        Dim IndexStr As String = WinStationName & "_" & ClientIpAddress
        If mLogonArray.Contains(IndexStr) Then
            TraceLog.TraceEvent("LogonArray::Remove->" & mLogonArray(IndexStr).SessionID & "," & mLogonArray(IndexStr).State, 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
            ' The whole entry goes whatever State is, so one Remove undoes any number of Adds.
            mLogonArray.Remove(IndexStr)
        End If
    End Sub
    Public Function Item(ByVal WinStationName As String, ByVal ClientIpAddress As String) As LogonArrayItems
        Dim IndexStr As String = WinStationName & "_" & ClientIpAddress
        ' Returns Nothing when the key is absent.
        If mLogonArray.Contains(IndexStr) Then Item = mLogonArray(IndexStr)
    End Function
    Public Function Exists(ByVal WinStationName As String, ByVal ClientIpAddress As String) As Boolean
        Dim IndexStr As String = WinStationName & "_" & ClientIpAddress
        If mLogonArray.Contains(IndexStr) Then Exists = True
    End Function
    Public Sub Trace(ByVal Prefix As String)
        ' Entries come out in Hashtable order, not insertion order.
        Dim DicEnum As IDictionaryEnumerator = mLogonArray.GetEnumerator
        Dim ArrayItem As LogonArrayItems
        While DicEnum.MoveNext
            ArrayItem = CType(DicEnum.Value, LogonArrayItems)
            TraceLog.TraceEvent(Prefix & CStr(ArrayItem.SessionID) & "," & CStr(ArrayItem.State), 10, TraceLog.EventTypeEnum.vbLogEventTypeInformation)
        End While
    End Sub

End Class
