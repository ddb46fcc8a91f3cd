' Reads processor details from a native GetCPU.dll export that fills twelve caller-supplied text
' buffers in one call, then returns the one string the caller selects. GetInfoAbout first confirms
' the DLL exists in the system directory, allocates every buffer, calls the export and picks a
' buffer by the enum value, so each request repeats the whole native query.
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Module GetCPU

	Public Enum GetCPUInfoEnum As Byte
		ProcessorName
		Cpu
		Vendedor
		Speed
	End Enum

	''' <summary>
	''' The StringBuilder arguments are passed as writable native buffers, and their capacity sets
	''' how many characters the DLL may write; GetInfoAbout does not read the Int64 result.
	''' </summary>
	Private Declare Function GetProcessor Lib "GetCPU.dll" Alias "GetCPU" (ByVal sVendor As StringBuilder, _
									ByVal sFamily As StringBuilder, _
									ByVal sModel As StringBuilder, _
									ByVal sStepping As StringBuilder, _
									ByVal sType As StringBuilder, _
									ByVal sBrandStringBuilder As StringBuilder, _
									ByVal sBrandIDStringBuilder As StringBuilder, _
									ByVal sProcessorNameStringBuilder As StringBuilder, _
									ByVal sSpeed As StringBuilder, _
									ByVal sCacheStringBuilder As StringBuilder, _
									ByVal sSerialNr As StringBuilder, _
									ByVal sCPU As StringBuilder) As Int64

	Private ReadOnly Property SystemFullFileName() As String
		Get
			' Return dynamic Full file path on system directory
			Return Environment.SystemDirectory + "\GetCPU.dll"
		End Get
	End Property

	Public Function GetInfoAbout(ByVal GetCPUInfo As GetCPUInfoEnum) As Object
		'Get CPU
		' GetCPUInfo: Get processor type (Pentium, Celeron,...).
		' Get processor name.
		' Get processor speed
		'CPU Vendor
		If Not System.IO.File.Exists(SystemFullFileName) Then
			' The check looks in the system directory only and turns a missing file into an
			' ApplicationException before the native call is attempted.
			Throw New System.ApplicationException("Invalid Filename: " + SystemFullFileName)
		End If

		Dim s_vendor As StringBuilder = New StringBuilder(1024)
		Dim s_family As StringBuilder = New StringBuilder(1024)
		Dim s_model As StringBuilder = New StringBuilder(1024)
		Dim s_stepping As StringBuilder = New StringBuilder(1024)
		Dim s_type As StringBuilder = New StringBuilder(1024)
		Dim s_brandstring As StringBuilder = New StringBuilder(1024)
		Dim s_brandid As StringBuilder = New StringBuilder(1024)
		Dim s_processorname As StringBuilder = New StringBuilder(1024)
		Dim s_speed As StringBuilder = New StringBuilder(1024)
		Dim s_cache As StringBuilder = New StringBuilder(2048)
		Dim s_serial_nr As StringBuilder = New StringBuilder(1024)
		Dim s_cpu As StringBuilder = New StringBuilder(1024)
		Dim r As Object

		GetProcessor(s_vendor, s_family, s_model, s_stepping, s_type, s_brandstring, s_brandid, s_processorname, s_speed, s_cache, s_serial_nr, s_cpu)

		Select Case GetCPUInfo
			Case GetCPUInfoEnum.Cpu
				r = s_cpu.ToString
			Case GetCPUInfoEnum.Speed
				r = s_speed.ToString
			' Vendedor returns the brand string buffer, not the vendor buffer.
			Case GetCPUInfoEnum.Vendedor
				r = s_brandstring.ToString
			Case GetCPUInfoEnum.ProcessorName
				' When the DLL reports the name as the literal "Not available", the brand ID text
				' is returned instead.
				If s_processorname.ToString = "Not available" Then
					r = s_brandid.ToString
				Else : r = s_processorname.ToString
				End If
		End Select
		Return r
	End Function


End Module
