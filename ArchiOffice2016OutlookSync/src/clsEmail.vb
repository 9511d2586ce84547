Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' Shared fields carry one mail's context between calls: gf_CreateOutlookEmail and the sync methods
''' set CurrentMailID and _contactFolder, and the Outlook item handlers and the attachment methods
''' read them. Because the fields are shared, only one mail can be handled at a time. A second mail
''' started before the first is finished overwrites the context the handlers of the first one read.
''' </summary>
Public Class clsEmail
    Inherits clsAOGeneral

    Private Shared li_currentemilid As Guid
    ''' <summary>
    ''' Id of the email row being edited or imported. lf_MailSaved, lf_MoveSavedMail,
    ''' gf_CreateEmailAttachment and gf_SyncAttachment all key on it, so it must be set before any
    ''' of them runs.
    ''' </summary>
    Private Shared CurrentMailID As Guid
    ''' <summary>
    ''' Set by lf_MailClose from the user's answer to the save prompt.
    ''' </summary>
    Private Shared lp_IsMailDeletd As Boolean = False
    Private Shared lp_IsMailSaved As Boolean = False
    ''' <summary>
    ''' Document id from the email row, set by lf_CreateNewMail. Guid.Empty means the email has no
    ''' document, and lf_MailSaved then skips the document and recipient updates.
    ''' </summary>
    Protected Shared li_EmailDocID As Guid = Guid.Empty
    ''' <summary>
    ''' The mail shown by gf_CreateOutlookEmail. The Close and Write handlers work on this item
    ''' rather than on a parameter.
    ''' </summary>
    Private Shared go_newmail As MailItem = Nothing
    ''' <summary>
    ''' Outlook folder of the current mail. gf_GetMailFolder sets it, and the sync methods set it to
    ''' the mail's parent. gf_CreateEmailAttachment reads its parent's name to choose project or
    ''' contact storage, and lf_MoveSavedMail moves the draft into it.
    ''' </summary>
    Private Shared _contactFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' FolderPath of the last folder gf_GetMailFolder returned. lf_MailSaved passes it to
    ''' gf_UpdateEmailByID.
    ''' </summary>
    Private Shared EmailFolderPaht As String = String.Empty
    Private Shared AttachmentCreated As Boolean = False
    Private Shared CurrentMailType As Enm_AOEmailFolder = Enm_AOEmailFolder.Contact_eMails
    ''' <summary>
    ''' Set True by gf_CreateOutlookEmail. While it is True, every save through lf_MailSaved also
    ''' runs gf_SyncAttachment to drop attachment rows whose files were removed from the mail.
    ''' </summary>
    Private Shared syncAttachments As Boolean = False
    ''' <summary>
    ''' The four category folders under the Outlook mail base folder. gf_GetMailFolder maps each
    ''' value to its display name, for example Project_eMails to "Project eMails".
    ''' </summary>
    Enum Enm_AOEmailFolder
        Contact_eMails = 0
        Company_eMails = 1
        Project_eMails = 2
        General_eMails = 3

    End Enum

    ''' <summary>
    ''' Finds the Outlook mail linked to an email row and shows it modally. The folder comes from
    ''' the row's email_path when it has one, otherwise from gf_GetMailFolder. The folder's items
    ''' are then matched on their OUTLOOKID user property against the id stored in user_sync_email.
    ''' When no item matches, nothing is shown and nothing is reported.
    ''' </summary>
    Public Shared Sub gf_ViewEmailDetail(ByVal email_id As Guid)

        Try
            Dim li_DT_Mail As DataTable = clsArchiOfficeHelper.gf_GetEmeilDetail(email_id)

            Dim ls_Outlookemailid As String = clsArchiOfficeHelper.gf_GetOutlookEntryID(email_id, "user_sync_email")
            Dim li_FolLder As Object = Nothing
            ' Both branches leave the loop after the first row, so only that row decides the
            ' folder.
            For Each li_Row In li_DT_Mail.Rows
                If Not String.IsNullOrEmpty(li_Row("email_path").ToString) Then
                    'if email path is saved in documents then only the folder wherei email is saved can be find 
                    ' becasue it is the same folder name where doucments is saved
                    li_FolLder = clsEmail.GetFolderByPath(li_Row("email_path").ToString)
                    Exit For
                ElseIf li_FolLder Is Nothing Then
                    Dim ls_emailRecipintname As String = String.Empty
                    Dim ip_isProjectMail As Boolean = False
                    li_FolLder = gf_GetMailFolder(email_id, ls_emailRecipintname, ip_isProjectMail)
                End If
                Exit For
            Next

            ' Items without an OUTLOOKID property are skipped. The first match is displayed with
            ' Display(True), which blocks until it is closed, and the method then returns.
            For Each li_mail In li_FolLder.Items

                If li_mail.UserProperties("OUTLOOKID") Is Nothing Then
                    Continue For
                End If
                Dim ls_dinFolderEMailID As String = li_mail.UserProperties("OUTLOOKID").Value.ToString
                If ls_dinFolderEMailID = ls_Outlookemailid Then
                    li_mail.display(True)
                    Exit Sub
                End If
            Next

        Catch ex As Runtime.InteropServices.COMException
            ' ignore error thrown by interface marshaller by outlook
            If ex.ErrorCode <> -2147221233 Then
                OnAOOutlookErrorEvnt.Invoke("gf_ViewEventDetail", New AOOutlookErrArgs(ex.ToString))
            End If
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_ViewEmailDetail", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Sub
    ''' <summary>
    ''' Opens the email as an Outlook mail in its folder (gf_GetMailFolder), prefilled from the email
    ''' row, with the files waiting in EmailAttachments\DownloadedFiles attached. Saving writes it back
    ''' (lf_MailSaved, which also syncs its attachments); a copy left in Drafts is then moved into the
    ''' folder and user_sync_email links the two.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookEmail(ByVal email_id As Guid)
        ' Display(True) below is modal. Every state the handlers need (CurrentMailID, go_newmail,
        ' the user properties) must therefore be set before it.
        Try
            ' Set first, because gf_GetMailFolder does not set it and lf_MailSaved and
            ' lf_MoveSavedMail read it during and after the display.
            CurrentMailID = email_id
            go_newmail = lf_CreateNewMail(email_id)
            ' Attaches the files in DownloadedFiles. gf_CreateEmailAttachment later skips
            ' attachments with those file names, so they are not uploaded again.
            gf_AddAttachment(email_id, go_newmail)
            syncAttachments = True
            ' OUTLOOKID is the key that gf_ViewEmailDetail and lf_MoveSavedMail match on. Here it
            ' is simply the email id as a string, the same value stored in the sync entry below.
            lf_SetObjectProperties(go_newmail, "OUTLOOKID", email_id.ToString)
            lf_SetObjectProperties(go_newmail, "ArchiID", email_id.ToString)
            ' The handlers are attached only while the inspector is open. They are removed after
            ' the modal Display returns, so saving the item later does not write it back again.
            AddHandler go_newmail.Close, AddressOf lf_MailClose
            AddHandler go_newmail.Write, AddressOf lf_MailSaved
            AddHandler go_newmail.Send, AddressOf lf_MailSend
            go_newmail.Display(True)
            RemoveHandler go_newmail.Close, AddressOf lf_MailClose
            RemoveHandler go_newmail.Write, AddressOf lf_MailSaved
            RemoveHandler go_newmail.Send, AddressOf lf_MailSend
            ' Only a saved item is moved out of Drafts and linked in user_sync_email. A mail
            ' closed without saving leaves no sync entry.
            If go_newmail.Saved Then
                lf_MoveSavedMail()
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, email_id, GlobalOlClientID, email_id.ToString, "user_sync_email")
            End If
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Resolves a backslash path to an Outlook folder by walking from a root folder of the session,
    ''' one child per path segment. It returns Nothing when a segment is missing or any step raises
    ''' an error.
    ''' </summary>
    Public Shared Function GetFolderByPath(ByVal FolderPath As String) As Microsoft.Office.Interop.Outlook.MAPIFolder

        ' Its return value is not used here.
        gf_GetArchiFolder(OlItemType.olContactItem)


        ' Paths not already under "\\<base>\ArchiOffice" are taken as relative to it. With base
        ' "Mailbox", the path "\Project eMails\eMails" becomes "\\Mailbox\ArchiOffice\Project
        ' eMails\eMails".
        If Not FolderPath.Contains("\\" & gs_OutlookBaseFolderName & "\ArchiOffice") Then
            ' if triends to search the support folder then dont add the base folder path
            FolderPath = "\\" & gs_OutlookBaseFolderName & "\ArchiOffice" & FolderPath
        End If


        ' From here on, any error jumps to EndFunction and returns Nothing. This includes a child
        ' lookup by a name that does not exist.
        On Error GoTo EndFunction
        ' Strips the leading "\\" so the split starts with the root folder name.
        ' "Mailbox\ArchiOffice\Project eMails\eMails" splits into four names, and UBound is 3.
        If Left(FolderPath, 2) = "\\" Then
            FolderPath = Right(FolderPath, Len(FolderPath) - 2)
        End If
        Dim folderNames As Object = Split(FolderPath, "\")
        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = gf_OutLookApplication.Session.Folders(folderNames(0))
        Dim i As Integer

        If Not objFolder Is Nothing Then
            ' Each later segment indexes the current folder's children by name. For the example
            ' above, i runs from 1 to 3, ending at "eMails".
            For i = 1 To UBound(folderNames)
                Dim objFolders As Microsoft.Office.Interop.Outlook.Folders = objFolder.Folders
                objFolder = objFolders(folderNames(i))
                If objFolder Is Nothing Then
                    Return Nothing
                End If
            Next
        End If


        Return objFolder

EndFunction:

        Return Nothing

    End Function

    ''' <summary>
    ''' Attaches every file in EmailAttachments\DownloadedFiles beside the running assembly. If the
    ''' folder is missing, nothing is attached. The files are left in place. On Error Resume Next
    ''' means a file that fails to attach is skipped and the loop goes on.
    ''' </summary>
    Public Shared Sub gf_AddAttachment(ByVal emailid As Guid, ByRef _emal As MailItem)
        On Error Resume Next
        Dim lsEmailFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\EmailAttachments\DownloadedFiles"

        If Directory.Exists(lsEmailFolder) Then
            Dim files As String() = Directory.GetFiles(lsEmailFolder)
            Dim ls_file As String
            For Each ls_file In files
                _emal.Attachments.Add(ls_file)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Creates a mail item inside the email's folder and fills it from the email row. When no row
    ''' is passed, it loads the first row of gf_GetEmeilDetail. If there is no row, the new blank
    ''' mail in the folder is returned. Errors are reported and whatever was built so far is
    ''' returned, which can be Nothing.
    ''' </summary>
    Private Shared Function lf_CreateNewMail(ByVal li_emailid As Guid, Optional ByVal lo_MailDetail As DataRow = Nothing, Optional ByVal isSentMail As Boolean = False) As MailItem

        Dim _newEmail As MailItem
        Try
            If lo_MailDetail Is Nothing Then
                Dim lo_DT_MailDetail As DataTable = clsArchiOfficeHelper.gf_GetEmeilDetail(li_emailid)
                lo_MailDetail = If(lo_DT_MailDetail.Rows.Count > 0, lo_DT_MailDetail.Rows(0), Nothing)
            End If
            Dim ls_Recip As String = String.Empty
            Dim isProjectEmail As Boolean = False

            ' Also sets the shared _contactFolder and EmailFolderPaht, which the save handler and
            ' lf_MoveSavedMail later rely on.
            _contactFolder = clsEmail.gf_GetMailFolder(li_emailid, ls_Recip, isProjectEmail)


            ' Adding through the folder's Items creates the item in that folder, not in the
            ' default Drafts folder.
            _newEmail = _contactFolder.Items.Add(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)


            If lo_MailDetail Is Nothing Then
                Return _newEmail
            End If
            Dim email_content_type As String
            Dim isReplyMail As Boolean = False
            Dim isHTML As Boolean = False
            Dim email_signature_type As String
            Dim email_signature As String
            ' One scalar read returns "type~signature". ISNULL keeps both halves, so the split
            ' always yields two parts. For example, "HTML~" gives the type "HTML" and an empty
            ' signature.
            email_content_type = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(email_signature_type ,'')+'~'+ISNULL(email_signature,'')  as email_signature from user_sync_options where user_id='" & GlobalUserID.ToString() & "'")
            If Not String.IsNullOrEmpty(email_content_type) AndAlso email_content_type.Contains("~") Then
                email_signature_type = email_content_type.Split("~")(0).Trim()
                email_signature = email_content_type.Split("~")(1).Trim()
            End If
            With _newEmail
                ' The text "(NULL)" in any letter case is treated as no value for the BCC, CC,
                ' subject, To and sender fields.
                .BCC = If(lo_MailDetail("email_bcc").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_bcc").ToString())
                .CC = If(lo_MailDetail("email_cc").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_cc").ToString())
                .Subject = If(lo_MailDetail("email_subject").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_subject").ToString())
                .Body = lo_MailDetail("email_text_body").ToString()
                .To = If(lo_MailDetail("email_to").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_to").ToString())

                .SentOnBehalfOfName = If(lo_MailDetail("email_from").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_from").ToString())
                .MessageClass = "IPM.Note"
                If lo_MailDetail("email_subject").ToString().Contains("RE:") Then
                    isReplyMail = True
                ElseIf lo_MailDetail("email_subject").ToString().StartsWith("FW:") Then
                    isReplyMail = True
                End If
                ' The format is HTML only when the stored signature type is "HTML", ignoring case
                ' and spaces. Otherwise the mail is plain text and keeps the text body set above.
                If Not String.IsNullOrEmpty(email_signature_type) AndAlso email_signature_type.Trim().ToUpper() = "HTML" Then
                    isHTML = True
                End If
                .Body = lo_MailDetail("email_text_body").ToString()
                If isHTML Then

                    .BodyFormat = OlBodyFormat.olFormatHTML
                    .HTMLBody = lo_MailDetail("email_html_body").ToString() ' email_html_body
                Else
                    .BodyFormat = OlBodyFormat.olFormatPlain
                End If
                ' Sent copies are saved into the same folder as the mail rather than the default
                ' Sent Items.
                .SaveSentMessageFolder = _contactFolder

            End With
            ' The project name is kept as a PROJECTNAME user property on the mail.
            If isProjectEmail Then
                ' save the dependent project name in a  custom field
                ' it is easy to categorize object
                lf_SetObjectProperties(_newEmail, "PROJECTNAME", lo_MailDetail("clc_project_name").ToString())
            End If

            lf_SetObjectProperties(_newEmail, "EmailContacts", ls_Recip)
            ' Reset for every new mail so a previous mail's document id is not reused. If TryParse
            ' cannot parse the value, the id stays Guid.Empty.
            li_EmailDocID = Guid.Empty
            If Not String.IsNullOrEmpty(lo_MailDetail("document_id").ToString) Then
                Guid.TryParse(lo_MailDetail("document_id").ToString, li_EmailDocID)
            End If

            ' When no signature is stored, the HTML signature file named after gs_AppName in the
            ' user's Outlook Signatures folder is placed above the HTML body, after two line
            ' breaks. If the file is missing, GetSignature gives an empty string and only the
            ' breaks are added.
            If String.IsNullOrEmpty(email_signature) Then
                Dim ls_signaturefile As String = Environ("appdata") & "\Microsoft\Signatures\" & gs_AppName & ".htm"
                _newEmail.HTMLBody = "<br><br>" & GetSignature(ls_signaturefile) & "<br>" & _newEmail.HTMLBody
            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("lf_CreateNewMail", New AOOutlookErrArgs(ex.ToString))
        End Try
        Return _newEmail

    End Function

    ''' <summary>
    ''' Reads the whole file as text through a late-bound Scripting.FileSystemObject. Any failure,
    ''' such as a missing file or the COM object being unavailable, yields String.Empty instead of
    ''' an error.
    ''' </summary>
    Private Shared Function GetSignature(ByVal sFile As String) As String

        Try

            Dim TSO As Object
            Dim SignatureFile As Object
            Dim FS As Object

            FS = CreateObject("Scripting.FileSystemObject")
            SignatureFile = FS.GetFile(sFile)
            TSO = SignatureFile.OpenAsTextStream(1, -2)
            GetSignature = TSO.readall()
            TSO.Close()
        Catch ex As System.Exception
            GetSignature = String.Empty
        End Try


    End Function

    ''' <summary>
    ''' Picks, and creates when missing, the folder for an email: first a category folder under the
    ''' mail base folder, then a name folder inside it. A project email goes to "Project
    ''' eMails\&lt;project full name&gt;". Otherwise the chosen contact row decides: with a company
    ''' name, "Company eMails\&lt;company&gt;"; with first and last name, "Contact eMails\Last,
    ''' First"; else "Contact eMails\&lt;contact_id&gt;". With no contact at all, the email goes to
    ''' "General eMails\eMails". The result is also stored in _contactFolder and its path in
    ''' EmailFolderPaht.
    ''' </summary>
    Public Shared Function gf_GetMailFolder(ByVal li_emailid As Guid, ByRef ls_email_contacta As String, Optional ByRef isprojectemail As Boolean = False) As MAPIFolder

        Dim outlookInbox As MAPIFolder = gf_GetArchiFolder(OlItemType.olMailItem)

        Dim li_subfolder As MAPIFolder

        Dim ls_Name As String
        Dim EmailFolder As Enm_AOEmailFolder = Enm_AOEmailFolder.General_eMails
        ls_Name = String.Empty

        ls_Name = clsArchiOfficeHelper.gf_GetProjectFullName(li_emailid)

        If Not String.IsNullOrEmpty(ls_Name) Then
            ' A project email is flagged through the ByRef parameter so callers can add the
            ' project name to the mail.
            isprojectemail = True

            EmailFolder = Enm_AOEmailFolder.Project_eMails
        Else

            ' Contacts are first read with the True query. Only when that returns no rows is the
            ' False query used.
            Dim li_AONonProjectemails As DataTable = clsArchiOfficeHelper.gf_GetContactsDeailByEmailid(li_emailid, True)
            Dim lo_mail As DataRow = Nothing
            If Not li_AONonProjectemails Is Nothing AndAlso li_AONonProjectemails.Rows.Count > 0 Then
                lo_mail = li_AONonProjectemails.Rows(0)
            Else
                li_AONonProjectemails = clsArchiOfficeHelper.gf_GetContactsDeailByEmailid(li_emailid, False)
                ' From the second query, a single row is used as is. With several rows, the first
                ' row whose contact_id differs from GlobalUserID is used. If every row matches
                ' GlobalUserID, no row is chosen.
                If Not li_AONonProjectemails Is Nothing AndAlso li_AONonProjectemails.Rows.Count = 1 Then
                    lo_mail = li_AONonProjectemails.Rows(0)
                ElseIf Not li_AONonProjectemails Is Nothing AndAlso li_AONonProjectemails.Rows.Count > 1 Then
                    For Each li_AOcontact In li_AONonProjectemails.Rows
                        If li_AOcontact("contact_id") IsNot Nothing AndAlso CType(li_AOcontact("contact_id"), Guid).ToString <> GlobalUserID.ToString Then
                            'IF User SAved self as Contact the Select different contact
                            lo_mail = li_AOcontact
                            Exit For
                        End If
                    Next
                End If

            End If
            If lo_mail IsNot Nothing Then

                If Not String.IsNullOrEmpty(lo_mail("Company_Name").ToString) Then
                    EmailFolder = Enm_AOEmailFolder.Company_eMails
                    ls_Name = lo_mail("Company_Name").ToString
                ElseIf Not String.IsNullOrEmpty(lo_mail("first_name").ToString) AndAlso Not String.IsNullOrEmpty(lo_mail("last_name").ToString) Then
                    ls_Name = lo_mail("last_name").ToString & ", " & lo_mail("first_name").ToString ' get contact and check if it exist then assign it
                    EmailFolder = Enm_AOEmailFolder.Contact_eMails
                Else
                    ls_Name = lo_mail("contact_id").ToString
                    EmailFolder = Enm_AOEmailFolder.Contact_eMails
                End If

            End If
        End If


        ' Cleared so a folder from an earlier call is never returned.
        _contactFolder = Nothing

        li_subfolder = Nothing

        Dim ls_outlookFolderName As String
        Select Case EmailFolder
            Case Enm_AOEmailFolder.Contact_eMails
                ls_outlookFolderName = "Contact eMails"
            Case Enm_AOEmailFolder.Company_eMails
                ls_outlookFolderName = "Company eMails"
            Case Enm_AOEmailFolder.Project_eMails
                ls_outlookFolderName = "Project eMails"
            Case Else
                ls_outlookFolderName = "General eMails"
        End Select
        ' The category folder is matched by its exact name among the base folder's children. If it
        ' is absent, it is created as a mail folder.
        For Each li_child As MAPIFolder In outlookInbox.Folders

            If li_child.Name = ls_outlookFolderName Then
                li_subfolder = li_child
                Exit For
            End If


        Next

        If li_subfolder Is Nothing Then
            li_subfolder = outlookInbox.Folders.Add(ls_outlookFolderName, OlDefaultFolders.olFolderInbox)

        End If
        ' General emails, and emails with no resolved name, all share the one "eMails" folder.
        If String.IsNullOrEmpty(ls_Name) Or EmailFolder = Enm_AOEmailFolder.General_eMails Then
            ls_Name = "eMails"
        End If


        Dim icfoldercount As Integer = 0

        For Each li_child As MAPIFolder In li_subfolder.Folders

            ' An existing child with exactly this name is reused, so repeated calls for the same
            ' contact or project land in the same folder.
            If li_child.Name = ls_Name Then

                _contactFolder = li_child

                Exit For
            Else
                If li_child.Name.Contains(ls_Name) AndAlso EmailFolder = Enm_AOEmailFolder.Contact_eMails AndAlso li_child.Name = ls_Name Then
                    icfoldercount += 1
                End If
            End If


        Next

        If _contactFolder Is Nothing Then

            ' When no folder matched, a new one is created. Its name gets a "[n]" suffix when
            ' icfoldercount is above zero and the category is not Company, for example "Name[2]"
            ' for a count of 2.
            If icfoldercount > 0 And Not EmailFolder = Enm_AOEmailFolder.Company_eMails Then
                ls_Name = ls_Name & "[" & icfoldercount.ToString & "]"
            End If

            _contactFolder = li_subfolder.Folders.Add(ls_Name, Type.Missing)
        End If

        ' Stored for lf_MailSaved, which writes it back with the email.
        EmailFolderPaht = _contactFolder.FolderPath
        Return _contactFolder

    End Function
    ''' <summary>
    ''' Close handler for go_newmail. If there are unsaved changes, the user is asked Yes/No/Cancel.
    ''' Yes and No both call Save, which raises Write and so lf_MailSaved; they differ only in the
    ''' flag set. Cancel sets lb_cancel, which keeps the inspector open. For an already saved item,
    ''' lp_IsMailSaved is False only when the mail was sent.
    ''' </summary>
    Private Shared Sub lf_MailClose(ByRef lb_cancel As Boolean)

        Try
            If Not go_newmail.Saved Then

                Dim UserResponse As Microsoft.VisualBasic.MsgBoxResult
                ' The result is compared with MsgBoxResult values. DialogResult and MsgBoxResult
                ' use the same numbers for Yes, No and Cancel, so the comparisons hold.
                UserResponse = MessageBox.Show("Do You Want To Save Changes?", gs_MessageBoxTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)

                If UserResponse = MsgBoxResult.Yes Then
                    lp_IsMailSaved = True
                    go_newmail.Save()
                ElseIf UserResponse = MsgBoxResult.No Then
                    lp_IsMailDeletd = True
                    go_newmail.Save()

                ElseIf UserResponse = MsgBoxResult.Cancel Then
                    lb_cancel = True

                End If

            Else
                If go_newmail.Sent Then
                    lp_IsMailSaved = False
                Else
                    lp_IsMailSaved = True
                End If

            End If

        Catch ex As Runtime.InteropServices.COMException
            ' An item that was moved or deleted is recognised only by this exact message text and
            ' ignored. Any other error is raised to Outlook.
            If ex.Message = "The item has been moved or deleted." Then

            Else
                Throw ex
            End If

        Catch ex As System.Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Looks in Drafts for the item whose OUTLOOKID equals CurrentMailID and moves the first match
    ''' into _contactFolder. Nothing is moved when there is no match or _contactFolder is Nothing.
    ''' </summary>
    Private Shared Sub lf_MoveSavedMail()
        Dim sentItems As Items = gf_OutLookApplication.GetNamespace("mapi").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).Items

        Dim sentmail As MailItem

        Dim li_mail
        For Each li_mail In sentItems
            sentmail = CType(li_mail, MailItem)

            If Not sentmail.UserProperties("OUTLOOKID") Is Nothing AndAlso sentmail.UserProperties("OUTLOOKID").Value.ToString = CurrentMailID.ToString AndAlso Not _contactFolder Is Nothing Then
                sentmail.Move(_contactFolder)
                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Send handler. It does nothing and leaves lb_cancel alone, so sending goes ahead.
    ''' </summary>
    Private Shared Sub lf_MailSend(ByRef lb_cancel As Boolean)

    End Sub
    ''' <summary>
    ''' Write handler for go_newmail. Write is raised before the item is stored, so Saved is still
    ''' False when there are unsaved edits. In that case the mail's fields are written back to its
    ''' email row with status "Sent" and the folder path. If the row has a document, its description
    ''' is updated and the recipients are linked to it. Attachments are then uploaded, and pruned
    ''' while syncAttachments is True.
    ''' </summary>
    Private Shared Sub lf_MailSaved(ByRef lb_cancel As Boolean)

        Try
            If Not go_newmail.Saved Then
                clsArchiOfficeHelper.gf_UpdateEmailByID(CurrentMailID, go_newmail.BCC, go_newmail.CC, go_newmail.SentOnBehalfOfName,
                                             go_newmail.Subject, go_newmail.Body, go_newmail.To, go_newmail.HTMLBody, "Sent", go_newmail.LastModificationTime, EmailFolderPaht)

                ' The comparison is done as strings. An Empty id means the email has no document,
                ' so there is nothing to describe or link.
                If li_EmailDocID.ToString <> Guid.Empty.ToString Then
                    clsArchiOfficeHelper.gf_UpdateDocumentDescByID(li_EmailDocID, go_newmail.Subject, go_newmail.Body)
                    lf_CreateMailRecipients(go_newmail, li_EmailDocID)

                End If

            End If
            gf_CreateEmailAttachment(go_newmail.Attachments)
            If syncAttachments = True Then
                gf_SyncAttachment(go_newmail.Attachments)
            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Sub

    ''' <summary>
    ''' Copies the current mail's new attachments into a staging folder beside the assembly. It
    ''' creates a document row and an email_attachment row for each one. It returns False at once
    ''' when the user's upload flag is 0 or the mail has no attachments. It needs CurrentMailID and
    ''' _contactFolder set first. Errors are reported, not raised.
    ''' </summary>
    Public Shared Function gf_CreateEmailAttachment(ByVal AOattachment As Attachments, Optional ByVal isOutlookMail As Boolean = False) As Boolean

        Try
            ' Ces fichier ne seront ajouter que s'ils sont deposé dans le dossier "FilestoUpload" dans le dossier de l'application :Debug ou Release
            Dim uploadAttachmentOnServer As Object = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" & GlobalUserID.ToString() & "'")

            ' The flag comes from user_sync_options. ISNULL turns a missing value into 0, so
            ' uploads happen only when the flag is set.
            If uploadAttachmentOnServer.ToString.Trim() = "0" Then
                Return False
            End If

            If AOattachment.Count = 0 Then
                Return False
            End If
            Dim liCurrentMailType As Enm_AOEmailFolder = Enm_AOEmailFolder.Project_eMails
            Dim folder As String
            Dim dbFolder As String
            Dim lssign As String
            Dim perentFolder As String
            Dim stringgfp As String
            Dim liccompanyid As Guid
            Dim lica_doc_id As Guid


            ' Storage is chosen from the parent folder name. Mails under "Project eMails" go to
            ' the project's documents; all others go to a contact's documents.
            If _contactFolder.Parent.Name.ToUpper().Contains("Project eMails".ToUpper()) Then
                'if called from dont sync mail
                liCurrentMailType = Enm_AOEmailFolder.Project_eMails
                ' The first project row supplies the document fields. For folder "P100", the
                ' storage path is "Project Docs/P100/EmailAttachments/EmailID_<email id>/", and
                ' liccompanyid receives the project_id.
                Dim liDTProject As DataTable = clsArchiOfficeHelper.gf_GetProjectNumberByEamilid(CurrentMailID)

                If Not liDTProject Is Nothing AndAlso liDTProject.Rows.Count > 0 Then
                    perentFolder = liDTProject.Rows(0).Item("project_name").ToString()
                    lssign = liDTProject.Rows(0).Item("project_number").ToString()
                    dbFolder = liDTProject.Rows(0).Item("clc_project_name_full").ToString()
                    folder = liDTProject.Rows(0).Item("folder").ToString()
                    Guid.TryParse(liDTProject.Rows(0).Item("project_id").ToString(), liccompanyid)
                End If

                If Not String.IsNullOrEmpty(lssign) Then
                    stringgfp = "Project Docs/" & folder & "/EmailAttachments/EmailID_" & CurrentMailID.ToString & "/"
                End If

            Else
                liCurrentMailType = Enm_AOEmailFolder.Contact_eMails

                Dim liDTContact As DataTable = clsArchiOfficeHelper.gf_GetContactIDsByEamilid(CurrentMailID)

                If liDTContact Is Nothing OrElse liDTContact.Rows.Count = 0 Then
                    Return False
                End If
                ' The contact is chosen in this order: the row flagged is_default_contact "1",
                ' then the first contact other than GlobalUserID, then GlobalUserID's own row,
                ' then any row. DefaultIfEmpty().First() gives Nothing when a step finds nothing,
                ' which moves on to the next step.
                Dim liDR As DataRow = (From lirow As DataRow In liDTContact
                    Where Not String.IsNullOrEmpty(lirow.Field(Of String)("is_default_contact")) AndAlso lirow.Field(Of String)("is_default_contact") = "1"
                    Select lirow).DefaultIfEmpty().First()

                If liDR Is Nothing Then
                    liDR = (From lirow As DataRow In liDTContact
                        Where lirow.Field(Of Guid)("contact_id") <> GlobalUserID
                        Select lirow).DefaultIfEmpty().First()

                End If
                If liDR Is Nothing Then
                    liDR = (From lirow As DataRow In liDTContact
                        Where lirow.Field(Of Guid)("contact_id") = GlobalUserID
                        Select lirow).DefaultIfEmpty().First()
                End If

                If liDR Is Nothing Then
                    liDR = (From lirow As DataRow In liDTContact
                        Select lirow).DefaultIfEmpty().First()
                End If

                If liDR Is Nothing Then
                    Return False
                End If

                ' For example, contact id X and email id Y give "Contact
                ' Docs/CX/EmailAttachments/EmailID_Y/".
                stringgfp = "Contact Docs/C" & liDR("contact_id").ToString() & "/EmailAttachments/EmailID_" & CurrentMailID.ToString & "/"

            End If


            ' first create context folder for outlook mail attchment
            Dim FilestoUpload As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\EmailAttachments\FilestoUpload\EmailID_" & CurrentMailID.ToString
            ' Creates the staging folder EmailAttachments\FilestoUpload\EmailID_<id> and any
            ' missing parent. If it already exists, the call does nothing and returns it.
            Dim InfoFilestoUpload As DirectoryInfo = Directory.CreateDirectory(FilestoUpload)
            Dim filecounter As Int16 = 0
            Dim lsEmailFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\EmailAttachments\DownloadedFiles"
            Dim files As String() = Nothing
            ' File names only, so attachments added from DownloadedFiles by gf_AddAttachment can
            ' be recognised by name and skipped.
            If Directory.Exists(lsEmailFolder) Then
                files = Directory.GetFiles(lsEmailFolder).Select(AddressOf Path.GetFileName).ToArray()
            End If


            For Each attach As Attachment In AOattachment

                If Not files Is Nothing AndAlso files.Contains(attach.FileName) Then
                    Continue For
                End If

                ' The target is resolved to a full path and must lie inside the staging folder. A
                ' file name that resolves elsewhere, such as "..\a.txt", is skipped.
                Dim attachTarget As String = Path.GetFullPath(Path.Combine(FilestoUpload, attach.FileName))
                If Not attachTarget.StartsWith(Path.GetFullPath(FilestoUpload).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                ' copy the file attachement to file system
                ' save this in projct folders /account foolder
                ' crete this in eamil attachement folder
                ' crete this in eamil
                Dim attachfile As Object = clsArchiOfficeHelper.gf_ExecuteScalar("select  filepath from email_attachment ea where filename_original='" & attach.FileName.Replace("'", "''") & "' and email_id='" & CurrentMailID.ToString & "'")
                Dim ls_attachfile As String = String.Empty
                If attachfile IsNot Nothing Then
                    ls_attachfile = attachfile.ToString
                End If
                If Not String.IsNullOrEmpty(ls_attachfile) Then
                    Continue For
                End If
                Dim file_extension As String = String.Empty
                ' The extension is the text after the last dot: "plan.v2.pdf" gives "pdf", and a
                ' name without a dot gives an empty extension.
                If attach.FileName.Contains(".") Then
                    file_extension = attach.FileName.Substring(attach.FileName.LastIndexOf(".") + 1)
                End If

                lica_doc_id = Guid.NewGuid

                ' The document row is created first with a fresh id, and the email_attachment row
                ' below refers to it. Its stored name is the fixed prefix plus filecounter plus
                ' the extension, for example "...-0.pdf" for the first file.
                clsArchiOfficeHelper.gf_CreateNewDocument(lica_doc_id, attach.Parent.CreationTime, attach.Parent.LastModificationTime,
                                            attach.Parent.CreationTime, attach.FileName, attach.FileName, GlobalOlClientID, GlobalUserID, lssign, perentFolder,
                                             dbFolder, stringgfp, folder, 1, Guid.Empty, liccompanyid, attach.FileName, "EmailAttachments/EmailID_" & CurrentMailID.ToString & "/", file_extension)

                clsArchiOfficeHelper.gf_CreateEmailAttachment(Guid.NewGuid, CurrentMailID, "EmailAttachments/EmailID_" & CurrentMailID.ToString & "/", Date.Now,
                                                GlobalUserID, GlobalUserID, Date.Now, GlobalOlClientID, lica_doc_id, attach.FileName, "F9K-A050203-0-" & filecounter.ToString & "." & file_extension, attach.FileName)

                ' The file is written only after both rows exist. The counter advances only for
                ' attachments that reach this point, so stored names are numbered 0, 1, 2 and so
                ' on without gaps.
                attach.SaveAsFile(attachTarget)
                filecounter += 1


            Next

        Catch ex As System.Exception

            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))

        End Try


    End Function
    ''' <summary>
    ''' Deletes the current email's attachment rows whose original file name is no longer among the
    ''' mail's attachments. Like gf_CreateEmailAttachment, it does nothing when the upload flag is 0
    ''' or the mail has no attachments.
    ''' </summary>
    Public Shared Function gf_SyncAttachment(ByVal AOattachment As Attachments) As Boolean

        Try
            Dim SyncAttachment As Object = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" & GlobalUserID.ToString() & "'")

            If SyncAttachment.ToString.Trim() = "0" Then
                Return False
            End If

            If AOattachment.Count = 0 Then
                Return False
            End If
            Dim fileIDs As String
            ' Builds a quoted SQL list of the attachment names with single quotes doubled. For
            ' example, a.pdf and O'Neil.doc become 'a.pdf','O''Neil.doc'.
            fileIDs = String.Join(",", AOattachment.Cast(Of Object).Select(Function(atch) "'" & Replace(CStr(atch.FileName), "'", "''") & "'").ToArray())

            ' Each returned id is wrapped in "|." markers. Replacing the markers with quotes after
            ' the join turns id1 and id2 into 'id1','id2' for the IN clause below.
            Dim li_DT As DataTable = clsArchiOfficeHelper.gf_GetDataTable("select '|.'+CONVERT(varchar(50), email_attachment_id)+'|.' as ID  from email_attachment where filename_original not in(" & fileIDs & ") and email_id='" & CurrentMailID.ToString & "'", "")
            If Not li_DT Is Nothing Then
                fileIDs = String.Join(",", (From atch As DataRow In li_DT Select atch.Field(Of String)("ID")).ToArray())
                fileIDs = fileIDs.Replace("|.", "'")
                clsArchiOfficeHelper.gf_ExecuteNonQuery("delete from email_attachment where email_attachment_id in(" & fileIDs & ")")
            End If

        Catch ex As System.Exception

            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))

        End Try


    End Function
    ''' <summary>
    ''' Imports the mails in the ArchiOffice Outlook folders that changed since the last mail sync,
    ''' folder by folder. For each folder it first works out the project, contact or company it
    ''' belongs to. It then adds each new mail as an email, a document and contact links, and stamps
    ''' the mail with its OUTLOOKID. A folder whose owner cannot be found is skipped.
    ''' </summary>
    Public Shared Function gf_SyncEmail() As Boolean
        Dim ls_filestorage As String
        Dim lsProjectFolder As String
        Dim li_syncedOutlookIDs As List(Of String)

        Dim baseFolder As MAPIFolder = gf_GetArchiFolder(OlItemType.olContactItem)
        Dim last_SyncDate As Date = gf_GetLastSyncDate(OlItemType.olMailItem)
        Dim li_EamilCollection As List(Of clsEmailSyncHelper) = clsOutlookHelper.gf_GetEmailSyncHelperCollection(last_SyncDate)
        Dim isProjectMail As Boolean = False
        Dim parentid As Guid
        Dim lifolderID As Guid
        Dim projectname As String
        Dim projectnumber As String
        Dim li_parentfolder As String = String.Empty
        Dim li_projectName As String = String.Empty
        Dim li_projectId As Guid = Guid.Empty
        Dim li_contactIDs As List(Of String)
        Dim AO_emails As DataTable
        Dim contactID As Guid = Guid.Empty
        Dim defaultcontactid As Guid = Guid.Empty
        Dim AreAllEmailsSynced As Boolean = True
        Dim li_emailCounter As Int64 = 1
        ' The user's own contact id. It starts every folder's contact list, so imported mails are
        ' also linked to the user's contact.
        defaultcontactid = clsArchiOfficeHelper.gf_GetContactIDByUserID(GlobalUserID)
        Dim li_listofDirectContacts As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim lo_contact As Object
        For Each li_emailFolder As clsEmailSyncHelper In li_EamilCollection
            Try
                contactID = Guid.Empty
                AOOutlookSyncInPrograss.Invoke("Checking  " & li_emailFolder.BaseFolder & " for new emails ", li_emailFolder.EamilCollection.Count, li_emailCounter)
                li_emailCounter = li_emailCounter + 1

                lifolderID = Guid.Empty
                isProjectMail = False
                parentid = Guid.Empty
                li_projectId = Guid.Empty
                projectname = String.Empty
                li_contactIDs = Nothing
                projectnumber = String.Empty
                ls_filestorage = String.Empty
                lsProjectFolder = String.Empty
                AO_emails = Nothing
                ' Shared Outlook id field, cleared per folder so a previous folder's value is not
                ' carried over.
                ls_Outlookid = String.Empty
                li_parentfolder = li_emailFolder.BaseFolder
                li_contactIDs = New List(Of String)
                li_contactIDs.Add(defaultcontactid.ToString)

                Select Case li_emailFolder.BaseFolder.ToUpper
                    Case "Project eMails".ToUpper()

                        ' A project folder is named "number: name" and is split at the last colon.
                        ' "P-100: Tower" gives number "P-100" and name " Tower", and
                        ' li_projectName is rebuilt as "P-100: Tower".
                        If Not String.IsNullOrEmpty(li_emailFolder.EmailParentFolder) AndAlso li_emailFolder.EmailParentFolder.Contains(":") Then
                            projectname = li_emailFolder.EmailParentFolder.Substring((li_emailFolder.EmailParentFolder.LastIndexOf(":") + 1))
                            projectnumber = li_emailFolder.EmailParentFolder.Substring(0, (li_emailFolder.EmailParentFolder.LastIndexOf(":")))
                            isProjectMail = True

                            li_projectName = projectnumber.Trim() & ": " & projectname.Trim()
                            ' The project is found by number, ignoring case. A folder with no
                            ' matching project is skipped.
                            Dim liMail As DataTable = clsArchiOfficeHelper.gf_GetDataTable("select *  from project where upper(project_number)='" & projectnumber.ToUpper.Replace("'", "''") & "'", "")

                            If Not liMail Is Nothing AndAlso liMail.Rows.Count > 0 Then
                                Guid.TryParse(liMail.Rows(0)("project_id").ToString, li_projectId)
                                lsProjectFolder = liMail.Rows(0)("folder")
                                ls_filestorage = "Storage/Project Docs/" & lsProjectFolder & "/Emails/"
                                parentid = clsArchiOfficeHelper.gf_GetDocumentParentID(li_projectId, GlobalOlClientID)

                            Else
                                Continue For
                            End If
                            AO_emails = clsArchiOfficeHelper.gf_GetEamilSyncOutlookIDs(li_emailFolder.BaseFolder.ToUpper(), li_projectId.ToString)

                        End If

                    Case "Contact eMails".ToUpper()
                        ' A numeric folder name is turned into a contact id by gf_NumbertoGUID. A
                        ' "Last, First" name is looked up by name, split at the last comma. Any
                        ' other name leaves the id Empty, and the existence check below then skips
                        ' the folder.
                        If IsNumeric(li_emailFolder.EmailParentFolder) Then

                            lifolderID = gf_NumbertoGUID(li_emailFolder.EmailParentFolder)

                        ElseIf li_emailFolder.EmailParentFolder.Contains(",") Then
                            Dim li_firstname As String = li_emailFolder.EmailParentFolder.Substring((li_emailFolder.EmailParentFolder.LastIndexOf(",") + 1))
                            Dim li_lastname As String = li_emailFolder.EmailParentFolder.Substring(0, (li_emailFolder.EmailParentFolder.LastIndexOf(",")))
                            lifolderID = clsArchiOfficeHelper.gf_GetContactsIDbyFirstnamelastName(li_firstname.Trim, li_lastname.Trim())

                            If lifolderID = Guid.Empty Then
                                Continue For
                            End If
                        End If

                        ' Continues only when exactly one contact has this id.
                        If clsArchiOfficeHelper.gf_ExecuteScalar("select count(*) from contact where contact_id='" & lifolderID.ToString & "'").ToString() <> "1" Then
                            Continue For
                        End If
                        AO_emails = clsArchiOfficeHelper.gf_GetEamilSyncOutlookIDs(li_emailFolder.BaseFolder.ToUpper(), lifolderID.ToString)
                        contactID = lifolderID

                    Case "Company eMails".ToUpper()
                        ' A company folder links to every contact the company list returns. This
                        ' replaces the list started with the user's contact, and a company with no
                        ' contacts is skipped.
                        Dim li_table As DataTable = clsArchiOfficeHelper.gf_GetCompanyContactsIDList(li_emailFolder.EmailParentFolder)
                        contactID = defaultcontactid

                        If Not li_table Is Nothing AndAlso li_table.Rows.Count > 0 Then
                            li_contactIDs = (From t As DataRow In li_table.AsEnumerable Select t.Field(Of String)("id")).ToList
                        Else
                            Continue For
                        End If

                End Select

                ' Adds the folder's contact. For project and company folders this is Guid.Empty,
                ' which the add methods ignore.
                If Not li_contactIDs.Contains(lifolderID.ToString) Then
                    li_contactIDs.Add(lifolderID.ToString)
                End If
                If li_emailFolder.BaseFolder.ToUpper <> "Company eMails".ToUpper Then 'company eamils are not are not synced to server

                    If Not AO_emails Is Nothing AndAlso AO_emails.Rows.Count > 0 Then

                        ' Outlook ids already stored for this context. Only mails whose OUTLOOKID
                        ' is not among them, or that have no OUTLOOKID, are imported. When nothing
                        ' is stored yet, every mail in the folder is imported.
                        li_syncedOutlookIDs = (From l In AO_emails.AsEnumerable() Where Not String.IsNullOrEmpty(l.Field(Of String)("sync_id_outlook")) Select l.Field(Of String)("sync_id_outlook")).ToList()
                        Dim list As List(Of Object)
                        list = (From ml In li_emailFolder.EamilCollection
                                Where (ml.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(ml.UserProperties("OUTLOOKID").Value.ToString) AndAlso Not li_syncedOutlookIDs.Contains(ml.UserProperties("OUTLOOKID").Value.ToString)) OrElse ml.UserProperties("OUTLOOKID") Is Nothing
                                Select ml).ToList()
                        lf_AddNewEmailsToAO(defaultcontactid, lifolderID, isProjectMail, parentid, li_projectId, projectname, projectnumber, li_projectName, ls_filestorage, lsProjectFolder, list, li_contactIDs, li_emailFolder.EmailParentFolder, contactID)

                    Else
                        Dim list As List(Of Object)
                        list = (From ml In li_emailFolder.EamilCollection Select ml).ToList()
                        lf_AddNewEmailsToAO(defaultcontactid, lifolderID, isProjectMail, parentid, li_projectId, projectname, projectnumber, li_projectName, ls_filestorage, lsProjectFolder, list, li_contactIDs, li_emailFolder.EmailParentFolder, contactID)

                    End If

                Else
                    Dim list As List(Of Object) = (From ml In li_emailFolder.EamilCollection Select ml).ToList()
                    Dim list_counter As Int64 = 1
                    For Each lo_contact In list

                        AOOutlookSyncInPrograss.Invoke("syncing emails from " & li_emailFolder.EmailParentFolder, list.Count, list_counter)
                        list_counter = list_counter + 1
                        Try
                            Dim lomail As MailItem
                            lomail = CType(lo_contact, MailItem)

                            ls_Outlookid = String.Empty

                            ' For company mails, an OUTLOOKID already known for this company means
                            ' the email exists. Its document is then linked to each company
                            ' contact instead of creating a new email.
                            If Not lomail.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(lomail.UserProperties("OUTLOOKID").Value.ToString) Then

                                ls_Outlookid = lomail.UserProperties("OUTLOOKID").Value.ToString()
                            End If

                            If Not String.IsNullOrEmpty(ls_Outlookid) Then
                                Dim lidtAOEvents As DataTable = clsArchiOfficeHelper.gf_GetCompanyEmailInfo(li_emailFolder.EmailParentFolder.ToUpper(), ls_Outlookid)

                                If Not lidtAOEvents Is Nothing AndAlso lidtAOEvents.Rows.Count > 0 Then
                                    Dim companyDocId As Guid
                                    Guid.TryParse(lidtAOEvents.Rows(0)("document_id"), companyDocId)
                                    For Each cid As String In li_contactIDs
                                        ' The user's own contact is not linked again when
                                        ' gf_IsEmailExists already counts exactly one such email
                                        ' for it.
                                        If cid = defaultcontactid.ToString Then
                                            Dim lamailcount As Int64 = clsArchiOfficeHelper.gf_IsEmailExists(defaultcontactid, ls_Outlookid)
                                            If lamailcount = 1 Then
                                                Continue For
                                            End If
                                        End If

                                        clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, companyDocId, New Guid(cid), GlobalOlClientID, 0)
                                    Next
                                    Continue For
                                End If
                            End If

                            ' Mails not yet known for the company are imported one at a time. An
                            ' error marks the sync incomplete but does not stop the next mail.
                            lf_AddNewEmailToAO(defaultcontactid, lifolderID, isProjectMail, parentid, li_projectId, projectname, projectnumber, li_projectName, ls_filestorage, lsProjectFolder, lomail, li_contactIDs, li_emailFolder.EmailParentFolder, contactID)

                        Catch ex As System.Exception
                            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))
                            AreAllEmailsSynced = False
                        End Try

                    Next

                End If

            Catch ex As System.Exception
                OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs("BaseFolder:" & li_emailFolder.BaseFolder & ": EmailParentFolder:" & li_emailFolder.EmailParentFolder & ex.ToString))
                AreAllEmailsSynced = False

            End Try
        Next


        ' The last sync date moves only when every folder and mail went through. It is set five
        ' minutes before now, so items changed in the last minutes of this run fall after the
        ' stored date next time.
        If AreAllEmailsSynced Then
            gf_SetLastSyncDate(OlItemType.olMailItem, Date.Now.AddMinutes(-5))
        End If


    End Function
    ''' <summary>
    ''' Imports each mail of a list. It creates an email row and a document row sharing one document
    ''' id, a project link for project mail, and contact links. It then links the recipients, stamps
    ''' OUTLOOKID and marker properties, uploads the attachments and records the sync entry. Items
    ''' that are not mail items are skipped. Errors are reported per mail and the loop continues.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailsToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid, _
                                      ByVal isProjectMail As Boolean, ByVal parentid As Guid, _
                                      ByVal projectid As Guid, ByVal projectname As String,
                                      ByVal projectnumber As String, ByVal projecnamefull As String, _
                                      ByVal filestroagestructrue As String, ByVal projectFolder As String, _
                                      ByRef listOfeamil As List(Of Object), ByVal EmailContactID As List(Of String), _
                                       ByVal parentfolder As String, ByVal defaultcontact_id As Guid)
        Dim email_folder_path As String
        Dim contact_doc_id As Guid
        Dim emailId As Guid

        Dim emailExistCounter As Int32 = 0
        Dim counter As Integer = 1
        Dim li_contact As Microsoft.Office.Interop.Outlook.MailItem

        For Each lo_contact As Object In listOfeamil

            Try
                AOOutlookSyncInPrograss.Invoke("syncing emails from " & parentfolder, listOfeamil.Count, counter)
                counter = counter + 1

                Try
                    li_contact = CType(lo_contact, Microsoft.Office.Interop.Outlook.MailItem)
                Catch ex As System.Exception
                    Continue For
                End Try
                ' The mail's Outlook folder path is stored with the email.
                email_folder_path = lo_contact.Parent.FolderPath

                contact_doc_id = Guid.NewGuid
                emailId = Guid.NewGuid


                clsArchiOfficeHelper.gf_CreateNewEmail(emailId, lo_contact.CreationTime, contact_doc_id, lo_contact.BCC, lo_contact.CC,
                                           lo_contact.CreationTime, lo_contact.HTMLBody, lo_contact.SentOn, "Sent", lo_contact.Subject,
                                           lo_contact.Body, lo_contact.To, lo_contact.SentOnBehalfOfName, lo_contact.ReceivedTime, GlobalOlClientID, lo_contact.LastModificationTime, isProjectMail, projectname, email_folder_path)
                ' first Create Document AO ID next create Email AO ID

                clsArchiOfficeHelper.gf_CreateNewDocument(contact_doc_id, lo_contact.CreationTime, lo_contact.LastModificationTime,
                                            lo_contact.CreationTime, lo_contact.Body, lo_contact.Subject, GlobalOlClientID,
                                            GlobalUserID, projectnumber, projectname, projecnamefull, filestroagestructrue, projectFolder, 0, parentid, _
                                            projectid, String.Empty, "Emails/", "eml")
                If isProjectMail Then
                    'create pojet doc record

                    clsArchiOfficeHelper.gf_CreateProjectDocument(contact_doc_id, projectid, GlobalOlClientID)
                End If
                For Each cid As String In EmailContactID
                    If cid <> Guid.Empty.ToString Then
                        ' For non-project mail that already carries an OUTLOOKID, the user's own
                        ' contact is not linked when gf_IsEmailExists returns 1 for it.
                        If isProjectMail = False AndAlso cid = loginusercontactid.ToString AndAlso Not li_contact.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(li_contact.UserProperties("OUTLOOKID").Value.ToString) Then
                            ' 28.03.2018
                            ' checks if event  has self as contact and generic event and the checkbox save every event in my calender is unchecked 
                            'becasue it was saved not by uploading every event to archioffice but from event creation from archioffice and then synced to outlook
                            emailExistCounter = clsArchiOfficeHelper.gf_IsEmailExists(loginusercontactid, li_contact.UserProperties("OUTLOOKID").Value)
                            If emailExistCounter = 1 Then
                                Continue For
                            End If
                        End If
                        ' The contact passed in as defaultcontact_id gets flag 1 on its link, and
                        ' every other contact gets 0. For contact folders this is the folder's
                        ' contact; for project folders it is Empty, so no link gets the flag.
                        If Not defaultcontact_id = Guid.Empty AndAlso defaultcontact_id.ToString.ToUpper = cid.ToUpper Then

                            clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, contact_doc_id, New Guid(cid), GlobalOlClientID, 1)
                        Else
                            clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, contact_doc_id, New Guid(cid), GlobalOlClientID, 0)
                        End If
                    End If

                Next

                lf_CreateMailRecipients(lo_contact, contact_doc_id)
                ' The id returned here is stored both as the OUTLOOKID property and in
                ' user_sync_email. A later sync finds it among the stored ids and skips the mail.
                ls_Outlookid = lf_GetOutlookID(lo_contact, emailId.ToString, True)
                lf_SetObjectProperties(lo_contact, "OUTLOOKID", ls_Outlookid)
                lf_SetObjectProperties(lo_contact, "ArchiOS", "SAVE")
                lf_SetObjectProperties(lo_contact, "Type", "OLD")
                AttachmentCreated = False
                ' The shared context is pointed at this mail before gf_CreateEmailAttachment runs,
                ' because that method reads CurrentMailID and the parent of _contactFolder.
                CurrentMailID = emailId
                _contactFolder = lo_contact.Parent
                gf_CreateEmailAttachment(lo_contact.Attachments, True)
                AttachmentCreated = True
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, emailId, GlobalOlClientID, ls_Outlookid, "user_sync_email", False)
                ' Stores the new user properties on the Outlook item. No Write handler is attached
                ' to it, so lf_MailSaved does not run.
                lo_contact.Save()

            Catch ex As System.Exception
                OnAOOutlookErrorEvnt.Invoke("lf_addNewEmails", New AOOutlookErrArgs(ex.ToString))
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Imports one mail with the same steps as lf_AddNewEmailsToAO. Unlike that method, it applies
    ''' the own-contact check to project mail too, and it catches no errors, so failures reach the
    ''' caller's per-mail handler.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid, _
                                     ByVal isProjectMail As Boolean, ByVal parentid As Guid, _
                                     ByVal projectid As Guid, ByVal projectname As String, _
                                     ByVal projectnumber As String, ByVal projecnamefull As String, _
                                     ByVal filestroagestructrue As String, ByVal projectFolder As String, _
                                     ByVal lo_Email As MailItem, ByVal EmailContactID As List(Of String), _
                                      ByVal parentfolder As String, ByVal defaultuser_id As Guid)
        Dim email_folder_path As String
        Dim contact_doc_id As Guid
        Dim emailId As Guid

        Dim emailExistCounter As Int64

        email_folder_path = lo_Email.Parent.FolderPath

        contact_doc_id = Guid.NewGuid
        emailId = Guid.NewGuid

        clsArchiOfficeHelper.gf_CreateNewEmail(emailId, lo_Email.CreationTime, contact_doc_id, lo_Email.BCC, lo_Email.CC,
                                   lo_Email.CreationTime, lo_Email.HTMLBody, lo_Email.SentOn, "Sent", lo_Email.Subject,
                                   lo_Email.Body, lo_Email.To, lo_Email.SentOnBehalfOfName, lo_Email.ReceivedTime, GlobalOlClientID, lo_Email.LastModificationTime, isProjectMail, projectname, email_folder_path)
        ' first Create Document AO ID next create Email AO ID

        clsArchiOfficeHelper.gf_CreateNewDocument(contact_doc_id, lo_Email.CreationTime, lo_Email.LastModificationTime,
                                    lo_Email.CreationTime, lo_Email.Body, lo_Email.Subject, GlobalOlClientID,
                                    GlobalUserID, projectnumber, projectname, projecnamefull, filestroagestructrue, projectFolder, 0, parentid,
                                    projectid, String.Empty, "Emails/", "eml")

        If isProjectMail Then
            'create pojet doc record

            clsArchiOfficeHelper.gf_CreateProjectDocument(contact_doc_id, projectid, GlobalOlClientID)
        End If
        For Each cid As String In EmailContactID
            If cid <> Guid.Empty.ToString Then
                ' The user's own contact is skipped when the mail has an OUTLOOKID and
                ' gf_IsEmailExists returns exactly 1.
                If cid = loginusercontactid.ToString AndAlso Not lo_Email.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(lo_Email.UserProperties("OUTLOOKID").Value.ToString) Then
                    ' 28.03.2018
                    ' checks if event  has self as contact and generic event and the checkbox save every event in my calender is unchecked 
                    'becasue it was saved not by uploading every event to archioffice but from event creation from archioffice and then synced to outlook
                    emailExistCounter = clsArchiOfficeHelper.gf_IsEmailExists(loginusercontactid, lo_Email.UserProperties("OUTLOOKID").Value)
                    If emailExistCounter = 1 Then
                        Continue For
                    End If
                End If
                ' 29.03.2018 
                ' if user selected email from outlook whiler creating new mail in Archioffice
                If Not defaultuser_id = Guid.Empty AndAlso defaultuser_id.ToString.ToUpper = cid.ToUpper Then
                    clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, contact_doc_id, New Guid(cid), GlobalOlClientID, 1)
                Else
                    clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, contact_doc_id, New Guid(cid), GlobalOlClientID, 0)
                End If

            End If

        Next


        lf_CreateMailRecipients(lo_Email, contact_doc_id)

        ls_Outlookid = lf_GetOutlookID(lo_Email, emailId.ToString, True)
        lf_SetObjectProperties(lo_Email, "OUTLOOKID", ls_Outlookid)
        lf_SetObjectProperties(lo_Email, "ArchiOS", "SAVE")
        lf_SetObjectProperties(lo_Email, "Type", "OLD")
        AttachmentCreated = False
        CurrentMailID = emailId
        _contactFolder = lo_Email.Parent
        gf_CreateEmailAttachment(lo_Email.Attachments, True)


        AttachmentCreated = True
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, emailId, GlobalOlClientID, ls_Outlookid, "user_sync_email", False)

        lo_Email.Save()

    End Sub

    ''' <summary>
    ''' Resolves the mail's recipients and builds a quoted, comma-separated address list. Every
    ''' contact gf_GetContactByEmailID finds for that list is linked to the document with flag 0. A
    ''' link that fails for one contact is ignored, and the loop goes on.
    ''' </summary>
    Private Shared Sub lf_CreateMailRecipients(ByVal mail As MailItem, ByVal doc_id As Guid)

        Try

            Dim li_string As String = String.Empty
            Dim emailAddress As String = String.Empty
            Dim email_prop As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
            Dim recip As Recipient

            mail.Recipients.ResolveAll()

            For Each recip In mail.Recipients

                If String.IsNullOrEmpty(recip.Address) Then
                    Continue For

                End If

                ' Non-Exchange recipients use Address directly. Exchange entries, and recipients
                ' without an AddressEntry, have their SMTP address read through GetSMTPAddress.
                If Not recip.AddressEntry Is Nothing AndAlso recip.AddressEntry.Type <> "EX" Then
                    If recip.Address.Length > 3 AndAlso recip.Address.Substring(0, 1) = "'" AndAlso recip.Address.Substring(recip.Address.Length - 1, 1) = "'" Then

                        li_string = li_string & recip.Address & ", "
                    Else
                        li_string = li_string & "'" & recip.Address & "' ,"
                    End If


                Else
                    emailAddress = GetSMTPAddress(recip, email_prop)
                    If Not String.IsNullOrEmpty(emailAddress) Then
                        If "'" & emailAddress & "'" = emailAddress Then
                            li_string = li_string & emailAddress & ", "
                        Else
                            li_string = li_string & "'" & emailAddress & "' ,"
                        End If

                    End If
                End If
            Next

            If Not String.IsNullOrEmpty(li_string) Then
                'email addresses saved to contact sync table with single quote ,so that email address can be searched in sync table by its exact email address
                'doing so all partial email address win returned by select,
                ' the single quote postpone that error
                If li_string.Length > 0 Then
                    li_string = li_string.Substring(0, li_string.Length - 1) ' remove end comma
                End If

                Dim liDT_Contact As DataTable = clsArchiOfficeHelper.gf_GetContactByEmailID(li_string)
                If liDT_Contact IsNot Nothing Then
                    For Each li_C As DataRow In liDT_Contact.Rows
                        Try
                            If li_C("contact_id") IsNot Nothing Then
                                clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid, doc_id, CType(li_C("contact_id"), Guid), GlobalOlClientID, 0)

                            End If

                        Catch ex As System.Exception

                        End Try

                    Next
                End If


            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("lf_CreateMailRecipients", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the SMTP address stored in the recipient's property named by PR_SMTP_ADDRESS. A null
    ''' or unresolved recipient, or a failing property read, gives String.Empty.
    ''' </summary>
    Private Shared Function GetSMTPAddress(ByVal recip As Recipient, ByVal PR_SMTP_ADDRESS As String) As String
        Try
            If Not recip Is Nothing Then
                If Not recip.Resolved Then
                    Return String.Empty
                End If
                Return recip.PropertyAccessor.GetProperty(PR_SMTP_ADDRESS).ToString()
            End If
            Return String.Empty
        Catch ex As System.Exception
            Return String.Empty
        End Try

    End Function

    Public Shared Function lf_GetMailReceipentAddress(ByVal lo_mail As MailItem, ByVal ls_seperator As String) As String
        Dim lsReceip As String = String.Empty
        Try
            lo_mail.Recipients.ResolveAll()
            For Each recep As Recipient In lo_mail.Recipients

                If String.IsNullOrEmpty(recep.Address) Then
                    Continue For
                End If
                If recep.Address.Contains("/OU=") Then
                    lsReceip = lsReceip & recep.Name & ls_seperator
                Else

                    If Not String.IsNullOrEmpty(lo_mail.CC) AndAlso lo_mail.CC.Contains(recep.Address) Then
                        Continue For
                    ElseIf Not String.IsNullOrEmpty(lo_mail.BCC) AndAlso lo_mail.BCC.Contains(recep.Address) Then
                        Continue For
                    Else
                        lsReceip = lsReceip & recep.Address & ls_seperator
                    End If

                End If


            Next
        Catch ex As System.Exception

        End Try

        Return lsReceip

    End Function
    ''' <summary>
    ''' True when some mail in the list carries an OUTLOOKID property equal to ls_Emailid.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_MailCollection As List(Of MailItem), ByVal ls_Emailid As String) As Boolean

        For Each li_mail As MailItem In ls_MailCollection

            If Not li_mail.UserProperties("OUTLOOKID") Is Nothing AndAlso li_mail.UserProperties("OUTLOOKID").Value.ToString = ls_Emailid Then
                Return True


            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' True when a row's email_id, compared as text, equals ls_EmailID.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_AOEmails As DataTable, ByVal ls_EmailID As String) As Boolean

        For Each li_mail As DataRow In ls_AOEmails.Rows

            If li_mail("email_id").ToString = ls_EmailID Then
                Return True
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Returns the first item whose OUTLOOKID equals ls_Emailid, or Nothing when there is none.
    ''' DefaultIfEmpty supplies Nothing for an empty result.
    ''' </summary>
    Private Shared Function lf_GetMailFromCollection(ByRef mailCollection As List(Of Object), ByVal ls_Emailid As String) As MailItem

        Return (From mail As Object In mailCollection Where mail.UserProperties("OUTLOOKID") IsNot Nothing AndAlso mail.UserProperties("OUTLOOKID").Value.ToString = ls_Emailid Select mail).DefaultIfEmpty().First()

    End Function
End Class
