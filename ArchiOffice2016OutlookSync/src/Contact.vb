''' <summary>
''' A contact row with its addresses. The property names and types are those of the contact
''' columns, so gf_FillObjectProperties can copy a row into it.
''' </summary>
Public Class Contact
    Public Property contact_id As Guid = Guid.NewGuid()
    Public Property user_id As Guid
    Public Property first_name As String
    Public Property last_name As String
    Public Property middle_initial As String
    Public Property salutation As String
    Public Property name_suffix As String
    Public Property clc_contact_name_display As String
    Public Property company_name As String
    Public Property contact_type As String
    Public Property job_title As String
    Public Property misc_comments As String
    Public Property create_date As Date
    Public Property modify_date As Date
    Public Property Addresses As New List(Of Address)
    Public Property MyState As BoState = BoState.Dirty

    ''' <summary>
    ''' Writes the contact when it is dirty (insert when the database does not hold it yet, update
    ''' otherwise), then each of its addresses with their communications.
    ''' </summary>
    Public Sub save()
        If MyState = BoState.Dirty Then
            If clsArchiOfficeHelper.gf_getContactByID(contact_id).Rows.Count = 0 Then
                clsArchiOfficeHelper.gf_CreaterContact(contact_id, contact_type, name_suffix, salutation, first_name, middle_initial, last_name, clc_contact_name_display, company_name, job_title, String.Empty, misc_comments, String.Empty, create_date, modify_date)
            Else
                clsArchiOfficeHelper.gf_UpdateContactByID(contact_type, name_suffix, salutation, first_name, middle_initial, last_name, clc_contact_name_display, company_name, job_title, contact_id.ToString, misc_comments, modify_date)
            End If
            MyState = BoState.Unchanged
        End If
        For Each lo_address As Address In Addresses
            lo_address.save()
        Next
    End Sub
End Class
