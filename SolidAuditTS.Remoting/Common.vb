Imports System.Security.Cryptography

Module Common

    ''' <summary>
    ''' The MD5 hash that stands for the blank admin password: the hash of no bytes at all.
    ''' </summary>
    Public ReadOnly cnMD5PasswordDefault As Byte() = MD5.Create().ComputeHash(New Byte() {})

    ''' <summary>
    ''' A span of seconds as text. Style 0, the one the reports use, gives hours, minutes and
    ''' seconds with the hours running past 24: 93784 gives "26:03:04".
    ''' </summary>
    Public Function Duration(ByVal Seconds As Long, ByVal Style As Byte) As String
        Return String.Format("{0}:{1:00}:{2:00}", Seconds \ 3600, (Seconds \ 60) Mod 60, Seconds Mod 60)
    End Function

End Module
