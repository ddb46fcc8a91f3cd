Imports System.IO
Imports Xunit

Public Class TextLoggerTests

    <Fact>
    Public Sub TextLogger_WritesBannersAndEvents_OnlyWhileStarted()
        ' Ends with a slash because the log file path below is built by plain concatenation onto
        ' the folder.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(sFolder)
        Try
            ' PathToLog and StartTextLogger are shared members, so their state carries over
            ' between tests running in the same process.
            SolidAuditTS.TextLogger.TextLogger.PathToLog = sFolder
            Dim oLogger As New SolidAuditTS.TextLogger.TextLogger
            ' This event is logged before StartTextLogger runs, so no log file may exist yet.
            oLogger.TextLoggerEvent("before start")
            Assert.False(File.Exists(sFolder & "TextLogger.log"))

            SolidAuditTS.TextLogger.TextLogger.StartTextLogger()
            oLogger.TextLoggerEvent("session event")
            oLogger.StopTextLogger()

            Dim sLines() As String = File.ReadAllLines(sFolder & "TextLogger.log")
            Assert.Contains(sLines, Function(s) s.Contains("Start SolidAuditTS logger"))
            ' Index 3 means the start banner is expected to take up the first three lines of the
            ' file.
            Assert.Equal("session event", sLines(3))
            Assert.Contains(sLines, Function(s) s.Contains("End SolidAuditTS logger"))
            Assert.DoesNotContain(sLines, Function(s) s.Contains("before start"))
        Finally
            ' The recursive delete in Finally removes the temporary folder and log even when an
            ' assertion fails.
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Once the free-space check fails, the logger is expected to stop itself, so the second event
    ''' must add nothing.
    ''' </summary>
    <Fact>
    Public Sub TextLogger_WhenSpaceIsShort_WritesTheNoticeAndTheEndBanner_AndStops()
        ' A relative folder: the free-space query can't measure it and reports no free bytes.
        Dim sFolder As String = Path.GetRandomFileName() & "/"
        Directory.CreateDirectory(sFolder)
        Try
            SolidAuditTS.TextLogger.TextLogger.PathToLog = sFolder
            Dim oLogger As New SolidAuditTS.TextLogger.TextLogger
            SolidAuditTS.TextLogger.TextLogger.StartTextLogger()
            oLogger.TextLoggerEvent("session event")
            oLogger.TextLoggerEvent("after the stop")

            Dim sLines() As String = File.ReadAllLines(sFolder & "TextLogger.log")
            ' Seven lines in total shows that the event written after the automatic stop was
            ' dropped.
            Assert.Equal(7, sLines.Length)
            Assert.Contains("Not enought disk space to write this log. Diskspace: 0", sLines(3))
            Assert.Contains("End SolidAuditTS logger", sLines(5))
        Finally
            ' The relative folder sits under the working directory, so it is removed recursively
            ' here too.
            Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
