''' <summary>
''' Whether a business object (Contact, Address, Communication) still has to be written by save().
''' </summary>
Public Enum BoState
    Unchanged
    Dirty
End Enum

''' <summary>
''' Which side wins a merge: the database (ArchiOffice), Outlook, or neither when both are equal.
''' </summary>
Public Enum Enm_RecordPeriority
    None
    ArchiOffice
    Outlook
End Enum

''' <summary>
''' Event types, numbered like their event_type ids 0000000N-0000-0000-0000-000000000000.
''' </summary>
Public Enum gEventType
    Milestone = 1
    Todo = 2
    Appointment = 3
    Submittal = 4
    RFI = 5
End Enum

''' <summary>
''' Communication kinds, valued by their pref_communication_types item_image code.
''' </summary>
Public Enum gCommunicationType
    Email = 2
    Fax = 4
    Home = 5
    Mobile = 7
    Pager = 9
    Other = 10
    Web = 12
    Telephone = 13
End Enum

''' <summary>
''' What the tool asks the library to do with a record.
''' </summary>
Public Enum Enm_Operation
    [New]
End Enum

''' <summary>
''' One postal address with its phone, fax, web and e-mail values, as clsOutlookHelper writes it
''' into an Outlook contact.
''' </summary>
Public Structure gAddress
    Public ls_address1 As String
    Public ls_city As String
    Public ls_country As String
    Public ls_zip As String
    Public ls_state As String
    Public ls_FaxNo As String
    Public ls_WebPage As String
    Public ls_PhoneNO As String
    Public ls_Cellur As String
    Public ls_Email As String
    Public ls_Title As String
End Structure
