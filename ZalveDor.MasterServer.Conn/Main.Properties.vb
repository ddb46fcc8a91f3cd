Partial Public Class Main

	'************************Properties**************************************
	
	Public ReadOnly Property Connected() As Boolean
		Get
			' Reads the live state of the underlying socket object rather than a stored flag.
			Connected = m_tcpWinsock.Connected
		End Get
	End Property
	
	''' <summary>
	''' Default property, so a Main instance can be indexed directly, as in conn(0), to read an
	''' m_ResultVariants entry.
	''' </summary>
	Default Public ReadOnly Property ResultVariants(ByVal i As Long) As Object
		Get
			Return m_ResultVariants(i)
		End Get
	End Property
End Class
