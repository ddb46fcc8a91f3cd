' Exposes machine details and a machine fingerprint behind an activation code. The Main
' constructor throws ApplicationException unless the trimmed code matches a fixed value.
' GetUniqueID joins hardware and OS strings with commas and hands them to CRC32's CalculateString.
' MachineStuff only forwards to the modules' functions, and its Friend constructor means outside
' code reaches it through Main.MachineInfo, which returns a fresh instance on each get.
Imports System
Imports System.Management
Imports Microsoft.Win32


Public Class Main

	Enum GetUniqueIDTypeEnum As Byte
		License
		Trial
	End Enum

       Public ReadOnly Property MachineInfo() As MachineStuff
           Get
               Dim mi As New MachineStuff
               Return mi
           End Get
       End Property

	Public Sub New(ByVal ActivateCode As String)
		If ActivateCode.Trim <> "XXX" Then Throw New System.ApplicationException("License is invalid!")
	End Sub

	Public Function GetUniqueID(ByVal CUIDType As GetUniqueIDTypeEnum) As String
		Dim c As CRC32
		Dim mi As New MachineStuff
		c = New CRC32
		Dim sInfo As String = mi.GetEthernet_EthAddr()
		' Only License includes the OS version, so one machine yields different License and Trial
		' IDs, and an OS upgrade changes only the License ID. A Nothing adapter address
		' concatenates as empty, which gives text that starts with a comma.
		If CUIDType = GetUniqueIDTypeEnum.License Then
			sInfo = sInfo & "," & mi.GetWindows_OSVersion
		End If
		sInfo = sInfo & "," & mi.GetHDD_GetSerial
		sInfo = sInfo & "," & mi.GetCPU_GetCPU
		sInfo = sInfo & "," & mi.GetCPU_GetVendor
		Return c.CalculateString(sInfo)
	End Function


End Class

   Public Class MachineStuff
       Friend Sub New()
       End Sub

       Public Function GetEthernet_EthAddr() As String
           Return GetEthernet.EthAddr
       End Function
       Public Function GetEthernet_IpAddr() As String
           Return GetEthernet.IpAddr
       End Function
       ''' <summary>
       ''' Returns the volume serial of the first fixed drive as a signed decimal string, so it can
       ''' be negative.
       ''' </summary>
       Public Function GetHDD_GetSerial() As String
           Return GetHDD.GetSerial
       End Function
       Public Function GetCPU_GetCPU() As String
           Return CType(GetCPU.GetInfoAbout(GetCPU.GetCPUInfoEnum.Cpu), String)
       End Function
       Public Function GetCPU_GetVendor() As String
           Return CType(GetCPU.GetInfoAbout(GetCPU.GetCPUInfoEnum.Vendedor), String)
       End Function
       Public Function GetCPU_GetProcessorName() As String
           Return CType(GetCPU.GetInfoAbout(GetCPU.GetCPUInfoEnum.ProcessorName), String)
       End Function
       Public Function GetCPU_GetSpeed() As String
           Return CType(GetCPU.GetInfoAbout(GetCPU.GetCPUInfoEnum.Speed), String)
       End Function
       Public Function GetWindows_OSVersion() As String
           Return GetWindows.GetOSVersion
       End Function
       Public Function GetWindows_GetServicePackLevel() As String
           Return GetWindows.GetServicePackLevel
       End Function

       Public Function GetWindows_IEVersion() As String
           Return GetIEVersion.Version
       End Function
       Public Function GetWindows_GetMemoryTotal() As Integer
           Return GetMemoryTotal.TotalRAM
       End Function

       Public Function GetWindows_GetUserName() As String
           Dim uname As String = Environment.UserName
           Try
               ' Produces "user@DOMAIN"; where the domain is unsupported, the bare user name is
               ' returned.
               uname += "@" + Environment.UserDomainName
           Catch ex As PlatformNotSupportedException
               'NT4 does not have UserDomainName
           End Try
           Return uname
       End Function
       Public Function GetWindows_GetMachineName() As String
           Return Environment.MachineName
       End Function

   End Class
