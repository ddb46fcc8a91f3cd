' Carries an integer error code and its text as an ApplicationException, which callers read back
' through ErrorCode and Message.
Imports System

Public Class VB6Exception
	Inherits ApplicationException

	Dim m_ErrorCode As Integer
	Dim m_Message As String

	Public ReadOnly Property ErrorCode() As Integer
		Get
			Return m_ErrorCode
		End Get
	End Property

	Public Sub New(ByVal ErrorCode As Integer, ByVal Message As String)
		' The base gets no message, so the Message override returns the stored text.
		MyBase.New()
		m_ErrorCode = ErrorCode
		m_Message = Message
	End Sub

	Public Overrides ReadOnly Property Message() As String
		Get
			Return m_Message
		End Get
	End Property

End Class
