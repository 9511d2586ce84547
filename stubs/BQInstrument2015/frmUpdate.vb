' Stands in for the maker's update window, whose library cannot be had: the update notes as RTF and
' a link to the detailed change log.
Imports System.Windows.Forms

Public Class frmUpdate
    Inherits Form

    Public txtMessage As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    ''' <summary>Opens the address its Tag holds.</summary>
    Public WithEvents lblLink As New LinkLabel With {.Dock = DockStyle.Bottom, .Text = "Change log"}

    Public Sub New()
        Text = "Update available"
        Width = 520
        Height = 420
        Controls.Add(txtMessage)
        Controls.Add(lblLink)
    End Sub

    Private Sub lblLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        If lblLink.Tag IsNot Nothing Then Process.Start(lblLink.Tag.ToString())
    End Sub
End Class
