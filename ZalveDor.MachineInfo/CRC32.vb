Option Strict On

''' <summary>
''' CRC-32 with the IEEE polynomial (reflected form &amp;HEDB88320), taken over the string's UTF-8
''' bytes and returned as eight hexadecimal digits, so the same text always gives the same value.
''' </summary>
Friend Class CRC32

	Private Shared m_Table() As UInteger

	Public Function CalculateString(ByVal sInput As String) As String
		Dim crc As UInteger = &HFFFFFFFFUI
		For Each b As Byte In System.Text.Encoding.UTF8.GetBytes(sInput)
			crc = Table()(CInt((crc Xor b) And &HFFUI)) Xor (crc >> 8)
		Next
		Return (crc Xor &HFFFFFFFFUI).ToString("X8")
	End Function

	Private Shared Function Table() As UInteger()
		If m_Table Is Nothing Then
			Dim t(255) As UInteger
			For n As Integer = 0 To 255
				Dim c As UInteger = CUInt(n)
				For k As Integer = 0 To 7
					If (c And 1UI) <> 0 Then c = &HEDB88320UI Xor (c >> 1) Else c = c >> 1
				Next
				t(n) = c
			Next
			m_Table = t
		End If
		Return m_Table
	End Function

End Class
