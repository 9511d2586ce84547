Imports ArchiOffice2016OutlookSync
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Each test starts from seeded contacts, a project and three email rows. It runs an email helper
''' against the ArchiOffice mail folders of the test store, then checks the email, document and link
''' tables.
''' </summary>
Public Class EmailTests
    Inherits TestBase

    Private Shared ReadOnly John As New Guid("44444444-0000-0000-0000-000000000001")
    Private Shared ReadOnly Carl As New Guid("44444444-0000-0000-0000-000000000002")
    Private Shared ReadOnly Tower As New Guid("44444444-0000-0000-0000-0000000000b1")
    Private Shared ReadOnly Emails() As Guid = {New Guid("44444444-0000-0000-0000-0000000000e1"), New Guid("44444444-0000-0000-0000-0000000000e2"), New Guid("44444444-0000-0000-0000-0000000000e3")}
    ''' <summary>
    ''' Uploaded and downloaded attachment files live in this folder beside the helper's assembly.
    ''' Dispose deletes it so that files don't carry over between tests.
    ''' </summary>
    Private ReadOnly Uploads As String = Path.Combine(Path.GetDirectoryName(GetType(clsEmail).Assembly.Location), "EmailAttachments")

    ''' <summary>
    ''' John has a Business address with a mail address, Carl has the company Acme Corp, and Tower
    ''' has an "Emails" folder document. Each of the three email rows is linked to one of them, in
    ''' the order John, Carl, Tower.
    ''' </summary>
    Public Sub New()
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,clc_flag_sync) values('{0}','John','Doe','Doe John',1)", John)
        Exec("insert into address(address_id,contact_id,first_name,last_name,tab_name,tab_number,sync_flag) values('44444444-0000-0000-0000-0000000000a1','{0}','John','Doe','Business',1,1)", John)
        Exec("insert into communications(communication_id,description,contact_id,address_id,communication_type_id,system_type_id,sort_order) values('44444444-0000-0000-0000-0000000000c1','john@doe.org','{0}','44444444-0000-0000-0000-0000000000a1','c0000002-0000-0000-0000-000000000000',4,1)", John)
        Exec("insert into contact(contact_id,first_name,last_name,company_name,clc_flag_sync) values('{0}','Carl','Builder','Acme Corp',1)", Carl)
        ' "P-200: Tower" matches the project folder name that DropMail and the Add test use below
        ' ArchiOffice\Project eMails.
        Exec("insert into project values('{0}','P-200','Tower','P-200 Tower','P-200: Tower')", Tower)
        Exec("insert into document(document_id,title,is_folder) values('44444444-0000-0000-0000-0000000000f0','Emails',1)")
        Exec("insert into document_project values('44444444-0000-0000-0000-0000000000f1','44444444-0000-0000-0000-0000000000f0','{0}',1)", Tower)
        For i = 0 To 2
            Exec("insert into document(document_id,title) values('{0}','Mail {1}')", DocumentOf(i), i)
            Exec("insert into email(email_id,document_id,email_to,email_cc,email_subject,email_text_body,email_html_body,email_from) values('{0}','{1}','to{2}@example.org','cc@example.org','Subject {2}','Body {2}','<p>Body {2}</p>','ann@office.org')",
                 Emails(i), DocumentOf(i), i)
        Next
        ' The links run email 0 to John, email 1 to Carl and email 2 to Tower, matching the order
        ' of the folders array in the Add test.
        Exec("insert into document_contact values('44444444-0000-0000-0000-0000000000d1','{0}','{1}',1,1)", DocumentOf(0), John)
        Exec("insert into document_contact values('44444444-0000-0000-0000-0000000000d2','{0}','{1}',1,1)", DocumentOf(1), Carl)
        Exec("insert into document_project values('44444444-0000-0000-0000-0000000000d3','{0}','{1}',1)", DocumentOf(2), Tower)
    End Sub

    ''' <summary>The document id of email i.</summary>
    Private Shared Function DocumentOf(ByVal i As Integer) As String
        ' The result is i + 1 appended to an 11-digit tail, so 0 gives ...00000000d0e1 and 2 gives
        ' ...00000000d0e3. Each is a 12-digit last group of GUID text.
        Return "44444444-0000-0000-0000-00000000d0e" & (i + 1)
    End Function

    Public Overrides Sub Dispose()
        ' Recursive delete removes the uploaded files with the folder. The Exists check skips
        ' tests that created no such folder.
        If Directory.Exists(Uploads) Then Directory.Delete(Uploads, True)
        MyBase.Dispose()
    End Sub

    ''' <summary>A mail with one attachment, dropped into a folder below ArchiOffice.</summary>
    Private Sub DropMail(ByVal folderPath As String, ByVal subject As String)
        ' The attachment is named after the subject, for example Drawings.txt, so the upload test
        ' can find the uploaded copy by the mail's subject.
        Dim file As String = Path.Combine(Folder, subject & ".txt")
        IO.File.WriteAllText(file, "plan of " & subject)
        Dim mail As Outlook.MailItem = StoreFolder(Store(), folderPath).Items.Add(Outlook.OlItemType.olMailItem)
        mail.Subject = subject
        mail.To = "john@doe.org"
        mail.Body = "Please find the plan."
        mail.Attachments.Add(file)
        mail.Save()
    End Sub

    <Fact>
    Public Sub SyncStoresAMailOfAContactFolderOnceAndNoAttachmentWhenTheFlagIsOff()
        DropMail("ArchiOffice\Contact eMails\Doe, John", "Drawings")

        ' Two runs over the same mail: the count of 1 on each table below proves that the second
        ' run stores nothing again.
        Run(Sub() clsEmail.gf_SyncEmail())
        Run(Sub() clsEmail.gf_SyncEmail())

        Assert.Empty(Errors)
        Dim email As DataTable = Rows("select * from email where email_subject='Drawings'")
        Assert.Equal(1, email.Rows.Count)
        Dim documentID As String = email.Rows(0)("document_id").ToString()
        Assert.Equal(1, Count("document", "document_id='" & documentID & "'"))
        Assert.Equal(1, Count("document_contact", "document_id='" & documentID & "' and contact_id='" & John.ToString() & "'"))
        Assert.Equal(1, Count("user_sync_email", "email_id='" & email.Rows(0)("email_id").ToString() & "'"))
        ' flag_upload_attachment_on_server is not set in this test, so the attachment must not
        ' produce a row.
        Assert.Equal(0, Count("email_attachment"))
    End Sub

    <Fact>
    Public Sub SyncStoresEveryMailOfAFolderOfMoreThan255()
        Dim doe As Outlook.MAPIFolder = StoreFolder(Store(), "ArchiOffice\Contact eMails\Doe, John")
        ' 256 mails, one more than 255, so a run that stops at 255 items leaves one "Note"
        ' unstored and fails the count.
        For i = 1 To 256
            Dim mail As Outlook.MailItem = doe.Items.Add(Outlook.OlItemType.olMailItem)
            mail.Subject = "Note " & i
            mail.Save()
        Next

        Run(Sub() clsEmail.gf_SyncEmail())

        Assert.Empty(Errors)
        Assert.Equal(256, Count("email", "email_subject like 'Note %'"))
    End Sub

    <Fact>
    Public Sub SyncTakesTheMailsChangedSinceTheLastSyncInADayFirstLocale()
        DropMail("ArchiOffice\Contact eMails\Doe, John", "Drawings")
        ' Changed in June; the last sync was on January 12.
        File.WriteAllText(StoreFile, Text.RegularExpressions.Regex.Replace(File.ReadAllText(StoreFile), "<LastModificationTime>[^<]*", "<LastModificationTime>2026-06-01T10:00:00"))
        Exec("update user_sync_options set last_sync_emails='2026-01-12 10:00:00'")
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-GB reads dates day first. The earlier culture is restored in Finally, even when Run
        ' throws, so later tests keep it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Run(Sub() clsEmail.gf_SyncEmail())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Equal(1, Count("email", "email_subject='Drawings'"))
    End Sub

    <Fact>
    Public Sub SyncStoresMailsOfAProjectAndAContactWithTheirAttachmentsOnce()
        ' With uploads on, each attachment should give an email_attachment row, an attachment
        ' document and a file below Uploads.
        Exec("update user_sync_options set flag_upload_attachment_on_server=1")
        DropMail("ArchiOffice\Project eMails\P-200: Tower", "Facade")
        DropMail("ArchiOffice\Contact eMails\Doe, John", "Drawings")

        ' The project mail is stored before the contact mail. A second run must add nothing.
        Run(Sub() clsEmail.gf_SyncEmail())
        Run(Sub() clsEmail.gf_SyncEmail())

        Assert.Empty(Errors)
        Dim drawings As DataTable = Rows("select * from email where email_subject='Drawings'")
        Dim facade As DataTable = Rows("select * from email where email_subject='Facade'")
        Assert.Equal({1, 1}, {drawings.Rows.Count, facade.Rows.Count})
        Assert.Equal(1, Count("document_contact", "document_id='" & drawings.Rows(0)("document_id").ToString() & "' and contact_id='" & John.ToString() & "'"))
        Assert.Equal(1, Count("document_project", "document_id='" & facade.Rows(0)("document_id").ToString() & "' and project_id='" & Tower.ToString() & "'"))
        ' The contact's mail, synced after the project's, is not filed in the project's folder.
        Assert.Equal(0, Count("document", "document_id='" & drawings.Rows(0)("document_id").ToString() & "' and file_storage_structure || clc_project_folder <> ''"))
        Assert.Equal(2, Count("email_attachment"))
        Assert.Equal(2, Count("document", "is_attachment=1"))
        For Each mail In {drawings, facade}
            Dim id As String = mail.Rows(0)("email_id").ToString()
            Assert.Equal(1, Count("email_attachment", "email_id='" & id & "'"))
            ' The expected path is Uploads\FilestoUpload\EmailID_<email id>\<subject>.txt, for
            ' example ...\EmailID_<id>\Facade.txt.
            Assert.True(File.Exists(Path.Combine(Uploads, "FilestoUpload", "EmailID_" & id, mail.Rows(0)("email_subject").ToString() & ".txt")))
        Next
    End Sub

    <Fact>
    Public Sub AddOpensEachMailPrefilledInItsFolderSavingWritesBackAndViewOpensIt()
        ' Pointing appdata at the test Folder makes the signature under Microsoft\Signatures come
        ' from the file written below.
        Environment.SetEnvironmentVariable("appdata", Folder)
        Directory.CreateDirectory(Path.Combine(Folder, "Microsoft", "Signatures"))
        File.WriteAllText(Path.Combine(Folder, "Microsoft", "Signatures", "ArchiOffice.htm"), "<b>Ann Archer</b>")
        ' A file the main application downloaded for the mail is attached, not uploaded again.
        Exec("update user_sync_options set flag_upload_attachment_on_server=1")
        ' The file lies under DownloadedFiles. The check after the loop expects no
        ' email_attachment row, so it must not be uploaded again.
        Directory.CreateDirectory(Path.Combine(Uploads, "DownloadedFiles"))
        File.WriteAllText(Path.Combine(Uploads, "DownloadedFiles", "plan.pdf"), "plan")
        ' Each folder matches the email's link: 0 is John's contact folder, 1 is Carl's company
        ' folder and 2 is the Tower project folder.
        Dim folders() As String = {"Contact eMails\Doe, John", "Company eMails\Acme Corp", "Project eMails\P-200: Tower"}
        For i = 0 To 2
            Dim shown As String = Nothing
            AsUser(Sub(item)
                       shown = String.Join("|", item.To, item.CC, item.Subject, item.Body, item.HTMLBody)
                       item.Subject = "Subject " & i & " from Outlook"
                   End Sub, "Yes", Sub() Run(Sub() clsEmail.gf_CreateOutlookEmail(Emails(i))))

            ' The HTMLBody is expected to be only the signature between break tags, not the stored
            ' email_html_body.
            Assert.Equal(String.Format("to{0}@example.org|cc@example.org|Subject {0}|Body {0}|<br><br><b>Ann Archer</b><br>", i), shown)
            Dim email As DataRow = Rows("select * from email where email_id='{0}'", Emails(i)).Rows(0)
            Assert.Equal("Subject " & i & " from Outlook", email("email_subject"))
            ' Saving records the mail's full folder path, starting at "\\Personal
            ' Folders\ArchiOffice\".
            Assert.Equal("\\Personal Folders\ArchiOffice\" & folders(i), email("email_path"))
            Assert.Equal("Subject " & i & " from Outlook", Rows("select title from document where document_id='{0}'", email("document_id")).Rows(0)(0))
            ' Single requires exactly one mail in that folder, and its OUTLOOKID must equal the
            ' email id.
            Assert.Equal(Emails(i).ToString(), ItemsOf("ArchiOffice\" & folders(i)).Cast(Of Outlook.MailItem).Single().UserProperties("OUTLOOKID").Value)
            ' Viewing reopens the saved mail, which now shows the subject changed in Outlook.
            AsUser(Sub(item) shown = item.Subject, "Yes", Sub() Run(Sub() clsEmail.gf_ViewEmailDetail(Emails(i))))
            Assert.Equal("Subject " & i & " from Outlook", shown)
        Next
        Assert.Equal(0, Count("email_attachment"))
        Assert.Empty(Errors)
    End Sub
End Class
