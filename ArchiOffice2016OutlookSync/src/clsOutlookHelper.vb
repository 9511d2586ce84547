' Wraps the Outlook object model for a sync between an external record store and Outlook folders.
' Most lookups first resolve a per-type folder through gf_GetArchiFolder and then match items on
' user properties such as OUTLOOKID, ArchiID, MASTEROUTLOOKID or eventRecurrenceid, using
' late-bound LINQ over Items. Mail is kept two levels down: in the child folders of each mail-type
' subfolder of the archive folder. Appointment searches that need single occurrences set
' IncludeRecurrences and sort by Start before calling Restrict with lf_GetRecurrenceWindow.
' gf_GetAppointment, gf_GetTask and gf_GetContact return an existing item found by OUTLOOKID or
' add a new one tagged Type=New and ArchiOS=NEW. gf_CreateAppointment and gf_CreateTask then fill
' that item, save it and return its EntryID.
Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' All members are Shared and the class declares no fields, so each call fetches the Outlook
''' application and its folder again and shares no state with other calls.
''' </summary>
Public Class clsOutlookHelper
    Inherits clsAOGeneral
    ''' <summary>
    ''' Collects OUTLOOKID values from the archive folder for itemtype. Mail is kept one level
    ''' deeper, in the child folders of each mail-type subfolder. Returns Nothing when the folder
    ''' is missing.
    ''' </summary>
    Public Shared Function gf_GetSynedIDlist(ByVal itemtype As Outlook.OlItemType) As List(Of String)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        ' Item types other than the four cases leave lo_Fldr at Nothing, so the check after End
        ' Select returns Nothing for them.
        Select Case itemtype
            Case Outlook.OlItemType.olAppointmentItem 'Appointment with Contacts and Companies
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            Case Outlook.OlItemType.olContactItem 'Contact
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            Case Outlook.OlItemType.olTaskItem
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
            Case Outlook.OlItemType.olMailItem
                Dim ll_syncitem As List(Of String)
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
                If lo_Fldr Is Nothing Then Return Nothing
                Dim alloutlookids As New List(Of String)
                ' Only mail-type subfolders are walked, and for each one only its direct child
                ' folders are read, never the subfolder's own items.
                For Each lo_Email As Outlook.MAPIFolder In lo_Fldr.Folders
                    ' Subfolders of other item types are skipped.
                    If lo_Email.DefaultItemType = Outlook.OlItemType.olMailItem Then
                        For Each rcd As Outlook.MAPIFolder In lo_Email.Folders
                            ' Items without an OUTLOOKID property are dropped. Convert.ToString
                            ' turns a property whose value is Nothing into an empty string, so the
                            ' list can hold "" entries.
                            ll_syncitem = (From cnt In rcd.Items Where Not cnt.UserProperties("OUTLOOKID") Is Nothing Select Convert.ToString(cnt.UserProperties("OUTLOOKID").value)).ToList
                            If Not ll_syncitem Is Nothing AndAlso ll_syncitem.Count > 0 Then

                                alloutlookids.AddRange(ll_syncitem)

                            End If

                        Next
                    End If
                Next
                ' When the archive folder exists but holds no tagged mail, the result is an empty
                ' list rather than Nothing, so callers can tell the two cases apart.
                Return alloutlookids
        End Select
        If lo_Fldr Is Nothing Then Return Nothing
        Dim ll_List As List(Of String)
        ' Only the folder's own items are read for appointments, contacts and tasks. Subfolders
        ' are not searched, and recurring series are not expanded here.
        ll_List = (From cnt In lo_Fldr.Items Where Not cnt.UserProperties("OUTLOOKID") Is Nothing Select Convert.ToString(cnt.UserProperties("OUTLOOKID").value)).ToList
        Return ll_List
    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object: the first item in the type's archive
    ''' folder whose OUTLOOKID equals Outlooid, or Nothing when the folder or a match is missing.
    ''' The equality is a late-bound comparison of the property value with the string.
    ''' </summary>
    Public Shared Function gf_GetOutlookItemByUserProperitID(ByVal itemtype As Outlook.OlItemType, ByVal Outlooid As String)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        Select Case itemtype
            Case Outlook.OlItemType.olAppointmentItem 'Appointment with Contacts and Companies
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            Case Outlook.OlItemType.olContactItem 'Contact
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            Case Outlook.OlItemType.olTaskItem
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
            Case Outlook.OlItemType.olMailItem
                lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
                If lo_Fldr Is Nothing Then Return Nothing
                Dim lo_object
                For Each lo_Email As Outlook.MAPIFolder In lo_Fldr.Folders
                    If lo_Email.DefaultItemType = Outlook.OlItemType.olMailItem Then
                        For Each rcd As Outlook.MAPIFolder In lo_Email.Folders
                            ' DefaultIfEmpty.First yields Nothing when this child folder has no
                            ' match, so the search moves on to the next child folder.
                            lo_object = (From cnt In rcd.Items Where Not cnt.UserProperties("OUTLOOKID") Is Nothing AndAlso cnt.UserProperties("OUTLOOKID").value = Outlooid Select cnt).DefaultIfEmpty.First
                            Dim ll_Mail As Outlook.MailItem
                            ' Assigning to a MailItem throws when the match is some other item
                            ' class. The Catch then jumps past the remaining child folders of this
                            ' mail-type subfolder and carries on with the next subfolder.
                            Try
                                ll_Mail = lo_object
                            Catch ex As Exception
                                GoTo skipstatement
                            End Try

                            ' The first match found in folder enumeration order is returned. A
                            ' Nothing result falls through to the next child folder.
                            If Not lo_object Is Nothing Then
                                Return lo_object
                            End If
                        Next

                    End If
