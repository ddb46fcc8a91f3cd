Partial Public Class Main	
	'PowerTCP Comm.
	Private WithEvents m_tcpWinsock As Dart.PowerTCP.SslSockets.Tcp

	Public Event LostConnection(ByVal ErrorNumber As Long, ByVal Description As String)
	
	''' <summary>
	''' Starts as isDisconnected and becomes isConnected only through Cl_Welcome, when a WELCOME
	''' reply is processed; Disconnect sets it back, and every command method throws 6010 unless it
	''' is isConnected.
	''' </summary>
	Private mvarServerState As ServerStateEnum
	''' <summary>
	''' Holds the values of the last ACTIVATE_SESSION, LICENSE_STATUS or ACTIVATE_STATUS reply; each
	''' of these replaces the array, while other replies leave it as it was.
	''' </summary>
	Private m_ResultVariants() As Object
	''' <summary>
	''' Code and decoded text of the last ERROR reply, stored by Cl_Error just before it throws.
	''' </summary>
	Private ErrorNumber As Integer
	Private ErrorDescr As String
	
	
	''' <summary>
	''' The code is compared after Trim, so " XXX " is accepted; anything else throws 6001 before
	''' any socket is created.
	''' </summary>
	Public Sub New(ByVal ActivateCode As String)
		If ActivateCode.Trim <> "XXX" Then
			Throw New GeneralException(6001, "ActivateCode not valid.")
		End If
		
		m_tcpWinsock = New Dart.PowerTCP.SslSockets.Tcp
		
		mvarServerState = ServerStateEnum.isDisconnected
		
		m_tcpWinsock.DoEvents = True
		
	End Sub
	
	
	''' <summary>
	''' Set while a Connect is running, so a second call made meanwhile returns at once and does
	''' nothing; the Finally clears it even when connecting throws, so a later call can try again.
	''' </summary>
	Private m_IsConnecting As Boolean
	Public Sub Connect()
		Dim strData As String
		If Not m_IsConnecting Then
			m_IsConnecting = True
			Try
				' Any other state throws 9501. The EHLO line carries the local IP address; a
				' WELCOME answer makes the state isConnected, an ERROR answer throws from
				' Cl_Error, and an empty receive leaves the state isDisconnected.
				If mvarServerState = ServerStateEnum.isDisconnected Then
					m_tcpWinsock.Connect(Common.SERVER_IP, Common.SERVER_PORT)
					Me.SendData("EHLO", m_tcpWinsock.LocalEndPoint.Address.ToString)
					If ReceiveData(strData) Then
						ProcessCommand(strData)
					End If
				Else
					Throw New GeneralException(9501, "You allready connected!")
				End If
			Finally
				m_IsConnecting = False
			End Try
		End If
	End Sub
	
	
	'[REPORT_ERROR] <- Id_ErrorLog, Id_Product, Id_ProductType, Id_ProductSubType, Id_ErrorType, Date , Number, Description, ErrorProcedure, ErrorSource, AppVersion, Comments, CPU, Memory, OS, IPAddress, InternetExplorer, MachineName, Username, DataEx1, DataEx2, DataEx3, DataEx4, DataEx5, DataEx6, DataEx7, DataEx8, DataEx9
	
	
	Public Sub ReportError(ByVal Id_ErrorLog As String, ByVal Id_Product As String, ByVal Id_ProductType As Integer, ByVal Id_ProductSubType As Integer, ByVal Id_ErrorType As Integer, ByVal DateTime As Date, ByVal Number As Integer, ByVal Description As String, ByVal ErrorProcedure As String, ByVal ErrorSource As String, ByVal AppVersion As String, ByVal Comments As String, ByVal CPU As String, ByVal Memory As Integer, ByVal OS As String, _
ByVal IPAddress As String, ByVal InternetExplorer As String, ByVal MachineName As String, ByVal Username As String, ByVal DataEx1 As String, ByVal DataEx2 As String, ByVal DataEx3 As String, ByVal DataEx4 As String, ByVal DataEx5 As String, ByVal DataEx6 As String, ByVal DataEx7 As String, ByVal DataEx8 As String, ByVal DataEx9 As String)
		
		Dim strData As String
		
		' Only Description, Comments and DataEx1 to DataEx9 pass through Encode; the date goes
		' through Common.EncodeDate, Id_Product is trimmed, and every other field is sent as
		' given.
		If mvarServerState = ServerStateEnum.isConnected Then
			Dim E As Encoding
			E = New Encoding
			
			Dim d As String
			d = Common.EncodeDate(DateTime)
			
			Description = E.Encode(Description)
			
			Comments = E.Encode(Comments)
			
			DataEx1 = E.Encode(DataEx1)
			DataEx2 = E.Encode(DataEx2)
			DataEx3 = E.Encode(DataEx3)
			DataEx4 = E.Encode(DataEx4)
			DataEx5 = E.Encode(DataEx5)
			DataEx6 = E.Encode(DataEx6)
			DataEx7 = E.Encode(DataEx7)
			DataEx8 = E.Encode(DataEx8)
			DataEx9 = E.Encode(DataEx9)
			
			SendData("REPORT_ERROR", Id_ErrorLog, Id_Product.Trim, Id_ProductType, Id_ProductSubType, Id_ErrorType, d, Number, Description, ErrorProcedure, ErrorSource, AppVersion, Comments, CPU, Memory, OS, IPAddress, InternetExplorer, MachineName, Username, DataEx1, DataEx2, DataEx3, DataEx4, DataEx5, DataEx6, DataEx7, DataEx8, DataEx9)
			
			' The answer is read at once: an ERROR reply throws, and a REPORT_ERROR reply changes
			' no state.
			If ReceiveData(strData) Then
				ProcessCommand(strData)
			End If
		Else
			Throw New GeneralException(6010, "Must first connect to Master Server")
		End If
		
	End Sub
	
	'[ACTIVATE_SESSION] <- UniqueMachineId, UserLicense, CompanyLicense, CityLicense, zipCodeLicense, Id_State, Id_Country, Phone1License, Phone2License, Email-License, WebSite-License, CPU, Memory, OS, InternetExplorer, MachineName, Username, MacAdress, HddSerial, Id_ProductType, ProductKey, TrialUniqueMachineId, CurrentTrialModeStatus
	
	Public Sub StartTrial2ActivateSession(ByVal LicensedUniqueMachineId As String, ByVal UserLicense As String, ByVal CompanyLicense As String, ByVal CityLicense As String, ByVal ZipCodeLicense As String, ByVal Id_StateLicense As Short, ByVal Id_CountryLicense As Short, ByVal Phone1License As String, ByVal Phone2License As String, ByVal EmailLicense As String, ByVal WebsiteLicense As String, ByVal CPU As String, ByVal Memory As Integer, ByVal OS As String, ByVal InternetExplorer As String, ByVal MachineName As String, ByVal Username As String, ByVal MACAddress As String, ByVal HDDSerial As String, ByVal Id_ProductType As Integer, ByVal ProductKey As String, Optional ByVal TrialUniqueMachineId As String = Nothing, Optional ByVal StartTrial As Boolean = False)
		
		Dim strData As String
		If mvarServerState = ServerStateEnum.isConnected Then
			
			Dim E As Encoding
			E = New Encoding
			' Of the text fields only the user, company, e-mail and CPU name are encoded; the rest
			' are sent as passed.
			UserLicense = E.Encode(UserLicense)
			CompanyLicense = E.Encode(CompanyLicense)
			EmailLicense = E.Encode(EmailLicense)
			CPU = E.Encode(CPU)
			
			SendData("ACTIVATE_SESSION", LicensedUniqueMachineId, UserLicense, CompanyLicense, CityLicense, ZipCodeLicense, Id_StateLicense, Id_CountryLicense, Phone1License, Phone2License, EmailLicense, WebsiteLicense, CPU, Memory, OS, InternetExplorer, MachineName, Username, MACAddress, HDDSerial, Id_ProductType, ProductKey, TrialUniqueMachineId, ParseBoolean(StartTrial))
			
			' The ACTIVATE_SESSION reply fills slots 0 to 3 of the result array, which
			' RegistrationActivate reads right after this call.
			If ReceiveData(strData) Then
				ProcessCommand(strData)
			End If
			
		Else
			Throw New GeneralException(6010, "Must first connect to Master Server")
		End If
	End Sub
	
	'[LICENSE_STATUS] <- Id_Product, UniqueMachineId, TrialMode
	
	Public Sub CheckLicenseStatus(ByVal Id_Product As String, ByVal UniqueMachineId As String, Optional ByVal TrialMode As Boolean = False)
		
		Dim strData As String
		
		If mvarServerState = ServerStateEnum.isConnected Then
			' A LICENSE_STATUS reply stores the status in slot 0 and the licence count in slot 1.
			SendData("LICENSE_STATUS", Id_Product.Trim, UniqueMachineId, ParseBoolean(TrialMode))
			If ReceiveData(strData) Then
				ProcessCommand(strData)
			End If
		Else
			Throw New GeneralException(6010, "Must first connect to Master Server")
		End If
	End Sub
	
	'[ACTIVATE_STATUS] <- Id_ProductType, ProductKey, UniqueMachineId
	
	Public Sub RequestActivateStatus(ByVal Id_ProductType As Integer, ByVal ProductKey As String, ByVal UniqueMachineId As String)
		
		Dim strData As String
		
		If mvarServerState = ServerStateEnum.isConnected Then
			' An ACTIVATE_STATUS reply stores only the status, in slot 0.
			SendData("ACTIVATE_STATUS", Id_ProductType, ProductKey, UniqueMachineId)
			If ReceiveData(strData) Then
				ProcessCommand(strData)
			End If
		Else
			Throw New GeneralException(6010, "Must first connect to Master Server")
		End If
	End Sub
	
	Public Sub Disconnect()
		' Tests the socket rather than the server state, so a socket left open after a handshake
		' without WELCOME can still be closed; with no open socket it throws 6011.
		If m_tcpWinsock.Socket.Connected Then
			mvarServerState = ServerStateEnum.isDisconnected
			m_tcpWinsock.Close()
		Else
			Throw New GeneralException(6011, "Master Server not connected")
		End If
	End Sub
	
	Private Sub ProcessCommand(ByVal strData As String)
		Dim cmdData() As String
		Dim intIdx As Integer
		
		' Split keeps at most 30 pieces, and a reply with more than 16 pieces (UBound over 15)
		' throws 6021; "ACTIVATE_SESSION,1,5,2,30" gives five pieces, UBound 4, which meets
		' RequireArguments with 4 and passes 30 as TrialDays.
		cmdData = Split(strData, ",", 30)
		
		intIdx = UBound(cmdData)
		If intIdx < 0 Then
			Throw New GeneralException(6020, "Command not valid with data: " & Left(strData, 70))
		ElseIf intIdx > 15 Then
			Throw New GeneralException(6021, "Command has more than 15 arguments")
		End If
		
		
		' The first piece names the reply; each case checks its argument count before indexing so
		' no index runs past the array.
		Select Case cmdData(0)
			
			Case "WELCOME"
				Debug.WriteLine(cmdData(0) & " string received from server...")
				Cl_Welcome()
			Case "ACTIVATE_SESSION"
				RequireArguments(cmdData, 4, strData)
				Debug.WriteLine(cmdData(0) & " [" & cmdData(1) & "] recevied from Server...")
				' TrialDays must fit a Byte, 0 to 255; a larger number makes this conversion
				' throw.
				Cl_ActivateSession(cmdData(1), cmdData(2), cmdData(3), CType(cmdData(4), Byte))
			Case "LICENSE_STATUS"
				RequireArguments(cmdData, 2, strData)
				Debug.WriteLine(cmdData(0) & " [" & cmdData(1) & "] recevied from Server...")
				Cl_LicenseStatus(cmdData(1), cmdData(2))
			Case "ACTIVATE_STATUS"
				RequireArguments(cmdData, 1, strData)
				Debug.WriteLine(cmdData(0) & " [" & cmdData(1) & "] recevied from Server...")
				Cl_ActivateStatus(cmdData(1))
			Case "REPORT_ERROR"
				Debug.WriteLine(cmdData(0) & " recevied from Server..")
				
				
				Cl_ReportError()
			Case "ERROR"
				' The second argument is the error code and the third the encoded text; the first
				' only goes to debug output, and Cl_Error always throws, so processing ends with
				' an exception here.
				RequireArguments(cmdData, 3, strData)
				Debug.WriteLine(cmdData(0) & " [" & cmdData(1) & " - " & cmdData(2) & " - " & cmdData(3) & "] recevied from Server...")
				Cl_Error(CType(cmdData(2), Long), cmdData(3))
			' EOD and unknown names only write debug output and change no state.
			Case "EOD"
				Debug.WriteLine(cmdData(0) & " recevied from Server...")
			Case Else
				Debug.WriteLine(cmdData(0) & " string recevied from Server... (INVALID COMMAND!?)")
		End Select
		
	End Sub
	
	''' <summary>
	''' Count is the highest index the command reads; Count 2 needs at least three pieces, the name
	''' plus two arguments.
	''' </summary>
	Private Sub RequireArguments(ByVal cmdData() As String, ByVal Count As Integer, ByVal strData As String)
		If UBound(cmdData) < Count Then
			Throw New GeneralException(6020, "Command not valid with data: " & Left(strData, 70))
		End If
	End Sub
	
	''' <summary>
	''' Joins all fields with commas into one send; numbers passed in become text on the way, so
	''' SendData("ACTIVATE_STATUS", 2, "K", "M") sends ACTIVATE_STATUS,2,K,M.
	''' </summary>
	Public Sub SendData(ByVal ParamArray Data() As String)
		Dim outdata As String
		outdata = Join(Data, ",")
		m_tcpWinsock.Send(outdata)
	End Sub
	
	''' <summary>
	''' Returns True with the segment's text when it holds bytes, otherwise False with Value set to
	''' Nothing, and the callers then skip ProcessCommand.
	''' </summary>
	Private Function ReceiveData(ByRef Value As String) As Boolean
		Dim DataArrival As Dart.PowerTCP.SslSockets.Segment = m_tcpWinsock.Receive()
		If DataArrival.Count > 0 Then
			Value = DataArrival.ToString
			ReceiveData = True
		Else
			Value = Nothing
		End If
	End Function
	
	Private Sub Cl_Welcome()
		mvarServerState = ServerStateEnum.isConnected
	End Sub
	
	
	Private Sub Cl_ActivateSession(ByVal ProductActivateStatus As String, ByVal ProductUserLicenseQty As String, ByVal IdProduct As String, ByVal TrialDays As Byte)
		
		' ReDim with 4 makes slots 0 to 4, and slot 4 stays Nothing; the two counts become Integer
		' here, so non-numeric text from the server makes CInt throw.
		ReDim m_ResultVariants(4)
		m_ResultVariants(0) = CInt(ProductActivateStatus)
		m_ResultVariants(1) = CInt(ProductUserLicenseQty)
		m_ResultVariants(2) = IdProduct
		m_ResultVariants(3) = TrialDays
	End Sub
	
	Private Sub Cl_LicenseStatus(ByVal Status As Byte, ByVal ProductUserLicenseQty As String)
		ReDim m_ResultVariants(2)
		m_ResultVariants(0) = Status
		m_ResultVariants(1) = CInt(ProductUserLicenseQty)
	End Sub
	
	Private Sub Cl_ActivateStatus(ByVal Status As Byte)
		ReDim m_ResultVariants(1)
		m_ResultVariants(0) = Status
	End Sub
	
	
	Private Sub Cl_Error(ByVal ErrorCode As Integer, ByVal ErrorDesc As String)
		Dim E As New Encoding
		ErrorNumber = ErrorCode
		ErrorDescr = E.Decode(ErrorDesc)
		Throw New GeneralException(ErrorNumber, ErrorDescr)
	End Sub
	
	Private Sub Cl_ReportError()
		
	End Sub
	
End Class
