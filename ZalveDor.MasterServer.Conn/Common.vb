''' <summary>
''' Holds shared connection constants (a timeout value, the server host and port) plus helpers that
''' format a date as day/month/year text and turn a Boolean into a 1 or 0 byte.
''' </summary>
Module Common

	Public Const WINSOCK_TIMEOUT As Integer = 1000
	Public Const SERVER_IP As String = "licensing.example"
	Public Const SERVER_PORT As Integer = 24300
	
	Public Function EncodeDate(ByVal DateValue As Date) As String
		Return Format(DateValue, "dd/MM/yyyy HH:mm:ss")
	End Function
	
	
	Public Function ParseBoolean(ByVal BooleanValue As Boolean) As Byte
		If BooleanValue Then
			Return 1
		Else
			Return 0
		End If
	End Function
	
End Module
