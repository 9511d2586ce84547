' Shared plumbing for a sync tool that moves contacts, appointments, tasks and mail between an
' OleDb-reached database and Outlook through COM interop. A lazily built connection and command, a
' cached Outlook.Application and a set of folder names live in shared fields and are reused by
' every caller. gf_SetBaseFolder adjusts those names, gf_GetArchiFolder resolves them to Outlook
' folders, and lf_GetOutlookItemID finds an item in them by its OUTLOOKID user property. The close
' and save handlers work on the item stored in the go_ fields, so a caller must set go_ItemType
' and the matching item field before invoking them. Conflicts are settled by comparing
' modification dates, with database times shifted by the offset that gf_SetServerTimeDiff
' computes, and last-sync dates for each item kind are kept through clsArchiOfficeHelper.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop

''' <summary>
''' Every field, property and method is Shared, so all callers in the process see one set of
''' connection, Outlook and current-item state. Option Strict Off lets the code late-bind to Outlook
''' items and convert between Object and String implicitly.
''' </summary>
Public Class clsAOGeneral
    Inherits AoOutlookRegistry
    Public Shared Event OnAOOutlookError As AOOutlookErrorDelegate
    Public Shared Event OnAOOutlookSyncPrograss As AOOutlookSyncingPrograssDelegate
    ''' <summary>
    ''' The item kind currently open; lf_ItemClose and lf_ItemSaved branch on it and then use
    ''' go_ContactItem, go_Task or go_Appointment, so the matching item field must be set together
    ''' with it.
    ''' </summary>
    Protected Shared go_ItemType As Outlook.OlItemType
    Protected Shared go_ContactItem As Outlook.ContactItem
    ''' <summary>
    ''' Database-side contact that lf_ItemSaved fills from go_ContactItem and then saves.
    ''' </summary>
    Protected Shared go_AOContact As Contact
    ''' <summary>
    ''' Multicast handler list that the catch blocks here invoke directly with a context label and
    ''' the exception text; Register adds handlers to it.
    ''' </summary>
    Protected Shared OnAOOutlookErrorEvnt As AOOutlookErrorDelegate
    ''' <summary>
    ''' Set to True by lf_ItemClose when the user answers No; while it is True, lf_ItemSaved returns
    ''' without writing anything to the database.
    ''' </summary>
    Protected Shared go_DonotSaveItem As Boolean = False
    ''' <summary>
    ''' Selects the prompt in lf_GetMessagePrompt; the save paths put it back to EditedRecord after
    ''' writing the item.
    ''' </summary>
    Protected Shared gi_ItemType As enm_RecordType = enm_RecordType.EditedRecord
    ''' <summary>
    ''' Database id of the event being edited; lf_ItemSaved passes it to gf_UpdateEvent and to the
    ''' attendee calls.
    ''' </summary>
    Protected Shared gi_ItemID As Int32 = 0
    Protected Shared go_RecordPr As Enm_RecordPeriority = Enm_RecordPeriority.ArchiOffice
    Protected Shared go_addressid As Int32 = 0


    ''' <summary>
    ''' Item used by the close and save handlers when go_ItemType is an appointment; go_Task plays
    ''' the same role for tasks.
    ''' </summary>
    Protected Shared go_Appointment As Outlook.AppointmentItem = Nothing
    Protected Shared go_Task As Outlook.TaskItem = Nothing
    ''' <summary>
    ''' Progress subscribers, combined by RegisterForSyncPrograss.
    ''' </summary>
    Public Shared AOOutlookSyncInPrograss As AOOutlookSyncingPrograssDelegate
    ''' <summary>
    ''' Source for gf_BuildConnection; when it is null or empty, no connection is built, the State
    ''' check in gf_OpenArchiOfficeConnection throws, and the process ends.
    ''' </summary>
    Public Shared gsArchiOfficeConnectionString As String
    Private Shared li_currentemilid As Integer
    Private Shared ls_KeepArachiContactInSeperateFolder As Boolean
    Public Shared ld_ServerClientTimeDifferenceInSeconds As Double
    Private Shared lb_keepArchiAppointmentInSeperateFolere As Boolean
    Private Shared lb_keepArchiTasksInSeperateFolere As Boolean

    Private Shared li_userID As Guid
    Private Shared gcontactID As Guid
    ''' <summary>
    ''' While True, lf_ItemSaved writes an item to the database even when Outlook reports it as
    ''' already saved.
    ''' </summary>
    Protected Shared gb_syncprocess As Boolean = False
    Protected Shared ls_OutlookID As String
    ''' <summary>
    ''' Cached by gf_OutLookApplication, so only one Outlook.Application is created per process.
    ''' </summary>
    Protected Shared ls_OutlookApp As Outlook.Application = Nothing
    Private Shared go_newmail As Outlook.MailItem = Nothing
    Public Shared gb_ShowLogErrMsg As Boolean = True
    ''' <summary>
    ''' Name of the top-level Outlook store searched by gf_GetArchiFolder; gf_SetBaseFolder may
    ''' replace it from the user's settings, and gf_GetArchiFolder may switch it to the "Outlook
    ''' Data File" store.
    ''' </summary>
    Public Shared gs_OutlookBaseFolderName As String = "Personal Folders"

    Public Shared gs_AOEOFolder As String = "ArchiOffice"

    ''' <summary>
    ''' Subfolder names used by gf_GetArchiFolder; gf_SetBaseFolder swaps all of them to an
    ''' alternate set when the version flag is "1".
    ''' </summary>
    Private Shared ls_archiContactFolderNameInOutlook As String = "ArchiOffice Contacts"
    Private Shared ApplicationFolderNameInOutlook As String = "ArchiOffice"
    Private Shared ls_archiAppointmentFolderNameInOutlook As String = "ArchiOffice Calendar"
    Private Shared ls_archiTaskFolderNameInOutlook As String = "ArchiOffice Tasks"
    Private Shared ls_archiEamilFolderNameInOutlook As String = "ArchiOffice"
    ''' <summary>
    ''' Exposed as GlobalOlClientID; the task save path converts it to Int32 for attendee records.
    ''' </summary>
    Private Shared li_olclientID As Long = 1
    Private Shared _contactFolder As Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' KeyBaseValue appends AOVKEY to this path, so setting AoVersion changes the key that property
    ''' returns.
    ''' </summary>
    Private Shared ls_basevalue As Object = "Software\BRINOMEX\"
    Private Shared AOVKEY As String = "AO2011"
    Public Shared gs_AppName As String = "ArchiOffice"
    Public Shared gs_MessageBoxTitle As Object = "ArchiOffice Outlook Sync Application"
    Private Shared ls_NewRecordSaveMessage As String = "Do you want to save this record in outLook?"
    Private Shared ls_EditedRecordMessage As String = "Do you want to save the changes?"
    ''' <summary>
    ''' One connection and one command, shared by every caller of gf_GetCommand and built on first
    ''' use.
    ''' </summary>
    Public Shared ArchiOfficeConnection As OleDb.OleDbConnection = Nothing
    Public Shared ArchiOfficeCommand As OleDb.OleDbCommand = Nothing
    ''' <summary>
    ''' Fixed for the process lifetime: the first 13 characters of a new GUID, that is eight hex
    ''' digits, a hyphen and four hex digits. lf_GetOutlookID prefixes the OUTLOOKIDs it generates
    ''' with it, so ids made in one run share the prefix.
    ''' </summary>
    Protected Shared gs_GlobalID As String = System.Guid.NewGuid().ToString().Substring(0, 13)
    ''' <summary>
    ''' Seconds added to database timestamps by lf_GetServerTime; gf_SetServerTimeDiff sets it and
    ''' falls back to 0 on any parse failure.
    ''' </summary>
    Private Shared gd_ServerTimeDiffinSecond As Decimal = 0
    ''' <summary>
    ''' KEY:value tokens separated by "|" or ".", with "#" standing for a space, parsed by
    ''' gf_SetServerTimeDiff; left empty, the offset stays 0.
    ''' </summary>
    Public Shared gs_ServerTimeZoneInfo As String = ""

    Public Shared Property AoVersion As String
        Set(value As String)
            AOVKEY = value
        End Set
        Get
            Return AOVKEY


        End Get
    End Property

    ''' <summary>
    ''' Delegate.Combine appends objSecond to the handler list; the first call combines with Nothing
    ''' and yields objSecond alone. Adding the same handler twice makes it run twice per error.
    ''' </summary>
    Public Shared Sub Register(objSecond As AOOutlookErrorDelegate)
        OnAOOutlookErrorEvnt = CType([Delegate].Combine(OnAOOutlookErrorEvnt, objSecond), AOOutlookErrorDelegate)
    End Sub

    ''' <summary>
    ''' Same append rule as Register, applied to the progress delegate.
    ''' </summary>
    Public Shared Sub RegisterForSyncPrograss(subscriber As AOOutlookSyncingPrograssDelegate)
        AOOutlookSyncInPrograss = CType([Delegate].Combine(AOOutlookSyncInPrograss, subscriber), AOOutlookSyncingPrograssDelegate)
    End Sub


    ''' <summary>
    ''' Reads the user's sync options and the version flag, then adjusts folder names and titles. It
    ''' has to run before gf_GetArchiFolder for the new names to take effect. Any exception is
    ''' swallowed, leaving the current values in place.
    ''' </summary>
    Public Shared Sub gf_SetBaseFolder()

        Try

            Dim ldtb_settings = clsArchiOfficeHelper.gf_GetUserSyncOption(GlobalUserID)


            If Not ldtb_settings Is Nothing AndAlso ldtb_settings.Rows.Count > 0 Then
                ' Only the first settings row is read; because of the trim, a blank or
                ' whitespace-only value keeps the current base folder.
                Dim ls_folderpath As String = ldtb_settings.Rows(0)("outlook_folder").ToString().Trim()
                If Not String.IsNullOrEmpty(ls_folderpath) Then
                    gs_OutlookBaseFolderName = ls_folderpath
                End If
            End If

            'Check EO 

            Dim ls_isEO As String = clsArchiOfficeHelper.gf_GetEOVersion()
            ' Only the exact value "1", after trimming, switches every folder name, the message
            ' box title and gs_AppName to the alternate set.
            If Not String.IsNullOrEmpty(ls_isEO) AndAlso ls_isEO.Trim = "1" Then
                ApplicationFolderNameInOutlook = "EngineerOffice"
                ls_archiEamilFolderNameInOutlook = "EngineerOffice"
                ls_archiTaskFolderNameInOutlook = "EngineerOffice Tasks"
                ls_archiAppointmentFolderNameInOutlook = "EngineerOffice Calendar"
                ls_archiContactFolderNameInOutlook = "EngineerOffice Contacts"
                gs_MessageBoxTitle = "EngineerOffice Outlook Sync Application"
                gs_AppName = "EngineerOffice"
            End If

        Catch ex As Exception

        End Try

    End Sub


    Public Shared Property KeepArachiContactInSeperateFolder() As Boolean
        Get
            Return ls_KeepArachiContactInSeperateFolder
        End Get
        Set(ByVal Value As Boolean)
            ls_KeepArachiContactInSeperateFolder = Value
        End Set
    End Property

    Public Shared Property ArchiContactFolderNameInOutlook() As String
        Get
            Return ls_archiContactFolderNameInOutlook
        End Get
        Set(ByVal Value As String)
            ls_archiContactFolderNameInOutlook = Value
        End Set
    End Property

    Public Shared Property KeepArchiAppointmentInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiAppointmentInSeperateFolere
        End Get
        Set(ByVal Value As Boolean)
            lb_keepArchiAppointmentInSeperateFolere = Value
        End Set
    End Property
    Public Shared Property ApplicationFolderName() As String
        Get
            Return ApplicationFolderNameInOutlook
        End Get
        Set(ByVal Value As String)
            ApplicationFolderNameInOutlook = Value
        End Set
    End Property

    Public Shared Property ArchiAppointmentFolderNameInOutlook() As String
        Get
            Return ls_archiAppointmentFolderNameInOutlook
        End Get
        Set(ByVal Value As String)
            ls_archiAppointmentFolderNameInOutlook = Value
        End Set
    End Property

    Public Shared Property KeepArchiTasksInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiTasksInSeperateFolere
        End Get
        Set(ByVal Value As Boolean)
            lb_keepArchiTasksInSeperateFolere = Value
        End Set
    End Property
    Public Shared Property ArchiTaskFolderNameInOutlook() As String
        Get
            Return ls_archiTaskFolderNameInOutlook
        End Get
        Set(ByVal Value As String)
            ls_archiTaskFolderNameInOutlook = Value
        End Set
    End Property

    Public Shared Property ArchiEmailFolderNameInOutlook() As String
        Get
            Return ls_archiEamilFolderNameInOutlook
        End Get
        Set(ByVal Value As String)
            ls_archiEamilFolderNameInOutlook = Value
        End Set
    End Property
    Public Shared Property GlobalOlClientID() As Long
        Get
            Return li_olclientID
        End Get
        Set(ByVal Value As Long)
            li_olclientID = Value
        End Set
    End Property
    Public Shared Property GlobalUserID() As Guid
        Get
            Return li_userID
        End Get
        Set(ByVal Value As Guid)
            li_userID = Value
        End Set
    End Property
    Public Shared Property GlobalUserContactID() As Guid
        Get
            Return gcontactID
        End Get
        Set(ByVal Value As Guid)
            gcontactID = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only in effect: the private setter does nothing, so the value is always ls_basevalue
    ''' followed by the current AoVersion.
    ''' </summary>
    Public Shared Property KeyBaseValue() As String
        Get
            Return ls_basevalue & AOVKEY
        End Get
        Private Set(ByVal Value As String)

        End Set
    End Property


    ''' <summary>
    ''' Typed as Object but stored in a String field; with Option Strict Off the assignment converts
    ''' the value to text implicitly.
    ''' </summary>
    Public Shared Property gs_EditedRecordMessage As Object
        Get
            Return ls_EditedRecordMessage
        End Get
        Set(ByVal value As Object)
            ls_EditedRecordMessage = value
        End Set
    End Property
    Public Shared Property gs_NewRecordSaveMessage As Object
        Get
            Return ls_NewRecordSaveMessage
        End Get
        Set(ByVal value As Object)
            ls_NewRecordSaveMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the shared connection on every call without opening it, and returns Nothing when no
    ''' connection string is set.
    ''' </summary>
    Public Shared Function gf_BuildConnection() As OleDb.OleDbConnection

        If Not String.IsNullOrEmpty(gsArchiOfficeConnectionString) Then
            ArchiOfficeConnection = New OleDb.OleDbConnection(gsArchiOfficeConnectionString)
        Else
            ArchiOfficeConnection = Nothing

        End If

        Return ArchiOfficeConnection
    End Function

    ''' <summary>
    ''' Builds the connection on first use and opens it only when its state is Closed. On any
    ''' failure it raises the error event with the connection string, shows a message box and ends
    ''' the process with Environment.Exit, so callers only ever receive True.
    ''' </summary>
    Public Shared Function gf_OpenArchiOfficeConnection() As Boolean
        Try
            If ArchiOfficeConnection Is Nothing Then
                gf_BuildConnection()
            End If

            If ArchiOfficeConnection.State = ConnectionState.Closed Then
                ArchiOfficeConnection.Open()
            End If

            Return True
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_OpenArchiOfficeConnection", New AOOutlookErrArgs("ConnectinString:" & gsArchiOfficeConnectionString & Environment.NewLine & ex.ToString))
            Windows.Forms.MessageBox.Show("Sync tool is unable to connect with " & gs_AppName & " database. Please make sure it is running.", gs_MessageBoxTitle, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.MessageBoxDefaultButton.Button1)
            Environment.Exit(0)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Creates the shared command once, from the opened connection; later calls reuse it. A failure
    ''' ends the process, as in gf_OpenArchiOfficeConnection.
    ''' </summary>
    Public Shared Function gf_InitializeArchiOfficeCommand() As Boolean
        Try

            If ArchiOfficeCommand Is Nothing Then
                If gf_OpenArchiOfficeConnection() Then
                    ArchiOfficeCommand = ArchiOfficeConnection.CreateCommand()
                End If
            End If

            Return True
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_OpenArchiOfficeConnection", New AOOutlookErrArgs(ex.ToString))
            Environment.Exit(0)
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Hands out the same command object each time after clearing its parameters and text, so one
    ''' caller must be finished with it before the next call. Returns Nothing if anything here
    ''' throws.
    ''' </summary>
    Public Shared Function gf_GetCommand() As OleDb.OleDbCommand

        Try
            If gf_InitializeArchiOfficeCommand() Then
                ArchiOfficeCommand.Parameters.Clear()
                ArchiOfficeCommand.CommandType = CommandType.Text
                ArchiOfficeCommand.CommandText = String.Empty
                Return ArchiOfficeCommand
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates Outlook.Application on the first call and caches it. If creation fails, the error is
    ''' reported, a message is shown and the process exits, so no caller receives a result from a
    ''' failed attempt.
    ''' </summary>
    Public Shared Function gf_OutLookApplication() As Outlook.Application
        Try
            If ls_OutlookApp Is Nothing Then
                ls_OutlookApp = New Outlook.Application()
            End If

            Return ls_OutlookApp
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_OutLookApplication", New AOOutlookErrArgs(ex.ToString))
            Windows.Forms.MessageBox.Show("Sync tool was unable to connect with  outlook on this system. Please make sure it is running.", gs_MessageBoxTitle, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.MessageBoxDefaultButton.Button1)
            Environment.Exit(0)


        End Try
    End Function
    ''' <summary>
    ''' Resolves the Outlook folder for an item kind. It looks for the top-level store named
    ''' gs_OutlookBaseFolderName, then for a store named "Outlook Data File", and finds or creates
    ''' the application folder inside; if neither store exists, the process exits. For contacts,
    ''' appointments and tasks, a subfolder is found or created only when the matching
    ''' separate-folder option is on; otherwise Nothing is returned. With the default names, a mail
    ''' request returns the application folder itself, because the application and email folder
    ''' names are equal.
    ''' </summary>
    Public Shared Function gf_GetArchiFolder(ByVal le_ItemType As Outlook.OlItemType) As Outlook.MAPIFolder
        Dim lo_newFolder As Outlook.MAPIFolder = Nothing
        Dim lo_Folders As Outlook.Folders = gf_OutLookApplication().GetNamespace("MAPI").Folders
        Dim lofirstFolder As Outlook.MAPIFolder = Nothing
        For Each of_Folder As Outlook.MAPIFolder In lo_Folders
            If of_Folder.Name = gs_OutlookBaseFolderName Then
                ' DefaultIfEmpty().First yields Nothing when no child has the application folder's
                ' name, and that triggers the Add below.
                lofirstFolder = (From new_Folder As Object In of_Folder.Folders Where new_Folder.name = ApplicationFolderName Select new_Folder).DefaultIfEmpty().First
                If lofirstFolder Is Nothing Then
                    lofirstFolder = of_Folder.Folders.Add(ApplicationFolderName, Outlook.OlDefaultFolders.olFolderInbox)
                End If
                Exit For

            End If
        Next

        If lofirstFolder Is Nothing Then
            For Each of_Folder As Outlook.MAPIFolder In lo_Folders

                ' Compared upper-cased and trimmed, so any casing of the fallback store name
                ' matches; the fixed name is then kept in gs_OutlookBaseFolderName for later
                ' calls.
                If of_Folder.Name.ToUpper.Trim = "Outlook Data File".ToUpper.Trim Then
                    gs_OutlookBaseFolderName = "Outlook Data File"
                    lofirstFolder = (From new_Folder As Object In of_Folder.Folders Where new_Folder.name = ApplicationFolderName Select new_Folder).DefaultIfEmpty().First
                    If lofirstFolder Is Nothing Then
                        lofirstFolder = of_Folder.Folders.Add(ApplicationFolderName, Outlook.OlDefaultFolders.olFolderInbox)
                    End If
                    Exit For

                End If
            Next
        End If
        ' Reached when neither store exists; Environment.Exit ends the process, so the Select
        ' below never runs with a Nothing parent.
        If lofirstFolder Is Nothing Then
            Windows.Forms.MessageBox.Show("Sync tool cannot find the specified outlook folder. Please check the outlook folder name under prefrences/user/sync ", gs_MessageBoxTitle, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.MessageBoxDefaultButton.Button1)
            Environment.Exit(0)


        End If

        Select Case le_ItemType
            Case Outlook.OlItemType.olContactItem
                If KeepArachiContactInSeperateFolder Then
                    For Each of_Folder As Outlook.MAPIFolder In lofirstFolder.Folders
                        If of_Folder.Name = ArchiContactFolderNameInOutlook Then
                            Return of_Folder
                        End If
                    Next
                    ' Reached only when no existing subfolder has the name; the new contacts
                    ' folder is also shown in the Outlook address book.
                    lo_newFolder = lofirstFolder.Folders.Add(ArchiContactFolderNameInOutlook, Outlook.OlDefaultFolders.olFolderContacts)
                    lo_newFolder.ShowAsOutlookAB = True
                End If
            Case Outlook.OlItemType.olAppointmentItem
                If KeepArchiAppointmentInSeperaterFolder Then
                    For Each of_Folder As Outlook.MAPIFolder In lofirstFolder.Folders
                        If of_Folder.Name = ArchiAppointmentFolderNameInOutlook Then
                            Return of_Folder
                        End If
                    Next
                    lo_newFolder = lofirstFolder.Folders.Add(ArchiAppointmentFolderNameInOutlook, Outlook.OlDefaultFolders.olFolderCalendar)
                End If
            Case Outlook.OlItemType.olTaskItem ' Task Path
                If KeepArchiTasksInSeperaterFolder Then
                    For Each of_Folder As Outlook.MAPIFolder In lofirstFolder.Folders
                        If of_Folder.Name = ArchiTaskFolderNameInOutlook Then
                            Return of_Folder
                        End If
                    Next
                    lo_newFolder = lofirstFolder.Folders.Add(ArchiTaskFolderNameInOutlook, Outlook.OlDefaultFolders.olFolderTasks)
                End If
            ' Mail has no separate-folder option: the application folder is returned when its name
            ' equals the email folder name, then a direct child with that name, otherwise Nothing.
            Case Outlook.OlItemType.olMailItem
                If ArchiEmailFolderNameInOutlook = lofirstFolder.Name Then
                    Return lofirstFolder
                End If
                For Each of_Folder As Outlook.MAPIFolder In lofirstFolder.Folders
                    If of_Folder.Name = ArchiEmailFolderNameInOutlook Then
                        Return of_Folder
                    End If
                Next

        End Select
        Return lo_newFolder
    End Function
    ''' <summary>
    ''' The Else branch covers values outside the two enum members and gives an empty prompt.
    ''' </summary>
    Private Shared Function lf_GetMessagePrompt() As String
        If gi_ItemType = enm_RecordType.NewRecord Then
            Return gs_NewRecordSaveMessage
        ElseIf gi_ItemType = enm_RecordType.EditedRecord Then
            Return gs_EditedRecordMessage
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' The YesNoCancel result is returned as MsgBoxResult. DialogResult and MsgBoxResult use the
    ''' same numbers for Yes, No and Cancel (6, 7 and 2), so lf_ItemClose can compare them directly.
    ''' DefaultDesktopOnly shows the box on the active desktop even though no owner window is given.
    ''' </summary>
    Private Shared Function lf_GetDialogResult() As MsgBoxResult
        Return Windows.Forms.MessageBox.Show(lf_GetMessagePrompt(), gs_MessageBoxTitle, Windows.Forms.MessageBoxButtons.YesNoCancel, Windows.Forms.MessageBoxIcon.Question, Windows.Forms.MessageBoxDefaultButton.Button1, Windows.Forms.MessageBoxOptions.DefaultDesktopOnly, False)

    End Function
    ''' <summary>
    ''' Close handler for the item held in the go_ fields; it asks only when Outlook reports unsaved
    ''' changes. Yes marks ArchiOS "SAVE" and saves. No sets go_DonotSaveItem, marks ArchiOS "DEL"
    ''' and still saves. Cancel, or closing the box, sets lb_cancel so the caller can stop the
    ''' close. A COM error saying the item was moved or deleted is ignored; any other error is
    ''' rethrown.
    ''' </summary>
    Protected Shared Sub lf_ItemClose(ByRef lb_cancel As Boolean)
        Try
            Dim lo_mDialogResult As MsgBoxResult
            If go_ItemType = Outlook.OlItemType.olContactItem Then
                If Not go_ContactItem.Saved Then
                    lo_mDialogResult = lf_GetDialogResult()
                    If lo_mDialogResult = MsgBoxResult.Yes Then
                        go_ContactItem.UserProperties("ArchiOS").Value = "SAVE"
                        ' Only the contact branch resets the record type here, so the next contact
                        ' prompt uses the edited-record message.
                        gi_ItemType = enm_RecordType.EditedRecord
                        go_ContactItem.Save()
                    ElseIf lo_mDialogResult = MsgBoxResult.No Then
                        ' Set before Save so that lf_ItemSaved, which checks this flag first, does
                        ' not push the declined changes to the database.
                        go_DonotSaveItem = True
                        go_ContactItem.UserProperties("ArchiOS").Value = "DEL"
                        go_ContactItem.Save()
                    Else
                        lb_cancel = True
                    End If
                    Exit Sub
                End If
            ElseIf go_ItemType = Outlook.OlItemType.olTaskItem Then
                If Not go_Task.Saved Then
                    lo_mDialogResult = lf_GetDialogResult()
                    If lo_mDialogResult = MsgBoxResult.Yes Then
                        go_Task.UserProperties("ArchiOS").Value = "SAVE"
                        go_Task.Save()
                    ElseIf lo_mDialogResult = MsgBoxResult.No Then
                        go_DonotSaveItem = True

                        go_Task.UserProperties("ArchiOS").Value = "DEL"
                        go_Task.Save()
                    Else
                        lb_cancel = True
                    End If
                    Exit Sub
                End If
            ElseIf go_ItemType = Outlook.OlItemType.olAppointmentItem Then
                If Not go_Appointment.Saved Then
                    lo_mDialogResult = lf_GetDialogResult()
                    If lo_mDialogResult = MsgBoxResult.Yes Then
                        go_Appointment.UserProperties("ArchiOS").Value = "SAVE"
                        go_Appointment.Save()
                    ElseIf lo_mDialogResult = MsgBoxResult.No Then
                        go_DonotSaveItem = True
                        go_Appointment.UserProperties("ArchiOS").Value = "DEL"
                        go_Appointment.Save()
                    Else
                        lb_cancel = True
                    End If
                End If
            End If
        Catch ex As Runtime.InteropServices.COMException
            ' The item no longer exists, so there is nothing left to prompt for.
            If ex.Message <> "The item has been moved or deleted." Then
                Throw ex
            End If
        Catch ex As Exception
            Throw ex  '(Place a breakpoint here during debug.)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the Outlook item held in the go_ fields to the database, unless the user declined in
    ''' lf_ItemClose. It acts when Outlook reports unsaved changes or when gb_syncprocess is set.
    ''' Contacts are copied into go_AOContact and saved; appointments and tasks go through
    ''' gf_UpdateEvent and then get attendee rows. Errors are reported through the error event and
    ''' not rethrown.
    ''' </summary>
    Protected Shared Sub lf_ItemSaved(ByRef lb_cancel As Boolean)
        Try

            If go_DonotSaveItem Then Exit Sub

            If go_ItemType = Outlook.OlItemType.olContactItem Then
                If Not go_ContactItem.Saved OrElse gb_syncprocess Then
                    clsContactHelper.gf_InitilizeContactBasic(go_ContactItem, go_AOContact, Enm_RecordPeriority.Outlook, True)
                    go_AOContact.MyState = BoState.Dirty
                    go_AOContact.save()
                    ' The item is stamped only after the database save, so if save throws, control
                    ' goes to the catch below and ArchiOS and Type stay as they were.
                    lf_SetObjectProperties(go_ContactItem, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_ContactItem, "Type", "OLD")
                    gi_ItemType = enm_RecordType.EditedRecord
                End If
                Exit Sub
            ElseIf go_ItemType = Outlook.OlItemType.olAppointmentItem Then
                If Not go_Appointment.Saved OrElse gb_syncprocess Then

                    Dim ls_ContactName As String
                    Dim ls_ContactID As Guid = Guid.Empty
                    ' Contact label for the event: more than one recipient gives "<Multiple>".
                    ' Exactly one gives the contact's name when the address matches a known
                    ' contact, and "<None>" otherwise. No recipients gives an empty string.
                    If go_Appointment.Recipients.Count > 1 Then
                        ls_ContactName = "<Multiple>"
                    ElseIf go_Appointment.Recipients.Count = 1 Then
                        If clsArchiOfficeHelper.gf_GetContactIDByEmail(go_Appointment.Recipients(1).Address) = System.Guid.Empty Then
                            ls_ContactName = "<None>"
                        Else
                            ls_ContactName = clsArchiOfficeHelper.gf_GetContactNameByEmail(go_Appointment.Recipients(1).Address)
                        End If
                    Else
                        ls_ContactName = String.Empty
                    End If
                    Dim ls_eventcatergory As String = String.Empty
                    Dim ls_eventCodeNumber As String = String.Empty
                    Dim ls_subject As String
                    Try
                        ls_subject = go_Appointment.Subject

                        ' Subjects containing a colon are read as "[category][code]:text". For
                        ' "[Meeting][123]:Review", the first "]" at index 8 gives "Meeting", the
                        ' text from index 10 is "123]:Review", which trims to "123", and the
                        ' subject becomes "Review". A subject without that shape throws inside
                        ' this Try; the error is ignored and the values set so far are kept.
                        If go_Appointment.Subject.Contains(":") AndAlso ls_subject.Length > 0 Then
                            ls_eventcatergory = ls_subject.Substring(1, ls_subject.IndexOf("]", 1) - 1)
                            ls_eventCodeNumber = ls_subject.Substring(ls_subject.IndexOf("]") + 2)
                            If ls_eventCodeNumber.Length > 0 Then
                                ls_eventCodeNumber = ls_eventCodeNumber.Substring(0, ls_eventCodeNumber.IndexOf("]"))
                            End If

                            ls_subject = ls_subject.Substring(ls_subject.IndexOf(":") + 1)
                        End If
                    Catch ex As Exception

                    End Try

                    ' A null Subject leaves ls_subject as Nothing after the ignored exception, so
                    ' it is replaced with an empty string here.
                    If ls_subject Is Nothing Then ls_subject = ""

                    ' Start is passed for two parameters, and the completion text is always
                    ' "False" for appointments. The flag after the contact name is False here,
                    ' while the task call passes True.
                    clsArchiOfficeHelper.gf_UpdateEvent(gi_ItemID, ls_subject, go_Appointment.Body, go_Appointment.Start, go_Appointment.Start, go_Appointment.End, go_Appointment.CreationTime, CStr(False), go_Appointment.LastModificationTime, go_Appointment.AllDayEvent, go_Appointment.Duration, ls_ContactName, False, ls_eventcatergory, ls_eventCodeNumber)

                    ' Only items that already carry an ArchiOS property are stamped and switched
                    ' to EditedRecord.
                    If Not go_Appointment.UserProperties("ArchiOS") Is Nothing Then
                        lf_SetObjectProperties(go_Appointment, "ArchiOS", "SAVE")
                        lf_SetObjectProperties(go_Appointment, "Type", "OLD")
                        gi_ItemType = enm_RecordType.EditedRecord
                    End If
                    Dim ls_Userid = GlobalUserID

                    ' A result of 0 from gf_UpdateEventAttendee leads to a contact lookup by
                    ' address. A new attendee row is created only when that address belongs to a
                    ' known contact, using the current user id and the recipient's display name.
                    For Each lo_Recipient As Outlook.Recipient In go_Appointment.Recipients
                        If clsArchiOfficeHelper.gf_UpdateEventAttendee(gi_ItemID, lo_Recipient.Address) = 0 Then
                            ls_ContactID = clsArchiOfficeHelper.gf_GetContactIDByEmail(lo_Recipient.Address)

                            If ls_ContactID <> Guid.Empty Then
                                clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, ls_Userid.ToString(), ls_ContactID.ToString(), lo_Recipient.Name, False)
                            End If
                        End If
                    Next
                End If
                Exit Sub
            ElseIf go_ItemType = Outlook.OlItemType.olTaskItem Then
                If Not go_Task.Saved OrElse gb_syncprocess Then
                    Dim ls_ContactName As String
                    ' Same labelling as for appointments, except that the single-recipient check
                    ' looks the contact up by display name before reading the name by address.
                    If go_Task.Recipients.Count > 1 Then
                        ls_ContactName = "<Multiple>"
                    ElseIf go_Task.Recipients.Count = 1 Then
                        If clsArchiOfficeHelper.gf_GetContactIDByName(go_Task.Recipients(1).Name) = Guid.Empty Then
                            ls_ContactName = "<None>"
                        Else
                            ls_ContactName = clsArchiOfficeHelper.gf_GetContactNameByEmail(go_Task.Recipients(1).Address)
                        End If
                    Else
                        ls_ContactName = String.Empty
                    End If

                    Dim ls_eventcatergory = String.Empty
                    Dim ls_eventCodeNumber = String.Empty


                    Dim ls_Subject As String
                    Try
                        ls_Subject = go_Task.Subject

                        ' Same "[category][code]:text" parsing as for appointments.
                        If ls_Subject.Contains(":") AndAlso ls_Subject.Length > 0 Then
                            ls_eventcatergory = ls_Subject.Substring(1, ls_Subject.IndexOf("]", 1) - 1)
                            ls_eventCodeNumber = ls_Subject.Substring(ls_Subject.IndexOf("]") + 2)
                            If ls_eventCodeNumber.Length > 0 Then
                                ls_eventCodeNumber = ls_eventCodeNumber.Substring(0, ls_eventCodeNumber.IndexOf("]"))
                            End If

                            ls_Subject = ls_Subject.Substring(ls_Subject.IndexOf(":") + 1)
                        End If

                    Catch ex As Exception

                    End Try

                    ' The task's completion flag is sent as "True" or "False", the duration is
                    ' fixed at 1 and all-day is fixed at False.
                    clsArchiOfficeHelper.gf_UpdateEvent(gi_ItemID, ls_Subject, go_Task.Body, go_Task.StartDate, go_Task.StartDate, go_Task.DueDate, go_Task.CreationTime, CStr(go_Task.Complete), go_Task.LastModificationTime, False, 1, ls_ContactName, True, ls_eventcatergory, ls_eventCodeNumber)
                    lf_SetObjectProperties(go_Task, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_Task, "Type", "OLD")
                    gi_ItemType = enm_RecordType.EditedRecord

                    Dim ls_ContactID As Guid = Guid.Empty
                    ' GlobalOlClientID is a Long; CInt throws for values outside the Int32 range,
                    ' and that exception ends the save in the catch below.
                    Dim Ls_userid As Int32 = CInt(GlobalOlClientID)
                    For Each lo_Recipient As Outlook.Recipient In go_Task.Recipients
                        ' Attendee rows for tasks are matched by recipient name, and new rows
                        ' store the client id and the recipient's address.
                        If clsArchiOfficeHelper.gf_UpdateEventAttendee(gi_ItemID, lo_Recipient.Name) = 0 Then
                            ls_ContactID = clsArchiOfficeHelper.gf_GetContactIDByEmail(lo_Recipient.Address)
                            If ls_ContactID <> Guid.Empty Then
                                clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, CStr(Ls_userid), ls_ContactID.ToString(), lo_Recipient.Address, False)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt("lf_ItemSaved:    Item type  " & go_ItemType.ToString(), New AOOutlookErrArgs(ex.ToString))
        End Try


    End Sub
    ''' <summary>
    ''' Late-bound, so it works on any Outlook item that has UserProperties. A missing property is
    ''' added as text before the value is set. The item is not saved here, and any failure returns
    ''' False instead of throwing.
    ''' </summary>
    Protected Shared Function lf_SetObjectProperties(ByRef userObject As Object, ByVal PropertyName As String, ByVal PropertyValue As String) As Boolean
        Try

            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, Outlook.OlUserPropertyType.olText)
            End If
            userObject.UserProperties(PropertyName).Value = PropertyValue
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reading has a side effect: a missing property is added with an empty value. For it, "0" is
    ''' returned when isInttype is set, and "" otherwise. Any error, such as a Nothing value, gives
    ''' an empty string.
    ''' </summary>
    Protected Shared Function lf_GetObjectProperty(ByRef userObject As Object, ByVal PropertyName As String, Optional ByVal isInttype As Boolean = False) As String
        Try
            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, Outlook.OlUserPropertyType.olText).value = ""
                If isInttype Then
                    Return "0"
                End If

            End If
            Return userObject.UserProperties(PropertyName).Value.ToString
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Returns the item's non-empty OUTLOOKID if it has one. Otherwise, when returnval is True, it
    ''' builds gs_GlobalID, an underscore and othervalue, so database id 42 gives the 13-character
    ''' prefix followed by "_42"; when returnval is False it gives "". If reading the property
    ''' throws, a fresh 13-character GUID prefix is returned instead.
    ''' </summary>
    Protected Shared Function lf_GetOutlookID(ByRef userObject As Object, othervalue As String, Optional returnval As Boolean = True) As String
        Try
            If Not userObject.UserProperties("OUTLOOKID") Is Nothing Then
                If Not String.IsNullOrEmpty(userObject.UserProperties("OUTLOOKID").Value.ToString) Then
                    Return userObject.UserProperties("OUTLOOKID").Value.ToString
                End If
            End If
            If returnval Then
                Return gs_GlobalID & "_" & othervalue

            Else
                Return ""
            End If


        Catch ex As Exception
            Return System.Guid.NewGuid().ToString.Substring(0, 13)
        End Try

    End Function
    ''' <summary>
    ''' Stamps a synced Outlook item with its database id (ArchiID), its sync id (OUTLOOKID, kept when it
    ''' has one), Type "OLD" and ArchiOS "SAVE", and returns the sync id.
    ''' </summary>
    Protected Shared Function lf_SetSyncProperties(ByRef userObject As Object, ByVal ls_archiID As String) As String
        ' Read before the stores below, so an existing OUTLOOKID survives. Each store swallows its
        ' own failure, so the id is returned even if stamping failed, and the item still has to be
        ' saved by the caller.
        Dim ls_oid As String = lf_GetOutlookID(userObject, ls_archiID)
        lf_SetObjectProperties(userObject, "ArchiID", ls_archiID)
        lf_SetObjectProperties(userObject, "OUTLOOKID", ls_oid)
        lf_SetObjectProperties(userObject, "Type", "OLD")
        lf_SetObjectProperties(userObject, "ArchiOS", "SAVE")
        Return ls_oid
    End Function
    ''' <summary>
    ''' Appointments and tasks share the "event" date. A missing date (Nothing, which is
    ''' Date.MinValue) and any other item kind become five years before now, so a first sync reaches
    ''' back five years.
    ''' </summary>
    Public Shared Function gf_GetLastSyncDate(ByVal ItemType As Outlook.OlItemType) As Date
        Dim ld_lastSyncdate As Date = Nothing
        Select Case ItemType
            Case Outlook.OlItemType.olAppointmentItem
                ld_lastSyncdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "event")
            Case Outlook.OlItemType.olContactItem
                ld_lastSyncdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "contact")
            Case Outlook.OlItemType.olMailItem
                ld_lastSyncdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "email")
            Case Outlook.OlItemType.olTaskItem
                ld_lastSyncdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "event")
        End Select
        If ld_lastSyncdate = Nothing Then ld_lastSyncdate = Date.Now().AddYears(-5)
        Return ld_lastSyncdate

    End Function

    ''' <summary>
    ''' Maps item kinds to keys as gf_GetLastSyncDate does; other kinds are ignored, and True is
    ''' returned in every case.
    ''' </summary>
    Public Shared Function gf_SetLastSyncDate(ByVal ItemType As Outlook.OlItemType, ByVal Syncdate As Date) As Boolean
        Select Case ItemType
            Case Outlook.OlItemType.olAppointmentItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "event", Syncdate)
            Case Outlook.OlItemType.olContactItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "contact", Syncdate)
            Case Outlook.OlItemType.olMailItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "email", Syncdate)
            Case Outlook.OlItemType.olTaskItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "event", Syncdate)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Puts the number's hex form, left-padded with zeros to eight digits, in the first GUID group.
    ''' For example, 3 gives 00000003-0000-0000-0000-000000000000 and 255 gives
    ''' 000000FF-0000-0000-0000-000000000000, the same form as the ids in gf_GetEventTypeID. A
    ''' negative number already prints as eight hex digits, for example -1 as FFFFFFFF.
    ''' </summary>
    Public Shared Function gf_NumbertoGUID(lNumber As Integer) As Guid

        Dim strEnd = "-0000-0000-0000-000000000000}",
        strTemp = lNumber.ToString("X")

        ' Remove drops as many leading zeros as the hex text has characters, leaving exactly
        ' eight.
        strTemp = "00000000".Remove(0, strTemp.Length) & strTemp
        Dim guidOut As Guid
        Guid.TryParse("{" & strTemp & strEnd, guidOut)

        Return guidOut

    End Function

    ''' <summary>
    ''' Field-level merge. An empty side yields the other side, and values equal when case is
    ''' ignored keep the database spelling. Otherwise the database value wins only with ArchiOffice
    ''' priority, and the Outlook value wins for Outlook or None. For example, "Smith" against
    ''' "SMITH" gives "Smith", and "Smith" against "Jones" with Outlook priority gives "Jones".
    ''' </summary>
    Protected Shared Function lf_GetMergeVale(ls_AoValue As String, ls_OutlookValue As String, lo_RecordPeriority As Enm_RecordPeriority) As String
        If String.IsNullOrEmpty(ls_AoValue) Then
            Return ls_OutlookValue
        End If
        If String.IsNullOrEmpty(ls_OutlookValue) Then
            Return ls_AoValue
        End If
        If ls_AoValue.ToUpper() = ls_OutlookValue.ToUpper() Then
            Return ls_AoValue
        ElseIf ls_AoValue.ToUpper() <> ls_OutlookValue.ToUpper() Then
            If lo_RecordPeriority <> Enm_RecordPeriority.ArchiOffice Then
                Return ls_OutlookValue
            Else
                Return ls_AoValue
            End If
        End If
        Return ls_AoValue
    End Function

    ''' <summary>
    ''' The Restrict filter for calendar items listed with IncludeRecurrences: occurrences up to ten
    ''' years ahead. Without it an endless series would list occurrences for ever.
    ''' </summary>
    Protected Shared Function lf_GetRecurrenceWindow() As String
        Return "[Start] <= '" & Date.Now.AddYears(10) & "'"
    End Function
    ''' <summary>
    ''' Joins ids into the quoted list form that gf_GetContacts takes, e.g. 'a','b' (quotes doubled).
    ''' </summary>
    Protected Shared Function lf_GetQuotedList(ByVal lo_ids As IEnumerable(Of String)) As String
        Return String.Join(",", lo_ids.Select(Function(ls_id) "'" & ls_id.Replace("'", "''") & "'"))
    End Function
    Protected Shared Function lf_ConvertToString(lo_object As Object) As String
        If Not lo_object Is Nothing Then
            Return lo_object.ToString()
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Finds the Outlook item whose OUTLOOKID matches the sync id, taken from itemOutlookID or
    ''' looked up in the sync table for the item kind. For appointments, the event type is read from
    ''' the database unless strongtype is set. Appointments, milestones and any id of at least 14
    ''' characters are searched in the calendar, then in the task folder. To-dos go straight to the
    ''' task folder. Any other event type, or a folder that gf_GetArchiFolder returns as Nothing,
    ''' gives Nothing.
    ''' </summary>
    Protected Shared Function lf_GetOutlookItemID(item_id As Object, itemtype As Outlook.OlItemType, Optional strongtype As Boolean = False, Optional itemOutlookID As String = "") As Object
        Dim ls_tablename As String
        Dim ls_olookentryid As String = String.Empty
        Dim ls_Ostoretype As Object = Nothing
        Select Case itemtype
            Case Outlook.OlItemType.olAppointmentItem
                ls_tablename = "user_sync_event"
                If Not String.IsNullOrEmpty(itemOutlookID) Then
                    ls_olookentryid = itemOutlookID
                Else
                    ls_olookentryid = clsArchiOfficeHelper.gf_GetOutlookEntryID(item_id, ls_tablename)
                End If
                Dim lo_eventtype = gEventType.Appointment
                If Not strongtype Then

                    Dim ldtb_event As DataTable = clsArchiOfficeHelper.gf_GetEventDetailByID(item_id)

                    ' Only the first row is used; with no rows, the type stays Appointment.
                    For Each dr As DataRow In ldtb_event.Rows
                        lo_eventtype = clsEventHelper.lf_GetEventType(dr("event_type_id").ToString())
                        Exit For
                    Next
                End If

                ' Ids that lf_GetOutlookID builds from a database id are at least 14 characters
                ' long (the 13-character prefix plus an underscore), while its fallback id has 13.
                If (ls_olookentryid.Length >= 14 OrElse lo_eventtype = gEventType.Appointment OrElse lo_eventtype = gEventType.Milestone) Then

                    Dim lo_Folder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
                    ' With the separate-folder option off, appointments are in the default calendar.
                    If lo_Folder Is Nothing Then lo_Folder = gf_OutLookApplication().GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
                    Dim lo_olItems As Outlook.Items = lo_Folder.Items
                    lo_olItems.IncludeRecurrences = True

                    ' Sorting by Start, with IncludeRecurrences set, makes the collection list
                    ' each occurrence of a series; the Restrict window then bounds that list.
                    lo_olItems.Sort("[Start]")
                    lo_olItems = lo_olItems.Restrict(lf_GetRecurrenceWindow())
                    Dim lo_olCalItem As Object = (From ldr As Object In lo_olItems Where ldr.UserProperties("OUTLOOKID") IsNot Nothing AndAlso ldr.UserProperties("OUTLOOKID").Value.ToString = ls_olookentryid).DefaultIfEmpty().First
                    ' When the ID is not found in the calendar, the search moves on to the task
                    ' folder.
                    If lo_olCalItem Is Nothing Then
                        ls_Ostoretype = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
                    Else
                        Return lo_olCalItem
                    End If

                ElseIf lo_eventtype = gEventType.Todo Then
                    ls_Ostoretype = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
                End If

            Case Outlook.OlItemType.olTaskItem
                ls_tablename = "user_sync_event"
                ls_Ostoretype = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
            Case Outlook.OlItemType.olContactItem
                ls_tablename = "user_sync_contact"
                ls_Ostoretype = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            Case Outlook.OlItemType.olMailItem
                ls_tablename = "user_sync_email"
                ls_Ostoretype = clsEmail.gf_GetMailFolder(item_id, String.Empty)
        End Select
        If ls_Ostoretype Is Nothing Then Return Nothing
        ' For contacts, tasks and mail, this is the first lookup of the sync id; for appointments
        ' it repeats the lookup done above.
        If Not String.IsNullOrEmpty(itemOutlookID) Then
            ls_olookentryid = itemOutlookID
        Else
            ls_olookentryid = clsArchiOfficeHelper.gf_GetOutlookEntryID(item_id, ls_tablename)
        End If
        If Not String.IsNullOrEmpty(ls_olookentryid.Trim) Then
            Dim of_Folder As Outlook.MAPIFolder = ls_Ostoretype
            Dim lfo_Item As Object = Nothing
            ' Scans every item in the folder through late binding and returns the first whose
            ' OUTLOOKID matches, or Nothing; items without the property are skipped.
            lfo_Item = (From fitem As Object In of_Folder.Items Where fitem.UserProperties("OUTLOOKID") IsNot Nothing AndAlso fitem.UserProperties("OUTLOOKID").Value.ToString = ls_olookentryid).DefaultIfEmpty().First
            Return lfo_Item
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Copies each non-null column of the row into the public property with the same name, found by
    ''' reflection. Columns with no such property are ignored, and DBNull columns leave the property
    ''' unchanged. A value whose type does not fit the property makes SetValue throw, and nothing
    ''' here catches it.
    ''' </summary>
    Public Shared Sub gf_FillObjectProperties(ByRef _Objtype As Object, _datarow As DataRow)

        Dim ls_temptype As Type
        ls_temptype = _Objtype.GetType()

        Dim ls_prpName As String

        Dim ls_objprop As PropertyInfo
        For Each ls_dtcolumn As DataColumn In _datarow.Table.Columns
            If _datarow(ls_dtcolumn) Is DBNull.Value Then Continue For
            ls_prpName = ls_dtcolumn.ColumnName
            ls_objprop = ls_temptype.GetProperty(ls_prpName)
            If Not ls_objprop Is Nothing Then
                ls_objprop.SetValue(_Objtype, _datarow(ls_dtcolumn), Nothing)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Chooses a SqlDbType from the property's type name and reads the property value. The match is
    ''' by substring of FullName, so a Nullable(Of Int32) property also maps to Int. Any other type
    ''' leaves prmsqltype as the caller passed it. Empty or Nothing strings become DBNull, as do
    ''' Nothing values of other types; when prmsqltype is Variant, the value is left untouched.
    ''' </summary>
    Public Shared Sub gf_SetPrmSQlTypeAndValue(classObject As Object, ObjectProperty As PropertyInfo, ByRef prmsqltype As SqlDbType, ByRef _prmvalue As Object)
        Dim objvalue As Object
        If ObjectProperty.PropertyType.FullName.Contains("System.Int32") Then
            prmsqltype = SqlDbType.Int
            objvalue = ObjectProperty.GetValue(classObject, Nothing)
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Guid") Then
            prmsqltype = SqlDbType.UniqueIdentifier

        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.DateTime") Then
            prmsqltype = SqlDbType.DateTime
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Double") Then
            prmsqltype = SqlDbType.Decimal
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.String") Then
            prmsqltype = SqlDbType.VarChar
        End If
        objvalue = ObjectProperty.GetValue(classObject, Nothing)

        If prmsqltype = SqlDbType.VarChar Then
            If objvalue Is Nothing OrElse String.IsNullOrEmpty(objvalue.ToString()) Then
                _prmvalue = DBNull.Value

            Else
                _prmvalue = objvalue
            End If

        ElseIf prmsqltype <> SqlDbType.Variant Then
            If objvalue Is Nothing Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = objvalue
            End If
        End If

    End Sub

    ''' <summary>
    ''' Text longer than the limit keeps limit minus 3 characters and gains " ...", so the result is
    ''' one character longer than the limit: "abcdefghij" with a limit of 8 gives "abcde ..." (9
    ''' characters). Null or empty input is returned unchanged.
    ''' </summary>
    Public Shared Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        If String.IsNullOrEmpty(strText) Then Return strText
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) + " ..."
        Else
            Return strText
        End If
    End Function

    ''' <summary>
    ''' Fixed ids whose first group holds 1 to 4, matching gf_NumbertoGUID of those numbers; Case
    ''' Else returns Nothing, which for a Guid is Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetEventTypeID(evnett As gEventType) As Guid
        Select Case evnett
            Case gEventType.Appointment
                Return System.Guid.Parse("00000003-0000-0000-0000-000000000000")
            Case gEventType.Todo
                Return System.Guid.Parse("00000002-0000-0000-0000-000000000000")
            Case gEventType.Milestone
                Return System.Guid.Parse("00000001-0000-0000-0000-000000000000")
            Case gEventType.Submittal
                Return System.Guid.Parse("00000004-0000-0000-0000-000000000000")
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Deleted sync items are removed from Outlook and then from the sync_deleted_items table
    ''' </summary>
    Public Shared Sub gf_DeleteSyncDeletedItem(ByVal s_type As Outlook.OlItemType)
        Try
            Dim sdti_table As DataTable
            Dim dr_sdti_table As Object
            Dim objitem As Object
            Dim strids As String
            ' Each row with a sync id is looked up with strongtype True, so appointments are
            ' searched in the calendar first, without a database read of the event type.
            sdti_table = clsArchiOfficeHelper.gf_GetSyncedDeletedItem(s_type, GlobalUserID)
            strids = ""
            For Each dr_sdti_table In sdti_table.Rows
                If Not String.IsNullOrEmpty(dr_sdti_table("sync_id_outlook").ToString) Then
                    objitem = lf_GetOutlookItemID(String.Empty, s_type, True, dr_sdti_table("sync_id_outlook").ToString.Trim())
                    If Not objitem Is Nothing Then
                        Try
                            ' Recurring items are skipped entirely, so their id is not queued and
                            ' the row stays for a later run. Items without IsRecurring, such as
                            ' contacts, throw here; the error is ignored and they are deleted.
                            If objitem.IsRecurring Then Continue For
                        Catch ex As Exception
                        End Try
                        objitem.Delete()
                    End If
                    ' Queued whether or not an Outlook item was found, so rows for items already
                    ' gone are cleared too; single quotes are doubled for the SQL literal.
                    strids = strids & "'" & dr_sdti_table("sync_id_outlook").ToString.Trim.Replace("'", "''") & "',"
                End If
            Next
            If Not String.IsNullOrEmpty(strids) Then
                ' The trailing comma is cut off, and all queued ids are removed in one DELETE.
                strids = "Delete From sync_deleted_items where sync_id_outlook in(" & strids.Substring(0, strids.Length - 1) & ")"
                clsArchiOfficeHelper.gf_ExecuteNonQuery(strids)
            End If

        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_DeleteSyncDeletedItem", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Sub


    ''' <summary>
    ''' Get server time difference
    ''' </summary>
    Public Shared Sub gf_SetServerTimeDiff()
        Try
            If String.IsNullOrEmpty(gs_ServerTimeZoneInfo) Then
                Exit Sub
            End If
            ' The shared field itself is rewritten, so a later call works on the text with "#"
            ' already replaced.
            gs_ServerTimeZoneInfo = gs_ServerTimeZoneInfo.Replace("#", " ")
            Dim ls_timeinfo As String()

            ls_timeinfo = gs_ServerTimeZoneInfo.Split("|.".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim ld_ServerTime As Date = Nothing
            Dim li_year As Integer
            Dim li_day As Integer
            Dim ls_zoneid As String
            Dim li_moth As Integer
            Dim li_min As Integer
            Dim li_hour As Integer
            Dim li_sec As Integer
            Dim li_millisec As Integer
            For Each ls_timeinfostr As String In ls_timeinfo

                Select Case ls_timeinfostr.Split(":")(0)
                    Case "ZONEID"
                        ls_zoneid = ls_timeinfostr.Split(":")(1)
                    Case "YEAR"
                        ' With Option Strict Off, the text after the colon is converted to Integer
                        ' implicitly; a non-numeric value throws and the offset becomes 0.
                        li_year = ls_timeinfostr.Split(":")(1)
                    Case "MONTH"
                        li_moth = ls_timeinfostr.Split(":")(1)
                    Case "DAY"
                        li_day = ls_timeinfostr.Split(":")(1)
                    Case "HOUR"
                        li_hour = ls_timeinfostr.Split(":")(1)
                    Case "MINUTE"
                        li_min = ls_timeinfostr.Split(":")(1)
                    Case "SECOND"
                        li_sec = ls_timeinfostr.Split(":")(1)
                    Case "MILLISECOND"
                        li_millisec = ls_timeinfostr.Split(":")(1)
                End Select
            Next
            ld_ServerTime = New Date(li_year, li_moth, li_day, li_hour, li_min, li_sec, li_millisec)
            Dim ld_currenttime As Date = Date.Now
            Dim ld_span As TimeSpan = ld_currenttime.Subtract(ld_ServerTime)
            Dim ld_secdiff As Double = ld_span.TotalSeconds
            gd_ServerTimeDiffinSecond = ld_secdiff
        Catch ex As Exception
            gd_ServerTimeDiffinSecond = 0
        End Try

    End Sub
    ''' <summary>
    ''' Server time
    ''' </summary>
    Public Shared Function lf_GetServerTime(modifydate As Date) As Date

        ' Moves a database timestamp onto the local clock: with an offset of 120 seconds, a server
        ' time of 10:00:00 becomes 10:02:00.
        Return modifydate.AddSeconds(gd_ServerTimeDiffinSecond)

    End Function

    ''' <summary>
    ''' Chooses which side wins by comparing the database modify_date, shifted onto the local clock,
    ''' with Outlook's modification time. A missing or unparsable database date lets Outlook win,
    ''' and equal times give None. Otherwise the later time wins. For example, 10:00 in the database
    ''' with a 60-second offset becomes 10:01, so an Outlook time of 10:05 gives Outlook.
    ''' </summary>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal lo_AORecord As DataRow, lo_OutlookRecordModificationDate As DateTime) As Enm_RecordPeriority
        If String.IsNullOrEmpty(lo_AORecord("modify_date").ToString()) Then
            Return Enm_RecordPeriority.Outlook
        End If
        Dim lo_modifydate As Date
        If Date.TryParse(lo_AORecord("modify_date"), lo_modifydate) Then
            lo_modifydate = lf_GetServerTime(lo_modifydate)
            If lo_modifydate = Date.Parse(lo_OutlookRecordModificationDate) Then
                Return Enm_RecordPeriority.None
            ElseIf Date.Parse(lo_OutlookRecordModificationDate) = Date.Parse("1/1/4501") Then
                Return Enm_RecordPeriority.ArchiOffice 'There is seems to be bug in outlook which return some modifydate in future for new record
            ElseIf lo_modifydate <= lo_OutlookRecordModificationDate Then
                Return Enm_RecordPeriority.Outlook
            Else
                Return Enm_RecordPeriority.ArchiOffice
            End If
        Else

            Return Enm_RecordPeriority.Outlook

        End If
    End Function

    ''' <summary>
    ''' Same rules as the DataRow overload, for dates already in hand, without the empty or
    ''' unparsable checks.
    ''' </summary>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal ld_AODate As Date, ld_outlookDate As Date) As Enm_RecordPeriority
        ld_AODate = lf_GetServerTime(ld_AODate)
        If ld_AODate = ld_outlookDate Then
            Return Enm_RecordPeriority.None
        ElseIf Date.Parse(ld_outlookDate) = Date.Parse("1/1/4501") Then
            Return Enm_RecordPeriority.ArchiOffice 'There is seems to be bug in outlook which return some modifydate in future for new record
        ElseIf ld_AODate <= ld_outlookDate Then
            Return Enm_RecordPeriority.Outlook
        Else
            Return Enm_RecordPeriority.ArchiOffice
        End If
    End Function
    ''' <summary>
    ''' Chooses which prompt lf_ItemClose shows, through lf_GetMessagePrompt.
    ''' </summary>
    Public Enum enm_RecordType
        NewRecord
        EditedRecord
    End Enum

End Class
