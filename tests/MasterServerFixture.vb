Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Runs the master-server stand-in (stubs/MasterServer) for the tests that talk to it, and keeps
''' what it prints.
''' </summary>
Public Class MasterServerFixture
    Implements IDisposable

    Private m_Process As Process
    Public ReadOnly Output As New System.Collections.Concurrent.ConcurrentQueue(Of String)

    Public Sub New()
        m_Process = New Process()
        m_Process.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MasterServer.exe") & """")
        m_Process.StartInfo.UseShellExecute = False
        m_Process.StartInfo.RedirectStandardOutput = True
        AddHandler m_Process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Output.Enqueue(e.Data)
        m_Process.Start()
        m_Process.BeginOutputReadLine()
        For i As Integer = 1 To 100
            If Output.Count > 0 Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Waits until the stand-in has printed a line holding the text.
    ''' </summary>
    Public Function Printed(ByVal Text As String) As Boolean
        For i As Integer = 1 To 50
            If Output.Any(Function(s) s.Contains(Text)) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.Kill()
        m_Process.WaitForExit()
    End Sub

End Class

''' <summary>
''' Keeps the machine's licence store as the tests found it: saved first, put back at the end.
''' </summary>
Public Class LicenseStoreFixture
    Implements IDisposable

    Private m_Saved() As Byte

    Public Sub New()
        If File.Exists(ZalveDor.License.ClassOne.FileName) Then m_Saved = File.ReadAllBytes(ZalveDor.License.ClassOne.FileName)
        Clear()
    End Sub

    Public Sub Clear()
        If File.Exists(ZalveDor.License.ClassOne.FileName) Then File.Delete(ZalveDor.License.ClassOne.FileName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
        If m_Saved IsNot Nothing Then File.WriteAllBytes(ZalveDor.License.ClassOne.FileName, m_Saved)
    End Sub

End Class

''' <summary>
''' The tests that share the master-server stand-in or the machine's licence store run one at a time.
''' </summary>
<CollectionDefinition("MachineState")>
Public Class MachineStateCollection
    Implements ICollectionFixture(Of MasterServerFixture), ICollectionFixture(Of LicenseStoreFixture)
End Class
