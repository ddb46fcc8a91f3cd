' Builds an "Internet Explorer major.minor.build" string from the version that Shlwapi.dll reports
' through DllGetVersion; cbSize must be set to the structure's marshaled size, 5 × 4 = 20 bytes,
' before the call.
Imports System.Runtime.InteropServices

Module GetIEVersion

	<StructLayout(LayoutKind.Sequential)> _
	Private Structure DllVersionInfo
		Dim cbSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformID As Integer
	End Structure

	Private Declare Function DllGetVersion Lib "Shlwapi.dll" (ByRef dwVersion As DllVersionInfo) As Integer

	' Get Internet Explorer Version
	Public Function Version() As String
		Dim dvi As New DllVersionInfo
		dvi.cbSize = Marshal.SizeOf(dvi)
		DllGetVersion(dvi)
		Return "Internet Explorer " & dvi.dwMajorVersion & "." & dvi.dwMinorVersion & "." & dvi.dwBuildNumber
	End Function
End Module
