''' <summary>
''' Converts strings to and from Base64 text with the standard 64-character alphabet and '='
''' padding. Encode walks the input in 3-character groups, hands each to EncodeQuantum for four
''' output characters, then pads a 1- or 2-character tail. Decode rebuilds the shared aDecTab lookup
''' through MakeDecTab, gathers four table values at a time for DecodeQuantum, and trims the
''' padding. Asc and Chr treat each character as one byte, and the SHL/SHR helpers do the bit
''' shifting.
''' </summary>
Friend Class Encoding
	
	
	
	'The encoding/decoding table
    Private aDecTab(255) As Integer
	'64 characters that are used in encoding
	Private Const sEncTab As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
	
	Private Function EncodeStr64(ByVal sInput As String) As String
		Dim bBytes(2) As Byte
		Dim iChar As Long
		Dim iByte As Integer
		Dim i As Long
		Dim s0pos As Long
		Dim iQuanta As Long
		Dim iInputLen As Long
		Dim sOutput As String
		Dim sOutputTail As String
		
		
		iInputLen = Len(sInput) 'this much octets (bytes) to be processed
		iQuanta = iInputLen \ 3 'this many 3 byte quantas are processed
		' Output is preallocated at four characters per full group and filled in place with the
		' Mid statement; for example, 7 input characters give 2 groups (8 characters) plus a
		' 4-character tail.
		sOutput = New String(" ", iQuanta * 4)
		s0pos = 0
		For iChar = 0 To iQuanta - 1
			For iByte = 0 To 2 'take three bytes
				bBytes(iByte) = Asc(Mid(sInput, iChar * 3 + iByte + 1, 1))
			Next iByte
			'do transcode these three bytes
			Mid(sOutput, s0pos + 1, 4) = EncodeQuantum(bBytes)
			s0pos = s0pos + 4
		Next iChar
		
		
		'the "tail" is the last one or two bytes
		Select Case iInputLen Mod 3
			Case 0 'no tail
				sOutputTail = ""
			' The single leftover byte is encoded against two zero bytes, and only the first two
			' characters carry data, so "M" gives "TQ==".
			Case 1
				bBytes(0) = Asc(Mid(sInput, iInputLen, 1))
				bBytes(1) = 0
				bBytes(2) = 0
				sOutputTail = EncodeQuantum(bBytes)
				sOutputTail = Left(sOutputTail, 2) & "=="
			Case 2
				bBytes(0) = Asc(Mid(sInput, iInputLen - 1, 1))
				bBytes(1) = Asc(Mid(sInput, iInputLen, 1))
				bBytes(2) = 0
				sOutputTail = EncodeQuantum(bBytes)
				sOutputTail = Left(sOutputTail, 3) & "="
		End Select
		
		
		EncodeStr64 = sOutput & sOutputTail
		
	End Function
	
	
	
	Private Function DecodeStr64(ByVal sEncoded As String) As String
		Dim bBytes(3) As Byte
		Dim b64 As Byte
		Dim iChar As Long
		Dim iByte As Integer
		Dim iLen As Long
		Dim sOutput As String
		Dim s0pos As Long
		
		s0pos = 0
		' Room for three bytes per four encoded characters; padding is removed afterwards.
		sOutput = New String(" ", (Len(sEncoded) \ 4) * 3)
		iByte = 0 'next byte in bBytes()
		
		
		Call MakeDecTab()
		
		For iChar = 1 To Len(sEncoded)
			
			b64 = Asc(Mid(sEncoded, iChar, 1))
			'translate from the transcoding table
			b64 = aDecTab(b64)
			'if this byte is in the table, process it
			If b64 >= 0 Then
				bBytes(iByte) = b64
				iByte = iByte + 1
				If iByte = 4 Then 'all 4 bytes are in
					Mid(sOutput, s0pos + 1, 3) = DecodeQuantum(bBytes)
					s0pos = s0pos + 3
					' '=' decodes to 64, so each '=' in a group cuts one trailing character:
					' "TQ==" first decodes to three characters, then is cut to "M".
					If bBytes(3) = 64 Then
						sOutput = Left(sOutput, Len(sOutput) - 1)
						s0pos = s0pos - 1
					End If
					If bBytes(2) = 64 Then
						sOutput = Left(sOutput, Len(sOutput) - 1)
						s0pos = s0pos - 1
					End If
					iByte = 0
				End If
			End If
		Next iChar
		
		
		DecodeStr64 = sOutput
		
	End Function
	
	
	Private Function EncodeQuantum(ByVal b() As Byte) As String
		Dim b64 As Integer 'place the result here
		Dim sOutput As String
		
		sOutput = ""
		' Splits 24 bits into four 6-bit indexes; for example, "Man" (77, 97, 110) gives 19, 22,
		' 5, 46, which is "TWFu".
		b64 = (SHR2(b(0)) And 63)
		sOutput = sOutput & Mid(sEncTab, b64 + 1, 1)
		b64 = SHL4(b(0) And 3) Or (SHR4(b(1)) And 15)
		sOutput = sOutput & Mid(sEncTab, b64 + 1, 1)
		b64 = SHL2(b(1) And 15) Or SHR6(b(2)) And 3
		sOutput = sOutput & Mid(sEncTab, b64 + 1, 1)
		b64 = b(2) And 63
		sOutput = sOutput & Mid(sEncTab, b64 + 1, 1)
		EncodeQuantum = sOutput
		
	End Function
	
	Private Function DecodeQuantum(ByVal d() As Byte) As String
		Dim b As Long
		Dim sOutput As String
		
		sOutput = ""
		' Reassembles three 8-bit values from four 6-bit ones, reversing EncodeQuantum.
		b = SHL2(d(0)) Or ((SHR4(d(1))) And 3)
		sOutput = sOutput & Chr(b)
		b = SHL4(d(1) And 15) Or ((SHR2(d(2))) And 15)
		sOutput = sOutput & Chr(b)
		b = SHL6(d(2) And 3) Or d(3)
		sOutput = sOutput & Chr(b)
		
		DecodeQuantum = sOutput
	End Function
	
	
	Private Function MakeDecTab()
		Dim i As Integer
		Dim iChar As Integer
		
		For iChar = 0 To 255
			aDecTab(iChar) = -1
		Next iChar
		
		i = 0
		'A..Z
		For iChar = Asc("A") To Asc("Z")
			aDecTab(iChar) = i
			i = i + 1
		Next iChar
		For iChar = Asc("a") To Asc("z")
			aDecTab(iChar) = i
			i = i + 1
		Next iChar
		For iChar = Asc("0") To Asc("9")
			aDecTab(iChar) = i
			i = i + 1
		Next iChar
		
		iChar = Asc("+")
		aDecTab(iChar) = i
		i = i + 1
		iChar = Asc("/")
		aDecTab(iChar) = i
		i = i + 1
		iChar = Asc("=")
		aDecTab(iChar) = i
		
	End Function
	
	''' <summary>
	''' Multiplying in a wider type and masking with 255 keeps only the low byte, so bits pushed
	''' past bit 7 are dropped: SHL2(200) = 800 And 255 = 32.
	''' </summary>
	Private Function SHL2(ByVal bytValue As Byte) As Byte
		SHL2 = (bytValue * 4) And 255
	End Function
	
	Private Function SHL4(ByVal bytValue As Byte) As Byte
		SHL4 = (bytValue * 16) And 255
	End Function
	
	Private Function SHL6(ByVal bytValue As Byte) As Byte
		SHL6 = (bytValue * &H40s) And 255
	End Function
	
	''' <summary>
	''' Integer division by a power of two drops the low bits; for example, SHR2(77) = 19.
	''' </summary>
	Private Function SHR2(ByVal bytValue As Byte) As Byte
		SHR2 = bytValue \ 4
	End Function
	
	Private Function SHR4(ByVal bytValue As Byte) As Byte
		SHR4 = bytValue \ 16
	End Function
	
	Private Function SHR6(ByVal bytValue As Byte) As Byte
		SHR6 = bytValue \ &H40s
	End Function
	
	Public Function Encode(ByVal strIN As String) As String
		Encode = EncodeStr64(strIN)
	End Function
	
	
	Public Function Decode(ByVal strIN As String) As String
		Decode = DecodeStr64(strIN)
	End Function
	
End Class
