Imports System.IO
Imports SolidAuditTS.Service
Imports Xunit

''' <summary>
''' Run in series with the other MachineState classes, since the service reads the licence store
''' that the constructor clears.
''' </summary>
<Collection("MachineState")>
Public Class ServiceStartTests

    Public Sub New(ByVal Store As LicenseStoreFixture)
        Store.Clear()
    End Sub

    ' The trace files of the service's code, run here or under mono-service. Under Mono the base
    ' directory has no trailing separator, so the trace file name follows the folder name directly.
    Private Shared Function TraceFiles() As String()
        ' For a base directory "/x/bin/", trimming gives "/x/bin", so the search runs in "/x" for
        ' "binSolidAuditTSService.exe_TraceLog_*.log".
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Return Directory.GetFiles(Path.GetDirectoryName(sFolder), Path.GetFileName(sFolder) & "SolidAuditTSService.exe_TraceLog_*.log")
    End Function

    ' Runs the service as its users do, under mono-service, and returns the trace it wrote.
    Private Shared Function StartService(ByVal ParamArray Args() As String) As String
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        ' The files already present are noted, so only the trace files this run writes are read.
        Dim sBefore() As String = TraceFiles()
        Dim sLock As String = Path.GetTempFileName()
        ' GetTempFileName creates the file, so it is deleted and the service is handed only an
        ' unused lock path.
        File.Delete(sLock)
        Dim oService As System.Diagnostics.Process = System.Diagnostics.Process.Start("mono-service", "--debug -l:" & sLock & " """ & Path.Combine(sFolder, "SolidAuditTSService.exe") & """ " & String.Join(" ", Args))
        ' The service is expected to stop on its own within 60 seconds once the licence check
        ' fails.
        Assert.True(oService.WaitForExit(60000))
        File.Delete(sLock)
        Dim sTrace As String = Nothing
        ' The new trace files are joined and deleted; the result stays Nothing when none was
        ' written.
        For Each sFile As String In TraceFiles().Except(sBefore)
            sTrace &= File.ReadAllText(sFile)
            File.Delete(sFile)
        Next
        Return sTrace
    End Function

    <Fact>
    Public Sub Start_StopsAtTheLicenceCheck_AndTracesIt()
        Dim sTrace As String = StartService("-trace", "5")
        Assert.Contains("OnStart() event --- START", sTrace)
        ' The traced message is the resource text for an uninitialized licence, so it matches the
        ' current UI language.
        Assert.Contains("VB6Exception: " & New SolidAuditTS.Resource.Main().Res.GetString("Message.License.NotInitialized"), sTrace)
        Assert.Contains("at SolidAuditTS.Service.SolidAuditTS.CheckLicenseProc", sTrace)
        ' Neither message appears, which shows the start stopped before the database and the
        ' listener.
        Assert.DoesNotContain("Opening database", sTrace)
        Assert.DoesNotContain("Listening to", sTrace)
    End Sub

    <Fact>
    Public Sub Start_WithATraceLevelAbove10_TracesNothing()
        ' A trace level above 10 writes no file at all.
        Assert.Null(StartService("-trace", "20"))
    End Sub

    <Fact>
    Public Sub TraceLog_FirstEventAfterAStop_StartsANewFileAndWritesTheEvent()
        Dim sBefore() As String = TraceFiles()
        Try
            ' Stopping first makes the next event open a new file; Single then requires that
            ' exactly one new file was written.
            TraceLog.StopTrace()
            TraceLog.TraceEvent("first event", 0)
            TraceLog.StopTrace()
            Dim sText As String = File.ReadAllText(TraceFiles().Except(sBefore).Single())
            Assert.Contains("INFORMATION" & vbTab & "first event", sText)
            Assert.Contains("Trace stopped", sText)
        Finally
            For Each sFile As String In TraceFiles().Except(sBefore)
                File.Delete(sFile)
            Next
        End Try
    End Sub

End Class

Public Class ServiceRuleTests

    <Fact>
    Public Sub LogonArray_CountsRepeatsUnderTheFirstSession()
        ' Two logons from the same station and address, with sessions 3 and 7, are expected to
        ' keep the first session id and count State 2.
        Dim oLogons As New LogonArray
        oLogons.Add(3, "RDP-Tcp#1", "192.0.2.10")
        oLogons.Add(7, "RDP-Tcp#1", "192.0.2.10")
        Assert.Equal(3, oLogons.Item("RDP-Tcp#1", "192.0.2.10").SessionID)
        Assert.Equal(2, oLogons.Item("RDP-Tcp#1", "192.0.2.10").State)
        Assert.Null(oLogons.Item("RDP-Tcp#2", "192.0.2.10"))
        Assert.False(oLogons.Exists("RDP-Tcp#1", "192.0.2.11"))
        oLogons.Remove("RDP-Tcp#1", "192.0.2.10")
        Assert.False(oLogons.Exists("RDP-Tcp#1", "192.0.2.10"))
    End Sub

    <Fact>
    Public Sub ArrayOrderByDate_GivesOneBasedIndexesNewestFirst()
        Dim oConnections As New TcpConnectionClass
        ' Hours 10, 12 and 11 are added as items 1, 2 and 3, so newest first gives {2, 3, 1}; an
        ' empty list gives an empty array.
        For Each iHour As Integer In {10, 12, 11}
            Dim oItem As New TcpConnectionClass.TCPConnItem
            oItem.CreateDate = Today.AddHours(iHour)
            oConnections.AddByVal(oItem)
        Next
        Assert.Equal(New Integer() {2, 3, 1}, oConnections.ArrayOrderByDate)
        Assert.Empty(New TcpConnectionClass().ArrayOrderByDate)
    End Sub

    <Fact>
    Public Sub Add23hs_AddsTwentyThreeHoursFiftyNineMinutesAndSeconds()
        ' 10:30:00 plus 23:59:59 gives 10:29:59 on the next day.
        Assert.Equal(#12/16/2026 10:29:59 AM#, New DataLayer("SolidAuditTS.dat", "Admin").Add23hs(#12/15/2026 10:30:00 AM#))
    End Sub

    <Fact>
    Public Sub ParseEvent_FillsUserAndAddress()
        ' The message text is expected to come from the shared resource object, so it is set
        ' before ParseEvent is called.
        Common.g_MainResource = New SolidAuditTS.Resource.Main
        Dim oSession As New ClientSession
        oSession.Username = "ann"
        oSession.ClientIpAddress = "192.0.2.10"
        Assert.Equal("ann logged on from 192.0.2.10.", New Logger().ParseEvent(LogType.vbLogTS_SessionLogOn_Ok, oSession))
    End Sub

End Class
