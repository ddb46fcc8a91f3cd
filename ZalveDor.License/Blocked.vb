''' <summary>
''' Reuses NoticeForm, changing only its message to a blocked licence.
''' </summary>
Public Class Blocked
    Inherits NoticeForm

    Public Sub New()
        MyBase.New()
        Me.Lb_Notice.Text = "The licence of this product has been blocked. Choose OK to contact your vendor."
    End Sub

End Class
