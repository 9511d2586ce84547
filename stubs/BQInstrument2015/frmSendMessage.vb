' Stands in for the maker's error reporter, whose library cannot be had: it posts an error's details
' to the report address by HTTP.
Imports System.Collections.Specialized
Imports System.Net

Public Class frmSendMessage
    Public SetBRINOMEXServerAddress As String

    ''' <summary>
    ''' Posts the user, e-mail, module and application names with the exception's type, message and
    ''' stack trace as form fields to SetBRINOMEXServerAddress.
    ''' </summary>
    Public Sub SendErrorsToBRINOMEX(ByVal UserName As String, ByVal UserEmail As String, ByVal ModuleName As String, ByVal ApplicationName As String, ByVal ex As Exception)
        Dim lo_fields As New NameValueCollection From {
            {"UserName", UserName}, {"UserEmail", UserEmail}, {"ModuleName", ModuleName},
            {"ApplicationName", ApplicationName}, {"ErrorType", ex.GetType().FullName},
            {"ErrorMessage", ex.Message}, {"StackTrace", ex.StackTrace}}
        ' A report that cannot be delivered is dropped; it is not worth a second error.
        Try
            Using lo_client As New WebClient()
                lo_client.UploadValues(SetBRINOMEXServerAddress, "POST", lo_fields)
            End Using
        Catch lo_ex As WebException
        End Try
    End Sub
End Class
