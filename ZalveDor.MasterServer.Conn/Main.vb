Partial Public Class Main
	
	''' <summary>
	''' Byte-backed states take the values 0, 1 and 2 in listed order.
	''' </summary>
	Public Enum ServerStateEnum As Byte
		isDisconnected
		isConnected
		isLogOn
	End Enum
	
	Public Enum ActivateStatusEnum As Byte
		ActiveProductNoExistAS
		ActiveProductSameCuidAS
		ActiveProductDistintCuidAS
	End Enum
	
	
End Class
