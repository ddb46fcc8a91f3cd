''' <summary>
''' Exception carrying an integer error code and its own message; only this assembly can create it,
''' and Message returns the stored text rather than the base message.
''' </summary>
Public Class GeneralException
	Inherits Exception
	
	Private m_ErrorCode As Integer
	Private m_Message As String
	
	Public ReadOnly Property ErrorCode() As Integer
		Get
			Return m_ErrorCode
		End Get
	End Property
	
	Friend Sub New(ByVal ErrorCode As Integer, ByVal Message As String)
		m_ErrorCode = ErrorCode
		m_Message = Message
	End Sub
	
	Public Overrides ReadOnly Property Message() As String
		Get
			Return m_Message
		End Get
	End Property
End Class
