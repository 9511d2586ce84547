' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the plain window that Display shows.
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Form "ItemWindow": a PropertyGrid "Grid" over the item, a "SaveButton" and, for mail, a "SendButton".
    ''' Editing a field marks the item unsaved; closing raises the item's Close event (Cancel keeps it open).
    ''' </summary>
    Friend Class ItemWindow
        Inherits Form
        Private ReadOnly mCore As ItemCore

        Friend Sub New(core As ItemCore)
            mCore = core
            Dim item = core.Owner
            Dim title = item.GetType().GetProperty(If(TypeOf item Is ContactItem, "LastFirstSpaceOnly", "Subject")).GetValue(item, Nothing)
            Name = "ItemWindow" : Text = item.GetType().Name & " - " & CStr(title) : Width = 520 : Height = 640
            Dim grid As New PropertyGrid With {.Name = "Grid", .Dock = DockStyle.Fill, .SelectedObject = item}
            AddHandler grid.PropertyValueChanged, Sub(s, e) mCore.Dirty = True
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
            Dim saveButton As New Button With {.Name = "SaveButton", .Text = "Save"}
            AddHandler saveButton.Click, Sub(s, e) mCore.Save()
            buttons.Controls.Add(saveButton)
            If TypeOf item Is MailItem Then
                Dim sendButton As New Button With {.Name = "SendButton", .Text = "Send"}
                AddHandler sendButton.Click, Sub(s, e) SendMail(DirectCast(item, MailItem))
                buttons.Controls.Add(sendButton)
            End If
            Controls.Add(grid)
            Controls.Add(buttons)
        End Sub

        Private Sub SendMail(mail As MailItem)
            If mCore.Raise("Send") Then Return
            mail.Sent = True
            mail.SentOn = Date.Now
            mCore.Save()
            Close()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            e.Cancel = mCore.Raise("Close")
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
