Imports System.IO
Imports System.Net.NetworkInformation
Imports Xunit
Imports ZalveDor.MachineInfo

Public Class MachineInfoTests

    ''' <summary>
    ''' Each line is split at its first colon only, so a value that contains colons stays whole; the
    ''' first matching key wins, and "Not available" is returned when none matches.
    ''' </summary>
    Private Shared Function CpuInfo(ByVal Key As String) As String
        For Each sLine As String In File.ReadAllLines("/proc/cpuinfo")
            Dim parts() As String = sLine.Split(New Char() {":"c}, 2)
            If parts.Length = 2 AndAlso parts(0).Trim = Key Then Return parts(1).Trim
        Next
        Return "Not available"
    End Function

    <Fact>
    Public Sub GetUniqueID_IsStablePerTypeAndDiffersBetweenTypes()
        Dim oMain As New Main("XXX")
        Dim sLicense As String = oMain.GetUniqueID(Main.GetUniqueIDTypeEnum.License)
        Assert.Equal(sLicense, oMain.GetUniqueID(Main.GetUniqueIDTypeEnum.License))
        Assert.Equal(oMain.GetUniqueID(Main.GetUniqueIDTypeEnum.Trial), oMain.GetUniqueID(Main.GetUniqueIDTypeEnum.Trial))
        Assert.NotEqual(sLicense, oMain.GetUniqueID(Main.GetUniqueIDTypeEnum.Trial))
        ' Construction with "YYY" is expected to throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() New Main("YYY"))
    End Sub

    <Fact>
    Public Sub MachineFacts_MatchWhatLinuxReports()
        Dim mi As MachineStuff = New Main("XXX").MachineInfo
        ' The first adapter with an IPv4 address, its MAC joined as Hex() does.
        Dim sMac As String = mi.GetEthernet_EthAddr()
        ' Each MAC byte goes through Hex(), which drops leading zeros, and the results are joined;
        ' First throws if no adapter gives the reported string.
        Dim oAdapter As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces().First(
            Function(n) String.Join("", n.GetPhysicalAddress().GetAddressBytes().Select(Function(b) Hex(b))) = sMac)
        Assert.NotEqual(NetworkInterfaceType.Loopback, oAdapter.NetworkInterfaceType)
        Assert.Contains(mi.GetEthernet_IpAddr(), oAdapter.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address.ToString()))

        Assert.Equal(CpuInfo("model name"), mi.GetCPU_GetVendor())
        Assert.Equal(CpuInfo("model name"), mi.GetCPU_GetProcessorName())
        Dim sMHz As String = CpuInfo("cpu MHz")
        ' For "cpu MHz" such as "2394.456", only the integer part "2394" is compared; the check is
        ' skipped when the line is absent.
        If sMHz <> "Not available" Then Assert.Equal(sMHz.Split("."c)(0), mi.GetCPU_GetSpeed())

        ' The whole of the memory, also above 2 GB.
        Dim lTotal As Long = CLng(File.ReadAllLines("/proc/meminfo")(0).Split(" "c).Where(Function(s) s <> "")(1)) * 1024
        ' The first meminfo line, such as "MemTotal: 16318028 kB", gives tokens "MemTotal:",
        ' "16318028", "kB"; the count is multiplied by 1024 in a Long, which holds byte totals
        ' above 2 GB, then divided twice by 1024 to get 15935.57 MB, which rounds to 15936.
        Assert.Equal(CType(lTotal / 1024 / 1024, Integer), mi.GetWindows_GetMemoryTotal())

        ' On this platform the test expects these fixed answers.
        Assert.Equal("No Service Pack Installed", mi.GetWindows_GetServicePackLevel())
        Assert.Equal("Internet Explorer 0.0.0", mi.GetWindows_IEVersion())
        Assert.False(String.IsNullOrEmpty(mi.GetHDD_GetSerial()))
    End Sub

End Class
