''' <summary>
''' Progress dialog whose controls and layout all come from InitializeComponent. Its Cancel button
''' stops a running download (gb_CancelPressed).
''' </summary>
Public Class frmRecordProcessed

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        gb_CancelPressed = True
    End Sub
End Class
