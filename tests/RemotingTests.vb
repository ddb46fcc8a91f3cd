Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Run in series with the other MachineState classes, since the constructor clears the shared
''' licence store.
''' </summary>
<Collection("MachineState")>
Public Class RemotingTests
    Implements IDisposable

    Private Const KEY As String = "SOFTWARE\ZalveDor\SolidAuditTS"
    Private m_Saved As New Dictionary(Of String, Object)
    Private m_Existed As Boolean
    Private m_Main As New SolidAuditTS.Remoting.Main

    ' The settings key is kept as the test found it.
    Public Sub New(ByVal Store As LicenseStoreFixture)
        ' The licence store is emptied before each test.
        Store.Clear()
        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey(KEY)
        m_Existed = rk IsNot Nothing
        If m_Existed Then
            ' Every value of the key is saved by name so that Dispose can write it back after a
            ' test deletes the key.
            For Each sName As String In rk.GetValueNames()
                m_Saved(sName) = rk.GetValue(sName)
            Next
            rk.Close()
        End If
        ' The key always exists when a test starts, whether or not it existed before.
        Registry.LocalMachine.CreateSubKey(KEY).Close()
        ' Trace output from the object under test goes to a method that does nothing.
        m_Main.TraceLog = AddressOf Trace
    End Sub

    Private Sub Trace(ByVal Text As String, ByVal Level As Byte, ByVal EventType As Byte)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False means no exception is thrown when a test has already deleted the key; only
        ' the saved values of the key itself are written back.
        Registry.LocalMachine.DeleteSubKeyTree(KEY, False)
        If m_Existed Then
            Dim rk As RegistryKey = Registry.LocalMachine.CreateSubKey(KEY)
            For Each oValue As KeyValuePair(Of String, Object) In m_Saved
                rk.SetValue(oValue.Key, oValue.Value)
            Next
            rk.Close()
        End If
    End Sub

    Private Shared Function Hash(ByVal Password As String) As Byte()
        ' The login methods take the MD5 hash of the password's UTF-8 bytes.
        Return MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Password))
    End Function

    <Fact>
    Public Sub AdminAccount_StartsBlank_AndChangeReplacesThePassword()
        Assert.True(m_Main.IsBlankPassword)
        ' With a blank account, "admin" with the hash of an empty password is accepted and any
        ' other name is refused.
        Assert.True(m_Main.IsValidLoginUser("admin", Hash("")))
        Assert.False(m_Main.IsValidLoginUser("guest", Hash("")))

        m_Main.ChangeAdminAccount("Admin", Hash("s3cret"))
        Assert.False(m_Main.IsBlankPassword)
        Assert.False(m_Main.IsValidLoginUser("Admin", Hash("")))
        Assert.True(m_Main.IsValidLoginUser("Admin", Hash("s3cret")))
        ' The user name is left out, and the login that follows is still expected to work as
        ' "Admin" with the new password.
        m_Main.ChangeAdminAccount(MD5Password:=Hash("other"))
        Assert.True(m_Main.IsValidLoginUser("Admin", Hash("other")))

        Registry.LocalMachine.DeleteSubKeyTree(KEY)
        ' Once the key is deleted, the account falls back to blank, and the old password is no
        ' longer accepted.
        Assert.False(m_Main.IsValidLoginUser("Admin", Hash("")))
        Assert.True(m_Main.IsBlankPassword)
    End Sub

    <Fact>
    Public Sub LanguageMode_IsStored_AndSetsTheUICulture()
        Dim oCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            m_Main.LanguageMode = SolidAuditTS.Remoting.Main.LanguageSelectEnum.EnglishLS
            ' English reads back as 0.
            Assert.Equal(0, m_Main.LanguageMode)
            Assert.Equal("en-US", Thread.CurrentThread.CurrentUICulture.Name)
            m_Main.LanguageMode = SolidAuditTS.Remoting.Main.LanguageSelectEnum.SpanishLS
            ' The culture is reset before AreYouThere, so the later es-ES check shows that
            ' AreYouThere applies the stored language to the current thread.
            Thread.CurrentThread.CurrentUICulture = oCulture
            Assert.True(m_Main.AreYouThere())
            Assert.Equal("es-ES", Thread.CurrentThread.CurrentUICulture.Name)

            ' The service stores the language on a fresh install too.
            Registry.LocalMachine.DeleteSubKeyTree(KEY)
            ' The key is deleted first, so the service's setter has to create the value that
            ' m_Main then reads back.
            SolidAuditTS.Service.Common.LanguageMode = SolidAuditTS.Remoting.Main.LanguageSelectEnum.EnglishLS
            Assert.Equal(0, m_Main.LanguageMode)
        Finally
            ' The culture is restored because the test thread may run other tests afterwards.
            Thread.CurrentThread.CurrentUICulture = oCulture
        End Try
    End Sub

    <Fact>
    Public Sub LicenseInfo_GivesTheStatusHandedIn_AndReadsTheLicenceStore()
        m_Main.StatusLicense = ZalveDor.License.Main.StatusEnum.isOutOfTrialSE
        ' The status handed in comes back from the indexer as 2.
        Assert.Equal(2, m_Main(SolidAuditTS.Remoting.Main.GetLicenseStatusEnum.StatusLS))
        ' A second licence object writes user, company and quantity to the store, and m_Main is
        ' expected to read them from there, with the quantity as the text "7".
        Dim oLicense As New ZalveDor.License.Main(2, "XXX")
        oLicense.SetUserInfo("Ann", "Acme")
        oLicense.UpdateLicenseQty(7)
        Assert.Equal("Ann", m_Main(SolidAuditTS.Remoting.Main.GetLicenseStatusEnum.UserNameLS))
        Assert.Equal("Acme", m_Main(SolidAuditTS.Remoting.Main.GetLicenseStatusEnum.CompanyNameLS))
        Assert.Equal("7", m_Main(SolidAuditTS.Remoting.Main.GetLicenseStatusEnum.LicenseQtyLS))
    End Sub

    ' The service's DataLayer, as RestoreDB reaches it, with a file but no Jet connection.
    Public Class DatabaseFile
        ''' <summary>
        ''' These are the members RestoreDB uses on its data layer; opening and closing do nothing
        ''' here.
        ''' </summary>
        Public DBFullFileName As String
        Public State As Integer
        Public Sub Conn_Close()
        End Sub
        Public Sub Conn_Open()
        End Sub
    End Class

    <Fact>
    Public Sub RestoreDB_ReplacesTheDatabase_AndKeepsIt_WhenTheBackupIsMissing()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sFolder)
        Try
            Dim oData As New DatabaseFile With {.DBFullFileName = Path.Combine(sFolder, "SolidAuditTS.dat")}
            File.WriteAllText(oData.DBFullFileName, "live")
            File.WriteAllText(Path.Combine(sFolder, "backup.dat"), "backup")
            m_Main.MainDatalayer = oData
            ' A missing backup throws, and the live file keeps its content.
            Assert.ThrowsAny(Of Exception)(Sub() m_Main.RestoreDB(Path.Combine(sFolder, "missing.dat")))
            Assert.Equal("live", File.ReadAllText(oData.DBFullFileName))
            m_Main.RestoreDB(Path.Combine(sFolder, "backup.dat"))
            Assert.Equal("backup", File.ReadAllText(oData.DBFullFileName))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ClearInternalDataBase_AnswersFalse_WhenTheDatabaseFails()
        m_Main.MainDatalayer = New SolidAuditTS.Service.DataLayer("SolidAuditTS.dat", "Admin")
        ' A data layer with only a file name and no database behind it makes ClearInternalDataBase
        ' return False rather than throw.
        Assert.False(m_Main.ClearInternalDataBase())
    End Sub

    <Fact>
    Public Sub IsClientVersionOkay_AcceptsOnly100()
        ' Surrounding spaces are ignored, and only 1.0.0 is accepted.
        Assert.True(m_Main.IsClientVersionOkay(" 1.0.0 "))
        Assert.False(m_Main.IsClientVersionOkay("1.0.1"))
    End Sub

End Class
