''' <summary>
''' Asks whether to start a trial or to activate a licence; OK and Cancel set DialogResult.
''' </summary>
Public Class SelectLicenseMode
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Both buttons sit directly on the form, so they form one group and checking one clears the
    ''' other; Trial starts checked.
    ''' </summary>
    Friend WithEvents Op_LicenseType_Trial As System.Windows.Forms.RadioButton
    Friend WithEvents Op_LicenseType_License As System.Windows.Forms.RadioButton
    Friend WithEvents Bt_OK As System.Windows.Forms.Button
    Friend WithEvents Bt_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Op_LicenseType_Trial = New System.Windows.Forms.RadioButton
        Me.Op_LicenseType_License = New System.Windows.Forms.RadioButton
        Me.Bt_OK = New System.Windows.Forms.Button
        Me.Bt_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Op_LicenseType_Trial
        '
        Me.Op_LicenseType_Trial.Checked = True
        Me.Op_LicenseType_Trial.Location = New System.Drawing.Point(16, 12)
        Me.Op_LicenseType_Trial.Size = New System.Drawing.Size(300, 24)
        Me.Op_LicenseType_Trial.Text = "Start the trial period"
        '
        'Op_LicenseType_License
        '
        Me.Op_LicenseType_License.Location = New System.Drawing.Point(16, 40)
        Me.Op_LicenseType_License.Size = New System.Drawing.Size(300, 24)
        Me.Op_LicenseType_License.Text = "Activate a licence with a product key"
        '
        'Bt_OK
        '
        Me.Bt_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Bt_OK.Location = New System.Drawing.Point(160, 76)
        Me.Bt_OK.Text = "OK"
        '
        'Bt_Cancel
        '
        Me.Bt_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Bt_Cancel.Location = New System.Drawing.Point(241, 76)
        Me.Bt_Cancel.Text = "Cancel"
        '
        'SelectLicenseMode
        '
        Me.AcceptButton = Me.Bt_OK
        Me.CancelButton = Me.Bt_Cancel
        Me.ClientSize = New System.Drawing.Size(328, 111)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Op_LicenseType_Trial, Me.Op_LicenseType_License, Me.Bt_OK, Me.Bt_Cancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub

#End Region

    ' With the trial option disabled by the caller, the licence option is the one chosen.
    Private Sub SelectLicenseMode_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs before the form first appears, so the switch is made before it is seen.
        If Not Op_LicenseType_Trial.Enabled Then Op_LicenseType_License.Checked = True
    End Sub

End Class
