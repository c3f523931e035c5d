''' <summary>
''' Shows a rich text box whose text-changed handler does nothing.
''' </summary>
Public Class Form2

    Private Sub RichTextBox1_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox1.TextChanged

    End Sub
End Class
