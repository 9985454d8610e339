''' <summary>
''' Tests the two-way sync between the database's events and the Outlook calendar and task folders.
''' Each test builds a fresh database from Rows and sometimes ContactTests.Rows, then runs
''' gf_SyncEvents, gf_CreateOutlookEvent or gf_ViewEventDetail and checks both sides: the Outlook
''' items, and the database through the sqlite3 helper. In the Rows data, event type 00000003 rows
''' become calendar appointments and type 00000002 rows become tasks. A later sync decides direction
''' by which side changed last. Rows deleted in the database and listed in sync_deleted_items remove
''' their Outlook items before a two-way import.
''' </summary>
Public Class EventTests
    Inherits Fixture

    ''' <summary>
    ''' Three events for the one user: a plain appointment tied to project P-12, a task, and a
    ''' weekly recurrence whose days_of_week holds "1" and "3" on separate lines. Each event has a
    ''' user_sync_event row, so each of the three is synced.
    ''' </summary>
    Friend Const Rows As String =
        "INSERT INTO user_table (user_id, contact_id, clc_user_name) VALUES ('11111111-1111-1111-1111-111111111111', 'aaaaaaaa-0000-0000-0000-000000000009', 'Pat Owner');" &
        "INSERT INTO project (project_id, project_number, project_name) VALUES ('eeeeeeee-0000-0000-0000-000000000001', 'P-12', 'Main St');" &
        "INSERT INTO event (event_id, event_type_id, name, description, start_datetime, end_datetime, duration, flag_all_day_event, project_id, modify_date) VALUES (1, '00000003-0000-0000-0000-000000000000', 'Kickoff', 'agenda', '2026-12-01 09:00:00', '2026-12-01 10:30:00', 1.5, 0, 'eeeeeeee-0000-0000-0000-000000000001', '2026-11-01 08:00:00');" &
        "INSERT INTO event (event_id, event_type_id, name, start_datetime, end_datetime, flag_progress_done, clc_eventstatus, modify_date) VALUES (2, '00000002-0000-0000-0000-000000000000', 'Send plans', '2026-12-02 09:00:00', '2026-12-04 09:00:00', 0, 'Pending', '2026-11-01 08:00:00');" &
        "INSERT INTO event (event_id, event_type_id, name, start_datetime, end_datetime, flag_repeating_event, event_recurrence_id, modify_date) VALUES (3, '00000003-0000-0000-0000-000000000000', 'Site visit', '2026-12-07 14:00:00', '2026-12-07 15:00:00', 1, 'ffffffff-0000-0000-0000-000000000001', '2026-11-01 08:00:00');" &
        "INSERT INTO event_recurrence (event_recurrence_id, pattern, pattern_type, frequency, days_of_week, start_datetime, stop_datetime, range_type, number_of_occurrences, modify_date) VALUES ('ffffffff-0000-0000-0000-000000000001', 'Weekly', 2, 1, '1' || char(10) || '3', '2026-12-07 14:00:00', '2027-01-06 15:00:00', 2, 6, '2026-11-01 08:00:00');" &
        "INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id) VALUES ('dddddddd-0000-0000-0000-000000000011', '11111111-1111-1111-1111-111111111111', 1);" &
        "INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id) VALUES ('dddddddd-0000-0000-0000-000000000012', '11111111-1111-1111-1111-111111111111', 2);" &
        "INSERT INTO user_sync_event (user_sync_event_id, user_id, event_id) VALUES ('dddddddd-0000-0000-0000-000000000013', '11111111-1111-1111-1111-111111111111', 3);"

    Private Function Calendar() As List(Of AppointmentItem)
        ' Reads the appointment folder afresh on each call, so later syncs that add or replace
        ' items are seen.
        Return clsAOGeneral.gf_GetArchiFolder(OlItemType.olAppointmentItem).Items.Cast(Of AppointmentItem)().ToList()
    End Function

    <Fact>
    Public Sub SyncPutsAppointmentsToDosAndRecurringEventsIntoOutlookAndCarriesTheNewerSideOver()
        Dim db As String = NewDatabase(Rows & ContactTests.Rows)

        ' False runs the one-way sync, which only pushes database rows into Outlook.
        clsEventHelper.gf_SyncEvents(False)

        Assert.Empty(Errors)
        ' Event 2 becomes a task, so exactly one non-recurring appointment is expected.
        Dim kickoff As AppointmentItem = Calendar().Single(Function(a) Not a.IsRecurring)
        ' The subject is built as "[project number][project name]:" followed by the event name.
        Assert.Equal("[P-12][Main St]:Kickoff", kickoff.Subject)
        Assert.Equal({#12/1/2026 9:00:00 AM#, #12/1/2026 10:30:00 AM#}, {kickoff.Start, kickoff.End})
        Dim visit As AppointmentItem = Calendar().Single(Function(a) a.IsRecurring)
        Dim pattern As RecurrencePattern = visit.GetRecurrencePattern()
        Assert.Equal({OlRecurrenceType.olRecursWeekly, OlDaysOfWeek.olMonday Or OlDaysOfWeek.olWednesday, 6}, {pattern.RecurrenceType, pattern.DayOfWeekMask, pattern.Occurrences})
        Dim task As TaskItem = clsAOGeneral.gf_GetArchiFolder(OlItemType.olTaskItem).Items(1)
        Assert.Equal({"Send plans", "False"}, {task.Subject, task.Complete.ToString()})
        Assert.Equal("3", Sqlite(db, "select count(*) from user_sync_event where sync_id_outlook is not null;"))
        ' The OUTLOOKID user property on the item holds the same id stored in sync_id_outlook,
        ' which links the item to its row.
        Assert.Equal(kickoff.UserProperties("OUTLOOKID").Value, Sqlite(db, "select sync_id_outlook from user_sync_event where event_id=1;"))

        ' Outlook is the newer side now: its changes go to the database, a known contact among the
        ' recipients becomes an attendee; a decimal comma in the culture does not reach the SQL.
        Threading.Thread.Sleep(1100)
        ' The pause above lets these edits carry a modification time later than the first sync, so
        ' Outlook becomes the newer side.
        kickoff.Body = "new agenda"
        kickoff.Recipients.Add("jane@acme.org")
        kickoff.Save()
        task.Complete = True
        task.Recipients.Add("jane@acme.org")
        task.Save()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 1.5 as "1,5", so this checks that the duration is not formatted with the
        ' thread culture into SQL.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            clsEventHelper.gf_SyncEvents(False)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Empty(Errors)
        ' The duration is still 1.5 after the update written back from Outlook.
        Assert.Equal("1.5", Sqlite(db, "select duration from event where event_id=1;"))
        Assert.Equal("new agenda", Sqlite(db, "select description from event where event_id=1;"))
        ' A completed task maps to status "Done" and flag_progress_done 1.
        Assert.Equal("Done|1", Sqlite(db, "select clc_eventstatus||'|'||flag_progress_done from event where event_id=2;"))
        ' The same contact is attached as an attendee to both the appointment (1) and the task
        ' (2).
        Assert.Equal("1|2", Sqlite(db, "select group_concat(event_id, '|') from event_attendee where contact_id='" & ContactTests.Jane & "';"))

        ' Then the database is the newer side: its change goes to Outlook.
        Sqlite(db, "update event set name='Kickoff meeting', modify_date='" & Date.Now.AddMinutes(1).ToString("yyyy-MM-dd HH:mm:ss") & "' where event_id=1;")
        ' modify_date was set a minute ahead of now, so the database is newer and its name change
        ' is pushed to Outlook.
        clsEventHelper.gf_SyncEvents(False)
        Assert.Equal("[P-12][Main St]:Kickoff meeting", Calendar().Single(Function(a) Not a.IsRecurring).Subject)
        ' Still two items, so the change updated the existing appointment instead of adding
        ' another.
        Assert.Equal(2, Calendar().Count)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub TwoWaySyncMakesEventsOfOutlookOnlyAppointmentsTasksAndRecurrences()
        ' No contact rows, so the only contact the sync can match is the user's own contact.
        Dim db As String = NewDatabase(Rows)
        Dim calendarFolder As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olAppointmentItem)
        Dim lunch As AppointmentItem = calendarFolder.Items.Add(OlItemType.olAppointmentItem)
        ' The bracketed prefix is parsed back into project number and name. It matches the P-12
        ' project row and is stripped from the stored name.
        lunch.Subject = "[P-12][Main St]:Lunch"
        lunch.Start = #12/3/2026 12:00:00 PM#
        lunch.Duration = 60
        lunch.Save()
        Dim standup As AppointmentItem = calendarFolder.Items.Add(OlItemType.olAppointmentItem)
        standup.Subject = "Standup"
        standup.Start = #12/7/2026 9:00:00 AM#
        ' A daily series ending after 10 occurrences, checked later as pattern "Daily" with
        ' range_type 2, the same range_type the seeded weekly row uses for a count-limited end.
        With standup.GetRecurrencePattern()
            .RecurrenceType = OlRecurrenceType.olRecursDaily
            .NoEndDate = False
            .Occurrences = 10
        End With
        standup.Save()
        Dim reply As AppointmentItem = calendarFolder.Items.Add(OlItemType.olAppointmentItem)
        ' No bracketed prefix, so this item gets no project.
        reply.Subject = "Re: budget"
        reply.Start = #12/4/2026 8:00:00 AM#
        reply.Save()
        Dim call1 As TaskItem = clsAOGeneral.gf_GetArchiFolder(OlItemType.olTaskItem).Items.Add(OlItemType.olTaskItem)
        call1.Subject = "Call client"
        call1.Save()

        ' True runs the two-way sync, which also imports items that exist only in Outlook.
        clsEventHelper.gf_SyncEvents(True)

        Assert.Empty(Errors)
        ' clc_flag_outlook 1 marks events created from Outlook. An appointment gets event type
        ' 00000003.
        Assert.Equal("Lunch|P-12|eeeeeeee-0000-0000-0000-000000000001|00000003-0000-0000-0000-000000000000|0|0|1",
                     Sqlite(db, "select name||'|'||clc_project_number||'|'||project_id||'|'||event_type_id||'|'||ifnull(flag_repeating_event,0)||'|'||flag_all_day_event||'|'||clc_flag_outlook from event where name='Lunch';"))
        Assert.Equal("1|0|1", Sqlite(db, "select flag_repeating_event||'|'||flag_all_day_event||'|'||clc_flag_outlook from event where name='Standup';"))
        Assert.Equal("Re: budget|", Sqlite(db, "select name||'|'||ifnull(clc_project_number,'') from event where name like '%budget';"))
        Assert.Equal("Daily|10|2", Sqlite(db, "select r.pattern||'|'||r.number_of_occurrences||'|'||r.range_type from event e join event_recurrence r on r.event_recurrence_id=e.event_recurrence_id where e.name='Standup';"))
        ' An imported task gets the task event type 00000002.
        Assert.Equal("00000002-0000-0000-0000-000000000000", Sqlite(db, "select event_type_id from event where name='Call client';"))
        ' 7 = the 3 seeded events plus lunch, standup, reply and the task.
        Assert.Equal("7", Sqlite(db, "select count(*) from user_sync_event where sync_id_outlook is not null;"))
        ' The query returns a single line, so every attendee row is the user's own contact.
        Assert.Equal("aaaaaaaa-0000-0000-0000-000000000009", Sqlite(db, "select distinct contact_id from event_attendee;"))

        ' A second sync files none of them again.
        clsEventHelper.gf_SyncEvents(True)
        ' The imported items are now linked, so repeating the sync creates no duplicates.
        Assert.Equal("7", Sqlite(db, "select count(*) from event;"))
    End Sub

    <Fact>
    Public Sub AddingAnEventMakesItsItemAndViewingOpensIt()
        Dim db As String = NewDatabase(Rows)
        ' Every window the calls below open is closed automatically, and its title is recorded in
        ' Closed.
        CloseWindowsWhenShown()

        clsEventHelper.gf_CreateOutlookEvent(1, Enm_Operation.Add)
        clsEventHelper.gf_ViewEventDetail(1)
        clsEventHelper.gf_CreateOutlookEvent(2, Enm_Operation.Add)
        clsEventHelper.gf_ViewEventDetail(2)
        ' Event 3 was never added to Outlook, so viewing it shows only a message box with the
        ' tool's title.
        clsEventHelper.gf_ViewEventDetail(3)

        ' Events 1 and 2 each appear in two windows titled with their subject, in call order.
        Assert.Equal({"[P-12][Main St]:Kickoff", "[P-12][Main St]:Kickoff", "Send plans", "Send plans", clsAOGeneral.gs_MessageBoxTitle}, Closed)
        ' Only event 1 was added as an appointment. Adding it also stored its Outlook id.
        Assert.Equal(Calendar().Single().UserProperties("OUTLOOKID").Value, Sqlite(db, "select sync_id_outlook from user_sync_event where event_id=1;"))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub RecordsDeletedInTheDatabaseLoseTheirItemsBeforeTheTwoWayImport()
        Dim db As String = NewDatabase(Rows & ContactTests.Rows)
        ' Contacts and events are first pushed one way, so every row has a linked Outlook item.
        clsContactHelper.gf_SyncContacts(False)
        clsEventHelper.gf_SyncEvents(False)
        ' Each synced contact and events 1 and 2 are listed as deleted, then removed from the
        ' database tables.
        Sqlite(db, "insert into sync_deleted_items (sync_id_outlook, user_id, item_type, contact_id) select sync_id_outlook, user_id, 'CONTACT', contact_id from user_sync_contact;" &
                   "insert into sync_deleted_items (sync_id_outlook, user_id, item_type, event_id) select sync_id_outlook, user_id, 'EVENT', event_id from user_sync_event where event_id in (1, 2);" &
                   "delete from user_sync_contact; delete from contact; delete from user_sync_event where event_id in (1, 2); delete from event where event_id in (1, 2);")

        clsContactHelper.gf_SyncContacts(True)
        ' The two-way pass deletes the listed items from Outlook first, so they are not imported
        ' back as new rows.
        clsEventHelper.gf_SyncEvents(True)

        Assert.Equal({0, 0}, {clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem).Items.Count, clsAOGeneral.gf_GetArchiFolder(OlItemType.olTaskItem).Items.Count})
        Assert.Equal("Site visit", Calendar().Single().Subject)
        ' Only Site visit is left, and the sync_deleted_items rows are used up.
        Assert.Equal("0|1|0", Sqlite(db, "select (select count(*) from contact)||'|'||(select count(*) from event)||'|'||(select count(*) from sync_deleted_items);"))
        Assert.Empty(Errors)
    End Sub
End Class
