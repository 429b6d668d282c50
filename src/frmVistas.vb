''' <summary>
''' Windows form that handles its own Load event and RichTextBox1's TextChanged event, both handlers
''' running no code.
''' </summary>
Public Class frmVistas


    Private Sub frmVistas_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub RichTextBox1_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox1.TextChanged

    End Sub
End Class
