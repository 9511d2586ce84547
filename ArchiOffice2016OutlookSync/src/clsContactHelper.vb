' Moves contacts between the ArchiOffice database and an Outlook contacts folder, either one
' contact on request or all changed contacts during a sync. A database contact is paired with its
' Outlook item through the OUTLOOKID user property and a user_sync_contact row. lf_GetMergeContact
' finds or creates that item and sets the shared go_RecordPr. gf_InitilizeContactBasic and
' gf_InitilizeOutlookContactBusinessAddress then use that priority to merge names, the business
' address and communications field by field, copying each merged value back so both sides match.
' Contacts made in Outlook go the other way through lf_InitilizeAOContact, and
' lf_SaveSyncedContact closes each synced pair by saving both sides and recording the link.
Imports Microsoft.Office.Interop

Public Class clsContactHelper
    Inherits clsAOGeneral
    Private Shared CurrentContactID As Guid = Guid.Empty
    ''' <summary>
    ''' Opens the Outlook contact linked to contact_id; a contact that has no Outlook item yet only
    ''' gets an informational message box.
    ''' </summary>
    Public Shared Sub gf_ViewContactDetail(ByVal contact_id As Guid)
        Try
            ' The lookup result lands in the shared go_ContactItem, the same field
            ' gf_CreateOutlookContact uses for the item it displays.
            go_ContactItem = lf_GetOutlookItemID(contact_id, Outlook.OlItemType.olContactItem, False, "")
            If go_ContactItem IsNot Nothing Then
                ' Display(True) is modal, so the call returns only when the contact window closes.
                go_ContactItem.Display(True)
            Else
                MessageBox.Show("Info! This contact has not yet been added to outlook." + vbCrLf + _
                     " Please  make sure the contact is added to outlook before attempting to view the contact", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' This one COM error code from the lookup gets the same not-yet-in-Outlook message as
            ' a Nothing result; every other COM error goes to the error event.
            If (ex.ErrorCode = -2147221233) Then
                MessageBox.Show("Info! This contact has not yet been added to outlook." + vbCrLf + _
                     " Please  make sure the contact is added to outlook before attempting to view the contact", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            Else
                OnAOOutlookErrorEvnt.Invoke("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString()))
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the contact in Outlook: the Outlook contact that user_sync_contact records, merged with the
    ''' database by modification date, or a new one filled from the database. Saving it writes it back
    ''' through lf_ItemSaved, and user_sync_contact then links the two.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookContact(ByVal contact_id As Guid, ByVal lo_operation As Enm_Operation)
        Try
            Dim ldt_contact As DataTable = clsArchiOfficeHelper.gf_getContactByID(contact_id)
            ' An unknown id is reported through the error event and nothing is opened.
            If ldt_contact.Rows.Count = 0 Then
                OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookContact", New AOOutlookErrArgs("No contact " & contact_id.ToString()))
                Exit Sub
            End If
            ' go_AOContact and go_ContactItem are shared, so the record and item being edited stay
            ' reachable from the Close and Write handlers attached below.
            go_AOContact = New Contact
            gf_FillObjectProperties(go_AOContact, ldt_contact.Rows(0))
            Dim lo_OutlookContacts As New List(Of Object)
            go_ContactItem = lf_GetOutlookItemID(contact_id, Outlook.OlItemType.olContactItem, False, "")
            ' gi_ItemType records whether an Outlook item existed before the merge. The found item
            ' is the only candidate lf_GetMergeContact can match in the list; otherwise it uses
            ' its own lookup or creates a new item.
            gi_ItemType = If(go_ContactItem Is Nothing, enm_RecordType.NewRecord, enm_RecordType.EditedRecord)
            If go_ContactItem IsNot Nothing Then lo_OutlookContacts.Add(go_ContactItem)
            ' An empty stored entry id skips every search, so a new item is created even when the
            ' lookup above found one. isupdate is True, so Outlook communications without a
            ' matching row are appended to the address.
            go_ContactItem = lf_GetMergeContact(go_AOContact, clsArchiOfficeHelper.gf_GetOutlookEntryID(contact_id, "user_sync_contact"), lo_OutlookContacts, True)
            ' ls_oid is kept for the user_sync_contact row written after the window closes.
            Dim ls_oid As String = lf_SetSyncProperties(go_ContactItem, contact_id.ToString())
            go_ItemType = Outlook.OlItemType.olContactItem
            ' go_DonotSaveItem is reset for each call and read again after the window closes to
            ' decide whether to record the link.
            go_DonotSaveItem = False
            ' The handlers live only for the modal Display call and are removed right after it
            ' returns, so repeated calls do not stack handlers on the item.
            AddHandler go_ContactItem.Close, AddressOf lf_ItemClose
            AddHandler go_ContactItem.Write, AddressOf lf_ItemSaved
            go_ContactItem.Display(True)
            RemoveHandler go_ContactItem.Close, AddressOf lf_ItemClose
            RemoveHandler go_ContactItem.Write, AddressOf lf_ItemSaved
            ' The link row is written only when the item reports Saved and go_DonotSaveItem is
            ' still False after the window closes.
            If Not go_DonotSaveItem AndAlso go_ContactItem.Saved Then
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, contact_id, GlobalOlClientID, ls_oid, "user_sync_contact")
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookContact", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Merges the user's contacts changed since the last contact sync into Outlook, the later side
    ''' winning field by field, and with TwoWaySync writes the contacts made in Outlook to the database.
    ''' Contacts listed in sync_deleted_items are removed from Outlook first. The sync date moves on only
    ''' when every contact went through.
    ''' </summary>
    Public Shared Function gf_SyncContacts(ByVal TwoWaySync As Boolean) As Boolean
        ' lb_allSynced turns False on any failure, per contact or overall; it decides both the
        ' return value and whether the sync date moves on.
        Dim lb_allSynced As Boolean = True
        ' The start time becomes the new sync date, so records changed while this run was going
        ' fall after it and are picked up next time.
        Dim ld_syncStart As Date = Date.Now
        ' Marks a sync in progress for the whole run; the Finally block clears it even when the
        ' run fails.
        gb_syncprocess = True
        Try
            ' Pending deletions are applied first, before any lists are built from the folder or
            ' the database.
            gf_DeleteSyncDeletedItem(Outlook.OlItemType.olContactItem)
            Dim ld_lastSync As Date = gf_GetLastSyncDate(Outlook.OlItemType.olContactItem)
            ' One quoted list of every contact id this user already has in user_sync_contact; the
            ' new-contact filter tests ArchiIDs against it.
            Dim ls_AOContactIDs As String = lf_GetQuotedList(From lr As DataRow In clsArchiOfficeHelper.gf_GetSyncedRecords("user_sync_contact", GlobalUserID).Rows Select ls_id = lr("contact_id").ToString())
            Dim ls_modifiedIDs As String() = Nothing, ls_outlookIDs As String() = Nothing
            Dim ll_total As Long, ll_new As Long
            Dim lo_newContacts As List(Of Outlook.ContactItem) = Nothing
            ' The locals declared above are handed over for gf_OutlookContactParameters to fill;
            ' the modified ids, the Outlook ids and the new-contact list are read from them
            ' afterwards.
            clsOutlookHelper.gf_OutlookContactParameters(ls_modifiedIDs, ll_total, ll_new, ls_AOContactIDs, lo_newContacts, ls_outlookIDs, ld_lastSync)
            ' Snapshot of the ArchiOffice contacts folder, searched by lf_GetMergeContact for each
            ' contact's item by OUTLOOKID; items created during the loop are not added to it.
            Dim lo_OutlookContacts As List(Of Object) = (From lo_item As Object In gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items Select lo_item).ToList()
            ' Each returned row is merged below; the query takes the last sync date and the
            ' gathered Outlook and modified ids, each as a quoted list.
            Dim ldt_contacts As DataTable = clsArchiOfficeHelper.gf_GetContacts(GlobalUserID, ld_lastSync, lf_GetQuotedList(ls_outlookIDs), lf_GetQuotedList(ls_modifiedIDs))
            Dim li_counter As Integer = 1
            For Each lr_contact As DataRow In ldt_contacts.Rows
                ' Progress is reported before each row with a label, the total and a 1-based
                ' position: with 3 rows the calls carry 1, 2 and 3.
                AOOutlookSyncInPrograss.Invoke("syncing contacts", ldt_contacts.Rows.Count, li_counter)
                li_counter += 1
                ' A failing row is reported and flags the run, but the loop carries on with the
                ' next row.
                Try
                    Dim lo_AOContact As New Contact
                    gf_FillObjectProperties(lo_AOContact, lr_contact)
                    Dim lo_contact As Outlook.ContactItem = lf_GetMergeContact(lo_AOContact, clsArchiOfficeHelper.gf_GetOutlookEntryID(lo_AOContact.contact_id, "user_sync_contact"), lo_OutlookContacts, True)
                    ' None means both sides already hold the same record.
                    If lo_contact IsNot Nothing AndAlso go_RecordPr <> Enm_RecordPeriority.None Then
                        lf_SaveSyncedContact(lo_contact, lo_AOContact)
                    End If
                Catch ex As Exception
                    lb_allSynced = False
                    OnAOOutlookErrorEvnt.Invoke("gf_SyncContacts", New AOOutlookErrArgs(ex.ToString()))
                End Try
            Next
            ' The Outlook-to-database direction runs only with TwoWaySync.
            If TwoWaySync Then
                ' The ADDRESSTYPE preference rows supply the tab names for the three addresses
                ' lf_InitilizeAOContact builds.
                Dim ldt_addressTypes As DataTable = clsArchiOfficeHelper.gf_GetContactPrefrenceValues("ADDRESSTYPE")
                ' lo_newContacts, as filled by gf_OutlookContactParameters, is narrowed to items
                ' with no usable ArchiID link.
                Dim lo_newList As List(Of Outlook.ContactItem) = lf_GetNewOutlookContactList(lo_newContacts, ls_AOContactIDs)
                li_counter = 1
                For Each lo_contact As Outlook.ContactItem In lo_newList
                    AOOutlookSyncInPrograss.Invoke("adding new outlook contacts", lo_newList.Count, li_counter)
                    li_counter += 1
                    Try
                        Dim lo_AOContact As New Contact
                        ' The Contact is built entirely from the Outlook item; no merge priority
                        ' is used on this path.
                        lf_InitilizeAOContact(lo_contact, lo_AOContact, ldt_addressTypes)
                        lf_SaveSyncedContact(lo_contact, lo_AOContact)
                    Catch ex As Exception
                        lb_allSynced = False
                        OnAOOutlookErrorEvnt.Invoke("gf_SyncContacts", New AOOutlookErrArgs(ex.ToString()))
                    End Try
                Next
            End If
            ' A single failed contact holds the date back, so the next run covers the same period
            ' again.
            If lb_allSynced Then gf_SetLastSyncDate(Outlook.OlItemType.olContactItem, ld_syncStart)
        Catch ex As Exception
            lb_allSynced = False
            OnAOOutlookErrorEvnt.Invoke("gf_SyncContacts", New AOOutlookErrArgs(ex.ToString()))
        Finally
            gb_syncprocess = False
        End Try
        Return lb_allSynced
    End Function

    ''' <summary>
    ''' Stamps the database id and the sync id on the Outlook contact, saves both sides with the same
    ''' modification time (so the next sync sees no change) and links them in user_sync_contact.
    ''' </summary>
    Private Shared Sub lf_SaveSyncedContact(ByVal lo_contact As Outlook.ContactItem, ByVal lo_AOContact As Contact)
        ' The Outlook item is saved before its LastModificationTime is read, so the database
        ' record gets the time of that save.
        Dim ls_oid As String = lf_SetSyncProperties(lo_contact, lo_AOContact.contact_id.ToString())
        lo_contact.Save()
        lo_AOContact.modify_date = lo_contact.LastModificationTime
        ' The record is flagged Dirty before save() so it is written with the copied time.
        lo_AOContact.MyState = BoState.Dirty
        lo_AOContact.save()
        ' The link row stores the value lf_SetSyncProperties returned, the same sync id that was
        ' stamped on the item.
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, lo_AOContact.contact_id, GlobalOlClientID, ls_oid, "user_sync_contact")
    End Sub

    'Basic Information
    Private Shared Function lf_GetNewOutlookContactList(ByVal lo_contactlist As List(Of Outlook.ContactItem), ByVal ls_AOContactID As String) As List(Of Outlook.ContactItem)
        ' An Outlook contact counts as new when it has no "Type" user property, no ArchiID, or an
        ' ArchiID not found in ls_AOContactID, the quoted list of the synced contact ids.
        Return (From lst In lo_contactlist Where lst.UserProperties("Type") Is Nothing OrElse lst.UserProperties("ArchiID") Is Nothing _
            OrElse Not ls_AOContactID.Contains(lst.UserProperties("ArchiID").Value.ToString()) Select lst).ToList()
    End Function
    ''' <summary>
    ''' Unlike the contact variant, which tests the joined id string with a substring Contains, this
    ''' one splits ls_AOEventID on commas and compares whole ids. OrElse stops at the first true
    ''' test, so ArchiID's Value is read only when the property exists.
    ''' </summary>
    Friend Shared Function lf_GetNewOutlookATaskList(ByVal lo_tasklist As List(Of Outlook.TaskItem), ByVal ls_AOEventID As String) As List(Of Outlook.TaskItem)
        ' Same rule as the contact list: no "Type" property, no ArchiID, or an ArchiID not among
        ' the ids of ls_AOEventID (joined by ",") marks the task as new.
        Return (From lst In lo_tasklist Where lst.UserProperties("Type") Is Nothing OrElse lst.UserProperties("ArchiID") Is Nothing _
            OrElse Not ls_AOEventID.Split(","c).Contains(lst.UserProperties("ArchiID").Value.ToString()) Select lst).ToList()
    End Function
    ''' <summary>
    ''' Returns the Outlook item to pair with AOContact and sets the shared go_RecordPr, which
    ''' callers read afterwards. A search happens only when lsoid is non-empty: first in
    ''' lo_OutlookContacts by the OUTLOOKID user property, then through
    ''' gf_GetOutlookItemByUserProperitID.
    ''' </summary>
    Private Shared Function lf_GetMergeContact(ByRef AOContact As Contact, ByVal lsoid As String, ByRef lo_OutlookContacts As List(Of Object), ByVal isupdate As Boolean) As Outlook.ContactItem
        Dim contact As Outlook.ContactItem = Nothing
        If (Not String.IsNullOrEmpty(lsoid)) Then
            For Each contact_obj As Object In lo_OutlookContacts
                If contact_obj.UserProperties("OUTLOOKID") IsNot Nothing Then
                    If (contact_obj.UserProperties("OUTLOOKID").Value.ToString() = lsoid) Then
                        ' A matching item that is not a ContactItem fails the cast; the error is
                        ' swallowed and the scan goes on.
                        Try
                            contact = CType(contact_obj, Outlook.ContactItem)
                            Exit For
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
            If contact Is Nothing Then
                contact = clsOutlookHelper.gf_GetOutlookItemByUserProperitID(Outlook.OlItemType.olContactItem, lsoid)
            End If
        End If

        ' With no item found, the database side wins every field and a new item is added to the
        ' ArchiOffice contacts folder.
        If (contact Is Nothing) Then
            go_RecordPr = Enm_RecordPeriority.ArchiOffice
            contact = gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items.Add(Outlook.OlItemType.olContactItem)
            ' The Type property is one of the checks lf_GetNewOutlookContactList makes, so an item
            ' made here does not count as an Outlook-made contact on that test.
            lf_SetObjectProperties(contact, "Type", "OLD")
            lf_SetObjectProperties(contact, "ArchiOS", "SAVE")
        Else
            ' Otherwise the two modification dates pick the side; None means both sides already
            ' agree, and the item is returned without any merge.
            go_RecordPr = lf_GetApplicationRecordPriority(AOContact.modify_date, contact.LastModificationTime)
            If go_RecordPr = Enm_RecordPeriority.None Then
                Return contact
            End If
            ' When Outlook wins, the record takes Outlook's modification time, so the saved row
            ' carries the item's date.
            If go_RecordPr = Enm_RecordPeriority.Outlook Then
                AOContact.modify_date = contact.LastModificationTime
            End If
        End If
        ' New and found items go through the same merge; for a new item the record wins every
        ' field.
        Return gf_InitilizeContactBasic(contact, AOContact, go_RecordPr, isupdate)
    End Function
    ''' <summary>
    ''' Merges name, suffix, profession, job title and comments, then the addresses, in the
    ''' direction lo_RecordPriority picks. After the lf_GetMergeVale calls, the Outlook values are
    ''' copied back into AOContact, so both objects end with the same values whichever side won.
    ''' </summary>
    Public Shared Function gf_InitilizeContactBasic(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, ByVal lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False) As Outlook.ContactItem
        With lo_contact
            .Suffix = lf_GetMergeVale(AOContact.name_suffix, .Suffix, lo_RecordPriority)
            .Profession = lf_GetMergeVale(AOContact.contact_type, .Profession, lo_RecordPriority)
            .JobTitle = lf_GetMergeVale(AOContact.job_title, .JobTitle, lo_RecordPriority)
            .Body = lf_GetMergeVale(AOContact.misc_comments, .Body, lo_RecordPriority)
            .FirstName = lf_GetMergeVale(AOContact.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(AOContact.last_name, .LastName, lo_RecordPriority)

            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            AOContact.name_suffix = .Suffix
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
        End With
        'Deal with Address
        Dim addressTab As DataTable = clsArchiOfficeHelper.gf_GetContactSyncAddress(AOContact.contact_id)
        ' A contact without sync address rows comes back with its name, title and comments merged.
        If addressTab Is Nothing OrElse addressTab.Rows.Count = 0 Then
            Return lo_contact
        End If
        Dim Address As Address
        ' Addresses are loaded from the sync address rows only when the Contact has none yet, so
        ' addresses a caller already filled are kept.
        If AOContact.Addresses.Count = 0 Then
            For Each addressrow As DataRow In addressTab.Rows
                Address = New Address
                gf_FillObjectProperties(Address, addressrow)
                AOContact.Addresses.Add(Address)
            Next
        End If
        ' Every address merges into the same Outlook name and business address fields, so with
        ' several addresses each pass starts from what the one before left. Each address is then
        ' flagged Dirty so it is written with the contact.
        For Each Address In AOContact.Addresses
            gf_InitilizeOutlookContactBusinessAddress(lo_contact, Address, lo_RecordPriority, isupdate)
            Address.MyState = BoState.Dirty
        Next
        Return lo_contact
    End Function
    ''' <summary>
    ''' Builds a database Contact from an Outlook item made in Outlook. The record takes Outlook's
    ''' creation and modification times and the current user, and gets three addresses with tab
    ''' numbers 1 to 3: business, home and other.
    ''' </summary>
    Private Shared Function lf_InitilizeAOContact(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, ByVal addressTab As DataTable) As Contact
        With lo_contact
            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            AOContact.clc_contact_name_display = .LastFirstSpaceOnly
            AOContact.middle_initial = .MiddleName
            AOContact.salutation = .Title
            AOContact.name_suffix = .Suffix
            AOContact.company_name = .CompanyName
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
            AOContact.create_date = .CreationTime
            AOContact.modify_date = .LastModificationTime
            AOContact.user_id = GlobalUserID
        End With

        'Address
        Dim lsAO As String = "Business"
        ' Tab names come from the first three rows of addressTab in order, with Business, Home and
        ' Other as fallbacks. A table with two rows names the first two tabs from its descriptions
        ' and the third Other; a Nothing or empty table gives Business, Home and Other.
        If (addressTab IsNot Nothing) Then
            If addressTab.Rows.Count > 0 Then
                lsAO = addressTab.Rows(0)("description").ToString()
            End If
        End If

        'Business Address
        Dim Address As Address = lf_GetAOBusinessAddress(lo_contact, AOContact.contact_id)
        ' Overrides the tab name and number that lf_GetAOBusinessAddress set.
        Address.tab_name = lsAO
        Address.tab_number = 1
        AOContact.Addresses.Add(Address)
        If addressTab IsNot Nothing AndAlso addressTab.Rows.Count >= 2 Then
            lsAO = addressTab.Rows(1)("description").ToString()
        Else
            lsAO = "Home"
        End If

        'Home Address
        Address = lf_GetAOHomeAddress(lo_contact, AOContact.contact_id)
        Address.tab_name = lsAO
        Address.tab_number = 2
        AOContact.Addresses.Add(Address)
        If addressTab IsNot Nothing AndAlso addressTab.Rows.Count >= 3 Then
            lsAO = addressTab.Rows(2)("description").ToString()
        Else
            lsAO = "Other"
        End If

        'Other Address
        Address = lf_GetAOOtherAddress(lo_contact, AOContact.contact_id)
        Address.tab_name = lsAO
        Address.tab_number = 3
        AOContact.Addresses.Add(Address)

        Return AOContact
    End Function

    'Address
    Protected Shared Sub gf_InitilizeOutlookContactBusinessAddress(ByRef _contact As Outlook.ContactItem, ByVal _addr As Address, ByVal lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False)
        Dim addressline1 As String, addressline2 As String
        With _contact
            .FirstName = lf_GetMergeVale(_addr.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(_addr.last_name, .LastName, lo_RecordPriority)
            .MiddleName = lf_GetMergeVale(_addr.middle_initial, .MiddleName, lo_RecordPriority)
            .Title = lf_GetMergeVale(_addr.salutation, .Title, lo_RecordPriority)
            .CompanyName = lf_GetMergeVale(_addr.company_name, .CompanyName, lo_RecordPriority)
            _addr.first_name = .FirstName
            _addr.last_name = .LastName
            _addr.middle_initial = .MiddleName
            _addr.salutation = .Title
            _addr.company_name = .CompanyName
            Try

                ' addressline1 and addressline2 are the street lines written back to the address
                ' below. They come from the address when the database wins and are split from
                ' Outlook's street when Outlook wins. Under any other priority, or for lines not
                ' reached before an exception, they stay Nothing.
                If lo_RecordPriority = Enm_RecordPeriority.ArchiOffice Then
                    addressline1 = _addr.address1
                    addressline2 = _addr.address2.ToString()
                ElseIf lo_RecordPriority = Enm_RecordPeriority.Outlook Then
                    Dim lsBusinessAddressStreet As String = .BusinessAddressStreet
                    If Not lsBusinessAddressStreet Is Nothing Then
                        ' The street splits at its first CR: "12 Main St", CR, LF, "Suite 4" gives
                        ' "12 Main St" and "Suite 4", with TrimStart removing the CR and LF. A
                        ' street with no CR goes entirely into line one.
                        If lsBusinessAddressStreet.Contains(vbCr) Then
                            addressline1 = lsBusinessAddressStreet.Substring(0, lsBusinessAddressStreet.IndexOf(vbCr))
                            addressline2 = lsBusinessAddressStreet.Substring(lsBusinessAddressStreet.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                        Else
                            addressline1 = .BusinessAddressStreet
                            addressline2 = String.Empty
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

            ' The database street is offered as one value, address1 and address2 joined by a
            ' newline, the form the split above takes apart.
            Dim addresss As String = _addr.address1 + Environment.NewLine + _addr.address2
            .BusinessAddressStreet = lf_GetMergeVale(addresss, .BusinessAddressStreet, lo_RecordPriority)
            .BusinessAddressCity = lf_GetMergeVale(_addr.city, .BusinessAddressCity, lo_RecordPriority)
            .BusinessAddressCountry = lf_GetMergeVale(_addr.country, .BusinessAddressCountry, lo_RecordPriority)
            .BusinessAddressPostalCode = lf_GetMergeVale(_addr.zip, .BusinessAddressPostalCode, lo_RecordPriority)
            .BusinessAddressState = lf_GetMergeVale(_addr.state, .BusinessAddressState, lo_RecordPriority)
            ' The address gets the street lines chosen above, not the merged Outlook street,
            ' together with the merged city, country, zip and state.
            _addr.address1 = addressline1
            _addr.address2 = addressline2
            _addr.city = .BusinessAddressCity
            _addr.country = .BusinessAddressCountry
            _addr.zip = .BusinessAddressPostalCode
            _addr.state = .BusinessAddressState

            ' Rows are read from the database only when the address has none; each is flagged
            ' Dirty so it is saved.
            If (_addr.Communication.Count = 0) Then

                Dim communicationDt As DataTable = clsArchiOfficeHelper.gf_GetCommunicationDetailByAddress(_addr.address_id)
                For Each contactsyncrow As Object In communicationDt.Rows
                    Dim communication As Communication = New Communication()
                    gf_FillObjectProperties(communication, contactsyncrow)
                    communication.MyState = BoState.Dirty
                    _addr.Communication.Add(communication)
                Next
            End If

            ' The counters map repeated types onto numbered Outlook slots. The first three
            ' e-mails go to Email1 to Email3, the first two calls go to Home and Home2, and the
            ' first three other numbers go to Callback, Company main and Other.
            ' Rows beyond those slots are still counted but left unchanged.
            Dim lastOutlookFaxCounter As Short = 1
            Dim lastOutlookEmailCounter As Byte = 1
            Dim lastOutlookCallCounter As Integer = 1
            Dim lastOutlookOtherCounter As Integer = 1
            ' Each row merges into one Outlook field chosen by its ItemImage and takes the merged
            ' value back; types not listed here are left as they are.
            For Each communicationTab As Communication In _addr.Communication
                communicationTab.MyState = BoState.Dirty
                Select Case (communicationTab.ItemImage)
                    ' Mobile, Fax, Pager, Web and Telephone have one Outlook field each, so a
                    ' second row of the same type merges against the value the first one left.
                    Case 6, gCommunicationType.Mobile
                        .MobileTelephoneNumber = lf_GetMergeVale(communicationTab.description, .MobileTelephoneNumber, lo_RecordPriority)
                        communicationTab.description = .MobileTelephoneNumber
                    Case gCommunicationType.Email
                        If lastOutlookEmailCounter = 1 Then
                            .Email1Address = lf_GetMergeVale(communicationTab.description, .Email1Address, lo_RecordPriority)
                            communicationTab.description = .Email1Address
                        ElseIf lastOutlookEmailCounter = 2 Then
                            .Email2Address = lf_GetMergeVale(communicationTab.description, .Email2Address, lo_RecordPriority)
                            communicationTab.description = .Email2Address
                        ElseIf lastOutlookEmailCounter = 3 Then
                            .Email3Address = lf_GetMergeVale(communicationTab.description, .Email3Address, lo_RecordPriority)
                            communicationTab.description = .Email3Address
                        End If
                        lastOutlookEmailCounter += 1
                    Case gCommunicationType.Fax
                        .BusinessFaxNumber = lf_GetMergeVale(communicationTab.description, .BusinessFaxNumber, lo_RecordPriority)
                        communicationTab.description = .BusinessFaxNumber
                    Case gCommunicationType.Home 'Call

                        If lastOutlookCallCounter = 1 Then
                            .HomeTelephoneNumber = lf_GetMergeVale(communicationTab.description, .HomeTelephoneNumber, lo_RecordPriority)
                            communicationTab.description = .HomeTelephoneNumber
                        ElseIf lastOutlookCallCounter = 2 Then
                            .Home2TelephoneNumber = lf_GetMergeVale(communicationTab.description, .Home2TelephoneNumber, lo_RecordPriority)
                            communicationTab.description = .Home2TelephoneNumber
                        End If
                        lastOutlookCallCounter += 1
                    Case gCommunicationType.Pager
                        .PagerNumber = lf_GetMergeVale(communicationTab.description, .PagerNumber, lo_RecordPriority)
                        communicationTab.description = .PagerNumber
                    Case gCommunicationType.Other
                        ' The callback, company main and other numbers, in the order
                        ' gf_GetBusinessCommunication reads them as code 10.
                        If lastOutlookOtherCounter = 1 Then
                            .CallbackTelephoneNumber = lf_GetMergeVale(communicationTab.description, .CallbackTelephoneNumber, lo_RecordPriority)
                            communicationTab.description = .CallbackTelephoneNumber
                        ElseIf lastOutlookOtherCounter = 2 Then
                            .CompanyMainTelephoneNumber = lf_GetMergeVale(communicationTab.description, .CompanyMainTelephoneNumber, lo_RecordPriority)
                            communicationTab.description = .CompanyMainTelephoneNumber
                        ElseIf lastOutlookOtherCounter = 3 Then
                            .OtherTelephoneNumber = lf_GetMergeVale(communicationTab.description, .OtherTelephoneNumber, lo_RecordPriority)
                            communicationTab.description = .OtherTelephoneNumber
                        End If
                        lastOutlookOtherCounter += 1
                    Case gCommunicationType.Web
                        .BusinessHomePage = lf_GetMergeVale(communicationTab.description, .BusinessHomePage, lo_RecordPriority)
                        communicationTab.description = .BusinessHomePage

                    Case gCommunicationType.Telephone
                        .BusinessTelephoneNumber = lf_GetMergeVale(communicationTab.description, .BusinessTelephoneNumber, lo_RecordPriority)
                        communicationTab.description = .BusinessTelephoneNumber
                End Select
            Next
        End With
        ' gf_GetBusinessCommunication lists the current Outlook values as rows, and each value
        ' that is not already some row's description is appended. For example, an Outlook Email2
        ' is kept when the address has only one e-mail row. Empty values are skipped, and any
        ' error here is swallowed.
        If isupdate Then
            Try
                'Get data for the communication from outlook address
                Dim newBusinessCommunicatons As List(Of Communication) = gf_GetBusinessCommunication(_addr.contact_id, _addr.address_id, _contact)
                Dim currentValues() As String = (From comm In _addr.Communication Select comm.description).ToArray()

                'Creation of new records on the outlook side to avoid data loss 
                Dim tmpcommunications As List(Of Communication) = (From ncm In newBusinessCommunicatons Where Not currentValues.Contains(ncm.description) Select ncm).ToList()
                For Each tmpComm As Communication In tmpcommunications
                    If (Not String.IsNullOrEmpty(tmpComm.description)) Then
                        _addr.Communication.Add(tmpComm)
                    End If
                Next

            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds the business Address from an Outlook item, splitting the street at its first CR as
    ''' the merge does. A Nothing street throws inside the Try, which leaves both lines Nothing.
    ''' Only this address sets sync_flag, and its communications are the full list from
    ''' gf_GetBusinessCommunication.
    ''' </summary>
    Protected Shared Function lf_GetAOBusinessAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As System.Guid) As Address
        Dim Address As New Address
        Dim addressline1 As String, addressline2 As String
        With outlookcontact

            Try
                Dim lsBusinessAddressStreet As String = .BusinessAddressStreet
                If lsBusinessAddressStreet.Contains(vbCr) Then
                    addressline1 = lsBusinessAddressStreet.Substring(0, lsBusinessAddressStreet.IndexOf(vbCr))
                    addressline2 = lsBusinessAddressStreet.Substring(lsBusinessAddressStreet.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    addressline1 = .BusinessAddressStreet
                    addressline2 = String.Empty
                End If

            Catch ex As Exception
            End Try

            Address.create_date = outlookcontact.CreationTime
            Address.modify_date = outlookcontact.LastModificationTime
            Address.first_name = .FirstName
            Address.last_name = .LastName
            Address.middle_initial = .MiddleName
            Address.salutation = .Title
            Address.company_name = .CompanyName
            Address.tab_name = "Business"
            Address.tab_number = 1
            Address.address1 = addressline1
            Address.address2 = addressline2
            Address.city = .BusinessAddressCity
            Address.country = .BusinessAddressCountry
            Address.zip = .BusinessAddressPostalCode
            Address.state = .BusinessAddressState
            Address.contact_id = contact_id
            Address.sync_flag = 1
            Address.Communication = gf_GetBusinessCommunication(contact_id, Address.address_id, outlookcontact)

        End With
        Return Address

    End Function
    ''' <summary>
    ''' Lists the Outlook communication fields as rows in a fixed order, always 13 entries, empty
    ''' values included. The three Other entries come as Callback, CompanyMain and Other, and the
    ''' two Home entries as Home then Home2, the same order the merge counters fill. Callers that
    ''' must skip blanks filter on description.
    ''' </summary>
    Public Shared Function gf_GetBusinessCommunication(ByVal contact_id As System.Guid, ByVal address_id As System.Guid, ByVal outlookcontact As Outlook.ContactItem) As List(Of Communication)
        Dim communications As List(Of Communication) = New List(Of Communication)
        With outlookcontact
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Mobile, .MobileTelephoneNumber))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Email, .Email1Address))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Email, .Email2Address))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Email, .Email3Address))

            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Fax, .BusinessFaxNumber))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Pager, .PagerNumber))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Telephone, .BusinessTelephoneNumber)) 'business 1
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Other, .CallbackTelephoneNumber))
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Other, .CompanyMainTelephoneNumber)) 'Company 
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Web, .BusinessHomePage)) 'Web Site

            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Home, .HomeTelephoneNumber)) 'Home 1
            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Home, .Home2TelephoneNumber)) 'Home 2

            communications.Add(New Communication(contact_id, address_id, gCommunicationType.Other, .OtherTelephoneNumber))
        End With
        Return communications
    End Function
    ''' <summary>
    ''' Same street split as the business address. The home phone is a call (code 5), as in the
    ''' business communication list.
    ''' </summary>
    Protected Shared Function lf_GetAOHomeAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As System.Guid) As Address
        Dim Address As New Address
        Dim addressline1 As String, addressline2 As String
        With outlookcontact

            Try
                Dim lsBusinessAddressStreet As String = .HomeAddressStreet
                If lsBusinessAddressStreet.Contains(vbCr) Then
                    addressline1 = lsBusinessAddressStreet.Substring(0, lsBusinessAddressStreet.IndexOf(vbCr))
                    addressline2 = lsBusinessAddressStreet.Substring(lsBusinessAddressStreet.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    addressline1 = .HomeAddressStreet
                    addressline2 = String.Empty
                End If

            Catch ex As Exception

            End Try
            Address.first_name = .FirstName
            Address.last_name = .LastName
            Address.middle_initial = .MiddleName
            Address.salutation = .Title
            Address.company_name = .CompanyName
            Address.tab_name = "Home"
            Address.tab_number = 2
            Address.address1 = addressline1
            Address.address2 = addressline2
            Address.city = .HomeAddressCity
            Address.country = .HomeAddressCountry
            Address.zip = .HomeAddressPostalCode
            Address.state = .HomeAddressState
            Address.create_date = outlookcontact.CreationTime
            Address.modify_date = outlookcontact.LastModificationTime
            Address.contact_id = contact_id
            ' Three rows every time: home fax, home phone and personal web page, empty values
            ' included; the home phone is also in the business list.
            Address.Communication.Add(New Communication(contact_id, Address.address_id, gCommunicationType.Fax, .HomeFaxNumber))
            Address.Communication.Add(New Communication(contact_id, Address.address_id, gCommunicationType.Home, .HomeTelephoneNumber))
            Address.Communication.Add(New Communication(contact_id, Address.address_id, gCommunicationType.Web, .PersonalHomePage)) 'Web Site

        End With

        Return Address
    End Function
    ''' <summary>
    ''' Builds the Other Address with tab number 3 and two communication rows: the other fax and the
    ''' other phone, which the business list also holds as its last Other entry.
    ''' </summary>
    Protected Shared Function lf_GetAOOtherAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As System.Guid) As Address
        Dim Address As New Address
        Dim addressline1 As String, addressline2 As String
        With outlookcontact
            Try
                Dim lsBusinessAddressStreet As String = .OtherAddressStreet
                If lsBusinessAddressStreet.Contains(vbCr) Then
                    addressline1 = lsBusinessAddressStreet.Substring(0, lsBusinessAddressStreet.IndexOf(vbCr))
                    addressline2 = lsBusinessAddressStreet.Substring(lsBusinessAddressStreet.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    addressline1 = .OtherAddressStreet
                    addressline2 = String.Empty
                End If
            Catch ex As Exception
            End Try
            Address.first_name = .FirstName
            Address.last_name = .LastName
            Address.middle_initial = .MiddleName
            Address.salutation = .Title
            Address.company_name = .CompanyName
            Address.tab_name = "Other"
            Address.tab_number = 3

            Address.address1 = addressline1
            Address.address2 = addressline2
            Address.city = .OtherAddressCity
            Address.country = .OtherAddressCountry
            Address.zip = .OtherAddressPostalCode
            Address.state = .OtherAddressState
            Address.contact_id = contact_id
            Address.create_date = outlookcontact.CreationTime
            Address.modify_date = outlookcontact.LastModificationTime
            Address.Communication.Add(New Communication(contact_id, Address.address_id, gCommunicationType.Fax, .OtherFaxNumber))
            Address.Communication.Add(New Communication(contact_id, Address.address_id, gCommunicationType.Other, .OtherTelephoneNumber))

        End With
        Return Address

    End Function


    'Communications
    Protected Shared Function lf_GetCommunicationItemID(ByVal lt_communicationDetail As DataTable, ByVal lo_CommunicationType As gCommunicationType, Optional ByVal li_sortOrder As Integer = 0) As String


        ' Reads the table by column position: column 1 holds a type name, column 2 an Integer id
        ' and column 3 an Integer sort key. Types match the enum member's name, ignoring case.
        ' With li_sortOrder above zero, matching rows are sorted by column 3 and the id of the
        ' li_sortOrder-th row is returned; for example, 2 over sort keys 5, 9 and 12 returns the
        ' id of the row keyed 9. If fewer rows match, the loop ends without a Return and the
        ' result is Nothing.
        If li_sortOrder > 0 Then
            Dim ao_tab As EnumerableRowCollection(Of DataRow) = From row In lt_communicationDetail _
                 Where row.Field(Of String)(1).ToUpper() = lo_CommunicationType.ToString.ToUpper() _
                 Order By row.Field(Of Integer)(3) _
                 Select row
            Dim li_sort As Integer = 1
            For Each row As DataRow In ao_tab

                If (li_sortOrder = li_sort) Then
                    Return row.Field(Of Integer)(2).ToString()
                End If
                li_sort = li_sort + 1
            Next
        Else
            ' Without a sort order the first matching row's id is taken; DefaultIfEmpty turns no
            ' match into 0, which is returned as "0".
            Return (From row In lt_communicationDetail _
                     Where row.Field(Of String)(1).ToUpper() = lo_CommunicationType.ToString().ToUpper() _
                     Select row.Field(Of Integer)(2)).DefaultIfEmpty().First()
        End If


    End Function
End Class
