Imports ZalveDor.MachineInfo.Main

''' <summary>
''' Asks for the registration data, sends it with the machine facts to the master server
''' (ACTIVATE_SESSION) and stores the answer: a trial in TrialMode, the end of the trial and the
''' licence in LicenseMode. A refusal is shown and nothing is stored.
''' </summary>
Public Class RegistrationActivate
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' TrialMode sends StartTrial as True and stores the answer with SetTrialPeriod; LicenseMode
    ''' sends False, enables the product key field and stores the answer with SetTrialPeriod2End.
    ''' </summary>
    Public Enum FormModeEnum As Byte
        TrialMode = 0
        LicenseMode = 1
    End Enum

#Region " Declaration "
    ''' <summary>
    ''' The caller sets FormMode, License and TrialActivated before showing the form: Load reads
    ''' FormMode, and the OK click reads all three.
    ''' </summary>
    Private m_FormMode As FormModeEnum
    Private m_License As Main
    Private m_TrialActivated As Boolean
#End Region

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Friend WithEvents Tx_User As System.Windows.Forms.TextBox
    Friend WithEvents Tx_Company As System.Windows.Forms.TextBox
    Friend WithEvents Tx_City As System.Windows.Forms.TextBox
    Friend WithEvents Tx_ZipCode As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Its Maximum is raised to Short.MaxValue in InitializeComponent, so the CShort conversion in
    ''' the OK click stays in range; the minimum keeps the control's default of 0.
    ''' </summary>
    Friend WithEvents Nu_State As System.Windows.Forms.NumericUpDown
    Friend WithEvents Nu_Country As System.Windows.Forms.NumericUpDown
    Friend WithEvents Tx_Phone1 As System.Windows.Forms.TextBox
    Friend WithEvents Tx_Phone2 As System.Windows.Forms.TextBox
    Friend WithEvents Tx_Email As System.Windows.Forms.TextBox
    Friend WithEvents Tx_WebSite As System.Windows.Forms.TextBox
    Friend WithEvents Tx_ProductKey As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Bt_OK has no DialogResult, unlike Bt_Cancel, so pressing it does not close the form by
    ''' itself; only a fully successful click sets DialogResult to OK, and any failure leaves the
    ''' form open for another try.
    ''' </summary>
    Friend WithEvents Bt_OK As System.Windows.Forms.Button
    Friend WithEvents Bt_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Tx_User = New System.Windows.Forms.TextBox
        Me.Tx_Company = New System.Windows.Forms.TextBox
        Me.Tx_City = New System.Windows.Forms.TextBox
        Me.Tx_ZipCode = New System.Windows.Forms.TextBox
        Me.Nu_State = New System.Windows.Forms.NumericUpDown
        Me.Nu_Country = New System.Windows.Forms.NumericUpDown
        Me.Tx_Phone1 = New System.Windows.Forms.TextBox
        Me.Tx_Phone2 = New System.Windows.Forms.TextBox
        Me.Tx_Email = New System.Windows.Forms.TextBox
        Me.Tx_WebSite = New System.Windows.Forms.TextBox
        Me.Tx_ProductKey = New System.Windows.Forms.TextBox
        Me.Bt_OK = New System.Windows.Forms.Button
        Me.Bt_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Fields, one row each with its caption
        '
        AddField(0, "User", Me.Tx_User)
        AddField(1, "Company", Me.Tx_Company)
        AddField(2, "City", Me.Tx_City)
        AddField(3, "Zip code", Me.Tx_ZipCode)
        AddField(4, "State", Me.Nu_State)
        AddField(5, "Country", Me.Nu_Country)
        AddField(6, "Phone", Me.Tx_Phone1)
        AddField(7, "Other phone", Me.Tx_Phone2)
        AddField(8, "E-mail", Me.Tx_Email)
        AddField(9, "Web site", Me.Tx_WebSite)
        AddField(10, "Product key", Me.Tx_ProductKey)
        Me.Nu_State.Maximum = Short.MaxValue
        Me.Nu_Country.Maximum = Short.MaxValue
        '
        'Bt_OK
        '
        Me.Bt_OK.Location = New System.Drawing.Point(216, 312)
        Me.Bt_OK.Text = "OK"
        '
        'Bt_Cancel
        '
        Me.Bt_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Bt_Cancel.Location = New System.Drawing.Point(297, 312)
        Me.Bt_Cancel.Text = "Cancel"
        '
        'RegistrationActivate
        '
        Me.AcceptButton = Me.Bt_OK
        Me.CancelButton = Me.Bt_Cancel
        Me.ClientSize = New System.Drawing.Size(384, 347)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Bt_OK, Me.Bt_Cancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Lays out one caption and control per row, 27 pixels apart, with the caption 3 pixels lower
    ''' than its field; row 10 (Product key) puts the caption at y 285 and the field at y 282, just
    ''' above the buttons at y 312.
    ''' </summary>
    Private Sub AddField(ByVal Row As Integer, ByVal Caption As String, ByVal Field As System.Windows.Forms.Control)
        Dim oLabel As New System.Windows.Forms.Label
        oLabel.Text = Caption
        oLabel.Location = New System.Drawing.Point(12, 15 + Row * 27)
        oLabel.Size = New System.Drawing.Size(100, 20)
        Field.Location = New System.Drawing.Point(120, 12 + Row * 27)
        Field.Size = New System.Drawing.Size(252, 20)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {oLabel, Field})
    End Sub

#End Region

#Region " Properties "
    Public Property FormMode() As FormModeEnum
        Get
            Return m_FormMode
        End Get
        Set(ByVal Value As FormModeEnum)
            m_FormMode = Value
        End Set
    End Property

    Public Property License() As Main
        Get
            Return m_License
        End Get
        Set(ByVal Value As Main)
            m_License = Value
        End Set
    End Property

    Public Property TrialActivated() As Boolean
        Get
            Return m_TrialActivated
        End Get
        Set(ByVal Value As Boolean)
            m_TrialActivated = Value
        End Set
    End Property
#End Region

    ' The product key is asked only when a licence is activated.
    Private Sub RegistrationActivate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Tx_ProductKey.Enabled = (m_FormMode = FormModeEnum.LicenseMode)
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bt_OK.Click
        Dim oMasterServerConn As ZalveDor.MasterServer.Conn.Main
        Try
            ' Runs before any connection is made, so an exception from it ends the click without
            ' contacting the server and leaves oMasterServerConn Nothing.
            Call New Validate().ValidateEmail(Tx_Email.Text)

            Dim oMachineInfo As MachineInfo.MachineStuff = New MachineInfo.Main("XXX").MachineInfo
            Dim TrialMode As Boolean = (m_FormMode = FormModeEnum.TrialMode)
            ' The ID sent is the one m_License gives for the kind CUIDType returns for the current
            ' mode; with License unset this throws and the general catch shows the message.
            Dim UniqueMachineId As String = m_License(CUIDType(TrialMode))
            Dim TrialUniqueMachineId As String = Nothing
            ' The trial ID is sent only when a trial was activated before; otherwise Nothing goes
            ' in that field.
            If m_TrialActivated Then TrialUniqueMachineId = m_License(GetUniqueIDTypeEnum.Trial)

            oMasterServerConn = New ZalveDor.MasterServer.Conn.Main("XXX")
            ' Connect must succeed first, since the session call throws 6010 until the server has
            ' answered WELCOME.
            Call oMasterServerConn.Connect()
            Call oMasterServerConn.StartTrial2ActivateSession(UniqueMachineId, Tx_User.Text, Tx_Company.Text, Tx_City.Text, Tx_ZipCode.Text, _
                CShort(Nu_State.Value), CShort(Nu_Country.Value), Tx_Phone1.Text, Tx_Phone2.Text, Tx_Email.Text, Tx_WebSite.Text, _
                oMachineInfo.GetCPU_GetProcessorName, oMachineInfo.GetWindows_GetMemoryTotal, oMachineInfo.GetWindows_OSVersion, _
                oMachineInfo.GetWindows_IEVersion, oMachineInfo.GetWindows_GetMachineName, oMachineInfo.GetWindows_GetUserName, _
                oMachineInfo.GetEthernet_EthAddr, oMachineInfo.GetHDD_GetSerial, Common.Id_ProductType, Tx_ProductKey.Text, _
                TrialUniqueMachineId, TrialMode)

            ' ACTIVATE_SESSION answers ProductActivateStatus, ProductUserLicenseQty, IdProduct, TrialDays.
            If TrialMode Then
                ' Only this path passes the trial days (slot 3); both paths then pass the key, the
                ' machine ID and slots 0 to 2 in reply order.
                Call m_License.SetTrialPeriod(CByte(oMasterServerConn(3)), Tx_ProductKey.Text, UniqueMachineId, CInt(oMasterServerConn(0)), CInt(oMasterServerConn(1)), CStr(oMasterServerConn(2)))
            Else
                Call m_License.SetTrialPeriod2End(Tx_ProductKey.Text, UniqueMachineId, CInt(oMasterServerConn(0)), CInt(oMasterServerConn(1)), CStr(oMasterServerConn(2)))
            End If
            Call m_License.SetUserInfo(Tx_User.Text, Tx_Company.Text)
            ' Reached only when every step above succeeded; setting DialogResult closes the modal
            ' form with OK.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As GeneralException
            Call Common.HandleExcepcion(ex)
        Catch ex As ZalveDor.MasterServer.Conn.GeneralException
            ' Server errors are wrapped as a Fatal GeneralException carrying the server's code and
            ' text, so Common.HandleExcepcion handles both kinds.
            Call Common.HandleExcepcion(New GeneralException(ex.ErrorCode, ex.Message, GeneralException.GeneralExceptionTypeEnum.Fatal))
        Catch ex As Exception
            Call MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
        Finally
            ' oMasterServerConn is Nothing when the click failed before it was created, and
            ' Connected is tested because Disconnect throws 6011 when the socket is closed.
            If Not oMasterServerConn Is Nothing Then
                If oMasterServerConn.Connected Then oMasterServerConn.Disconnect()
            End If
        End Try
    End Sub

End Class
