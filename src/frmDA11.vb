''' <summary>
''' Form class whose Load handler is empty, so loading runs no extra setup.
''' </summary>
Public Class frmDA11

    Private Sub frmDA11_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
