Option Strict On


Module GetWindows

	' Get OS Version
	Public Function GetOSVersion() As String
		Dim sOS As String
		Select Case System.Environment.OSVersion.Platform
			Case System.PlatformID.Win32S
				sOS = "Windows 32s"
			Case System.PlatformID.Win32Windows
				Select Case Environment.OSVersion.Version.Major
					Case 4
						Select Case Environment.OSVersion.Version.Minor
							Case 0
								sOS = "Windows 95"
							Case 10
								sOS = "Windows 98"
							Case 90
								sOS = "Windows Millennium Edition"
						End Select
				End Select
			Case System.PlatformID.Win32NT
				Select Case Environment.OSVersion.Version.Major
					Case 5
						Select Case Environment.OSVersion.Version.Minor
							Case 2
								sOS = "Windows Server 2003 family"
							Case 1
								sOS = "Windows XP"
							Case 0
								sOS = "Windows 2000"
						End Select
					Case 4
						sOS = "Windows NT"
				End Select
			Case System.PlatformID.WinCE
				sOS = "WinCE"
		End Select

        ' Combinations that match no case leave sOS Nothing, which concatenates as empty: NT 6.1
        ' build 7601 yields " 6.1 (Build 7601)", while XP gives "Windows XP 5.1 (Build 2600)".
        Return sOS & " " & _
            Environment.OSVersion.Version.Major & "." & _
            Environment.OSVersion.Version.Minor & _
            " (Build " & Environment.OSVersion.Version.Build & _
            ")"
	End Function

	Private Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		<VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public szCSDVersion As String
	End Structure

	Private Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short

	Public Function GetServicePackLevel() As String
		Dim udtVerInfo As OSVERSIONINFO

		' Len counts five Integers plus the 128-character fixed string, 148 bytes in all, which is
		' the size GetVersionExA expects in this field before it fills the structure.
		udtVerInfo.dwOSVersionInfoSize = Len(udtVerInfo)
		Dim lRet As Short = GetVersionExA(udtVerInfo)

		If Len(udtVerInfo.szCSDVersion) = 0 Then
			Return "No Service Pack Installed"
		Else
			Return udtVerInfo.szCSDVersion
		End If
	End Function

End Module