skipstatement:
                Next
                ' Reached only when no child folder of any mail-type subfolder holds the id.
                Return Nothing

        End Select
        If lo_Fldr Is Nothing Then Return Nothing
        Return (From cnt In lo_Fldr.Items Where Not cnt.UserProperties("OUTLOOKID") Is Nothing AndAlso cnt.UserProperties("OUTLOOKID").value = Outlooid Select cnt).DefaultIfEmpty.First

    End Function
    ''' <summary>
    ''' Returns the earliest occurrence in the recurrence window whose PropertyName user property
    ''' equals Outlooid, or Nothing when there is none. Individual occurrences are searched, not
    ''' series masters.
    ''' </summary>
    Public Shared Function gf_GetReccuringInstanceByID(ByVal Outlooid As String, ByVal PropertyName As String) As Outlook.AppointmentItem
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim aptitem = lo_Fldr.Items
        ' Outlook only expands recurring series into their occurrences when IncludeRecurrences is
        ' set and the items are sorted by Start. Restrict must come after both, so this order of
        ' the three steps cannot change.
        aptitem.IncludeRecurrences = True
        aptitem.Sort("[Start]")
        aptitem = aptitem.Restrict(lf_GetRecurrenceWindow())
        Return (From lst In aptitem Where lst.UserProperties(PropertyName).value = Outlooid Select CType(lst, Outlook.AppointmentItem)).DefaultIfEmpty.First
    End Function
    ''' <summary>
    ''' Same search as gf_GetReccuringInstanceByID, plus a condition on the calendar date of
    ''' LastModificationTime. For example, aptdate 5 March 10:00 matches an occurrence changed at
    ''' 23:59 that day, because both sides drop the time.
    ''' </summary>
    Public Shared Function gf_GetReccuringInstanceByDate(ByVal PropertyName As String, ByVal Outlooid As String, ByVal aptdate As DateTime) As Outlook.AppointmentItem
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim aptitem = lo_Fldr.Items
        aptitem.IncludeRecurrences = True
        aptitem.Sort("[Start]")
        aptitem = aptitem.Restrict(lf_GetRecurrenceWindow())
        Return (From lst In aptitem Where lst.UserProperties(PropertyName).value = Outlooid AndAlso lst.LastModificationTime.Date = aptdate.Date Select CType(lst, Outlook.AppointmentItem)).DefaultIfEmpty.First
    End Function
    ''' <summary>
    ''' Returns the latest LastModificationTime among matching occurrences in the window. The
    ''' selected values are Objects, so Max on no matches gives Nothing, which becomes the default
    ''' DateTime on return.
    ''' </summary>
    Public Shared Function gf_GetRecLastModifyDate(ByVal PropertyName As String, ByVal Outlooid As String) As DateTime
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim aptitem = lo_Fldr.Items
        aptitem.IncludeRecurrences = True
        aptitem.Sort("[Start]")
        aptitem = aptitem.Restrict(lf_GetRecurrenceWindow())
        Return (From lst In aptitem Where lst.UserProperties(PropertyName).value = Outlooid Select lst.LastModificationTime).Max
    End Function
    ''' <summary>
    ''' Returns every occurrence in the window whose PropertyName value equals Outlooid, as an empty
    ''' list when none match.
    ''' </summary>
    Public Shared Function gf_GetRecLastAptlistByMAsreID(ByVal PropertyName As String, ByVal Outlooid As String) As List(Of Outlook.AppointmentItem)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim aptitem = lo_Fldr.Items
        aptitem.IncludeRecurrences = True
        aptitem.Sort("[Start]")
        aptitem = aptitem.Restrict(lf_GetRecurrenceWindow())
        Return (From lst In aptitem Where lst.UserProperties(PropertyName).value = Outlooid Select CType(lst, Outlook.AppointmentItem)).ToList()
    End Function
    ''' <summary>
    ''' Fills the ByRef outputs from one contacts folder in a single call: the total count, the
    ''' contacts that are new to the caller, the ArchiIDs of all tagged contacts and the ArchiIDs of
    ''' those changed since syncstartDate.
    ''' </summary>
    Public Shared Sub gf_OutlookContactParameters(ByRef outlookmodifiedrecordids As String(), ByRef totalcontacts As Long, ByRef noofnewcontact As Long, ByVal aocontactidlist As String, ByRef newcontactlist As List(Of Outlook.ContactItem), ByRef outlookIdlist As String(), ByVal syncstartDate As DateTime)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
        ' Without an archive contacts folder, the default Outlook Contacts folder is read instead.
        If lo_Fldr Is Nothing Then lo_Fldr = lo_mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)

        Long.TryParse(lo_Fldr.Items.Count, totalcontacts)
        ' aocontactidlist is a single String, so Contains is a substring test. With "AB,CD" an
        ' EntryID of "CD" counts as known, and so would "B,C".
        newcontactlist = (From lst In lo_Fldr.Items Where Not aocontactidlist.Contains(lst.EntryID) Select CType(lst, Outlook.ContactItem)).ToList ' New outlook contact list for syncing all ids
        Long.TryParse(newcontactlist.Count, noofnewcontact)
        ' Only contacts that carry both a Type and an ArchiID property are counted as synced.
        ' Their ArchiID values are returned as strings.
        outlookIdlist = (From lst In lo_Fldr.Items Where Not lst.UserProperties("Type") Is Nothing AndAlso Not lst.UserProperties("ArchiID") Is Nothing Select CStr(lst.UserProperties("ArchiID").Value)).ToArray
        ' Same set as outlookIdlist, narrowed to contacts whose full last-modified timestamp, time
        ' included, is at or after syncstartDate.
        outlookmodifiedrecordids = (From lst In lo_Fldr.Items Where Not lst.UserProperties("Type") Is Nothing AndAlso Not lst.UserProperties("ArchiID") Is Nothing AndAlso lst.LastModificationTime >= syncstartDate Select CStr(lst.UserProperties("ArchiID").Value)).ToArray

    End Sub
    ''' <summary>
    ''' Collects mail items to sync from every child folder of every mail-type subfolder, reporting
    ''' progress once per mail-type subfolder.
    ''' </summary>
    Public Shared Function gf_GetAllEmails(ByVal syncdate As DateTime, ByVal outlooksyncid As List(Of String)) As List(Of Object)
        Dim ls_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim ll_mailsyncitem As New List(Of Object)

        Dim lo_temp As List(Of Object)
        Dim cnt As Long = 1
        For Each lo_Email As Outlook.MAPIFolder In ls_archifolder.Folders
            If lo_Email.DefaultItemType = Outlook.OlItemType.olMailItem Then
                ' The progress callback gets a message, the number of mail-type subfolders
                ' (counted again on each pass) and the 1-based position of the current one. With 3
                ' such folders it is called with 1, 2 and 3.
                AOOutlookSyncInPrograss.Invoke("checking new emails", (From lo_Fldr As Outlook.MAPIFolder In ls_archifolder.Folders Where lo_Fldr.DefaultItemType = Outlook.OlItemType.olMailItem).Count, cnt)
                cnt += 1
                For Each rcd As Outlook.MAPIFolder In lo_Email.Folders
                    ' An item is kept when its OUTLOOKID is non-empty and not in outlooksyncid,
                    ' when it has no OUTLOOKID at all, or when it changed on or after syncdate.
                    ' The last test compares midnight of the change date with syncdate: with
                    ' syncdate 5 May 10:00, a change at 15:00 on 5 May gives 5 May 00:00 and is
                    ' not kept by that test.
                    lo_temp = (From ml In rcd.Items Where (ml.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(ml.UserProperties("OUTLOOKID").Value.ToString) AndAlso Not outlooksyncid.Contains(ml.UserProperties("OUTLOOKID").Value.ToString)) OrElse ml.UserProperties("OUTLOOKID") Is Nothing OrElse ml.LastModificationTime.Date >= syncdate Select ml).ToList
                    If Not lo_temp Is Nothing AndAlso lo_temp.Count > 0 Then

                        ll_mailsyncitem.AddRange(lo_temp)

                    End If

                Next
            End If
        Next
        Return ll_mailsyncitem
    End Function
    ''' <summary>
    ''' Builds one clsEmailSyncHelper for each child folder of a mail-type subfolder that has items
    ''' changed after the filter date. Each helper records the subfolder name, the child folder name
    ''' and the filtered items.
    ''' </summary>
    Public Shared Function gf_GetEmailSyncHelperCollection(ByVal syncdate As DateTime) As List(Of clsEmailSyncHelper)
        Dim ls_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim ll_syncitem As New List(Of clsEmailSyncHelper)
        'https://msdn.microsoft.com/en-us/library/cc513841%28v=office.12%29.aspx
        Dim lo_items As Outlook.Items
        Dim cnt As Long = 1
        Dim lo_parent As clsEmailSyncHelper = Nothing
        ' Restrict needs a date literal in the user's short date form. It has no time, so the filter
        ' compares against midnight of syncdate and also keeps items changed later that same day.
        Dim ls_filter As String = "[LastModificationTime] > '" & syncdate.ToShortDateString() & "'"
        For Each ln_Email As Outlook.MAPIFolder In ls_archifolder.Folders
            If ln_Email.DefaultItemType = Outlook.OlItemType.olMailItem Then
                AOOutlookSyncInPrograss.Invoke("checking new emails", (From lo_Fldr As Outlook.MAPIFolder In ls_archifolder.Folders Where lo_Fldr.DefaultItemType = Outlook.OlItemType.olMailItem).Count, cnt)
                cnt += 1
                For Each lo_child As Outlook.MAPIFolder In ln_Email.Folders
                    ' Empty child folders are skipped before Restrict is called on them.
                    If lo_child.Items.Count > 0 Then

                        ' The Items collection returned by Restrict is stored in the helper
                        ' itself, not a list built from it.
                        lo_items = lo_child.Items.Restrict(ls_filter)
                        If lo_items.Count > 0 Then
                            ' A helper is added only when the filter leaves at least one item, so
                            ' child folders with nothing new produce no entry.
                            lo_parent = New clsEmailSyncHelper
                            lo_parent.BaseFolder = ln_Email.Name
                            lo_parent.EmailParentFolder = lo_child.Name
                            lo_parent.EamilCollection = lo_items
                            ll_syncitem.Add(lo_parent)

                        End If
                    End If


                Next
            End If
        Next
        Return ll_syncitem
    End Function
    ''' <summary>
    ''' Reads one of Outlook's default folders, not an archive folder. OfType keeps only ContactItem
    ''' entries, so distribution lists are dropped, and a folder of another kind yields an empty
    ''' list.
    ''' </summary>
    Public Shared Function gf_GetFolderItems(ByVal _folder As Outlook.OlDefaultFolders) As List(Of Outlook.ContactItem)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = lo_mapi.GetDefaultFolder(_folder)
        Return lo_Fldr.Items.OfType(Of Outlook.ContactItem)().ToList()
    End Function
    ''' <summary>
    ''' Returns the earliest occurrence by Start in the recurrence window whose MASTEROUTLOOKID text
    ''' equals recID, or Nothing. The default Calendar is used when there is no archive appointment
    ''' folder.
    ''' </summary>
    Public Shared Function gf_ReccuringMasterAppointment(ByVal recID As String) As Outlook.AppointmentItem
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If lo_Fldr Is Nothing Then lo_Fldr = lo_mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Dim lo_Items = lo_Fldr.Items
        lo_Items.IncludeRecurrences = True
        lo_Items.Sort("[Start]")
        lo_Items = lo_Items.Restrict(lf_GetRecurrenceWindow())
        Return (From lst In lo_Items Where lst.UserProperties("MASTEROUTLOOKID") IsNot Nothing AndAlso lst.UserProperties("MASTEROUTLOOKID").Value.ToString = recID Order By lst.Start Select CType(lst, Outlook.AppointmentItem)).DefaultIfEmpty.First()

    End Function
    ''' <summary>
    ''' Returns the occurrences of one series. Series with no end date are matched by EntryID and
    ''' bounded by startdate and enddate. Other series are matched on MASTEROUTLOOKID against
    ''' masterEntryID. MasteApt is used only to choose between the two ways.
    ''' </summary>
    Public Shared Function gf_GetRecurringAppointmentList(ByVal MasteApt As Outlook.AppointmentItem, ByVal masterEntryID As String, ByVal startdate As DateTime, ByVal enddate As DateTime) As List(Of Outlook.AppointmentItem)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If lo_Fldr Is Nothing Then lo_Fldr = lo_mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Dim lo_Items = lo_Fldr.Items
        lo_Items.IncludeRecurrences = True
        lo_Items.Sort("[Start]")
        lo_Items = lo_Items.Restrict(lf_GetRecurrenceWindow())
        Dim aptitem As New List(Of Outlook.AppointmentItem)
        If MasteApt.GetRecurrencePattern.NoEndDate Then
            ' The occurrences of an endless series stop at lf_GetRecurrenceWindow, and the loop
            ' ends at the first item starting after enddate. That relies on the Sort by Start above.
            For i As Integer = 1 To lo_Items.Count
                ' Items is indexed from 1. With startdate 1 March and enddate 31 March, a 20
                ' February match is skipped, a 15 March match is added, and the first item
                ' starting after 31 March ends the loop whatever its EntryID.
                If lo_Items.Item(i).EntryID = masterEntryID AndAlso lo_Items.Item(i).Start >= startdate AndAlso lo_Items.Item(i).Start <= enddate Then
                    aptitem.Add(lo_Items.Item(i))
                ElseIf lo_Items.Item(i).Start > enddate Then
                    Exit For
                End If
            Next
        Else
            ' This branch applies no startdate or enddate bound. It keeps every occurrence in the
            ' recurrence window tagged with the master's id, in Start order.
            aptitem = (From lst In lo_Items Where lst.UserProperties("MASTEROUTLOOKID") IsNot Nothing AndAlso lst.UserProperties("MASTEROUTLOOKID").Value.ToString = masterEntryID Order By lst.Start Select CType(lst, Outlook.AppointmentItem)).ToList
        End If

        Return aptitem

    End Function
    ''' <summary>
    ''' Returns all occurrences in the recurrence window whose eventRecurrenceid equals rec_id, in
    ''' Start order. The comparison is late-bound on the property value.
    ''' </summary>
    Public Shared Function gf_GetIndvidaulRecurringAppointmentList(ByVal rec_id As String) As List(Of Outlook.AppointmentItem)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If lo_Fldr Is Nothing Then lo_Fldr = lo_mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Dim lo_Items = lo_Fldr.Items
        lo_Items.IncludeRecurrences = True
        lo_Items.Sort("[Start]")
        lo_Items = lo_Items.Restrict(lf_GetRecurrenceWindow())
        Dim ao_list As List(Of Outlook.AppointmentItem) = (From lst In lo_Items Where lst.UserProperties("eventRecurrenceid") IsNot Nothing AndAlso lst.UserProperties("eventRecurrenceid").Value = rec_id Order By lst.Start Select CType(lst, Outlook.AppointmentItem)).ToList()
        Return ao_list
    End Function
    ''' <summary>
    ''' No IncludeRecurrences here, so each series appears once, as stored. AndAlso binds tighter
    ''' than OrElse. An item is returned when it lacks OUTLOOKID, or when it lacks Type and its
    ''' EntryID is in Outlooksycnid.
    ''' </summary>
    Public Shared Function gf_GetNewAppointments(ByVal Outlooksycnid As List(Of String)) As List(Of Outlook.AppointmentItem)
        Dim lo_Fldr As Outlook.MAPIFolder
        Dim lo_app As Outlook.Application = gf_OutLookApplication()
        Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If lo_Fldr Is Nothing Then lo_Fldr = lo_mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        Return (From lst In lo_Fldr.Items Where lst.UserProperties("OUTLOOKID") Is Nothing OrElse lst.UserProperties("Type") Is Nothing AndAlso Outlooksycnid.Contains(lst.EntryID) Order By lst.Start Select CType(lst, Outlook.AppointmentItem)).ToList
    End Function
    Public Shared Function gf_GetAllAppointmentsExcept(ByVal ls_id As String) As List(Of Outlook.AppointmentItem)
        Dim ls_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim ll_temp As New List(Of Outlook.AppointmentItem)
        ' Every item in the archive appointment folder is scanned; recurring series are not
        ' expanded.
        For Each apt As Outlook.AppointmentItem In ls_archifolder.Items
            ' ls_id lists the ids joined by ",", e.g. "12,130". Appointments without ArchiID are
            ' never returned.
            If Not apt.UserProperties("ArchiID") Is Nothing AndAlso Not ls_id.Split(","c).Contains(apt.UserProperties("ArchiID").Value.ToString) Then

                ' The Split list is matched on whole values, unlike a substring test. With ls_id
                ' "12,130", an appointment with ArchiID "13" is not in the list and is added.
                ll_temp.Add(apt)
            End If
        Next
        Return ll_temp

    End Function
    ''' <summary>
    ''' Returns Nothing for a task that does not recur. Otherwise it returns the recurring tasks
    ''' whose StartDate lies in the pattern's date range.
    ''' </summary>
    Public Shared Function gf_GetReccuringTasks(ByVal lo_masterTask As Outlook.TaskItem) As List(Of Outlook.TaskItem)
        'CRID =50000019
        Dim lo_Fldr As Outlook.MAPIFolder
        If Not lo_masterTask.IsRecurring Then Return Nothing

        Dim lo_recpattern As Outlook.RecurrencePattern = lo_masterTask.GetRecurrencePattern
        Dim ls_start As DateTime = lo_recpattern.PatternStartDate
        ' Endless patterns are cut off one month from now. A pattern starting 1 January, read on
        ' 10 May, gives a window from 1 January to 10 June at the current time of day.
        Dim ls_end As DateTime = DateTime.Now.AddMonths(1)
        If Not lo_recpattern.NoEndDate Then
            ls_end = lo_recpattern.PatternEndDate
        End If
        ' The DateTime values are joined into the filter text through their current-culture string
        ' form, so the literal follows the user's date and time format.
        Dim ls_strfilter As String = "([StartDate] >= '" & ls_start
        ls_strfilter &= "' And [StartDate] <= '" & ls_end & "'"
        ls_strfilter &= ")"
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
        Dim lo_itms = lo_Fldr.Items
        lo_itms.IncludeRecurrences = True
        lo_itms.Sort("[StartDate]")

        ' The filter uses only the window and IsRecurring, so recurring tasks from any series in
        ' the window are returned, not only those of lo_masterTask.
        Return (From lst In lo_itms.Restrict(ls_strfilter) Where lst.IsRecurring Select CType(lst, Outlook.TaskItem)).ToList
    End Function
    ''' <summary>
    ''' Appointment form of gf_GetReccuringTasks. It uses the same window rule, one month ahead for
    ''' endless patterns, filters on Start, and returns Nothing when the item does not recur.
    ''' </summary>
    Public Shared Function gf_GetReccuringAppointmentItems(ByVal lo_masterTask As Outlook.AppointmentItem) As List(Of Outlook.AppointmentItem)
        'CRID =50000019
        Dim lo_Fldr As Outlook.MAPIFolder
        If Not lo_masterTask.IsRecurring Then Return Nothing

        Dim lo_recpattern As Outlook.RecurrencePattern = lo_masterTask.GetRecurrencePattern
        Dim ls_start As DateTime = lo_recpattern.PatternStartDate
        Dim ls_end As DateTime = DateTime.Now.AddMonths(1)
        If Not lo_recpattern.NoEndDate Then
            ls_end = lo_recpattern.PatternEndDate
        End If
        Dim ls_strfilter As String = "([Start] >= '" & ls_start
        ls_strfilter &= "' And [Start] <= '" & ls_end & "'"
        ls_strfilter &= ")"
        lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim lo_itms = lo_Fldr.Items
        lo_itms.IncludeRecurrences = True
        lo_itms.Sort("[Start]")

        ' TaskItem entries are left out, and every other item in the filtered window is cast to
        ' AppointmentItem, with recurring series expanded into occurrences.
        Return (From lst In lo_itms.Restrict(ls_strfilter) Where Not TypeOf (lst) Is Outlook.TaskItem Select CType(lst, Outlook.AppointmentItem)).ToList
    End Function
    ''' <summary>
    ''' Creates and saves a contact from the given fields, tags it with ArchiID, moves it into the
    ''' archive contacts folder when one exists, and returns its EntryID.
    ''' </summary>
    Public Shared Function gf_CreateContact(ByVal contact_id As Integer, ByVal first_name As String, ByVal middle_initial As String, ByVal last_name As String, ByVal name_suffix As String, _
                                     ByVal company_name As String, ByVal job_title As String, _
                                     ByVal comments As String, ByVal create_date As DateTime, ByVal created_by_id As Integer, ByVal contact_type As String, ByVal la_contactaddress As gAddress?) As String
        Try
            Dim app As Outlook.Application = gf_OutLookApplication()
            Dim new_contact As Outlook.ContactItem = app.CreateItem(Outlook.OlItemType.olContactItem)
            With new_contact
                .CustomerID = contact_id.ToString
                .FirstName = first_name
                .MiddleName = middle_initial
                .LastName = last_name
                .Suffix = name_suffix
                .CompanyName = company_name
                .Profession = contact_type
                .JobTitle = job_title
                ' With no address given, none of the business address, phone, web or e-mail fields
                ' are set.
                If la_contactaddress Is Nothing Then

                Else
                    .BusinessAddressStreet = la_contactaddress.Value.ls_address1
                    ' BusinessAddress gets only the street line, the same value as
                    ' BusinessAddressStreet.
                    .BusinessAddress = la_contactaddress.Value.ls_address1
                    .BusinessAddressCity = la_contactaddress.Value.ls_city
                    .BusinessAddressCountry = la_contactaddress.Value.ls_country
                    .BusinessAddressPostalCode = la_contactaddress.Value.ls_zip
                    .BusinessAddressState = la_contactaddress.Value.ls_state
                    .BusinessFaxNumber = la_contactaddress.Value.ls_FaxNo
                    .BusinessHomePage = la_contactaddress.Value.ls_WebPage
                    .BusinessTelephoneNumber = la_contactaddress.Value.ls_PhoneNO
                    .MobileTelephoneNumber = la_contactaddress.Value.ls_Cellur
                    .Email1Address = la_contactaddress.Value.ls_Email
                    .Title = la_contactaddress.Value.ls_Title

                End If
                .Body = comments
                ' The third argument False keeps the property out of the folder's fields.
                With .UserProperties.Add("ArchiID", Outlook.OlUserPropertyType.olText, False)
                    ' ArchiID holds contact_id, the same number written to CustomerID as text.
                    .Value = contact_id
                End With


            End With
            ' The item must be saved before Move. Move returns the item in its new folder, and the
            ' EntryID is read from that returned object.
            new_contact.Save()
            Dim ao_fldr As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            If Not ao_fldr Is Nothing Then
                new_contact = new_contact.Move(ao_fldr)
            End If
            Return new_contact.EntryID
        Catch ex As ExecutionEngineException
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Sets the same fields as gf_CreateContact, except that the mobile number and ArchiID are left
    ''' untouched. As on creation, Body is replaced with or without an address.
    ''' </summary>
    Public Shared Sub gf_UpdateContact(ByRef _contact As Outlook.ContactItem, ByVal contact_id As Integer, ByVal first_name As String, ByVal middle_initial As String, ByVal last_name As String, ByVal name_suffix As String, _
                                    ByVal company_name As String, ByVal job_title As String, _
                                    ByVal comments As String, ByVal create_date As DateTime, ByVal created_by_id As Integer, ByVal contact_type As String, ByVal la_contactaddress As gAddress?)
        ' The changes are made on the caller's item and saved in place. The item is not moved, so
        ' it stays in whatever folder holds it.
        Try
            With _contact
                .CustomerID = contact_id.ToString
                .FirstName = first_name
                .MiddleName = middle_initial
                .LastName = last_name
                .Suffix = name_suffix
                .CompanyName = company_name
                .Profession = contact_type
                .JobTitle = job_title
                ' When no address is given, the contact keeps its previous business address,
                ' phone, web and e-mail values.
                If la_contactaddress Is Nothing Then

                Else
                    .BusinessAddressStreet = la_contactaddress.Value.ls_address1
                    .BusinessAddress = la_contactaddress.Value.ls_address1
                    .BusinessAddressCity = la_contactaddress.Value.ls_city
                    .BusinessAddressCountry = la_contactaddress.Value.ls_country
                    .BusinessAddressPostalCode = la_contactaddress.Value.ls_zip
                    .BusinessAddressState = la_contactaddress.Value.ls_state
                    .BusinessFaxNumber = la_contactaddress.Value.ls_FaxNo
                    .BusinessHomePage = la_contactaddress.Value.ls_WebPage
                    .BusinessTelephoneNumber = la_contactaddress.Value.ls_PhoneNO
                    .Email1Address = la_contactaddress.Value.ls_Email
                    .Title = la_contactaddress.Value.ls_Title
                End If
                .Body = comments

            End With
            _contact.Save()

        Catch ex As ExecutionEngineException
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Updates the appointment tagged with OUTLOOKID li_eventID, or a newly added one when there is
    ''' none. It saves the item and returns its EntryID.
    ''' </summary>
    Public Shared Function gf_CreateAppointment(ByVal lb_alldayevent As String, ByVal li_duration As String, ByVal ld_startdatetime As DateTime, _
                                 ByVal ld_enddatetime As DateTime?, ByVal ls_subject As String, ByVal ls_description As String, ByVal ls_eventattendee As String, ByVal li_eventID As String) As String
        Dim lo_apptitem As Outlook.AppointmentItem = gf_GetAppointment(li_eventID)
        With lo_apptitem
            .Subject = ls_subject
            .Body = ls_description
            .Start = ld_startdatetime
            ' End is set only when it is later than Start. Otherwise Outlook keeps the end it has
            ' for the item.
            If ld_enddatetime IsNot Nothing AndAlso ld_enddatetime > ld_startdatetime Then
                .End = ld_enddatetime
            End If
            If Not String.IsNullOrEmpty(lb_alldayevent) Then
                ' Val reads the leading number, so "1" sets an all-day event, while "0" or
                ' non-numeric text clears it.
                .AllDayEvent = If(Val(lb_alldayevent) > 0, True, False)
            End If
            If Not String.IsNullOrEmpty(li_duration) Then
                ' li_duration is read as hours and stored as minutes: "1.5" gives 90. It is set
                ' after End, so a given duration decides the final end time.
                .Duration = CType(Val(li_duration) * 60, Integer)
            End If
            .OptionalAttendees = ls_eventattendee
            .ReminderSet = False

        End With
        lo_apptitem.Save()
        Return lo_apptitem.EntryID
    End Function
    ''' <summary>
    ''' Fills the task tagged with OUTLOOKID li_eventID, or a newly added task from gf_GetTask. It
    ''' saves the item and returns its EntryID.
    ''' </summary>
    Public Shared Function gf_CreateTask(ByVal ls_subject As String, ByVal ls_description As String, ByVal ld_startdatetime As DateTime, _
                                  ByVal lb_statuscomleted As Boolean, ByVal ld_enddatetime As DateTime?, ByVal ls_owner As String, ByVal ls_attendee As String, ByVal li_eventID As String) As String
        Dim lo_taskitem As Outlook.TaskItem = gf_GetTask(li_eventID)
        With lo_taskitem
            .Subject = ls_subject
            .Body = ls_description
            .StartDate = ld_startdatetime
            If lb_statuscomleted Then
                .Status = Outlook.OlTaskStatus.olTaskComplete
            Else
                .Status = Outlook.OlTaskStatus.olTaskInProgress
            End If
            ' A due date is written only for completed tasks whose end is after their start.
            ' In-progress tasks keep the due date they had.
            If .Status = Outlook.OlTaskStatus.olTaskComplete AndAlso ld_enddatetime IsNot Nothing AndAlso ld_enddatetime > ld_startdatetime Then
                .DueDate = ld_enddatetime
            End If

            .Owner = ls_owner
            .ContactNames = ls_attendee

        End With
        lo_taskitem.Save()
        Return lo_taskitem.EntryID
    End Function
    ''' <summary>
    ''' Scans the archive folder of the given type for an item whose ArchiID text equals ls_item_id.
    ''' An empty id, another item type or any exception during the scan yields False.
    ''' </summary>
    Public Shared Function gf_ItemsExists(ByVal ls_item_id As String, ByVal li_itemtype As Outlook.OlItemType) As Boolean
        Try
            If String.IsNullOrEmpty(ls_item_id) Then Return False
            Dim lo_Fldr As Outlook.MAPIFolder
            Dim lo_app As Outlook.Application = gf_OutLookApplication()
            Dim lo_mapi As Outlook.NameSpace = lo_app.GetNamespace("mapi")
            lo_Fldr = Nothing
            Select Case li_itemtype
                Case Outlook.OlItemType.olAppointmentItem
                    lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
                    For Each lo_apt As Outlook.AppointmentItem In lo_Fldr.Items
                        If Not lo_apt.UserProperties("ArchiID") Is Nothing AndAlso lo_apt.UserProperties("ArchiID").Value.ToString = ls_item_id Then
                            Return True
                        End If
                    Next
                Case Outlook.OlItemType.olTaskItem
                    lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
                    For Each lo_task As Outlook.TaskItem In lo_Fldr.Items
                        If Not lo_task.UserProperties("ArchiID") Is Nothing AndAlso lo_task.UserProperties("ArchiID").Value.ToString = ls_item_id Then
                            Return True
                        End If
                    Next
                Case Outlook.OlItemType.olContactItem
                    lo_Fldr = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
                    For Each lo_contact As Outlook.ContactItem In lo_Fldr.Items
                        If Not lo_contact.UserProperties("ArchiID") Is Nothing AndAlso lo_contact.UserProperties("ArchiID").Value.ToString = ls_item_id Then
                            Return True
                        End If
                    Next
            End Select
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds a contact by OUTLOOKID in the archive contacts folder, or adds a new one there. The
    ''' new contact is tagged Type=New, OUTLOOKID and ArchiOS=NEW, and it is not saved here.
    ''' </summary>
    Public Shared Function gf_GetContact(ByVal outlookid As String) As Outlook.ContactItem
        Dim ao_fldr As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
        Dim la_contact As Outlook.ContactItem
        If Not String.IsNullOrEmpty(outlookid) Then
            For Each lo_contact As Outlook.ContactItem In ao_fldr.Items
                If Not lo_contact.UserProperties("OUTLOOKID") Is Nothing AndAlso lo_contact.UserProperties("OUTLOOKID").Value.ToString = outlookid Then
                    la_contact = lo_contact
                    Return la_contact
                End If
            Next
        End If
        ' An empty or Nothing outlookid always reaches this line, so each such call adds another
        ' new contact.
        la_contact = ao_fldr.Items.Add(Outlook.OlItemType.olContactItem)
        lf_SetObjectProperties(la_contact, "Type", "New")
        lf_SetObjectProperties(la_contact, "OUTLOOKID", outlookid)
        lf_SetObjectProperties(la_contact, "ArchiOS", "NEW")
        Return la_contact
    End Function
    ''' <summary>
    ''' Same find-or-add rule as gf_GetContact for appointments. The LINQ query has no Select, so it
    ''' yields the matching items themselves, and DefaultIfEmpty.First gives Nothing when none
    ''' match.
    ''' </summary>
    Public Shared Function gf_GetAppointment(ByVal outlookid As String) As Outlook.AppointmentItem
        Dim ao_fldr As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim la_apt As Outlook.AppointmentItem = Nothing
        If Not String.IsNullOrEmpty(outlookid) Then
            la_apt = (From itm In ao_fldr.Items Where itm.UserProperties("OUTLOOKID") IsNot Nothing AndAlso itm.UserProperties("OUTLOOKID").Value.ToString = outlookid).DefaultIfEmpty.First
        End If
        If Not la_apt Is Nothing Then Return la_apt
        la_apt = ao_fldr.Items.Add(Outlook.OlItemType.olAppointmentItem)
        lf_SetObjectProperties(la_apt, "Type", "New")
        lf_SetObjectProperties(la_apt, "OUTLOOKID", outlookid)
        lf_SetObjectProperties(la_apt, "ArchiOS", "NEW")
        Return la_apt
    End Function
    ''' <summary>
    ''' Same find-or-add rule for tasks, except that a new task gets only the Type and ArchiOS tags,
    ''' not OUTLOOKID.
    ''' </summary>
    Public Shared Function gf_GetTask(ByVal outlookid As String) As Outlook.TaskItem
        Dim ao_fldr As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
        Dim la_task As Outlook.TaskItem
        If Not String.IsNullOrEmpty(outlookid) Then
            For Each lo_task As Outlook.TaskItem In ao_fldr.Items
                If Not lo_task.UserProperties("OUTLOOKID") Is Nothing AndAlso lo_task.UserProperties("OUTLOOKID").Value.ToString = outlookid Then
                    la_task = lo_task
                    Return la_task
                End If
            Next
        End If
        la_task = ao_fldr.Items.Add(Outlook.OlItemType.olTaskItem)
        lf_SetObjectProperties(la_task, "Type", "New")

        lf_SetObjectProperties(la_task, "ArchiOS", "NEW")


        Return la_task
    End Function
    ''' <summary>
    ''' Opens the Outlook window of the first contact whose ArchiID text equals ls_contactID and
    ''' brings it to the front. Returns False when none is found. The default Contacts folder is
    ''' searched when there is no archive folder.
    ''' </summary>
    Public Shared Function gf_ShowContactDetailByArchiContactID(ByVal ls_contactID As String) As Boolean
        Dim ao_App As Outlook.Application = gf_OutLookApplication()
        Dim ao_Ns As Outlook.NameSpace = ao_App.GetNamespace("mapi")
        Dim ao_Items As Outlook.Items
        Dim ao_fld As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
        ao_Items = Nothing
        If ao_fld Is Nothing Then
            ao_Items = ao_Ns.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Items
        Else

            ao_Items = ao_fld.Items
        End If
        For Each ao_contact As Outlook.ContactItem In ao_Items
            If Not ao_contact.UserProperties("ArchiID") Is Nothing AndAlso ao_contact.UserProperties("ArchiID").Value.ToString = ls_contactID Then
                ao_contact.GetInspector.Activate()
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Looks in the folder that clsEmail.gf_GetMailFolder gives for the id. The item whose ArchiID
    ''' equals the Guid's default string form, lowercase with hyphens, is opened in its window.
    ''' </summary>
    Public Shared Function gf_ShowEmailDetailByID(ByVal ls_EmailID As Guid) As Boolean
        Dim ao_fld As Outlook.MAPIFolder
        Dim ao_mail As Outlook.MailItem = Nothing
        Dim pstPath As String = String.Empty
        Dim la_id As Guid = ls_EmailID
        Dim lo_object
        ao_fld = clsEmail.gf_GetMailFolder(la_id, pstPath, False)
        For Each lo_mail In ao_fld.Items
            lo_object = lo_mail
            ' Each item is assigned late-bound to a MailItem variable before its ArchiID is read.
            ao_mail = lo_object
            If Not ao_mail.UserProperties("ArchiID") Is Nothing AndAlso ao_mail.UserProperties("ArchiID").Value.ToString = ls_EmailID.ToString Then
                ao_mail.GetInspector.Activate()
                Return True
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Same search as gf_ShowEmailDetailByID, but the matching mail item is returned without being
    ''' shown. Nothing is returned when no item matches.
    ''' </summary>
    Public Shared Function gf_GetEmailByID(ByVal ls_EmailID As Guid) As Outlook.MailItem
        Dim ao_fld As Outlook.MAPIFolder
        Dim ao_mail As Outlook.MailItem = Nothing
        Dim pstPath As String = Nothing
        Dim la_id As Guid = ls_EmailID
        Dim lo_object
        ao_fld = clsEmail.gf_GetMailFolder(la_id, pstPath, False)
        For Each lo_mail In ao_fld.Items
            lo_object = lo_mail
            ao_mail = lo_object
            If Not ao_mail.UserProperties("ArchiID") Is Nothing AndAlso ao_mail.UserProperties("ArchiID").Value.ToString = ls_EmailID.ToString Then
                Return ao_mail
            End If
        Next
        Return Nothing


    End Function
    ''' <summary>
    ''' Task form of gf_ShowContactDetailByArchiContactID. The ArchiID is compared with ls_EventID,
    ''' and the default Tasks folder is searched when there is no archive task folder.
    ''' </summary>
    Public Shared Function gf_ShowTaskDetailByArchiEventID(ByVal ls_EventID As String) As Boolean
        Dim ao_App As Outlook.Application = gf_OutLookApplication()
        Dim ao_Ns As Outlook.NameSpace = ao_App.GetNamespace("mapi")
        Dim ao_Items As Outlook.Items
        Dim ao_fld As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
        ao_Items = Nothing
        If ao_fld Is Nothing Then
            ao_Items = ao_Ns.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks).Items
        Else

            ao_Items = ao_fld.Items
        End If
        For Each ao_Event As Outlook.TaskItem In ao_Items
            If Not ao_Event.UserProperties("ArchiID") Is Nothing AndAlso ao_Event.UserProperties("ArchiID").Value.ToString = ls_EventID Then
                ao_Event.GetInspector.Activate()
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Opens a new, unsaved mail addressed to ls_EmailID. Display(True) is modal, so the call
    ''' returns the item only after its window is closed.
    ''' </summary>
    Public Shared Function gf_CreateNewEmail(ByVal ls_EmailID As String) As Outlook.MailItem
        Dim ao_App As Outlook.Application = gf_OutLookApplication()
        Dim ao_Ns As Outlook.NameSpace = ao_App.GetNamespace("mapi")
        Dim ao_mailint As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim lo_mailItem As Outlook.MailItem
        lo_mailItem = ao_App.CreateItem(Outlook.OlItemType.olMailItem)
        lo_mailItem.To = ls_EmailID
        lo_mailItem.Display(True)
        Return lo_mailItem
    End Function


End Class
