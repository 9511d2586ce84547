Imports ArchiOffice2016OutlookSync
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Each test starts from four seeded events: a project meeting, an all-day event, a to-do with an
''' attendee and a weekly series. It runs an event helper and checks the ArchiOffice calendar and
''' task folders against the event tables.
''' </summary>
Public Class EventTests
    Inherits TestBase

    Private Const Calendar As String = "ArchiOffice\ArchiOffice Calendar"
    Private Const Tasks As String = "ArchiOffice\ArchiOffice Tasks"
    Private Shared ReadOnly Jane As New Guid("66666666-0000-0000-0000-000000000001")
    ''' <summary>
    ''' This id links event 4 to its event_recurrence row. Its pattern is traced where that row is
    ''' inserted.
    ''' </summary>
    Private Shared ReadOnly Weekly As New Guid("66666666-0000-0000-0000-0000000000e1")

    Public Sub New()
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,clc_flag_sync) values('{0}','Jane','Roe','Roe Jane',1)", Jane)
        Exec("insert into communications(communication_id,description,contact_id,system_type_id) values('66666666-0000-0000-0000-0000000000c1','jane@roe.org','{0}',4)", Jane)
        ' The project's number and name make up the prefix that Kickoff's Outlook subject is
        ' expected to carry: "[P-100][Library]:Kickoff".
        Exec("insert into project(project_id,project_number,project_name,folder,clc_project_name_full) values('66666666-0000-0000-0000-0000000000b1','P-100','Library','P-100','P-100: Library')")
        ' All four events share this column list. Event 3 uses a different event_type_id and a
        ' status of 'Pending', and the tests expect it in the Tasks folder, not the calendar.
        Const columns As String = "insert into event(event_id,name,description,event_type_id,start_datetime,end_datetime,event_date,duration,flag_all_day_event,clc_eventstatus,flag_progress_done,project_id,clc_project_number,clc_project_name,event_recurrence_id,flag_repeating_event,modify_date) values"
        ' The event runs 09:00 to 10:30 with a duration of 1.5. It is expected in Outlook with the
        ' same Start and End and no all-day flag.
        Exec(columns & "(1,'Kickoff','Agenda','00000003-0000-0000-0000-000000000000','2027-01-11 09:00:00','2027-01-11 10:30:00','2027-01-11 09:00:00',1.5,0,null,0,'66666666-0000-0000-0000-0000000000b1','P-100','Library',null,0,'2026-01-01 10:00:00')")
        ' The all-day flag is set, and start and end are both midnight. The Outlook item must have
        ' AllDayEvent set.
        Exec(columns & "(2,'Site visit','','00000003-0000-0000-0000-000000000000','2027-01-12 00:00:00','2027-01-12 00:00:00','2027-01-12 00:00:00',24,1,null,0,null,null,null,null,0,'2026-01-01 10:00:00')")
        Exec(columns & "(3,'Send drawings','To the client','00000002-0000-0000-0000-000000000000','2027-01-13 08:00:00','2027-01-15 17:00:00','2027-01-13 08:00:00',null,0,'Pending',0,null,null,null,null,0,'2026-01-01 10:00:00')")
        ' flag_repeating_event is 1 and the recurrence id is Weekly, so this event opens and syncs
        ' as a series.
        Exec(columns & "(4,'Team meeting','','00000003-0000-0000-0000-000000000000','2027-01-04 09:00:00','2027-01-04 10:00:00','2027-01-04 09:00:00',1,0,null,0,null,null,null,'{0}',1,'2026-01-01 10:00:00')", Weekly)
        ' days_of_week holds '1' and '3' on two lines, and the test expects Monday and Wednesday.
        ' From Monday, January 4, 2027, ten occurrences are Jan 4, 6, 11, 13, 18, 20, 25, 27 and
        ' Feb 1, 3, so the pattern ends on February 3.
        Exec("insert into event_recurrence(event_recurrence_id,pattern,pattern_type,frequency,days_of_week,start_datetime,stop_datetime,range_type,number_of_occurrences,qualifier,modify_date) values('{0}','Weekly',2,1,'1' || char(10) || '3','2027-01-04 09:00:00','2027-01-04 10:00:00',2,10,0,'2026-01-01 10:00:00')", Weekly)
        Exec("insert into event_attendee(event_attendee_id,event_id,contact_id) values('66666666-0000-0000-0000-0000000000d1',3,'{0}')", Jane)
        For id = 1 To 4
            Exec("insert into user_sync_event(user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id) values('{0}','{1}',{2},1,1)", Guid.NewGuid(), UserID, id)
        Next
    End Sub

    ''' <summary>An appointment made in Outlook, which the database does not know, before the others but the series.</summary>
    Private Sub AddDentist()
        ' On January 10 the Dentist comes before every seeded event except the series, which
        ' starts January 4. Jane's address as recipient should give an event_attendee row for her.
        Dim dentist As Outlook.AppointmentItem = StoreFolder(Store(), Calendar).Items.Add(Outlook.OlItemType.olAppointmentItem)
        dentist.Subject = "Dentist"
        dentist.Start = #1/10/2027 3:00:00 PM#
        dentist.Duration = 60
        dentist.Recipients.Add("jane@roe.org")
        dentist.Save()
    End Sub

    Private Function Appointment(ByVal subject As String) As Outlook.AppointmentItem
        ' EndsWith matches subjects that the sync prefixed, so "Kickoff" finds
        ' "[P-100][Library]:Kickoff". Single fails on none or several matches.
        Return ItemsOf(Calendar).Cast(Of Outlook.AppointmentItem).Single(Function(a) a.Subject.EndsWith(subject))
    End Function

    <Fact>
    Public Sub TwoWaySyncBringsBothSidesTogetherAndASecondSyncChangesNothing()
        AddDentist()
        Run(Sub() Assert.True(clsEventHelper.gf_SyncEvents(True)))

        Assert.Empty(Errors)
        Dim kickoff As Outlook.AppointmentItem = Appointment("Kickoff")
        Assert.Equal("[P-100][Library]:Kickoff", kickoff.Subject)
        Assert.Equal({#1/11/2027 9:00:00 AM#, #1/11/2027 10:30:00 AM#}, {kickoff.Start, kickoff.End})
        Assert.False(kickoff.AllDayEvent)
        Assert.True(Appointment("Site visit").AllDayEvent)
        Dim pattern As Outlook.RecurrencePattern = Appointment("Team meeting").GetRecurrencePattern()
        Assert.Equal(Outlook.OlRecurrenceType.olRecursWeekly, pattern.RecurrenceType)
        Assert.Equal(Outlook.OlDaysOfWeek.olMonday Or Outlook.OlDaysOfWeek.olWednesday, pattern.DayOfWeekMask)
        Assert.Equal(10, pattern.Occurrences)
        Assert.Equal(#2/3/2027#, pattern.PatternEndDate.Date)
        Dim task As Outlook.TaskItem = ItemsOf(Tasks).Cast(Of Outlook.TaskItem).Single()
        Assert.Equal("Send drawings", task.Subject)
        Assert.Equal("jane@roe.org", task.Recipients(1).Address)

        ' This is the four seeded events plus the Dentist, imported once from Outlook.
        Assert.Equal(5, Count("event"))
        Dim dentist As DataTable = Rows("select * from event where name='Dentist'")
        Assert.Equal(1, dentist.Rows.Count)
        Dim id As Object = dentist.Rows(0)("event_id")
        ' The imported appointment is not all-day and is marked with clc_flag_outlook.
        Assert.Equal({False, True}, {CBool(dentist.Rows(0)("flag_all_day_event")), CBool(dentist.Rows(0)("clc_flag_outlook"))})
        ' Two attendee rows are expected among Jane and UserContactID for the Dentist event.
        Assert.Equal(2, Count("event_attendee", "event_id=" & id.ToString() & " and contact_id in ('" & Jane.ToString() & "','" & UserContactID.ToString() & "')"))
        Assert.Equal(Appointment("Dentist").UserProperties("OUTLOOKID").Value, Rows("select sync_id_outlook from user_sync_event where event_id={0}", id).Rows(0)(0))

        ' Equal snapshots of the four tables after a second two-way run prove that nothing is
        ' added or rewritten.
        Dim before As String = Snapshot("event", "event_attendee", "event_recurrence", "user_sync_event")
        Run(Sub() Assert.True(clsEventHelper.gf_SyncEvents(True)))
        Assert.Equal(before, Snapshot("event", "event_attendee", "event_recurrence", "user_sync_event"))
    End Sub

    <Fact>
    Public Sub OneWaySyncLeavesTheOutlookOnlyAppointmentOutOfTheDatabase()
        AddDentist()
        Run(Sub() clsEventHelper.gf_SyncEvents(False))

        Assert.Equal(0, Count("event", "name='Dentist'"))
        ' One-way sync leaves the Dentist out of the database. The calendar holds Kickoff, Site
        ' visit, the series and the Dentist, while the to-do sits in Tasks.
        Assert.Equal(4, ItemsOf(Calendar).Count)
    End Sub

    <Fact>
    Public Sub TheLaterChangeWinsOnEitherSideAndADeletedItemRowRemovesItsItem()
        Run(Sub() clsEventHelper.gf_SyncEvents(True))
        ' Event dates are compared to the second.
        Threading.Thread.Sleep(1100)
        Dim kickoff As Outlook.AppointmentItem = Appointment("Kickoff")
        kickoff.Body = "Agenda changed in Outlook"
        kickoff.Save()
        ' A modify_date one minute ahead makes the database win for event 2, so its Outlook item
        ' must be renamed.
        Exec("update event set name='Site inspection', modify_date='{0:yyyy-MM-dd HH:mm:ss}' where event_id=2", Date.Now.AddMinutes(1))
        ' Event 3's sync id is copied into sync_deleted_items before its row is deleted. The next
        ' run uses that row to remove the task and then clears the table.
        Exec("insert into sync_deleted_items(sync_id_outlook,event_id,user_id,item_type) select sync_id_outlook,event_id,user_id,'EVENT' from user_sync_event where event_id=3")
        Exec("delete from event where event_id=3")

        Run(Sub() clsEventHelper.gf_SyncEvents(True))

        Assert.Empty(Errors)
        Assert.Equal("Agenda changed in Outlook", Rows("select description from event where event_id=1").Rows(0)(0))
        Assert.Equal("Site inspection", Appointment("Site inspection").Subject)
        Assert.Empty(ItemsOf(Tasks))
        Assert.Equal(0, Count("sync_deleted_items"))
    End Sub

    <Fact>
    Public Sub AddOpensAnAppointmentOrASeriesPrefilledSavingWritesBackAndViewOpensItPastOneWithoutOutlookID()
        AddDentist()
        Dim shown As String = Nothing
        AsUser(Sub(item)
                   ' item is late bound here because the callback serves contacts, mails and tasks
                   ' as well, so Start goes through CDate before formatting.
                   shown = item.Subject & " " & CDate(item.Start).ToString("HH:mm")
                   item.Body = "Agenda from Outlook"
               End Sub, "Yes", Sub() Run(Sub() clsEventHelper.gf_CreateOutlookEvent(1, Enm_Operation.[New])))

        ' The opened appointment shows the prefixed subject and a start at 09:00. Saving it writes
        ' Body into the event's description.
        Assert.Equal("[P-100][Library]:Kickoff 09:00", shown)
        Assert.Equal("Agenda from Outlook", Rows("select description from event where event_id=1").Rows(0)(0))
        Assert.Equal(Appointment("Kickoff").UserProperties("OUTLOOKID").Value, Rows("select sync_id_outlook from user_sync_event where event_id=1").Rows(0)(0))
        AsUser(Sub(item) shown = item.Subject, "Yes", Sub() Run(Sub() clsEventHelper.gf_ViewEventDetail(1)))
        Assert.Equal("[P-100][Library]:Kickoff", shown)
        ' Event 2 has no Outlook item yet, so viewing it shows exactly one message box and opens
        ' nothing.
        Assert.Equal({clsAOGeneral.gs_MessageBoxTitle}, AsUser(Nothing, "OK", Sub() Run(Sub() clsEventHelper.gf_ViewEventDetail(2))))

        AsUser(Sub(item)
                   shown = item.Subject & " " & item.IsRecurring
                   item.Body = "Weekly from Outlook"
               End Sub, "Yes", Sub() Run(Sub() clsEventHelper.gf_CreateOutlookEvent(4, Enm_Operation.[New])))
        ' Event 4 opens as a recurring appointment, and its saved Body reaches the description of
        ' the series row.
        Assert.Equal("Team meeting True", shown)
        Assert.Equal("Weekly from Outlook", Rows("select description from event where event_id=4").Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub AddOpensAToDoAsATaskWhoseSaveWritesBackAndViewOpensIt()
        Dim shown As String = Nothing
        AsUser(Sub(item)
                   ' Event 3 opens as a TaskItem, and its first recipient comes from Jane's
                   ' attendee row and mail address.
                   shown = item.Subject & " " & CType(item, Outlook.TaskItem).Recipients(1).Address
                   item.Body = "Drawings from Outlook"
               End Sub, "Yes", Sub() Run(Sub() clsEventHelper.gf_CreateOutlookEvent(3, Enm_Operation.[New])))

        Assert.Equal("Send drawings jane@roe.org", shown)
        Assert.Equal("Drawings from Outlook", Rows("select description from event where event_id=3").Rows(0)(0))
        AsUser(Sub(item) shown = item.Body, "Yes", Sub() Run(Sub() clsEventHelper.gf_ViewEventDetail(3)))
        Assert.Equal("Drawings from Outlook", shown)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ARecurringSeriesIsRenewedWhenItsPatternChangesAndOneMadeInOutlookGetsItsPatternRow()
        ' A yearly series on March 15.
        Exec("insert into event(event_id,name,event_type_id,start_datetime,end_datetime,event_date,flag_all_day_event,event_recurrence_id,flag_repeating_event,modify_date) values(5,'Anniversary','00000003-0000-0000-0000-000000000000','2027-03-15 09:00:00','2027-03-15 10:00:00','2027-03-15 09:00:00',0,'66666666-0000-0000-0000-0000000000e2',1,'2026-01-01 10:00:00')")
        ' The recurrence is 3 occurrences on day 15 of month 3, from March 15, 2027. The first
        ' occurrence is expected to start at 09:00 that day.
        Exec("insert into event_recurrence(event_recurrence_id,pattern,pattern_type,frequency,start_datetime,stop_datetime,range_type,number_of_occurrences,qualifier,dayofmonth,monthofyear,modify_date) values('66666666-0000-0000-0000-0000000000e2','Yearly',1,1,'2027-03-15 09:00:00','2027-03-15 10:00:00',2,3,0,15,3,'2026-01-01 10:00:00')")
        Exec("insert into user_sync_event(user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id) values('{0}','{1}',5,1,1)", Guid.NewGuid(), UserID)
        Run(Sub() clsEventHelper.gf_SyncEvents(True))
        Assert.Equal(#3/15/2027 9:00:00 AM#, Appointment("Anniversary").Start)
        ' With no where clause, this updates every event_recurrence row, the weekly and the yearly
        ' one alike, to 6 occurrences with a later modify_date, so the database wins for both
        ' series.
        Exec("update event_recurrence set number_of_occurrences=6, modify_date='{0:yyyy-MM-dd HH:mm:ss}'", Date.Now.AddMinutes(1))
        ' The Review series is made only in Outlook: weekly on Tuesdays from Tuesday, January 5,
        ' 2027, for 5 occurrences.
        Dim review As Outlook.AppointmentItem = StoreFolder(Store(), Calendar).Items.Add(Outlook.OlItemType.olAppointmentItem)
        review.Subject = "Review"
        review.Start = #1/5/2027 2:00:00 PM#
        review.Duration = 30
        With review.GetRecurrencePattern()
            .RecurrenceType = Outlook.OlRecurrenceType.olRecursWeekly
            .DayOfWeekMask = Outlook.OlDaysOfWeek.olTuesday
            .Interval = 1
            .StartTime = review.Start
            .EndTime = review.End
            .PatternStartDate = review.Start.Date
            .Occurrences = 5
        End With
        review.Save()

        Run(Sub() clsEventHelper.gf_SyncEvents(True))

        Assert.Empty(Errors)
        ' Only one Team meeting item may remain, so the series must be renewed in place rather
        ' than added a second time. Its pattern must show the new 6 occurrences.
        Dim meetings = ItemsOf(Calendar).Cast(Of Outlook.AppointmentItem).Where(Function(a) a.Subject = "Team meeting").ToList()
        Assert.Equal(6, meetings.Single().GetRecurrencePattern().Occurrences)
        Dim row As DataRow = Rows("select r.* from event e join event_recurrence r on r.event_recurrence_id=e.event_recurrence_id where e.name='Review'").Rows(0)
        ' The imported series must get a Weekly pattern row with days_of_week "2" for Tuesday, 5
        ' occurrences and a frequency of 1.
        Assert.Equal({"Weekly", "2", "5", "1"}, {row("pattern"), row("days_of_week"), row("number_of_occurrences").ToString(), row("frequency").ToString()})
    End Sub
End Class
