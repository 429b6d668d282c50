''' <summary>
''' Class whose only member handles the base class's Load event and does nothing.
''' </summary>
Public Class frmVistasHANA

    Private Sub frmVistasHANA_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
