' Holds two folder-name strings and a reference to an Outlook Items collection; the constructor
' starts both strings as empty.
Imports Microsoft.Office.Interop

Public Class clsEmailSyncHelper
    Public Property BaseFolder As String
    Public Property EmailParentFolder As String
    ''' <summary>
    ''' The constructor never sets this, so it stays Nothing until assigned.
    ''' </summary>
    Public EamilCollection As Microsoft.Office.Interop.Outlook.Items

    Public Sub New()
        BaseFolder = String.Empty
        EmailParentFolder = String.Empty
    End Sub

End Class
