Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports ZalveDor.License
Imports ZalveDor.MachineInfo.Main

''' <summary>
''' The MachineState collection runs these tests one at a time with the other classes that share the
''' licence store file and the master server process, and xUnit passes both shared fixtures to the
''' constructor.
''' </summary>
<Collection("MachineState")>
Public Class LicenseTests

    Private m_Store As LicenseStoreFixture
    Private m_Server As MasterServerFixture

    Public Sub New(ByVal Store As LicenseStoreFixture, ByVal Server As MasterServerFixture)
        m_Store = Store
        m_Server = Server
        ' Each test starts with the store file deleted, so no licence state written by one test
        ' carries into the next; the store as it was before the run is put back only when the
        ' fixture is disposed.
        m_Store.Clear()
    End Sub

    ''' <summary>
    ''' All tests build the licence object with the same product id, code and name, so a second
    ''' NewLicense() reads what the first one stored; the status checks made after a refusal rely on
    ''' this.
    ''' </summary>
    Private Shared Function NewLicense() As Main
        Return New Main(Main.ProductIdEnum.isSolidAudit_TS, "XXX", "SolidAudit TS")
    End Function

    <Fact>
    Public Sub FreshStore_IsNotInitialized()
        Dim oLicense As Main = NewLicense()
        Assert.Equal(Main.StatusEnum.isNotInitializedSE, oLicense.Status)
        Assert.Equal(0, oLicense.LicenseQty)
        ' The licence object's computer id must equal the one that MachineInfo computes directly
        ' for the same code and id type.
        Assert.Equal(oLicense.UniqueIdComputer(GetUniqueIDTypeEnum.License), New ZalveDor.MachineInfo.Main("XXX").GetUniqueID(GetUniqueIDTypeEnum.License))
    End Sub

    <Fact>
    Public Sub BlockLicenseStatus_Blocks_AndLicenseQtyIsReadBack()
        Dim oLicense As Main = NewLicense()
        oLicense.UpdateLicenseQty(25)
        Assert.Equal(25, oLicense.LicenseQty)
        Assert.True(oLicense.BlockLicenseStatus())
        Assert.Equal(Main.StatusEnum.isBlockedSE, oLicense.Status)
    End Sub

    <Fact>
    Public Sub Trial_CountsItsDays_IgnoresTheClockGoingBack_AndEnds()
        Dim oLicense As Main = NewLicense()
        ' A 30-day trial is set; the check accepts 29 or 30 days left, so it passes whichever way
        ' the first day is counted.
        oLicense.SetTrialPeriod(30, "", oLicense(GetUniqueIDTypeEnum.Trial), 0, 5, "P-2")
        oLicense.SetUserInfo("Ann", "Acme")
        Assert.Equal(Main.StatusEnum.isTrialModeSE, oLicense.Status)
        Assert.InRange(oLicense.TrialDaysLeft, 29, 30)
        Assert.Equal("Ann", oLicense.Name)
        Assert.Equal("P-2", oLicense.ProductId)

        ' A last run stamped 10 days ahead of the clock: the days count from the stamp.
        Dim oStore As New ClassOne(oLicense.GetOffsetByProductName)
        oStore.LoadData()
        ' Worked example: the trial ends 30 days from now, so a stamp at end minus 20 days lies 10
        ' days ahead of the clock; the expected 20 days left shows the count starts from the
        ' stamp, so setting the clock back gains nothing.
        oStore.DateStampLastRun = oStore.DateStampTrialEnd.AddDays(-20)
        oStore.SaveData()
        Assert.Equal(20, oLicense.TrialDaysLeft)

        ' With the stamp ahead of the clock each run adds its minutes, past the end here.
        oStore.DateStampLastRun = oStore.DateStampTrialEnd.AddMinutes(-5)
        oStore.SaveData()
        ' The stamp now sits 5 minutes before the trial end, so the 15 minutes of this run carry
        ' it past the end; UpdateTrialPeriod is expected to return True and the status to become
        ' out of trial.
        Assert.True(oLicense.UpdateTrialPeriod(15))
        Assert.Equal(Main.StatusEnum.isOutOfTrialSE, oLicense.Status)
    End Sub

    <Fact>
    Public Sub Licence_IsForThisMachineOnly()
        Dim oLicense As Main = NewLicense()
        ' The licence is accepted only when the id given matches this machine's licence id; the
        ' same call with any other id yields the changed-CUID status.
        oLicense.SetTrialPeriod2End("KEY", oLicense(GetUniqueIDTypeEnum.License), 1, 10, "P-2")
        Assert.Equal(Main.StatusEnum.isLicensedSE, oLicense.Status)
        oLicense.SetTrialPeriod2End("KEY", "0BADF00D", 1, 10, "P-2")
        Assert.Equal(Main.StatusEnum.isChangedCuidSE, oLicense.Status)
    End Sub

    <Fact>
    Public Sub StatusMaster_EndsInTheServersRefusal()
        ' The server refuses the request with its own error line, and the code is expected to end
        ' in LicenseException 9050 that carries the server's decoded text unchanged.
        Dim ex As LicenseException = Assert.Throws(Of LicenseException)(Sub() NewLicense().StatusMaster(Main.StatusMasterEnum.ProductActivateIdStatus))
        Assert.Equal(9050, ex.ErrorCode)
        Assert.Equal("Licence request refused: this master server grants no licence.", ex.Message)
        ' A new object still reads not initialized, so the refused request stored nothing.
        Assert.Equal(Main.StatusEnum.isNotInitializedSE, NewLicense().Status)
    End Sub

    <Fact>
    Public Sub Notices_ShowUnderXvfb_AndTellTheChoice()
        Dim oLicense As Main = NewLicense()
        ' The closing thread is started before the call because OutOfTrial_Show shows a modal form
        ' and returns only after that form's DialogResult is set; OK gives True and Cancel gives
        ' False.
        CloseWhenShown(DialogResult.OK)
        Assert.True(oLicense.OutOfTrial_Show())
        CloseWhenShown(DialogResult.Cancel)
        Assert.False(oLicense.Blocked_Show())
    End Sub

    <Fact>
    Public Sub Activation_ReachesTheServer_AndStoresNothingOnItsRefusal()
        ' StartLicensing blocks the test thread, so this thread drives its dialogs: OK in the mode
        ' choice, then the registration fields and its OK, then closing the message that follows,
        ' then cancelling the registration dialog.
        Dim oThread As New Thread(
            Sub()
                Dim oMode As Form = Shown(Nothing)
                oMode.Invoke(Sub() CType(oMode, SelectLicenseMode).Bt_OK.PerformClick())
                Dim oDialog As RegistrationActivate = CType(Shown(oMode), RegistrationActivate)
                oDialog.Invoke(Sub()
                                   oDialog.Tx_User.Text = "Ann"
                                   oDialog.Tx_Email.Text = "ann@acme.example"
                               End Sub)
                ' BeginInvoke is used because the click shows a modal message on the UI thread;
                ' Invoke would not return until that message closed, and only this thread closes
                ' it.
                oDialog.BeginInvoke(Sub() oDialog.Bt_OK.PerformClick())
                ' The registration dialog stays visible behind the message, so it is passed as the
                ' form to skip.
                Dim oMessage As Form = Shown(oDialog)
                oMessage.Invoke(Sub() oMessage.DialogResult = DialogResult.OK)
                oDialog.Invoke(Sub() oDialog.DialogResult = DialogResult.Cancel)
            End Sub)
        oThread.IsBackground = True
        oThread.Start()
        NewLicense().StartLicensing()
        ' The refusal line printed by the server shows the activation request reached it.
        Assert.True(m_Server.Printed("ACTIVATE_SESSION refused"))
        Assert.Equal(Main.StatusEnum.isNotInitializedSE, NewLicense().Status)
    End Sub

    Private Shared Sub CloseWhenShown(ByVal Result As DialogResult)
        Dim oThread As New Thread(
            Sub()
                Dim oForm As Form = Shown(Nothing)
                ' The form belongs to the UI thread, so DialogResult is set through Invoke;
                ' setting it closes the modal form.
                oForm.Invoke(Sub() oForm.DialogResult = Result)
            End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ' Waits for a shown form other than the one given.
    Private Shared Function Shown(ByVal Other As Form) As Form
        ' Polls every 100 ms up to 100 times, about 10 seconds, then gives Nothing.
        For i As Integer = 1 To 100
            Thread.Sleep(100)
            ' Skipping the given form lets a caller wait for the next dialog while the previous
            ' one is still open.
            Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f IsNot Other)
            If oForm IsNot Nothing Then Return oForm
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' These tests have no Collection attribute, so they are not run in series with the MachineState
''' ones.
''' </summary>
Public Class ValidateTests

    <Fact>
    Public Sub WrongActivateCode_Throws()
        Assert.Equal(9050, Assert.Throws(Of LicenseException)(Function() New Main(2, "YYY")).ErrorCode)
    End Sub

    ''' <summary>
    ''' Rows: fewer than 4 characters gives 2004; a space, no "@" or no dot after the "@" gives 2009
    ''' with the address quoted in the message.
    ''' </summary>
    <Theory>
    <InlineData("abc", 2004, "The text must have at least 4 characters.")>
    <InlineData("a b@c.d", 2009, """a b@c.d"" is not a valid e-mail address.")>
    <InlineData("abc.def", 2009, """abc.def"" is not a valid e-mail address.")>
    <InlineData("ab@cdef", 2009, """ab@cdef"" is not a valid e-mail address.")>
    Public Sub ValidateEmail_RefusesWithNumberAndText(ByVal Address As String, ByVal Number As Integer, ByVal Text As String)
        Dim ex As GeneralException = Assert.Throws(Of GeneralException)(Sub() Call New Validate().ValidateEmail(Address))
        Assert.Equal(Number, ex.Number)
        Assert.Equal(Text, ex.Message)
    End Sub

    <Fact>
    Public Sub ValidateEmail_PassesBlankAndGoodAddresses_AndRefusesLongOnes()
        Call New Validate().ValidateEmail("   ")
        Call New Validate().ValidateEmail("ann.lee@acme.example")
        ' A 120-character local part plus "@acme.com" is 129 characters and gives 2005, while the
        ' blank text above passes.
        Assert.Equal(2005, Assert.Throws(Of GeneralException)(Sub() Call New Validate().ValidateEmail(New String("a"c, 120) & "@acme.com")).Number)
    End Sub

End Class
