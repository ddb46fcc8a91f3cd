Imports Xunit
Imports ZalveDor.MasterServer.Conn

''' <summary>
''' Serialized with the other MachineState classes, and given the shared server fixture.
''' </summary>
<Collection("MachineState")>
Public Class MasterServerConnTests

    Private m_Server As MasterServerFixture

    Public Sub New(ByVal Server As MasterServerFixture)
        m_Server = Server
    End Sub

    <Fact>
    Public Sub Connect_GetsWelcome_RefusesASecondConnect_AndDisconnectCloses()
        Dim oConn As New Main("XXX")
        ' Before Connect, a status request is expected to fail with 6010.
        Dim ex As GeneralException = Assert.Throws(Of GeneralException)(Sub() oConn.CheckLicenseStatus("1", "ID"))
        Assert.Equal(6010, ex.ErrorCode)

        oConn.Connect()
        Assert.True(oConn.Connected)
        ' A second Connect on an open connection gives 9501, a second Disconnect gives 6011, and
        ' construction with "YYY" gives 6001.
        Assert.Equal(9501, Assert.Throws(Of GeneralException)(Sub() oConn.Connect()).ErrorCode)
        oConn.Disconnect()
        Assert.False(oConn.Connected)
        Assert.Equal(6011, Assert.Throws(Of GeneralException)(Sub() oConn.Disconnect()).ErrorCode)
        Assert.Equal(6001, Assert.Throws(Of GeneralException)(Function() New Main("YYY")).ErrorCode)
    End Sub

    <Fact>
    Public Sub CheckLicenseStatus_ComesBackAsTheServersRefusal()
        Dim oConn As New Main("XXX")
        oConn.Connect()
        Try
            ' 7001 is the refusal code the server sends, and the message is its Base64 text
            ' decoded.
            Dim ex As GeneralException = Assert.Throws(Of GeneralException)(Sub() oConn.CheckLicenseStatus("2", "ABCDEF01", True))
            Assert.Equal(7001, ex.ErrorCode)
            Assert.Equal("Licence request refused: this master server grants no licence.", ex.Message)
        Finally
            oConn.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReportError_ReachesTheServerWithTheDescriptionAsSent()
        Dim oConn As New Main("XXX")
        oConn.Connect()
        ' "P-2 " has a trailing space, and the description holds parentheses and a colon; the
        ' server decodes the fields it receives in Base64 before printing them.
        oConn.ReportError("guid-1", "P-2 ", 2, 1, 1, Now, 666, "Disk full (drive D:)", "Proc", "Src", "1.0.0", "no comment", "CPU", 512, "OS", "127.0.0.1", "IE", "HOST", "user", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        oConn.Disconnect()
        ' The server prints the fields joined by "|", so these substrings check their order and
        ' values; "P-2" appears without its trailing space.
        Assert.True(m_Server.Printed("REPORT_ERROR|guid-1|P-2|2|1|1|"))
        Assert.True(m_Server.Printed("|666|Disk full (drive D:)|Proc|Src|1.0.0|no comment|"))
    End Sub

End Class
