''' <summary>
''' Progress dialog whose controls and layout all come from InitializeComponent.
''' </summary>
Public Class frmRecordProcessed

End Class
