Imports ArchiOffice2016OutlookSync
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Each test starts from the rows and the Outlook contact that the constructor creates. It runs a
''' contact helper, then checks the database tables and the ArchiOffice Contacts folder of the test
''' store.
''' </summary>
Public Class ContactTests
    Inherits TestBase

    ''' <summary>
    ''' These are fixed ids, so tests can find Jane's and Max's rows and compare them with the
    ''' ArchiID user property on their Outlook items.
    ''' </summary>
    Private Shared ReadOnly Jane As New Guid("55555555-0000-0000-0000-000000000001")
    Private Shared ReadOnly Max As New Guid("55555555-0000-0000-0000-000000000002")
    ''' <summary>
    ''' This is the folder path below the store root; StoreFolder, ItemsOf and Contact all take it.
    ''' </summary>
    Private Const ContactFolder As String = "ArchiOffice\ArchiOffice Contacts"

    ''' <summary>
    ''' Two contacts are linked to the user with clc_flag_sync set, and one contact exists only in
    ''' Outlook, so every sync runs in both directions. Jane is a full contact with a Business
    ''' address, one phone and two mail addresses. Max has only a bare Business address.
    ''' </summary>
    Public Sub New()
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,job_title,misc_comments,clc_flag_sync,modify_date) values('{0}','Jane','Roe','Roe Jane','Architect','Met at the fair','1','2026-01-01 10:00:00')", Jane)
        Exec("insert into address(address_id,contact_id,first_name,last_name,address1,city,zip,tab_name,tab_number,sync_flag) values('55555555-0000-0000-0000-0000000000a1','{0}','Jane','Roe','1 Main St','Springfield','12345','Business',1,1)", Jane)
        ' The two mail addresses carry sort_order 2 and 3. The two-way test expects them in
        ' Email1Address and Email2Address in that order, and the phone in BusinessTelephoneNumber.
        Exec("insert into communications(communication_id,description,contact_id,address_id,communication_type_id,system_type_id,sort_order) values" &
             "('55555555-0000-0000-0000-0000000000c1','555-0101','{0}','55555555-0000-0000-0000-0000000000a1','c0000013-0000-0000-0000-000000000000',0,1)," &
             "('55555555-0000-0000-0000-0000000000c2','jane@roe.example','{0}','55555555-0000-0000-0000-0000000000a1','c0000002-0000-0000-0000-000000000000',4,2)," &
             "('55555555-0000-0000-0000-0000000000c3','jane.roe@work.example','{0}','55555555-0000-0000-0000-0000000000a1','c0000002-0000-0000-0000-000000000000',4,3)", Jane)
        ' Max has no job title, comments, phone or mail, so his item shows how a sparse contact
        ' syncs. The tests also use him as the item to delete.
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,clc_flag_sync,modify_date) values('{0}','Max','Name','Name Max',1,'2026-01-01 10:00:00')", Max)
        Exec("insert into address(address_id,contact_id,first_name,last_name,tab_name,tab_number,sync_flag) values('55555555-0000-0000-0000-0000000000a2','{0}','Max','Name','Business',1,1)", Max)
        ' Each contact gets one user_sync_contact row for the test user. The sync later fills its
        ' sync_id_outlook, which the tests compare with the item's OUTLOOKID.
        For Each id In {Jane, Max}
            Exec("insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values('{0}','{1}','{2}',1,1)", Guid.NewGuid(), UserID, id)
        Next
        ' Olga is never inserted in the database. Two-way sync must import her, while one-way sync
        ' must leave her out.
        Dim olga As Outlook.ContactItem = StoreFolder(Store(), ContactFolder).Items.Add(Outlook.OlItemType.olContactItem)
        olga.FirstName = "Olga"
        olga.LastName = "Outside"
        olga.Email1Address = "olga@outside.org"
        olga.BusinessTelephoneNumber = "555-0199"
        ' The two street lines joined by vbCrLf are expected back as address1 "9 Side St" and
        ' address2 "Floor 2".
        olga.BusinessAddressStreet = "9 Side St" & vbCrLf & "Floor 2"
        ' These four numbers have no counterpart in the seeded rows. WhenTheDatabaseWins checks
        ' that each stays in its own field after the database side wins.
        olga.CallbackTelephoneNumber = "555-0201"
        olga.CompanyMainTelephoneNumber = "555-0202"
        olga.OtherTelephoneNumber = "555-0203"
        olga.HomeTelephoneNumber = "555-0204"
        olga.Save()
    End Sub

    ''' <summary>
    ''' Single throws on no match or on several, so a duplicated or missing item fails the calling
    ''' test at this point.
    ''' </summary>
    Private Function Contact(ByVal lastName As String) As Outlook.ContactItem
        Return ItemsOf(ContactFolder).Cast(Of Outlook.ContactItem).Single(Function(c) c.LastName = lastName)
    End Function

    <Fact>
    Public Sub TwoWaySyncBringsBothSidesTogetherAndASecondSyncChangesNothing()
        ' A contact without a sync address, and one tagged in Outlook but not yet synced.
        Exec("insert into contact(contact_id,first_name,last_name,job_title,clc_flag_sync,modify_date) values('55555555-0000-0000-0000-000000000004','Nora','Noaddress','Engineer',1,'2026-01-01 10:00:00')")
        ' Nora has a sync link but no address row. The test expects her job title in Outlook
        ' anyway.
        Exec("insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values('{0}','{1}','55555555-0000-0000-0000-000000000004',1,1)", Guid.NewGuid(), UserID)
        Dim tina As Outlook.ContactItem = StoreFolder(Store(), ContactFolder).Items.Add(Outlook.OlItemType.olContactItem)
        tina.LastName = "Tagged"
        ' Tina has a "Type" user property of "New" and no ArchiID. After the sync, exactly one
        ' contact row named Tagged must exist, so she is imported once.
        tina.UserProperties.Add("Type", Outlook.OlUserPropertyType.olText).Value = "New"
        tina.Save()

        ' True selects two-way sync, and the helper must return True.
        Run(Sub() Assert.True(clsContactHelper.gf_SyncContacts(True)))

        Assert.Empty(Errors)
        Dim roe As Outlook.ContactItem = Contact("Roe")
        Assert.Equal("Jane", roe.FirstName)
        Assert.Equal("1 Main St", roe.BusinessAddressStreet.TrimEnd())
        Assert.Equal("555-0101", roe.BusinessTelephoneNumber)
        Assert.Equal({"jane@roe.example", "jane.roe@work.example"}, {roe.Email1Address, roe.Email2Address})
        Assert.Equal(Jane.ToString(), roe.UserProperties("ArchiID").Value)
        Assert.Equal(Max.ToString(), Contact("Name").UserProperties("ArchiID").Value)
        Assert.Equal("Engineer", Contact("Noaddress").JobTitle)
        ' The OUTLOOKID written on Jane's item must also be stored in her user_sync_contact row,
        ' which links the two sides.
        Assert.Equal(roe.UserProperties("OUTLOOKID").Value, Rows("select sync_id_outlook from user_sync_contact where contact_id='{0}'", Jane).Rows(0)(0))
        ' The total includes the contacts imported from Outlook, so an extra or a missed import on
        ' either side changes it.
        Assert.Equal(6, Count("contact"))
        Assert.Equal(1, Count("contact", "last_name='Tagged'"))
        Dim olga As DataTable = Rows("select * from contact where last_name='Outside'")
        Assert.Equal(1, olga.Rows.Count)
        Dim olgaID As String = olga.Rows(0)("contact_id").ToString()
        ' The imported Outlook contact is expected to get three address rows. Its Business row
        ' holds the two street lines split into address1 and address2.
        Assert.Equal(3, Count("address", "contact_id='" & olgaID & "'"))
        Assert.Equal({"9 Side St", "Floor 2"}, Rows("select address1,address2 from address where tab_name='Business' and contact_id='{0}'", olgaID).Rows(0).ItemArray)
        ' Olga's mail address and business phone each become a communications row of hers.
        Assert.Equal(2, Count("communications", "contact_id='" & olgaID & "' and description in ('olga@outside.org','555-0199')"))
        Assert.Equal(Contact("Outside").UserProperties("OUTLOOKID").Value, Rows("select sync_id_outlook from user_sync_contact where contact_id='{0}'", olgaID).Rows(0)(0))

        ' Four tables are snapshotted before a second two-way run. Equal snapshots prove that the
        ' run adds, duplicates or rewrites nothing once both sides agree.
        Dim before As String = Snapshot("contact", "address", "communications", "user_sync_contact")
        Run(Sub() Assert.True(clsContactHelper.gf_SyncContacts(True)))
        Assert.Equal(before, Snapshot("contact", "address", "communications", "user_sync_contact"))
    End Sub

    <Fact>
    Public Sub OneWaySyncLeavesTheOutlookOnlyContactOutOfTheDatabase()
        ' With False the run is one-way. Olga gets no row, and the folder keeps exactly Jane, Max
        ' and Olga.
        Run(Sub() clsContactHelper.gf_SyncContacts(False))

        Assert.Equal(0, Count("contact", "last_name='Outside'"))
        Assert.Equal(3, ItemsOf(ContactFolder).Count)
    End Sub

    <Fact>
    Public Sub TheLaterChangeWinsOnEitherSide()
        ' The first run creates Jane's item, so the edit below has something to change.
        Run(Sub() clsContactHelper.gf_SyncContacts(True))
        Dim roe As Outlook.ContactItem = Contact("Roe")
        ' These edits come after the seeded modify_date, so Outlook is the later side. The next
        ' run must copy Body into misc_comments and both street lines into address1 and address2.
        roe.Body = "Changed in Outlook"
        roe.BusinessAddressStreet = "1 Main St" & vbCrLf & "Suite 5"
        roe.Save()
        Run(Sub() clsContactHelper.gf_SyncContacts(True))
        Assert.Equal("Changed in Outlook", Rows("select misc_comments from contact where contact_id='{0}'", Jane).Rows(0)(0))
        Assert.Equal({"1 Main St", "Suite 5"}, Rows("select address1,address2 from address where contact_id='{0}'", Jane).Rows(0).ItemArray)

        ' A modify_date one minute ahead of now makes the database the later side. The next run
        ' must then write misc_comments back into Body.
        Exec("update contact set misc_comments='Changed in the database', modify_date='{1:yyyy-MM-dd HH:mm:ss}' where contact_id='{0}'", Jane, Date.Now.AddMinutes(1))
        Run(Sub() clsContactHelper.gf_SyncContacts(True))
        Assert.Equal("Changed in the database", Contact("Roe").Body)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub WhenTheDatabaseWinsEachPhoneNumberKeepsItsOutlookField()
        Run(Sub() clsContactHelper.gf_SyncContacts(True))
        ' ArchiOffice marks Olga's home address for sync too, and changes her later.
        Exec("update address set sync_flag=1 where tab_name='Home' and contact_id=(select contact_id from contact where last_name='Outside')")
        ' A modify_date one minute ahead lets the database win the next run. Body must take
        ' misc_comments, while the four phones set in the constructor keep their fields.
        Exec("update contact set misc_comments='Changed in the database', modify_date='{0:yyyy-MM-dd HH:mm:ss}' where last_name='Outside'", Date.Now.AddMinutes(1))

        Run(Sub() clsContactHelper.gf_SyncContacts(True))

        Dim olga As Outlook.ContactItem = Contact("Outside")
        Assert.Equal("Changed in the database", olga.Body)
        Assert.Equal({"555-0201", "555-0202", "555-0203", "555-0204"}, {olga.CallbackTelephoneNumber, olga.CompanyMainTelephoneNumber, olga.OtherTelephoneNumber, olga.HomeTelephoneNumber})
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ADeletedItemRowRemovesTheContactFromOutlookPastOneWithoutOutlookID()
        ' One way, Olga stays first in the folder without an OUTLOOKID.
        Run(Sub() clsContactHelper.gf_SyncContacts(False))
        ' After a one-way sync Max's item has an OUTLOOKID. The delete below and the
        ' sync_deleted_items row carry it, as ArchiOffice would.
        Dim oid As String = Contact("Name").UserProperties("OUTLOOKID").Value
        ' Deleting a contact, ArchiOffice drops its row and lists its sync id for the sync tool.
        Exec("delete from contact where contact_id='{0}'", Max)
        Exec("insert into sync_deleted_items(sync_id_outlook,contact_id,user_id,item_type) values('{0}','{1}','{2}','CONTACT')", oid, Max, UserID)

        ' The run must find Max's item by that id even though Olga, who has no OUTLOOKID, comes
        ' first in the folder. It must then remove the item and empty sync_deleted_items.
        Run(Sub() clsContactHelper.gf_SyncContacts(False))

        Assert.Empty(Errors)
        Assert.DoesNotContain(ItemsOf(ContactFolder).Cast(Of Outlook.ContactItem), Function(c) c.LastName = "Name")
        Assert.Equal(0, Count("sync_deleted_items"))
    End Sub

    <Fact>
    Public Sub AddOpensTheContactPrefilledAndSavingWritesBack()
        ' AsUser hands the item that the create call opens to this lambda. The lambda records the
        ' prefilled values and changes Body before the item is saved.
        Dim shown As String = Nothing
        AsUser(Sub(item)
                   shown = item.FirstName & " " & item.BusinessTelephoneNumber
                   item.Body = "Saved from Outlook"
               End Sub, "Yes",
               Sub() Run(Sub() clsContactHelper.gf_CreateOutlookContact(Jane, Enm_Operation.[New])))

        ' The first name and business phone come from Jane's contact and communications rows.
        Assert.Equal("Jane 555-0101", shown)
        Assert.Equal("Saved from Outlook", Contact("Roe").Body)
        ' Saving the opened item writes its Body into misc_comments and stores the item's
        ' OUTLOOKID in user_sync_contact.
        Assert.Equal("Saved from Outlook", Rows("select misc_comments from contact where contact_id='{0}'", Jane).Rows(0)(0))
        Assert.Equal(Contact("Roe").UserProperties("OUTLOOKID").Value, Rows("select sync_id_outlook from user_sync_contact where contact_id='{0}'", Jane).Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ViewAndAddOpenASyncedContactPastOneWithoutOutlookIDAndViewTellsOfOneNotYetInOutlook()
        ' One-way sync leaves Olga in the folder without an OUTLOOKID, so looking up Jane's item
        ' must step past her.
        Run(Sub() clsContactHelper.gf_SyncContacts(False))
        ' Nina is flagged for sync but has no user_sync_contact row and no Outlook item, so
        ' viewing her cannot open anything.
        Exec("insert into contact(contact_id,first_name,last_name,clc_flag_sync) values('55555555-0000-0000-0000-000000000003','Nina','New',1)")

        Dim shown As String = Nothing
        AsUser(Sub(item) shown = item.FirstName, "OK", Sub() Run(Sub() clsContactHelper.gf_ViewContactDetail(Jane)))
        Assert.Equal("Jane", shown)
        ' Adding Jane again opens her existing item. The count of three items that follows proves
        ' no copy was made.
        AsUser(Sub(item) shown = item.LastName, "Yes", Sub() Run(Sub() clsContactHelper.gf_CreateOutlookContact(Jane, Enm_Operation.[New])))
        Assert.Equal("Roe", shown)
        Assert.Equal(3, ItemsOf(ContactFolder).Count)
        ' There is no item to open for Nina, so no callback is given. AsUser's result must be
        ' exactly one message box title.
        Assert.Equal({clsAOGeneral.gs_MessageBoxTitle}, AsUser(Nothing, "OK", Sub() Run(Sub() clsContactHelper.gf_ViewContactDetail(New Guid("55555555-0000-0000-0000-000000000003")))))
        Assert.Empty(Errors)
    End Sub
End Class
