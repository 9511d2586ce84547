''' <summary>
''' An address row of a contact with its communications. The property names and types are those
''' of the address columns, so gf_FillObjectProperties can copy a row into it.
''' </summary>
Public Class Address
    Public Property address_id As Guid = Guid.NewGuid()
    Public Property contact_id As Guid
    Public Property salutation As String
    Public Property first_name As String
    Public Property middle_initial As String
    Public Property last_name As String
    Public Property company_name As String
    Public Property address1 As String
    Public Property address2 As String
    Public Property city As String
    Public Property zip As String
    Public Property state As String
    Public Property country As String
    Public Property tab_name As String
    Public Property tab_number As Integer
    Public Property sync_flag As Integer
    Public Property create_date As Date
    Public Property modify_date As Date
    Public Property Communication As New List(Of Communication)
    Public Property MyState As BoState = BoState.Dirty

    ''' <summary>
    ''' Writes the address when it is dirty (insert or update), then its communications.
    ''' </summary>
    Public Sub save()
        If MyState = BoState.Dirty Then
            If clsArchiOfficeHelper.gf_RecordExists("address", "address_id", address_id) Then
                clsArchiOfficeHelper.gf_UpdateContactAddress(address_id, salutation, first_name, middle_initial, last_name, company_name, address1, address2, city, zip, state, country)
            Else
                clsArchiOfficeHelper.gf_CreateContactAddress(address_id, contact_id, salutation, first_name, middle_initial, last_name, company_name, address1, address2, city, zip, state, country, tab_name, tab_number, sync_flag, False)
            End If
            MyState = BoState.Unchanged
        End If
        For Each lo_communication As Communication In Communication
            lo_communication.save()
        Next
    End Sub
End Class
