' Keeps events stored in the database and the items in Outlook's Archi folders in step: a to-do
' event maps to a TaskItem, any other repeating event to one recurring AppointmentItem series, and
' every other event to a single appointment. gf_SyncEvents and gf_CreateOutlookEvent pass each
' database row to lf_GetMergeEvent, which builds or refreshes the Outlook item and leaves the
' winning side in the shared go_RecordPr. The item then goes to lf_SaveSyncedEvent, which saves
' it, writes it back through lf_ItemSaved and records the link in user_sync_event. The reverse
' path turns new Outlook appointments and tasks into event rows through lf_SaveAppointment and
' lf_CreateReccurrence, converting Outlook weekday bit masks to stored day codes and back. Several
' methods talk through shared fields (go_RecordPr, gi_ItemID, go_ItemType, go_Task,
' go_Appointment, go_DonotSaveItem), so each must be filled just before the call that reads it.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop

''' <summary>
''' Every member here is Shared, so the item fields read and written below must be Shared as well
''' and hold one event at a time.
''' </summary>
Public Class clsEventHelper : Inherits clsAOGeneral

    ''' <summary>
    ''' View Event Detail
    ''' </summary>
    ''' <param name="event_id"></param>
    ''' <remarks></remarks>
    Public Shared Sub gf_ViewEventDetail(ByVal event_id As Integer)

        Try

            Dim lo_itm = lf_GetOutlookItemID(event_id, Outlook.OlItemType.olAppointmentItem, False, "")

            If Not lo_itm Is Nothing Then
                ' Display(True) opens the item modally, so this call returns only after the user
                ' closes the window.
                lo_itm.Display(True)
            Else
                ' The message offers OK and Cancel, but the result is not read, so either button
                ' just closes it; DefaultDesktopOnly shows it on the active desktop.
                MessageBox.Show("This event has not yet been added to outlook." + vbCrLf + _
                                " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, _
                                MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' This one COM error code gets the same notice as an item that was not found; any
            ' other COM failure is reported through OnAOOutlookErrorEvnt with its full text.
            If ex.ErrorCode = -2147221233 Then
                MessageBox.Show("This event has not yet been added to outlook." + vbCrLf + _
                                                      " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, _
                                                      MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            Else
                OnAOOutlookErrorEvnt("gf_ViewEventDetail", New AOOutlookErrArgs(ex.ToString))
            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))

        End Try

    End Sub


    ''' <summary>
    ''' Opens the event in Outlook: a to-do as a task, any other type as an appointment, a repeating
    ''' one as its recurring series. An event already in Outlook opens as an edit, merged with the
    ''' database by modification date. Saving writes it back through lf_ItemSaved, and
    ''' user_sync_event then links the two.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookEvent(ByVal event_id As Integer, ByVal lo_operation As Enm_Operation)
        ' Any exception, including one raised by Outlook while the window is open, is reported
        ' through the error event instead of being thrown, so callers learn of failures only that
        ' way.
        Try
            Dim ldt_event As DataTable = clsArchiOfficeHelper.gf_GetEventDetailByID(event_id)
            ' An id with no event row is reported, and nothing is opened.
            If ldt_event.Rows.Count = 0 Then
                OnAOOutlookErrorEvnt("gf_CreateOutlookEvent", New AOOutlookErrArgs("No event " & event_id.ToString))
                Exit Sub
            End If
            Dim lo_item As Object = Nothing
            ' Only an event that already has an entry id in user_sync_event is looked up in
            ' Outlook; otherwise lo_item stays Nothing and lf_GetMergeEvent builds a new item.
            If Not String.IsNullOrEmpty(clsArchiOfficeHelper.gf_GetOutlookEntryID(event_id, "user_sync_event")) Then
                lo_item = lf_GetOutlookItemID(event_id, Outlook.OlItemType.olAppointmentItem)
            End If
            ' This is set from whether an Outlook item was found before the merge, not from what
            ' lf_GetMergeEvent returns, so a series that gets rebuilt still counts as an edited
            ' record.
            gi_ItemType = If(lo_item Is Nothing, enm_RecordType.NewRecord, enm_RecordType.EditedRecord)
            ' The merge runs before the shared fields are set because it may replace lo_item, for
            ' example by deleting and recreating a recurring series, and the handlers must attach
            ' to the item that is actually shown.
            lo_item = lf_GetMergeEvent(ldt_event.Rows(0), lo_item)
            gi_ItemID = event_id
            ' This is reset for each window so a value left by an earlier item cannot stop the
            ' link being written after this one closes.
            go_DonotSaveItem = False
            ' A to-do comes back as a TaskItem and everything else as an AppointmentItem, and each
            ' type has its own typed field because the Close and Write events are bound through
            ' that field.
            If TypeOf lo_item Is TaskItem Then
                go_ItemType = Outlook.OlItemType.olTaskItem
                go_Task = lo_item
                AddHandler go_Task.Close, AddressOf lf_ItemClose
                AddHandler go_Task.Write, AddressOf lf_ItemSaved
                ' The handlers are attached before the modal Display and removed after it returns,
                ' so they fire only for this window; if they stayed attached, they would keep
                ' firing for later writes of the same object.
                go_Task.Display(True)
                RemoveHandler go_Task.Close, AddressOf lf_ItemClose
                RemoveHandler go_Task.Write, AddressOf lf_ItemSaved
            Else
                go_ItemType = Outlook.OlItemType.olAppointmentItem
                go_Appointment = lo_item
                AddHandler go_Appointment.Close, AddressOf lf_ItemClose
                AddHandler go_Appointment.Write, AddressOf lf_ItemSaved
                go_Appointment.Display(True)
                RemoveHandler go_Appointment.Close, AddressOf lf_ItemClose
                RemoveHandler go_Appointment.Write, AddressOf lf_ItemSaved
            End If
            ' The link is recorded only when go_DonotSaveItem is still False and Outlook reports
            ' the item as saved; an item left with unsaved changes reports Saved as False, and no
            ' entry is written.
            If Not go_DonotSaveItem AndAlso lo_item.Saved Then
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, event_id, GlobalOlClientID, lf_GetOutlookID(lo_item, event_id.ToString), "user_sync_event", True)
            End If
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_CreateOutlookEvent", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Brings the user's events changed since the last event sync into Outlook, merged by
    ''' modification date, and with TwoWaySync writes the appointments and tasks made in Outlook, and
    ''' the Outlook side of synced items that changed there later, to the database. Items listed in
    ''' sync_deleted_items are removed from Outlook first. The sync date moves on only when every event
    ''' went through.
    ''' </summary>
    Public Shared Function gf_SyncEvents(ByVal TwoWaySync As Boolean) As Boolean
        Dim lb_allSynced As Boolean = True
        ' The start time is taken before any work, so anything changed while the sync runs is
        ' newer than the stored sync date and is picked up next time.
        Dim ld_syncStart As Date = Date.Now
        ' gb_syncprocess marks the sync as running, and the Finally block clears it even when an
        ' exception ends the sync early.
        gb_syncprocess = True
        Try
            ' Deletions run before the folders are read, so items removed here are not counted as
            ' synced or changed.
            gf_DeleteSyncDeletedItem(Outlook.OlItemType.olAppointmentItem)
            ' The user's own contact id is kept in the shared GlobalUserContactID because
            ' lf_SaveAppointment adds the user as an attendee under it.
            GlobalUserContactID = clsArchiOfficeHelper.gf_GetContactIDByUserID(GlobalUserID)
            Dim ld_lastSync As Date = gf_GetLastSyncDate(Outlook.OlItemType.olAppointmentItem)
            ' Events already in Outlook, and those whose Outlook item changed since the last sync.
            Dim lo_outlookItems As New List(Of Object)
            ' Both folders are read because a synced event may live in the appointment folder or
            ' the task folder, and both are matched by the same OUTLOOKID property.
            lo_outlookItems.AddRange(From lo As Object In gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem).Items Select lo)
            lo_outlookItems.AddRange(From lo As Object In gf_GetArchiFolder(Outlook.OlItemType.olTaskItem).Items Select lo)
            Dim ldt_synced As DataTable = clsArchiOfficeHelper.gf_GetSyncedRecords("user_sync_event", GlobalUserID)
            Dim ls_inOutlook As New List(Of String), ls_changed As New List(Of String)
            ' Each linked row with an Outlook id adds its event to ls_inOutlook, and also to
            ' ls_changed when an item with that OUTLOOKID was modified at or after the last sync.
            ' For example, with the last sync at 9:00, an item edited at 9:30 marks its event as
            ' changed, while one last edited at 8:00 does not.
            For Each lr_synced As DataRow In ldt_synced.Rows
                Dim ls_oid As String = lr_synced("sync_id_outlook").ToString
                ' Rows whose sync_id_outlook is empty have no Outlook item to compare, so they are
                ' left out of both lists.
                If String.IsNullOrEmpty(ls_oid) Then Continue For
                ls_inOutlook.Add(lr_synced("event_id").ToString)
                ' The UserProperties test comes first and AndAlso short-circuits, so items without
                ' an OUTLOOKID property are passed over instead of failing on .Value.
                If (From lo In lo_outlookItems Where lo.UserProperties("OUTLOOKID") IsNot Nothing AndAlso lo.UserProperties("OUTLOOKID").Value.ToString = ls_oid AndAlso lo.LastModificationTime >= ld_lastSync).Any Then
                    ls_changed.Add(lr_synced("event_id").ToString)
                End If
            Next
            ' Both id lists are passed as comma-joined strings, and an empty list becomes an empty
            ' string.
            Dim ldt_events As DataTable = clsArchiOfficeHelper.gf_GetEvents(ld_lastSync, GlobalUserID, String.Join(",", ls_inOutlook), String.Join(",", ls_changed))
            Dim lo_series As New List(Of String)
            ' li_counter starts at 1, so the progress callback receives the position of the
            ' current row out of the total.
            Dim li_counter As Integer = 1
            For Each lr_event As DataRow In ldt_events.Rows
                AOOutlookSyncInPrograss.Invoke("syncing events", ldt_events.Rows.Count, li_counter)
                li_counter += 1
                ' Each row has its own Try, so a failing event is reported, clears lb_allSynced,
                ' and the loop moves on to the next row.
                Try
                    ' A repeating event is one recurring series in Outlook.
                    If Not IsDBNull(lr_event("event_recurrence_id")) Then
                        ' Only the first row of each recurrence id is handled; the series built
                        ' from it covers the other occurrences, so later rows of that series are
                        ' skipped.
                        If lo_series.Contains(lr_event("event_recurrence_id").ToString) Then Continue For
                        lo_series.Add(lr_event("event_recurrence_id").ToString)
                    End If
                    Dim lo_item As Object = Nothing
                    If Not String.IsNullOrEmpty(lr_event("sync_id_outlook").ToString) Then
                        ' A linked event is fetched by its stored Outlook id, from the task folder
                        ' for a to-do and from the appointment folder otherwise.
                        lo_item = clsOutlookHelper.gf_GetOutlookItemByUserProperitID(If(lf_GetEventType(lr_event("event_type_id").ToString) = gEventType.Todo, Outlook.OlItemType.olTaskItem, Outlook.OlItemType.olAppointmentItem), lr_event("sync_id_outlook").ToString)
                    End If
                    ' lf_GetMergeEvent sets go_RecordPr, which the next test reads, so these two
                    ' steps must stay in this order.
                    lo_item = lf_GetMergeEvent(lr_event, lo_item)
                    ' One way, Outlook's later changes stay in Outlook only.
                    If go_RecordPr = Enm_RecordPeriority.ArchiOffice OrElse (TwoWaySync AndAlso go_RecordPr = Enm_RecordPeriority.Outlook) Then
                        ' When go_RecordPr is None, or Outlook wins in a one-way sync, nothing is
                        ' saved and the Outlook item keeps its state.
                        lf_SaveSyncedEvent(lo_item, lr_event("event_id"), TwoWaySync)
                    End If
                Catch ex As System.Exception
                    lb_allSynced = False
                    OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString))
                End Try
            Next
            ' This is the reverse direction: Outlook appointments and tasks that have no event row
            ' yet are added to the database.
            If TwoWaySync Then
                ' The user's name is the attendee name that lf_SaveAppointment gives the user on
                ' each new appointment.
                Dim ls_defaultreceipt As String = clsArchiOfficeHelper.gf_GetUserNameByID(GlobalUserID)
                Dim lo_newApps As List(Of AppointmentItem) = clsOutlookHelper.gf_GetNewAppointments(New List(Of String))
                li_counter = 1
                For Each lo_app As AppointmentItem In lo_newApps
                    AOOutlookSyncInPrograss.Invoke("adding new outlook appointments", lo_newApps.Count, li_counter)
                    li_counter += 1
                    Try
                        ' lf_SaveAppointment gives the new event the next free id.
                        Dim li_eventID As Integer = clsArchiOfficeHelper.gf_GetNewTableID("event", "event_id")
                        ' A recurring appointment gets a fresh recurrence id: its pattern is
                        ' written as an event_recurrence row first, the id is stamped on the item,
                        ' and then the event row is saved referring to that id.
                        If lo_app.IsRecurring Then
                            Dim lo_recid As Guid = Guid.NewGuid
                            lf_CreateReccurrence(lo_app.GetRecurrencePattern, lo_recid)
                            lf_SetObjectProperties(lo_app, "eventRecurrenceid", lo_recid.ToString)
                            lf_SaveAppointment(lo_app, ls_defaultreceipt, GlobalUserID, lo_recid, True)
                        Else
                            ' A single appointment is saved with Guid.Empty as its recurrence id.
                            lf_SaveAppointment(lo_app, ls_defaultreceipt, GlobalUserID, Guid.Empty)
                        End If
                        ' ArchiID is stamped with the id that was read before lf_SaveAppointment
                        ' ran.
                        lf_SetObjectProperties(lo_app, "ArchiID", li_eventID.ToString)
                        lf_SaveSyncedEvent(lo_app, li_eventID, TwoWaySync)
                    Catch ex As System.Exception
                        lb_allSynced = False
                        OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString))
                    End Try
                Next
                ' All task-folder items are listed, and lf_GetNewOutlookATaskList receives them
                ' along with the ids of every event in this user's user_sync_event rows, including
                ' rows without an Outlook id.
                Dim lo_tasks As List(Of TaskItem) = (From lo As Object In gf_GetArchiFolder(Outlook.OlItemType.olTaskItem).Items Select CType(lo, TaskItem)).ToList
                Dim lo_newTasks As List(Of TaskItem) = clsContactHelper.lf_GetNewOutlookATaskList(lo_tasks, String.Join(",", From lr As DataRow In ldt_synced.Rows Select ls_id = lr("event_id").ToString))
                li_counter = 1
                For Each lo_task As TaskItem In lo_newTasks
                    AOOutlookSyncInPrograss.Invoke("adding new outlook tasks", lo_newTasks.Count, li_counter)
                    li_counter += 1
                    Try
                        Dim li_eventID As Integer = clsArchiOfficeHelper.gf_GetNewTableID("event", "event_id")
                        ' The new to-do row takes the task's subject, body, StartDate (passed
                        ' twice), DueDate, CreationTime and Complete, under the current user.
                        clsArchiOfficeHelper.gf_CreateNewEvent(String.Empty, String.Empty, li_eventID, lo_task.Subject, lo_task.Body, gf_GetEventTypeID(gEventType.Todo), lo_task.StartDate, lo_task.StartDate, lo_task.DueDate, lo_task.CreationTime, GlobalUserID, String.Empty, lo_task.Complete, False, True)
                        ' A sync entry is created first; lf_SetSyncProperties then stamps the new
                        ' event id on the task, and lf_SaveSyncedEvent saves the task and stores
                        ' its Outlook id in the entry.
                        clsArchiOfficeHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid, GlobalUserID, li_eventID, 1)
                        lf_SetSyncProperties(lo_task, li_eventID.ToString)
                        lf_SaveSyncedEvent(lo_task, li_eventID, TwoWaySync)
                    Catch ex As System.Exception
                        lb_allSynced = False
                        OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString))
                    End Try
                Next
            End If
            If lb_allSynced Then gf_SetLastSyncDate(Outlook.OlItemType.olAppointmentItem, ld_syncStart)
        Catch ex As System.Exception
            ' An error outside the per-item loops, such as one raised while reading the folders or
            ' the sync tables, also keeps the old sync date.
            lb_allSynced = False
            OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString))
        Finally
            gb_syncprocess = False
        End Try
        ' The result is True only when no item failed and the outer block ran to its end.
        Return lb_allSynced
    End Function

    ''' <summary>
    ''' Fills the Outlook item of an event from its database row, field by field by modification
    ''' date (go_RecordPr; None returns the item untouched): a to-do as a task, a repeating event as
    ''' its recurring series, renewed when the database wins or its pattern changed, any other as an
    ''' appointment. lo_item is the item already in Outlook, or Nothing for a new one. The item comes
    ''' back stamped and unsaved.
    ''' </summary>
    Private Shared Function lf_GetMergeEvent(ByVal AoRecord As DataRow, ByVal lo_item As Object) As Object
        Dim ls_eventID As String = AoRecord("event_id").ToString
        Dim ls_subject As String = AoRecord("name").ToString
        ' When there is a project number, the subject is prefixed as "[number][name]:"; for
        ' example, number 2040, project Depot and name Review give "[2040][Depot]:Review", the
        ' same form that lf_SaveAppointment splits apart again.
        If Not String.IsNullOrEmpty(AoRecord("project_number").ToString) Then
            ls_subject = "[" & AoRecord("project_number").ToString & "][" & AoRecord("project_name").ToString & "]:" & ls_subject
        End If
        ' A null start becomes a fixed parsed date, which the initialisers compare against; a null
        ' end stays Nothing, so neither End nor DueDate is set from it.
        Dim ld_start As DateTime = If(IsDBNull(AoRecord("start_datetime")), Date.Parse("#1/1/4501#"), AoRecord("start_datetime"))
        Dim ld_end As DateTime? = If(IsDBNull(AoRecord("end_datetime")), Nothing, CType(AoRecord("end_datetime"), DateTime?))
        ' The attendee descriptions are passed as an array for a task and as a semicolon-joined
        ' string for an appointment.
        Dim ls_attendee() As String = (From lr As DataRow In clsArchiOfficeHelper.gf_GetEventAttendees(AoRecord("event_id")).Rows Select ls_address = lr("description").ToString).ToArray
        ' A new item always takes the database side; otherwise lf_GetApplicationRecordPriority
        ' compares the row with the item's LastModificationTime. The result stays in go_RecordPr,
        ' where the caller and the initialisers read it.
        go_RecordPr = If(lo_item Is Nothing, Enm_RecordPeriority.ArchiOffice, lf_GetApplicationRecordPriority(AoRecord, lo_item.LastModificationTime))
        ' A series is checked against its pattern even when its event row did not change.
        If go_RecordPr = Enm_RecordPeriority.None AndAlso IsDBNull(AoRecord("event_recurrence_id")) Then Return lo_item
        If lf_GetEventType(AoRecord("event_type_id").ToString) = gEventType.Todo Then
            ' New items are added to the folder here but not saved; saving is left to the caller.
            If lo_item Is Nothing Then lo_item = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem).Items.Add(Outlook.OlItemType.olTaskItem)
            ' Only a flag_progress_done value equal to Boolean True counts as done; a null or any
            ' other value counts as not done.
            lf_InitilizeTask(lo_item, ls_subject, AoRecord("description").ToString, ld_start, AoRecord("flag_progress_done").Equals(True), ld_end, String.Empty, ls_attendee, ls_eventID, AoRecord("clc_eventstatus").ToString, go_RecordPr)
        ElseIf IsDBNull(AoRecord("event_recurrence_id")) Then
            If lo_item Is Nothing Then lo_item = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem).Items.Add(Outlook.OlItemType.olAppointmentItem)
            lf_InitilizeAppointment(lo_item, AoRecord("flag_all_day_event").ToString, AoRecord("duration").ToString, ld_start, ld_end, ls_subject, AoRecord("description").ToString, String.Join(";", ls_attendee), ls_eventID, AoRecord("all_day_event").ToString, go_RecordPr)
        Else
            Dim ls_recid As String = AoRecord("event_recurrence_id").ToString
            ' The series is rebuilt when there is no item, when the database wins, or when an
            ' unsaved appointment built from the stored pattern differs from the Outlook pattern;
            ' OrElse builds that comparison copy only in the last case.
            If lo_item Is Nothing OrElse go_RecordPr = Enm_RecordPeriority.ArchiOffice OrElse Not lf_CompareReccuringPattern(CreateRecurringAppointment(AoRecord, False).GetRecurrencePattern, lo_item.GetRecurrencePattern) Then
                ' The old item's Outlook id is read before the series is deleted and is then set
                ' on the new master, so the existing user_sync_event link still matches.
                Dim ls_oid As String = If(lo_item Is Nothing, String.Empty, lf_GetOutlookID(lo_item, ls_eventID, False))
                lf_DeleteReccruingApt(ls_recid)
                lo_item = CreateRecurringAppointment(AoRecord)
                ' Forcing ArchiOffice here makes the caller save the rebuilt series.
                go_RecordPr = Enm_RecordPeriority.ArchiOffice
                If Not String.IsNullOrEmpty(ls_oid) Then lf_SetObjectProperties(lo_item, "OUTLOOKID", ls_oid)
            ElseIf go_RecordPr = Enm_RecordPeriority.None Then
                Return lo_item
            End If
            ' MASTEROUTLOOKID is the property that lf_DeleteReccruingApt searches when it is asked
            ' for the master list.
            lf_SetObjectProperties(lo_item, "eventRecurrenceid", ls_recid)
            lf_SetObjectProperties(lo_item, "MASTEROUTLOOKID", ls_recid)
        End If
        ' Only items that were filled or rebuilt reach this stamp; the early returns leave an
        ' unchanged item untouched.
        lf_SetSyncProperties(lo_item, ls_eventID)
        Return lo_item
    End Function

    ''' <summary>
    ''' Saves a synced Outlook item, with TwoWaySync writes it back to its event row through
    ''' lf_ItemSaved (so both sides carry the same modification time and the next sync sees no
    ''' change), and links the two in user_sync_event.
    ''' </summary>
    Private Shared Sub lf_SaveSyncedEvent(ByVal lo_item As Object, ByVal li_eventID As Integer, ByVal TwoWaySync As Boolean)
        ' The item is saved in both modes; only the write-back depends on TwoWaySync.
        lo_item.Save()
        If TwoWaySync Then
            Dim lb_cancel As Boolean = False
            ' The shared fields are filled the same way gf_CreateOutlookEvent fills them before
            ' opening a window, because lf_ItemSaved is called here directly instead of through
            ' the Write event.
            gi_ItemID = li_eventID
            If TypeOf lo_item Is TaskItem Then
                go_ItemType = Outlook.OlItemType.olTaskItem
                go_Task = lo_item
            Else
                go_ItemType = Outlook.OlItemType.olAppointmentItem
                go_Appointment = lo_item
            End If
            go_DonotSaveItem = False
            ' lb_cancel takes the place of the Write event's Cancel argument, and its value after
            ' the call is not read.
            lf_ItemSaved(lb_cancel)
        End If
        ' This runs in both modes, so even a one-way sync records the Outlook id for the next run.
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, li_eventID, GlobalOlClientID, lf_GetOutlookID(lo_item, li_eventID.ToString), "user_sync_event", True)
    End Sub

    ''' <summary>
    ''' Writes the pattern of a recurring Outlook appointment as a new event_recurrence row.
    ''' </summary>
    Private Shared Sub lf_CreateReccurrence(ByVal lo_pattern As RecurrencePattern, ByVal lo_recid As Guid)
        ' lf_SetReccurringPattern fills in the pattern name, pattern type, weekday codes and
        ' qualifier through its ByRef arguments.
        Dim li_patternType As Integer, li_qualifier As Integer
        Dim ls_pattern As String = String.Empty, ls_days As String = String.Empty
        lf_SetReccurringPattern(li_patternType, ls_pattern, ls_days, li_qualifier, lo_pattern)
        ' Range type 1 means no end date, 2 a count of occurrences and 3 an end-by date, the same
        ' codes that CreateRecurringAppointment reads back. For example, NoEndDate False with
        ' Occurrences 10 gives 2.
        Dim li_rangeType As Integer = If(lo_pattern.NoEndDate, 1, If(lo_pattern.Occurrences > 0, 2, 3))
        ' The start and stop values join the pattern's dates with its start and end times of day;
        ' for example, a pattern starting on day D with StartTime 09:00 is stored as D at 09:00.
        clsArchiOfficeHelper.gf_CreateReccurrenceEntry(Date.Now, lo_recid, ls_pattern, li_patternType, lo_pattern.Interval, ls_days, lo_pattern.PatternStartDate.Date.Add(lo_pattern.StartTime.TimeOfDay), lo_pattern.PatternEndDate.Date.Add(lo_pattern.EndTime.TimeOfDay), li_rangeType, lo_pattern.Occurrences, lo_pattern.PatternEndDate, li_qualifier, lo_pattern.DayOfMonth, lo_pattern.MonthOfYear)
    End Sub

    ''' <summary>
    ''' CreateTaskItem
    ''' </summary>
    ''' <param name="la_task"></param>
    ''' <param name="ls_subject"></param>
    ''' <param name="ls_description"></param>
    ''' <param name="ld_startdatetime"></param>
    ''' <param name="lb_statuscomleted"></param>
    ''' <param name="ld_enddatetime"></param>
    ''' <param name="ls_completed"></param>
    ''' <remarks></remarks>
    Protected Shared Sub lf_InitilizeTask(ByRef la_task As TaskItem, ByVal ls_subject As String, ByVal ls_description As String, _
                                        ByVal ld_startdatetime As DateTime, ByVal lb_statuscomleted As Boolean, _
                                ByVal ld_enddatetime As Nullable(Of DateTime), ByVal ls_owner As String, ByVal ls_attendee() As String, _
                                ByVal li_eventID As String, ByVal ls_completed As String, ByVal lo_RecordP As Enm_RecordPeriority)
        With la_task
            ' Subject and body go through lf_GetMergeVale with the priority passed in; the other
            ' fields are written only when the shared go_RecordPr is not Outlook.
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)
            If go_RecordPr <> Enm_RecordPeriority.Outlook Then
                ' A non-empty status sets Complete: "DONE" in any letter case gives True and any
                ' other text gives False, while an empty status keeps the task's current value.
                .Complete = If(Not String.IsNullOrEmpty(ls_completed), If(ls_completed.ToUpper = "DONE", True, False), .Complete)

                '------------------If start date is null then set as current date------------------------------------------
                If ld_startdatetime.ToString = DateTime.Parse("#1/1/4501#") Then
                    ld_startdatetime = DateTime.Now
                End If
                .StartDate = ld_startdatetime
                ' Status is then set from the done flag, after Complete has been set from the
                ' status text.
                If lb_statuscomleted = True Then
                    .Status = OlTaskStatus.olTaskComplete
                Else
                    .Status = OlTaskStatus.olTaskNotStarted
                End If


                ' A due date is written only for a completed task whose end is after its start;
                ' for example, a start of 9:00 with an end of 8:00 leaves DueDate as it was.
                If .Status = OlTaskStatus.olTaskComplete Then
                    If ld_enddatetime.HasValue Then
                        If ld_enddatetime > ld_startdatetime Then
                            'If end date is null then set as current date------------------------------------------
                            If ld_enddatetime.ToString = DateTime.Parse("#1/1/4501#") Then
                                ld_enddatetime = DateTime.Now
                            End If
                            .DueDate = ld_enddatetime
                        End If
                    End If
                End If

            End If
            ' Recipients are replaced only when the database wins and there is at least one
            ' attendee; an empty array, or one holding a single Nothing, leaves the existing
            ' recipients in place.
            If lo_RecordP = Enm_RecordPeriority.ArchiOffice Then
                If ls_attendee.Count = 0 Then
                    Exit Sub
                ElseIf ls_attendee.Count = 1 Then
                    If ls_attendee(0) Is Nothing Then
                        Exit Sub
                    End If
                End If
                Dim na_TotRecip As Integer = .Recipients.Count
                ' Deleting from the last index down keeps the remaining indexes valid, since each
                ' Delete shifts the later recipients down by one.
                For na_TempRecipCounter As Integer = na_TotRecip To 1 Step -1
                    .Recipients(na_TempRecipCounter).Delete()
                Next
                For ai_PersonCounter As Integer = 0 To ls_attendee.Count - 1
                    .Recipients.Add(ls_attendee.GetValue(ai_PersonCounter))
                Next

            End If

        End With

    End Sub

    ''' <summary>
    ''' CreateApptItem
    ''' </summary>
    ''' <param name="la_appointment"></param>
    ''' <param name="ls_subject"></param>
    ''' <param name="ls_description"></param>
    ''' <param name="ls_alldayevent"></param>
    ''' <remarks></remarks>
    Protected Shared Sub lf_InitilizeAppointment(ByRef la_appointment As AppointmentItem, ByVal lb_alldayevent As String, ByVal li_duration As String, _
                                ByVal ld_startdatetime As DateTime, _
                                ByVal ld_enddatetime As Nullable(Of DateTime), _
                                ByVal ls_subject As String, ByVal ls_description As String, _
                                ByVal ls_eventattendee As String, ByVal li_eventID As String, _
                                ByVal ls_alldayevent As String, ByVal lo_RecordP As Enm_RecordPeriority)
        With la_appointment
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)
            ' When Outlook wins, only subject and body are merged; for any other value of the
            ' shared go_RecordPr, the times, all-day flag, duration, reminder and attendees are
            ' written as well.
            If go_RecordPr <> Enm_RecordPeriority.Outlook Then
                '------------------If start date is null then set as current date------------------------------------------

                .AllDayEvent = If(Not String.IsNullOrEmpty(lb_alldayevent), If(lb_alldayevent <> "0", True, False), False)

                If ld_startdatetime.ToString = DateTime.Parse("#1/1/4501#") Then
                    ld_startdatetime = DateTime.Now
                End If
                .Start = ld_startdatetime
                If ld_enddatetime.HasValue Then
                    ' End is set only when it is later than the start, so an end at or before the
                    ' start leaves the item's end unchanged.
                    If ld_enddatetime > ld_startdatetime Then
                        'If end date is null then set as current date------------------------------------------
                        If ld_enddatetime.ToString = DateTime.Parse("#1/1/4501#") Then
                            ld_enddatetime = DateTime.Now
                        End If
                        .End = ld_enddatetime
                    End If

                End If
                ' The all_day_event column then overrides the flag by its numeric value: "1" gives
                ' True, while "0" or non-numeric text gives False.
                If Not String.IsNullOrEmpty(lb_alldayevent) Then
                    .AllDayEvent = If(Val(lb_alldayevent) > 0, True, False)
                End If
                If Not String.IsNullOrEmpty(li_duration) Then
                    ' Outlook's Duration is in minutes, so the stored value is multiplied by 60;
                    ' for example, "1.5" gives 90. Duration is written after End.
                    .Duration = Val(li_duration) * 60
                End If

                ' Reminders are turned off on every appointment written here.
                .ReminderSet = False
                .OptionalAttendees = lf_GetMergeVale(ls_eventattendee, .OptionalAttendees, lo_RecordP)
            End If

        End With
    End Sub
    ''' <summary>
    ''' Adds an appointment to the Archi folder and fills it from the stored pattern. Returns
    ''' Nothing when there is no pattern row or, after reporting it, when any exception occurs. When
    ''' saveNewOjbect is False the item is returned unsaved, for comparison only.
    ''' </summary>
    Public Shared Function CreateRecurringAppointment(ByVal AoRecord As DataRow, Optional ByVal saveNewOjbect As Boolean = True, Optional ByRef outRecPatter As Outlook.RecurrencePattern = Nothing) As Outlook.AppointmentItem

        Try
            Dim id_RecurID As Guid
            Dim adt_recurreacepatter As DataTable = clsArchiOfficeHelper.gf_GetEventRrecurrence(If(AoRecord("event_Recurrence_id") Is Nothing, id_RecurID, CType(AoRecord("event_Recurrence_id"), Guid)))
            Dim af_Exchange As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            ' The appointment is added to the folder before the pattern row is checked, and it is
            ' not saved unless saveNewOjbect is True.
            Dim appItem As Outlook.AppointmentItem = af_Exchange.Items.Add(Outlook.OlItemType.olAppointmentItem)
            Dim recurringPattern As Outlook.RecurrencePattern = appItem.GetRecurrencePattern

            If adt_recurreacepatter.Rows.Count > 0 Then
                Dim id_StartDatetime As DateTime
                ' TryParse leaves DateTime.MinValue in any date that fails to parse.
                DateTime.TryParse(adt_recurreacepatter.Rows(0).Item("start_datetime"), id_StartDatetime)
                Dim id_ReccringEndDate As DateTime
                DateTime.TryParse(adt_recurreacepatter.Rows(0).Item("stop_datetime"), id_ReccringEndDate)
                Dim id_StartEndTime As Date

                ' A stop before the start is replaced: the day comes from the latest date stored
                ' for the series and the time of day from the old stop, and the corrected start
                ' and stop are written back to the series row. For example, a stop time of 10:00
                ' with a latest date L gives a stop of L at 10:00.
                If id_ReccringEndDate < id_StartDatetime Then

                    ' check max date from archioffice
                    id_StartEndTime = clsArchiOfficeHelper.gf_GetReccuringMaxDate(AoRecord("event_Recurrence_id").ToString).Date
                    id_ReccringEndDate = id_StartEndTime.AddTicks(id_ReccringEndDate.TimeOfDay.Ticks)
                    clsArchiOfficeHelper.gf_UpdateReccruingMasterStartStopDate(Guid.Parse(AoRecord("event_Recurrence_id").ToString), id_StartDatetime, id_ReccringEndDate)
                End If
                ' A stop that falls on one fixed far day is replaced by another fixed day, keeping
                ' the stop's time of day.
                If id_ReccringEndDate.Date = Date.Parse("1/1/4501 8:29:00 AM").Date Then
                    id_StartEndTime = id_ReccringEndDate
                    id_ReccringEndDate = Date.Parse("12/31/4400 11:59:00").Date.AddTicks(id_StartEndTime.TimeOfDay.Ticks)
                End If
                appItem.Start = id_StartDatetime
                appItem.End = id_ReccringEndDate
                Dim ApProjectName As String = AoRecord("project_name").ToString
                Dim AoprojectNumebr As String = AoRecord("project_number").ToString
                Dim AoprojectDetailed As String
                ' This builds the same "[number][name]:" subject form that lf_GetMergeEvent uses,
                ' so both sides compare alike.
                If Not String.IsNullOrEmpty(AoprojectNumebr) Then
                    AoprojectDetailed = "[" & AoprojectNumebr & "][" & ApProjectName & "]:" & AoRecord("name").ToString
                Else
                    AoprojectDetailed = AoRecord("name").ToString
                End If
                appItem.Subject = AoprojectDetailed
                appItem.Body = AoRecord("description").ToString
                Dim alldayevent = AoRecord("all_day_event").ToString

                ' all_day_event takes precedence, and flag_all_day_event is read only when it is
                ' empty; any value other than "0" means all day.
                If String.IsNullOrEmpty(alldayevent) Then
                    alldayevent = AoRecord("flag_all_day_event").ToString
                End If

                appItem.AllDayEvent = If(String.IsNullOrEmpty(alldayevent), False, If(alldayevent = "0", False, True))

                Dim aoWeekdays = adt_recurreacepatter.Rows(0).Item("days_of_week").ToString
                ' Stored weekdays are one code per line, separated by a line feed (Substring(1)
                ' of NewLine is one only on Windows, where NewLine is CR LF).
                Dim seperator As Char = vbLf
                ' An empty list becomes code 0, so the mask starts out as Sunday.
                If String.IsNullOrEmpty(aoWeekdays) Then aoWeekdays = "0"
                Dim aoDayCodes() As String = Split(aoWeekdays, seperator)
                Dim aptAoDayValue As Long = 0

                ' Codes 0 to 6 each add one day flag; for example, codes 1 and 3 add olMonday (2)
                ' and olWednesday (8) for a mask of 10. Codes 7, 8 and 9 add 127, 62 and 65, the
                ' sums of all seven flags, of Monday to Friday, and of Sunday plus Saturday. Codes
                ' are added, not ORed, so a repeated code adds its flag twice, and unknown codes
                ' add nothing.
                For i As Short = 0 To aoDayCodes.Length - 1
                    If String.IsNullOrEmpty(aoDayCodes.GetValue(i)) Then Continue For
                    Select Case aoDayCodes.GetValue(i)
                        Case 0
                            aptAoDayValue += Outlook.OlDaysOfWeek.olSunday
                        Case 1
                            aptAoDayValue += Outlook.OlDaysOfWeek.olMonday
                        Case 2
                            aptAoDayValue += Outlook.OlDaysOfWeek.olTuesday
                        Case 3
                            aptAoDayValue += Outlook.OlDaysOfWeek.olWednesday
                        Case 4
                            aptAoDayValue += Outlook.OlDaysOfWeek.olThursday
                        Case 5
                            aptAoDayValue += Outlook.OlDaysOfWeek.olFriday
                        Case 6
                            aptAoDayValue += Outlook.OlDaysOfWeek.olSaturday
                        Case 7
                            aptAoDayValue += 127
                        Case 8
                            aptAoDayValue += 62
                        Case 9
                            aptAoDayValue += 65
                    End Select


                Next

                ' Throughout this Select, Interval is clamped to 1..99 (0 becomes 1 and 150
                ' becomes 99) and Instance is clamped to 1..5.
                Select Case adt_recurreacepatter.Rows(0).Item("pattern")
                    Case = "Daily"
                        recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursDaily
                        ' A daily pattern of type 1 repeats every frequency days; any other type
                        ' becomes a weekly pattern on Monday to Friday, every week.
                        If adt_recurreacepatter.Rows(0).Item("pattern_type") = 1 Then
                            If adt_recurreacepatter.Rows(0).Item("frequency") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("frequency") < 100 Then
                                recurringPattern.Interval = adt_recurreacepatter.Rows(0).Item("frequency")
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") < 1 Then
                                recurringPattern.Interval = 1
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") > 99 Then
                                recurringPattern.Interval = 99
                            End If
                        Else
                            recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly
                            recurringPattern.DayOfWeekMask = Outlook.OlDaysOfWeek.olMonday Or Outlook.OlDaysOfWeek.olTuesday Or Outlook.OlDaysOfWeek.olWednesday Or Outlook.OlDaysOfWeek.olThursday Or Outlook.OlDaysOfWeek.olFriday
                            recurringPattern.Interval = 1
                        End If
                    Case = "Weekly"
                        recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly
                        If adt_recurreacepatter.Rows(0).Item("frequency") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("frequency") < 100 Then
                            recurringPattern.Interval = adt_recurreacepatter.Rows(0).Item("frequency")
                        ElseIf adt_recurreacepatter.Rows(0).Item("frequency") < 1 Then
                            recurringPattern.Interval = 1
                        ElseIf adt_recurreacepatter.Rows(0).Item("frequency") > 99 Then
                            recurringPattern.Interval = 99
                        End If
                        recurringPattern.DayOfWeekMask = aptAoDayValue
                    Case = "Monthly"
                        If adt_recurreacepatter.Rows(0).Item("pattern_type") = 1 Then
                            recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthly
                            If adt_recurreacepatter.Rows(0).Item("frequency") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("frequency") < 100 Then
                                recurringPattern.Interval = adt_recurreacepatter.Rows(0).Item("frequency")
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") < 1 Then
                                recurringPattern.Interval = 1
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") > 99 Then
                                recurringPattern.Interval = 99
                            End If
                            ' DayOfMonth is set only when the stored value is between 1 and 31;
                            ' passing the property ByRef to TryParse makes VB copy the parsed
                            ' value back into it.
                            If adt_recurreacepatter.Rows(0).Item("DayOfMonth") <= 31 AndAlso adt_recurreacepatter.Rows(0).Item("DayOfMonth") >= 1 Then Short.TryParse(adt_recurreacepatter.Rows(0).Item("DayOfMonth"), recurringPattern.DayOfMonth)
                        Else
                            ' A type other than 1 is the nth-weekday form, where the qualifier
                            ' gives which occurrence and the weekday mask gives which day.
                            recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursMonthNth
                            If adt_recurreacepatter.Rows(0).Item("frequency") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("frequency") < 100 Then
                                recurringPattern.Interval = adt_recurreacepatter.Rows(0).Item("frequency")
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") < 1 Then
                                recurringPattern.Interval = 1
                            ElseIf adt_recurreacepatter.Rows(0).Item("frequency") > 99 Then
                                recurringPattern.Interval = 99
                            End If
                            If adt_recurreacepatter.Rows(0).Item("qualifier") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("qualifier") < 6 Then
                                recurringPattern.Instance = adt_recurreacepatter.Rows(0).Item("qualifier")
                            ElseIf adt_recurreacepatter.Rows(0).Item("qualifier") < 1 Then
                                recurringPattern.Instance = 1
                            ElseIf adt_recurreacepatter.Rows(0).Item("qualifier") > 5 Then
                                recurringPattern.Instance = 5
                            End If
                            recurringPattern.DayOfWeekMask = aptAoDayValue

                        End If
                    Case = "Yearly"
                        ' Type 1 is a fixed day of a fixed month; any other type is an nth weekday
                        ' of a month, and in both cases Interval keeps the value Outlook gave the
                        ' new item.
                        If adt_recurreacepatter.Rows(0).Item("pattern_type") = 1 Then
                            recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearly
                            If adt_recurreacepatter.Rows(0).Item("DayOfMonth") <= 31 AndAlso adt_recurreacepatter.Rows(0).Item("DayOfMonth") >= 1 Then Short.TryParse(adt_recurreacepatter.Rows(0).Item("DayOfMonth"), recurringPattern.DayOfMonth)
                            If adt_recurreacepatter.Rows(0).Item("MonthOfYear") <= 12 AndAlso adt_recurreacepatter.Rows(0).Item("MonthOfYear") >= 1 Then Short.TryParse(adt_recurreacepatter.Rows(0).Item("MonthOfYear"), recurringPattern.MonthOfYear)
                        Else
                            recurringPattern.RecurrenceType = Outlook.OlRecurrenceType.olRecursYearNth

                            If adt_recurreacepatter.Rows(0).Item("MonthOfYear") <= 12 AndAlso adt_recurreacepatter.Rows(0).Item("MonthOfYear") >= 1 Then
                                Short.TryParse(adt_recurreacepatter.Rows(0).Item("MonthOfYear"), recurringPattern.MonthOfYear)
                            End If

                            If adt_recurreacepatter.Rows(0).Item("qualifier") > 0 AndAlso adt_recurreacepatter.Rows(0).Item("qualifier") < 6 Then
                                recurringPattern.Instance = adt_recurreacepatter.Rows(0).Item("qualifier")
                            ElseIf adt_recurreacepatter.Rows(0).Item("qualifier") < 1 Then
                                recurringPattern.Instance = 1
                            ElseIf adt_recurreacepatter.Rows(0).Item("qualifier") > 5 Then
                                recurringPattern.Instance = 5
                            End If
                            recurringPattern.DayOfWeekMask = aptAoDayValue

                        End If
                End Select
                ' Times and pattern dates are set after the recurrence type, from the same
                ' corrected start and stop.
                recurringPattern.StartTime = id_StartDatetime
                recurringPattern.EndTime = id_ReccringEndDate

                recurringPattern.PatternStartDate = id_StartDatetime
                recurringPattern.PatternEndDate = id_ReccringEndDate
                ' For range 1 (no end), a saved series is capped at the stored occurrence count,
                ' at least 1, while a compare-only copy keeps NoEndDate True. Range 2 uses the
                ' stored count, and range 3 uses the end-by date when it parses.
                If adt_recurreacepatter.Rows(0).Item("range_type") = 1 Then
                    If saveNewOjbect Then
                        Dim id_Revcuring As Integer = clsArchiOfficeHelper.gf_GetReccuringCount(AoRecord("event_Recurrence_id").ToString)
                        If id_Revcuring < 1 Then id_Revcuring = 1
                        recurringPattern.NoEndDate = False
                        recurringPattern.Occurrences = id_Revcuring
                    Else
                        recurringPattern.NoEndDate = True
                    End If

                ElseIf adt_recurreacepatter.Rows(0).Item("range_type") = 2 Then
                    recurringPattern.NoEndDate = False
                    recurringPattern.Occurrences = adt_recurreacepatter.Rows(0).Item("number_of_occurrences")
                ElseIf adt_recurreacepatter.Rows(0).Item("range_type") = 3 Then
                    recurringPattern.NoEndDate = False
                    Dim id_EndBy As DateTime
                    If DateTime.TryParse(adt_recurreacepatter.Rows(0).Item("occurrence_end_by"), id_EndBy) Then recurringPattern.PatternEndDate = id_EndBy
                End If
                ' The pattern is handed back only when the caller passed a non-Nothing value; with
                ' the default Nothing, the ByRef argument is left unassigned.
                If Not outRecPatter Is Nothing Then
                    outRecPatter = recurringPattern
                End If
                If saveNewOjbect = True Then
                    Dim AoAttendee As DataTable = clsArchiOfficeHelper.gf_GetEventAttendees(AoRecord.Item("event_id"))
                    ' DefaultIfEmpty yields a single Nothing when there are no attendees, which
                    ' String.Join turns into an empty string.
                    Dim eventAttendee = String.Join(";", AoAttendee.AsEnumerable().Select(Function(ea As DataRow) ea.Field(Of String)("description")).DefaultIfEmpty.ToArray)
                    ' Attendees are added only to a saved series, so the compare-only copy carries
                    ' none.
                    appItem.OptionalAttendees = lf_GetMergeVale(eventAttendee, appItem.OptionalAttendees, Enm_RecordPeriority.ArchiOffice)
                    appItem.Save()
                End If

                Return appItem
            Else
                Return Nothing
            End If
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("CreateRecurringAppointment", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Function
    ''' <summary>
    ''' Compares twelve pattern properties one by one and returns False at the first difference, or
    ''' True when all of them match. lf_GetMergeEvent passes it a pattern built from the database
    ''' and the pattern in Outlook, so any difference, even one minute in EndTime, rebuilds the
    ''' series.
    ''' </summary>
    Public Shared Function lf_CompareReccuringPattern(ByVal Aoobject As RecurrencePattern, ByVal outlookobject As RecurrencePattern) As Boolean
        If Aoobject.DayOfMonth <> outlookobject.DayOfMonth Then Return False
        If Aoobject.DayOfWeekMask <> outlookobject.DayOfWeekMask Then Return False
        If Aoobject.EndTime <> outlookobject.EndTime Then Return False
        If Aoobject.Instance <> outlookobject.Instance Then Return False
        If Aoobject.Interval <> outlookobject.Interval Then Return False
        If Aoobject.MonthOfYear <> outlookobject.MonthOfYear Then Return False
        If Aoobject.NoEndDate <> outlookobject.NoEndDate Then Return False
        If Aoobject.Occurrences <> outlookobject.Occurrences Then Return False
        If Aoobject.PatternEndDate <> outlookobject.PatternEndDate Then Return False
        If Aoobject.PatternStartDate <> outlookobject.PatternStartDate Then Return False
        If Aoobject.RecurrenceType <> outlookobject.RecurrenceType Then Return False
        If Aoobject.StartTime <> outlookobject.StartTime Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Deletes every appointment found for the recurrence id, looked up either by the
    ''' MASTEROUTLOOKID property or as individual recurring items. An empty id returns False at
    ''' once; otherwise the function ends without a Return and gives Nothing.
    ''' </summary>
    Private Shared Function lf_DeleteReccruingApt(ByVal rec_id As String, Optional ByVal isMasteList As Boolean = False)

        If String.IsNullOrEmpty(rec_id) Then

            Return False

        End If
        Dim appita As New List(Of AppointmentItem)

        If isMasteList Then
            appita = clsOutlookHelper.gf_GetRecLastAptlistByMAsreID("MASTEROUTLOOKID", rec_id)
        Else
            appita = clsOutlookHelper.gf_GetIndvidaulRecurringAppointmentList(rec_id)
        End If

        ' Items are deleted as they are found, and an exception stops the loop and goes on to the
        ' caller.
        For Each _app In appita
            _app.Delete()
        Next

    End Function
    ''' <summary>
    ''' Picks a search window for a series. One with an end date gets the widest possible range, and
    ''' an endless one gets a window around now sized by recurrence type; for example, yearly runs
    ''' from 15 years back to 25 ahead. Types not listed keep the caller's start value and get an
    ''' end two years from now.
    ''' </summary>
    Private Shared Sub lf_GetRecStartEndDate(ByVal _app As AppointmentItem, ByRef startdate As DateTime, ByRef enddate As DateTime)
        If Not _app.GetRecurrencePattern.NoEndDate Then
            startdate = DateTime.MinValue
            enddate = DateTime.MaxValue
        ElseIf _app.GetRecurrencePattern.NoEndDate Then
            enddate = DateTime.Now.AddYears(2)
            Select Case _app.GetRecurrencePattern.RecurrenceType
                Case Outlook.OlRecurrenceType.olRecursDaily
                    startdate = DateTime.Now.AddYears(-1)
                    enddate = DateTime.Now.AddYears(1)
                Case Outlook.OlRecurrenceType.olRecursMonthly
                    startdate = DateTime.Now.AddYears(-10)
                    enddate = DateTime.Now.AddYears(10)
                Case Outlook.OlRecurrenceType.olRecursMonthNth
                    startdate = DateTime.Now.AddYears(-10)
                    enddate = DateTime.Now.AddYears(20)
                Case Outlook.OlRecurrenceType.olRecursWeekly
                    startdate = DateTime.Now.AddYears(-5)
                    enddate = DateTime.Now.AddYears(10)
                Case Outlook.OlRecurrenceType.olRecursYearly
                    startdate = DateTime.Now.AddYears(-15)
                    enddate = DateTime.Now.AddYears(25)
                Case Outlook.OlRecurrenceType.olRecursYearNth
                    startdate = DateTime.Now.AddYears(-15)
                    enddate = DateTime.Now.AddYears(50)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for a non-recurring master. Otherwise it returns the recurring items in
    ''' ListOfApp whose interval, occurrence count, pattern end date, start time and end time equal
    ''' the master's, and whose start is on or after the master's pattern start.
    ''' </summary>
    Private Shared Function gf_GetFilterReccuringAppointments(ByVal lo_masterTask As AppointmentItem, ByVal ListOfApp As List(Of AppointmentItem)) As List(Of AppointmentItem)
        If Not lo_masterTask.IsRecurring Then Return Nothing
        Dim AppPtrn As RecurrencePattern = lo_masterTask.GetRecurrencePattern
        Dim pathStarDate As DateTime = AppPtrn.PatternStartDate
        Dim pathEndDate As DateTime = DateTime.Now.AddMonths(1)
        If Not AppPtrn.NoEndDate Then
            pathEndDate = AppPtrn.PatternEndDate
        End If
        Return (From lst As AppointmentItem In ListOfApp Where lst.IsRecurring = True AndAlso _
          lst.GetRecurrencePattern.Interval = lo_masterTask.GetRecurrencePattern.Interval AndAlso _
           lst.GetRecurrencePattern.Occurrences = lo_masterTask.GetRecurrencePattern.Occurrences AndAlso _
           lst.Start >= pathStarDate AndAlso lst.GetRecurrencePattern.PatternEndDate = lo_masterTask.GetRecurrencePattern.PatternEndDate AndAlso _
           lst.GetRecurrencePattern.StartTime = lo_masterTask.GetRecurrencePattern.StartTime AndAlso lst.GetRecurrencePattern.EndTime = lo_masterTask.GetRecurrencePattern.EndTime Select lst).ToList

    End Function
    ''' <summary>
    ''' Turns a weekday bit mask into stored day codes, one per line. Each pass finds the band the
    ''' remaining value falls in, takes off a power of two and writes that day's code. For example,
    ''' 10 (olMonday 2 plus olWednesday 8) first takes off 8 and writes "3,", then takes off 2 and
    ''' writes "1,". Reversing gives ",1,3", the commas become line feeds, and the leading one is
    ''' dropped, leaving "1", a line feed, and "3".
    ''' </summary>
    Private Shared Function lf_GetDaysOfWeek(ByVal value As Integer) As String

        Dim _char As Char
        Dim str As String = String.Empty
        Dim strArray() As Char
        Dim sv As Short = value
        While sv > 0
            If sv <= Math.Pow(2, 0) Then
                sv = sv - Math.Pow(2, 0)
                str += "0,"
            ElseIf sv <= Math.Pow(2, 1) Then
                If sv = Math.Pow(2, 1) Then
                    sv = sv - Math.Pow(2, 1)
                    str += "1,"
                Else
                    sv = sv - Math.Pow(2, 0)
                End If
            ElseIf sv <= Math.Pow(2, 2) Then
                If sv = Math.Pow(2, 2) Then
                    sv = sv - Math.Pow(2, 2)
                    str += "2,"
                Else
                    sv = sv - Math.Pow(2, 1)
                    str += "1,"
                End If
            ElseIf sv <= Math.Pow(2, 3) Then
                If sv = Math.Pow(2, 3) Then
                    sv = sv - Math.Pow(2, 3)
                    str += "3,"
                Else
                    sv = sv - Math.Pow(2, 2)
                    str += "2,"
                End If
            ElseIf sv <= Math.Pow(2, 4) Then
                If sv = Math.Pow(2, 4) Then
                    sv = sv - Math.Pow(2, 4)
                    str += "4,"
                Else
                    sv = sv - Math.Pow(2, 3)
                    str += "3,"
                End If
            ElseIf sv <= Math.Pow(2, 5) Then
                If sv = Math.Pow(2, 5) Then
                    sv = sv - Math.Pow(2, 5)
                    str += "5,"
                Else
                    sv = sv - Math.Pow(2, 4)
                    str += "4,"
                End If
            ElseIf sv <= Math.Pow(2, 6) Then
                If sv = Math.Pow(2, 6) Then
                    sv = sv - Math.Pow(2, 6)
                    str += "6,"
                Else
                    sv = sv - Math.Pow(2, 5)
                    str += "5,"
                End If
            ElseIf sv <= Math.Pow(2, 7) Then
                If sv = Math.Pow(2, 7) Then
                    sv = sv - (Math.Pow(2, 7) - 1)
                    str += "6,"
                Else
                    sv = sv - Math.Pow(2, 6)
                    str += "6,"
                End If


            End If

        End While
        ' Reversing character by character puts the codes in ascending order, which works because
        ' every code is a single digit.
        strArray = str.ToCharArray
        Array.Reverse(strArray)

        str = New String(strArray)
        _char = vbLf
        str = str.Replace(",", _char)

        ' A string of one character or none is returned unchanged.
        If str.Length > 1 Then
            str = str.Substring(1)
        End If
        Return str
    End Function
    ''' <summary>
    ''' Maps a single-day flag to its stored code, Sunday 0 through Saturday 6, matching the codes
    ''' that CreateRecurringAppointment reads. A mask holding more than one day matches no Case, so
    ''' the function ends without a Return and gives 0.
    ''' </summary>
    Private Shared Function lf_GetAoDayValue(ByVal daysofweek As OlDaysOfWeek) As Short
        Select Case daysofweek
            Case = OlDaysOfWeek.olSunday
                Return 0

            Case = OlDaysOfWeek.olMonday
                Return 1

            Case = OlDaysOfWeek.olTuesday
                Return 2

            Case = OlDaysOfWeek.olWednesday
                Return 3

            Case = OlDaysOfWeek.olThursday
                Return 4

            Case = OlDaysOfWeek.olFriday
                Return 5

            Case = OlDaysOfWeek.olSaturday
                Return 6


        End Select


    End Function
    ''' <summary>
    ''' Derives the stored pattern fields from an Outlook pattern. PatternType is 2 whenever the
    ''' mask holds any day and 1 otherwise; for example, olMonday with Interval 3 gives 2.
    ''' </summary>
    Private Shared Sub lf_SetReccurringPattern(ByRef PatternType As Integer, ByRef pattern As String, ByRef daysofweek As String, ByRef qualifier As Integer, ByVal _app As RecurrencePattern)

        If _app.DayOfWeekMask = Outlook.OlDaysOfWeek.olNone And _app.Interval = 1 Then
            PatternType = 1
        ElseIf _app.DayOfWeekMask <> Outlook.OlDaysOfWeek.olNone And _app.Interval = 1 Then
            PatternType = 2
        ElseIf _app.DayOfWeekMask <> Outlook.OlDaysOfWeek.olNone And _app.Interval <> 1 Then
            PatternType = 2
        Else
            PatternType = 1
        End If
        Select Case _app.RecurrenceType
            Case = Outlook.OlRecurrenceType.olRecursDaily
                pattern = "Daily"
                If PatternType = 2 Then daysofweek = "6"


            Case = Outlook.OlRecurrenceType.olRecursWeekly
                pattern = "Weekly"
                ' A Monday-to-Friday weekly pattern with Interval 0 is stored as Daily with code
                ' "6"; other weekly patterns with days list each day through lf_GetDaysOfWeek.
                If _app.DayOfWeekMask = (Outlook.OlDaysOfWeek.olMonday Or Outlook.OlDaysOfWeek.olTuesday Or Outlook.OlDaysOfWeek.olWednesday Or Outlook.OlDaysOfWeek.olThursday Or Outlook.OlDaysOfWeek.olFriday) AndAlso _app.Interval = 0 Then
                    daysofweek = "6"
                    pattern = "Daily"
                ElseIf PatternType = 2 Then
                    daysofweek = lf_GetDaysOfWeek(_app.DayOfWeekMask)

                End If


            Case = Outlook.OlRecurrenceType.olRecursMonthly, Outlook.OlRecurrenceType.olRecursMonthNth
                pattern = "Monthly"
                If PatternType = 2 Then
                    ' Monthly and yearly patterns with a day keep one day code plus the instance
                    ' as the qualifier; the Short code becomes a string on assignment.
                    daysofweek = lf_GetAoDayValue(_app.DayOfWeekMask)
                    qualifier = _app.Instance
                End If


            Case = Outlook.OlRecurrenceType.olRecursYearly, Outlook.OlRecurrenceType.olRecursYearNth
                pattern = "Yearly"
                If PatternType = 2 Then
                    daysofweek = lf_GetAoDayValue(_app.DayOfWeekMask)

                    qualifier = _app.Instance
                End If


        End Select
    End Sub

    ''' <summary>
    ''' create attendee for new outlook Appointment,send creater as Attendee 
    ''' set flag user_language_flag=True for Creater
    ''' </summary>
    ''' <param name="_app"></param>
    ''' <param name="defaultreceipt"></param>
    ''' <param name="loginuserid"></param>
    ''' <remarks></remarks>
    Private Shared Sub lf_SaveAppointment(ByRef _app As AppointmentItem, _
                                          ByVal defaultreceipt As String, _
                                          ByRef loginuserid As Guid, _
                                          ByVal recid As Guid, Optional ByVal isReccuring As Boolean = False, Optional ByRef outlookidls As String = "")
        ' A failing step ends the save; gf_SyncEvents reports it and keeps the sync date.

        Dim userid As Guid
        Dim contactname As String
        Dim dtb_contactName As DataTable
        Dim AtteRecorCount As Short
        Dim appqrId As Long
        '------- create event record-----------
        Dim myrow As DataRow
        Dim allday = False
        Dim aptsubject As String
        Dim aptquilfication As String
        Dim aptprojectname As String
        ' Recipient addresses are made distinct, and each is then quoted as an SQL literal with
        ' its apostrophes doubled, so it's becomes 'it''s'.
        Dim ListOfAttendee = (From rec As Recipient In _app.Recipients _
                       Select rec.Address).Distinct.ToList
        Dim ListOfAttendeeAs As New List(Of String)
        For Each item In ListOfAttendee
            ListOfAttendeeAs.Add("'" & If(item, String.Empty).Replace("'", "''") & "'")
        Next
        ' Without recipients there is nothing to look up, and an empty IN list is not valid SQL.
        dtb_contactName = If(ListOfAttendeeAs.Count = 0, New DataTable, clsArchiOfficeHelper.gf_GetDataTable("select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c  on cm.contact_id=c.contact_id where cm.description in ( " + String.Join(",", ListOfAttendeeAs.ToArray) + " )", ""))
        AtteRecorCount = 0
        aptsubject = _app.Subject
        ' Reads the subject format built in CreateRecurringAppointment. Example:
        ' "[1001][Library]:Kickoff" gives qualification "1001", project "Library" and subject
        ' "Kickoff". Any other subject, e.g. "Call: budget", stays whole.
        If aptsubject Like "[[]*][[]*]:*" Then
            aptquilfication = aptsubject.Substring(1, aptsubject.IndexOf("]", 1) - 1)
            aptprojectname = aptsubject.Substring(aptsubject.IndexOf("]") + 2)
            If aptprojectname.Length > 0 Then aptprojectname = aptprojectname.Substring(0, aptprojectname.IndexOf("]"))


            aptsubject = aptsubject.Substring(aptsubject.IndexOf(":") + 1)
        End If

        ' The event id is taken before the attendee rows are written so that they can refer to it.
        appqrId = clsArchiOfficeHelper.gf_GetNewTableID("event", "event_id")


        ' One attendee row is written for each contact whose communication description matched a
        ' recipient; a contact id that fails to parse gives Guid.Empty.
        For Each myrow In dtb_contactName.Rows
            AtteRecorCount += 1
            Guid.TryParse(myrow.Item("contact_id").ToString, userid)
            contactname = myrow(1).ToString
            clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, appqrId, GlobalUserID.ToString, userid.ToString, contactname, False)


        Next
        ' The user is always added as an attendee under defaultreceipt, flagged True, after the
        ' matched contacts.
        clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, appqrId, GlobalUserID.ToString, GlobalUserContactID.ToString, defaultreceipt, True)


        ' The contact name stored on the event is the single matched contact's display name,
        ' "<None>" when nothing matched, or "<Multiple>" when more than one did; only matched
        ' contacts count, not the user.
        If AtteRecorCount = 0 Then
            contactname = "<None>"
        ElseIf AtteRecorCount > 1 Then
            contactname = "<Multiple>"
        End If
        clsArchiOfficeHelper.gf_CreateNewEvent(aptquilfication, aptprojectname, appqrId, aptsubject, _app.Body, gf_GetEventTypeID(gEventType.Appointment), _app.Start, _app.Start, _app.End, _app.Start, GlobalUserID, contactname, False, _app.AllDayEvent, False, allday, isReccuring, recid.ToString, _app.Duration)


        '----------Create userSync for user-------
        clsArchiOfficeHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid, GlobalUserID, appqrId, 1)
        ' A series gets an Outlook id made of gs_GlobalID, an underscore and the new event id,
        ' plus MASTEROUTLOOKID set to the recurrence id, and the id is handed back through
        ' outlookidls. A single appointment takes its id from lf_GetOutlookID. Both paths store it
        ' in the shared ls_OutlookID.
        If isReccuring Then
            ls_OutlookID = String.Concat(gs_GlobalID, "_", appqrId.ToString)
            lf_SetObjectProperties(_app, "MASTEROUTLOOKID", recid.ToString)
            outlookidls = ls_OutlookID
        Else
            ls_OutlookID = lf_GetOutlookID(_app, appqrId.ToString, True)
        End If
        lf_SetObjectProperties(_app, "OUTLOOKID", ls_OutlookID)
        ' Type and ArchiOS are stamped before the final save, so the link below is written only
        ' after the item has been saved with its ids.
        lf_SetObjectProperties(_app, "Type", "OLD")
        lf_SetObjectProperties(_app, "ArchiOS", "SAVE")
        _app.Save()
        '----------Create userSync for user-------
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, appqrId, GlobalOlClientID, ls_OutlookID, "user_sync_event", True)

    End Sub

    ''' <summary>
    ''' Map event type to its GUID
    ''' </summary>
    ''' <param name="li_eventTypeid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function lf_GetEventType(ByVal li_eventTypeid As String) As gEventType
        ' Type GUIDs are compared as exact strings, so any other text, including one in a
        ' different letter case or wrapped in braces, falls through to Appointment.
        Select Case li_eventTypeid
            Case "00000003-0000-0000-0000-000000000000"
                Return gEventType.Appointment
            Case "00000002-0000-0000-0000-000000000000"
                Return gEventType.Todo
            Case "00000001-0000-0000-0000-000000000000"
                Return gEventType.Milestone
            Case "00000004-0000-0000-0000-000000000000"
                Return gEventType.Submittal
            Case "00000005-0000-0000-0000-000000000000"
                Return gEventType.RFI
        End Select
        Return gEventType.Appointment
    End Function


End Class
