''' <summary>
''' A licence notice with OK and Cancel, shared by OutOfTrial, Blocked and CUIDChanged; Okey tells
''' whether the person chose OK.
''' </summary>
Public Class NoticeForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Friend so each derived notice, such as OutOfTrial, sets its own text.
    ''' </summary>
    Friend WithEvents Lb_Notice As System.Windows.Forms.Label
    Friend WithEvents Bt_OK As System.Windows.Forms.Button
    Friend WithEvents Bt_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Lb_Notice = New System.Windows.Forms.Label
        Me.Bt_OK = New System.Windows.Forms.Button
        Me.Bt_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Lb_Notice
        '
        Me.Lb_Notice.Location = New System.Drawing.Point(12, 12)
        Me.Lb_Notice.Size = New System.Drawing.Size(360, 60)
        '
        'Bt_OK
        '
        Me.Bt_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Bt_OK.Location = New System.Drawing.Point(216, 80)
        Me.Bt_OK.Text = "OK"
        '
        'Bt_Cancel
        '
        Me.Bt_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Bt_Cancel.Location = New System.Drawing.Point(297, 80)
        Me.Bt_Cancel.Text = "Cancel"
        '
        'NoticeForm
        '
        Me.AcceptButton = Me.Bt_OK
        Me.CancelButton = Me.Bt_Cancel
        Me.ClientSize = New System.Drawing.Size(384, 115)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Lb_Notice, Me.Bt_OK, Me.Bt_Cancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub

#End Region

    ''' <summary>
    ''' True only after the form was closed with OK, by the button or Enter; Cancel, Esc or the
    ''' close box give False.
    ''' </summary>
    Public ReadOnly Property Okey() As Boolean
        Get
            Return Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End Get
    End Property

End Class
