''' <summary>
''' One phone number, fax, web page or e-mail address of an address. The property names and
''' types are those of the communications query columns, so gf_FillObjectProperties can copy a
''' row into it; ItemImage is the pref_communication_types code of its type.
''' </summary>
Public Class Communication
    Public Property communication_id As Guid = Guid.NewGuid()
    Public Property contact_id As Guid
    Public Property address_id As Guid
    Public Property ItemImage As Integer
    Public Property description As String
    Public Property system_type_id As Short
    Public Property MyState As BoState = BoState.Dirty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A new communication taken from Outlook. E-mail addresses (code 2) get system type 4, the
    ''' one the event attendee lookup reads.
    ''' </summary>
    Public Sub New(ByVal li_contact_id As Guid, ByVal li_address_id As Guid, ByVal li_itemimage As Integer, ByVal ls_description As String)
        contact_id = li_contact_id
        address_id = li_address_id
        ItemImage = li_itemimage
        description = ls_description
        If li_itemimage = gCommunicationType.Email Then system_type_id = 4
    End Sub

    ''' <summary>
    ''' Writes the communication when it is dirty: update when it exists, insert otherwise
    ''' (gf_CreateCommunication skips an empty value).
    ''' </summary>
    Public Sub save()
        If MyState <> BoState.Dirty Then Exit Sub
        If clsArchiOfficeHelper.gf_RecordExists("communications", "communication_id", communication_id) Then
            clsArchiOfficeHelper.gf_UpdateCommunication(communication_id, description)
        Else
            clsArchiOfficeHelper.gf_CreateCommunication(communication_id, description, contact_id, clsAOGeneral.GlobalOlClientID, ItemImage, address_id, system_type_id, 0)
        End If
        MyState = BoState.Unchanged
    End Sub
End Class
