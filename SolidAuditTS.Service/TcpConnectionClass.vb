''' <summary>
''' Keeps TCP connection records in a Visual Basic Collection, so every index is 1-based. Records
''' are added field by field or whole, found by a linear scan on local address, remote address and
''' remote port, and walked with For Each through the Collection enumerator. ArrayOrderByDate turns
''' the stored CreateDate values into a list of 1-based indexes, newest first, to feed back into
''' Item.
''' </summary>
Public Class TcpConnectionClass
    Implements ICollection

    ''' <summary>
    ''' Item, Count and the enumerator all read this one Collection, which Clear replaces rather
    ''' than empties.
    ''' </summary>
    Private mTCP As New Collection()

    Public Class TCPConnItem
        Public LocalAddress As String
        Public LocalPort As Integer
        Public RemoteAddress As String
        Public RemotePort As Integer
        Public Id_TSSession As Integer
        Public ClientIPAddress As String
        Public NewConn As Boolean = True
        Public TerminalServerConn As Boolean
        Public CreateDate As Date
    End Class

    ''' <summary>
    ''' Sets only the four address fields, so Id_TSSession, ClientIPAddress, TerminalServerConn and
    ''' CreateDate keep their defaults and NewConn stays True.
    ''' </summary>
    Public Sub Add(ByVal LocalAddress As String, ByVal LocalPort As Integer, ByVal RemoteAddress As String, ByVal RemotePort As Integer)
        Dim newvalue As New TCPConnItem
        newvalue.LocalAddress = LocalAddress
        newvalue.LocalPort = LocalPort
        newvalue.RemoteAddress = RemoteAddress
        newvalue.RemotePort = RemotePort
        mTCP.Add(newvalue)
    End Sub

    Public Sub AddByVal(ByVal Value As TCPConnItem)
        mTCP.Add(Value)
    End Sub

    ''' <summary>
    ''' Index is 1-based, as in the Collection: Item(1) is the first record added, and Item(0)
    ''' raises an error.
    ''' </summary>
    Public Function Item(ByVal Index As Integer) As TCPConnItem
        Return CType(mTCP.Item(Index), TCPConnItem)
    End Function

    Public Sub Clear()
        mTCP = New Collection
    End Sub

    ''' <summary>
    ''' The local port is not part of the match. The first match ends the scan, and with no match
    ''' the result is never assigned and stays False.
    ''' </summary>
    Public Function ExistsKey(ByVal LocalAddress As String, ByVal RemoteAddress As String, ByVal RemotePort As Integer) As Boolean
        Dim tcpc As TCPConnItem

        For Each tcpc In mTCP
            If tcpc.LocalAddress = LocalAddress And tcpc.RemoteAddress = RemoteAddress And tcpc.RemotePort = RemotePort Then
                ExistsKey = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the first record matching the same three fields as ExistsKey, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function ItemByKey(ByVal LocalAddress As String, ByVal RemoteAddress As String, ByVal RemotePort As Integer) As TCPConnItem
        Dim tcpc As TCPConnItem

        For Each tcpc In mTCP
            If tcpc.LocalAddress = LocalAddress And tcpc.RemoteAddress = RemoteAddress And tcpc.RemotePort = RemotePort Then
                ItemByKey = tcpc
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Sorts the dates as keys and carries the 1-based indexes along with them. Example: records
    ''' with CreateDate 10:00, 12:00 and 11:00 give 2, 3, 1. An empty collection gives an empty
    ''' array.
    ''' </summary>
    ReadOnly Property ArrayOrderByDate() As Array
        Get
            Dim arrTcpConn(0 To mTCP.Count - 1) As Integer
            Dim arrTcpConnDate(0 To mTCP.Count - 1) As Date
            Dim i As Integer

            For i = 0 To mTCP.Count - 1
                arrTcpConn(i) = i + 1

                arrTcpConnDate(i) = Item(i + 1).CreateDate
            Next

            Dim SearchObject As New myReverserClass
            ' Because the comparer swaps its arguments, later dates sort first.
            System.Array.Sort(arrTcpConnDate, arrTcpConn, 0, mTCP.Count, SearchObject)

            Return arrTcpConn
        End Get
    End Property

    ' Implement ICollection interface here.
    Public ReadOnly Property Count() As Integer _
        Implements ICollection.Count
        Get
            Return mTCP.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator _
        Implements IEnumerable.GetEnumerator
        Return mTCP.GetEnumerator
    End Function

    Public Sub CopyTo(ByVal array As System.Array, _
    ByVal index As Integer) _
    Implements ICollection.CopyTo

    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean _
    Implements ICollection.IsSynchronized
        Get
            ' Thread safe use requires true; else false (depends on implementation).
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the instance itself, so callers that lock must lock this object.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object _
    Implements ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property
End Class

Public Class myReverserClass
    Implements IComparer

    ' Calls CaseInsensitiveComparer.Compare with the parameters reversed. 
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements IComparer.Compare

        ' Example: Compare(1, 2) returns a positive value, so 2 sorts before 1.
        Return (New CaseInsensitiveComparer).Compare(y, x)
    End Function 'IComparer.Compare

End Class 'myReverserClass
