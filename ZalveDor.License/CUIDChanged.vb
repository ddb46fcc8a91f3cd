''' <summary>
''' NoticeForm variant whose only change is the message about another computer.
''' </summary>
Public Class CUIDChanged
    Inherits NoticeForm

    Public Sub New()
        MyBase.New()
        Me.Lb_Notice.Text = "This computer is not the one the product was licensed for. Choose OK to activate it again."
    End Sub

End Class
