' Keeps a user's database events and the Outlook appointments and tasks in the sync folders
' matched, in both directions. gf_SyncEvents drives a full pass: it removes items of deleted
' events, asks the database which events need work, and sends each through lf_SaveEventItem, which
' fills an Outlook item through lf_InitilizeTask or lf_InitilizeAppointment or hands recurrences
' to lf_SaveRecurringEventItem and CreateRecurringAppointment. Two-way passes then turn unknown
' Outlook items into events through lf_SaveTask, lf_SaveAppointment and lf_SaveRecurrence. The
' winning side is held in the shared go_RecordPr, which lf_SaveEventItem sets before the
' initialize helpers read it. Saved items carry user properties such as OUTLOOKID plus a
' user_sync_event row, and gf_CreateOutlookEvent shares the go_ and gi_ fields with the Close and
' Write handlers.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
''' <summary>
''' Every member is Shared, so the class keeps no instance state; it inherits clsAOGeneral, whose
''' shared gf_GetArchiFolder is called here both bare and qualified by that class name.
''' </summary>
Public Class clsEventHelper
    Inherits clsAOGeneral


    ''' <summary>
    ''' Shows the Outlook appointment linked to the event, or tells the user it is not in Outlook
    ''' yet; all errors are reported through OnAOOutlookErrorEvnt rather than thrown to the caller.
    ''' </summary>
    Public Shared Sub gf_ViewEventDetail(ByVal event_id As Integer)

        Try

            ' A result of Nothing means no appointment item was found for this event id, which the
            ' user is told as "not yet added".
            Dim lo_item As Object = lf_GetOutlookItemID(event_id, Outlook.OlItemType.olAppointmentItem, False, "")
            If Not lo_item Is Nothing Then
                ' Display(True) opens the item modally, so this call returns only after the user
                ' closes the inspector.
                lo_item.Display(True)
            Else
                ' The OK or Cancel answer is never read; either button only dismisses the message.
                MessageBox.Show("This event has not yet been added to outlook." & vbNewLine & " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            End If
        Catch ex1 As COMException
            ' This one COM error code is treated like a missing item and gets the same message;
            ' any other COM error goes to the error event with its full text.
            If ex1.ErrorCode = &H8004010F Then
                MessageBox.Show("This event has not yet been added to outlook." & vbNewLine & " Please  make sure the event is added to outlook before attempting to view the event", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            Else
                OnAOOutlookErrorEvnt("gf_ViewEventDetail", New AOOutlookErrArgs(ex1.ToString))


            End If

        Catch ex As System.Exception


            ' Any non-COM failure is reported the same way and swallowed, so the caller always
            ' returns normally.
            OnAOOutlookErrorEvnt("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))

        End Try

    End Sub
    ''' <summary>
    ''' Merges the user's synced events that changed since the last event sync, are not yet in Outlook,
    ''' or whose Outlook item changed, into their Outlook appointments or tasks; the newer side wins.
    ''' Two-way, Outlook appointments and tasks the database does not know become events. Items of
    ''' events deleted in the database are removed first. One failing event does not stop the others.
    ''' </summary>
    Public Shared Sub gf_SyncEvents(ByVal TwoWaySync As Boolean)
        ' The flag stays raised for the whole pass and is cleared in the Finally block, so it is
        ' reset even when the pass fails part way.
        gb_syncprocess = True
        Try
            ' Removing the items of deleted events first keeps them out of the folder snapshot
            ' taken below, so the two-way step cannot see them.
            gf_DeleteSyncDeletedItem(Outlook.OlItemType.olAppointmentItem)
            ' This time decides which Outlook items count as changed and is also passed to
            ' gf_GetEvents; it is moved forward only at the end of a pass that gets that far.
            Dim ld_lastsync As Date = gf_GetLastSyncDate(Outlook.OlItemType.olAppointmentItem)
            ' One snapshot of both the appointment folder and the task folder; items are
            ' late-bound Objects, so LastModificationTime, Subject and the rest resolve at run
            ' time, and items created by the first loop below are not in this list.
            Dim lo_items As List(Of Object) = (From itm In gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem).Items Select itm).Concat(From itm In gf_GetArchiFolder(Outlook.OlItemType.olTaskItem).Items Select itm).ToList()
            ' Sync rows linking this user's events to Outlook ids; ll_syncedIDs keeps only the
            ' non-empty Outlook ids, which the two-way step uses to spot unknown items.
            Dim ldt_synced As DataTable = clsArchiOfficeHelper.gf_GetSyncedRecords("user_sync_event", GlobalUserID)
            Dim ll_syncedIDs As List(Of String) = (From r As DataRow In ldt_synced.Rows Where Not String.IsNullOrEmpty(r("sync_id_outlook").ToString()) Select id = r("sync_id_outlook").ToString()).ToList()

            ' Events already in Outlook, and those whose Outlook item changed since the last sync.
            Dim ls_inOutlook As String = String.Join(",", (From r As DataRow In ldt_synced.Rows Where Not String.IsNullOrEmpty(r("sync_id_outlook").ToString()) Select id = r("event_id").ToString()).ToArray())
            ' Pairs every folder item with every sync row and keeps the event ids whose Outlook
            ' item changed since the last sync, so the cost is items times rows, each pair calling
            ' lf_GetOutlookID. Example: 200 items and 500 rows give 100,000 comparisons.
            Dim ls_changed As String = String.Join(",", (From itm In lo_items From r As DataRow In ldt_synced.Rows
                                                         Where itm.LastModificationTime > ld_lastsync AndAlso lf_GetOutlookID(itm, "", False) = r("sync_id_outlook").ToString()
                                                         Select id = r("event_id").ToString()).ToArray())

            ' The loop below treats each returned row as one event to merge into Outlook.
            Dim ldt_events As DataTable = clsArchiOfficeHelper.gf_GetEvents(ld_lastsync, GlobalUserID, ls_inOutlook, ls_changed)
            ' Recurrence ids already handled in this pass; one recurring appointment covers every
            ' occurrence of a series.
            Dim ll_series As New List(Of String)
            Dim li_record As Integer = 0
            For Each ldr_event As DataRow In ldt_events.Rows
                li_record += 1
                ' Progress is reported as a 1-based position out of the row count before the event
                ' is processed, so a failing event still advances the count.
                AOOutlookSyncInPrograss("Syncing event " & ldr_event("name").ToString(), ldt_events.Rows.Count, li_record)
                Try
                    ' The occurrences of one recurrence share a single recurring appointment.
                    Dim ls_recid As String = ldr_event("event_recurrence_id").ToString()
                    ' Example: three occurrences sharing recurrence id R; the first adds R and
                    ' builds the series, the second and third are skipped. Non-recurring events
                    ' have an empty id, which is added too but never causes a skip because of the
                    ' IsNullOrEmpty test.
                    If Not String.IsNullOrEmpty(ls_recid) AndAlso ll_series.Contains(ls_recid) Then Continue For
                    ll_series.Add(ls_recid)
                    ' The returned item is not needed here; lf_SaveEventItem already saved it and
                    ' wrote its sync row.
                    lf_SaveEventItem(ldr_event)
                Catch ex As System.Exception
                    ' A failing event is reported with its id and the loop moves on to the next
                    ' event.
                    OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs("Event:" & ldr_event("event_id").ToString() & Environment.NewLine & ex.ToString()))
                End Try
            Next

            ' With TwoWaySync False the pass only writes database events into Outlook.
            If TwoWaySync Then
                ' lf_SaveTask and lf_SaveAppointment add the user as an attendee by this contact
                ' id, so it must be set before the import loop.
                GlobalUserContactID = clsArchiOfficeHelper.gf_GetContactIDByUserID(GlobalUserID)
                ' The user's name is passed as the attendee text for the user's own attendee row.
                Dim ls_receipt As String = clsArchiOfficeHelper.gf_GetUserNameByID(GlobalUserID)
                ' Items whose Outlook id is in none of this user's sync rows are imported as new
                ' events, taken from the snapshot made before the first loop.
                Dim ll_new As List(Of Object) = (From itm In lo_items Where Not ll_syncedIDs.Contains(lf_GetOutlookID(itm, "", False)) Select itm).ToList()
                li_record = 0
                For Each lo_item As Object In ll_new
                    li_record += 1
                    AOOutlookSyncInPrograss("Importing event " & lo_item.Subject, ll_new.Count, li_record)
                    Try
                        ' Tasks become to-do events; recurring appointments get a recurrence row
                        ' first, then their event; other appointments become single events.
                        If TypeOf lo_item Is Outlook.TaskItem Then
                            lf_SaveTask(lo_item, ls_receipt)
                        ElseIf lo_item.IsRecurring Then
                            ' A fresh recurrence id is written as the recurrence row by
                            ' lf_SaveRecurrence before lf_SaveAppointment creates the event that
                            ' refers to it.
                            Dim lo_recid As Guid = Guid.NewGuid()
                            lf_SaveRecurrence(lo_item, lo_recid, True)
                            lf_SaveAppointment(lo_item, ls_receipt, GlobalUserID, lo_recid, True)
                        Else
                            lf_SaveAppointment(lo_item, ls_receipt, GlobalUserID, Guid.Empty)
                        End If
                    Catch ex As System.Exception
                        ' A failing item is reported with its subject and the import goes on with
                        ' the next item.
                        OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs("Outlook item:" & lo_item.Subject & Environment.NewLine & ex.ToString()))
                    End Try
                Next
            End If

            ' The stored time is five minutes before now. Example: a pass ending at 10:00 stores
            ' 9:55, so an item this pass saved at 9:58 has a later LastModificationTime and counts
            ' as changed on the next pass.
            gf_SetLastSyncDate(Outlook.OlItemType.olAppointmentItem, DateTime.Now.AddMinutes(-5))
        Catch ex As System.Exception
            ' Failures outside the per-event loops, such as reading the folders or the sync rows,
            ' end the pass here and the last sync time is not moved.
            OnAOOutlookErrorEvnt("gf_SyncEvents", New AOOutlookErrArgs(ex.ToString()))
        Finally
            gb_syncprocess = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies the event to Outlook and opens it: a to-do as a task, any other type as an appointment,
    ''' merged into its item when it was synced before. The shown item's Close and Write events go to
    ''' lf_ItemClose and lf_ItemSaved.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookEvent(ByVal event_id As Integer, ByVal operation As Enm_Operation)
        ' Every failure is reported through OnAOOutlookErrorEvnt, so the caller never sees an
        ' exception.
        Try
            Dim ldt_event As DataTable = clsArchiOfficeHelper.gf_GetEventDetailByID(event_id)
            ' An unknown event id does nothing and shows nothing.
            If ldt_event.Rows.Count = 0 Then Return
            ' Must be read before lf_SaveEventItem, because that call writes the sync entry and
            ' the event would then always look like an edited record.
            gi_ItemType = If(String.IsNullOrEmpty(clsArchiOfficeHelper.gf_GetOutlookEntryID(event_id, "user_sync_event")), enm_RecordType.NewRecord, enm_RecordType.EditedRecord)
            ' lf_SaveEventItem may already call lf_ItemSaved when Outlook is the newer side; the
            ' shared fields are set again below for the handlers.
            Dim lo_item As Object = lf_SaveEventItem(ldt_event.Rows(0))
            ' Nothing comes back for a recurring event whose recurrence row is missing, and then
            ' no window opens.
            If lo_item Is Nothing Then Return

            ' These shared fields describe the open item to lf_ItemClose and lf_ItemSaved; there
            ' is one set, so opening another item overwrites them.
            gi_ItemID = event_id
            go_DonotSaveItem = False
            ' A recurring event arrives here as its master appointment, so it takes the
            ' appointment branch.
            If TypeOf lo_item Is Outlook.TaskItem Then
                go_ItemType = Outlook.OlItemType.olTaskItem
                go_Task = lo_item
            Else
                go_ItemType = Outlook.OlItemType.olAppointmentItem
                go_Appointment = lo_item
            End If
            ' The handlers are attached before Display, so the user's save and close in the modal
            ' window reach them; they are not removed here.
            AddHandler CType(lo_item, Outlook.ItemEvents_10_Event).Close, AddressOf lf_ItemClose
            AddHandler CType(lo_item, Outlook.ItemEvents_10_Event).Write, AddressOf lf_ItemSaved
            ' Modal display, so the method returns only once the user closes the item.
            lo_item.Display(True)
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_CreateOutlookEvent", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Merges one event into its Outlook item (made new when it has none), saves the item with its
    ''' user properties and writes the user's sync row. When Outlook is the newer side, its values go
    ''' to the database through lf_ItemSaved. Returns the item, or Nothing when there is nothing to do.
    ''' </summary>
    Private Shared Function lf_SaveEventItem(ByVal ldr_event As DataRow) As Object
        ' Recurring events take a separate path that builds one recurring appointment for the
        ' whole series.
        If Not String.IsNullOrEmpty(ldr_event("event_recurrence_id").ToString()) Then Return lf_SaveRecurringEventItem(ldr_event)

        ' Only the to-do type becomes a task; lf_GetEventType maps any unknown type id to
        ' Appointment.
        Dim ln_type As gEventType = lf_GetEventType(ldr_event("event_type_id").ToString())
        Dim le_itemtype As OlItemType = If(ln_type = gEventType.Todo, OlItemType.olTaskItem, OlItemType.olAppointmentItem)
        ' An empty id means the event was never synced for this user.
        Dim ls_oid As String = clsArchiOfficeHelper.gf_GetOutlookEntryID(ldr_event("event_id"), "user_sync_event")
        ' When the stored id resolves to no item, for example because it was deleted in Outlook, a
        ' new item is made below.
        Dim lo_item As Object = If(String.IsNullOrEmpty(ls_oid), Nothing, clsOutlookHelper.gf_GetOutlookItemByUserPropertyID(le_itemtype, ls_oid))
        If lo_item Is Nothing Then
            ' A brand-new item has nothing to keep, so the database values win outright.
            lo_item = gf_GetArchiFolder(le_itemtype).Items.Add(le_itemtype)
            go_RecordPr = Enm_RecordPeriority.ArchiOffice
        Else
            ' An existing item is merged by comparing the event row with the item's last change;
            ' None means nothing to do, and the item is returned without saving or touching the
            ' sync row.
            go_RecordPr = lf_GetApplicationRecordPriority(ldr_event, lo_item.LastModificationTime)
            If go_RecordPr = Enm_RecordPeriority.None Then Return lo_item
        End If

        ' Example: project number "P-12", project name "Main St" and name "Kickoff" give
        ' "[P-12][Main St]:Kickoff", the layout lf_SaveTask and lf_SaveAppointment split back into
        ' parts; without a project number the subject is the name alone.
        Dim ls_subject As String = If(String.IsNullOrEmpty(ldr_event("project_number").ToString()), ldr_event("name").ToString(), "[" & ldr_event("project_number").ToString() & "][" & ldr_event("project_name").ToString() & "]:" & ldr_event("name").ToString())
        ' Attendee addresses come from the description column of the event's attendee rows.
        Dim ll_attendees As String() = (From r As DataRow In clsArchiOfficeHelper.gf_GetEventAttendees(ldr_event("event_id")).Rows Select address = r("description").ToString()).ToArray()
        ' A null end stays Nothing, and the initialize helpers then leave the item's end as it is.
        Dim ld_end As Date? = If(IsDBNull(ldr_event("end_datetime")), CType(Nothing, Date?), CDate(ldr_event("end_datetime")))
        ' A null start becomes 1/1/4501; the initialize helpers look for that date and put the
        ' current time in its place.
        Dim ld_start As Date = If(IsDBNull(ldr_event("start_datetime")), #1/1/4501#, CDate(ldr_event("start_datetime")))
        If le_itemtype = OlItemType.olTaskItem Then
            ' A flag_progress_done of "1" makes the task complete; clc_eventstatus separately
            ' drives the Complete flag.
            lf_InitilizeTask(lo_item, ls_subject, ldr_event("description").ToString(), ld_start, ldr_event("flag_progress_done").ToString() = "1", ld_end, ldr_event("clc_assigned_contact").ToString(), ll_attendees, ldr_event("event_id").ToString(), ldr_event("clc_eventstatus").ToString(), go_RecordPr)
        Else
            lf_InitilizeAppointment(lo_item, ldr_event("flag_all_day_event").ToString(), ldr_event("duration").ToString(), ld_start, ld_end, ls_subject, ldr_event("description").ToString(), String.Join(";", ll_attendees), ldr_event("event_id").ToString(), ldr_event("all_day_event").ToString(), go_RecordPr)
        End If
        ' The item is saved and its sync row written even when Outlook wins, because the merge has
        ' already run over it.
        lf_SaveSyncedEventItem(lo_item, CLng(ldr_event("event_id")))

        ' When Outlook is newer, the same shared fields gf_CreateOutlookEvent fills are set and
        ' lf_ItemSaved(False) is called directly, so the item's values reach the database without
        ' a user save.
        If go_RecordPr = Enm_RecordPeriority.Outlook Then
            go_ItemType = le_itemtype
            go_Task = If(le_itemtype = OlItemType.olTaskItem, lo_item, Nothing)
            go_Appointment = If(le_itemtype = OlItemType.olAppointmentItem, lo_item, Nothing)
            gi_ItemID = CInt(ldr_event("event_id"))
            go_DonotSaveItem = False
            lf_ItemSaved(False)
        End If
        Return lo_item
    End Function

    ''' <summary>
    ''' A recurrence gets one recurring appointment, built from its event_recurrence row. When the
    ''' series is in Outlook already with another pattern, the newer side's pattern wins: the
    ''' database's makes the series anew, Outlook's is written to the recurrence row.
    ''' </summary>
    Private Shared Function lf_SaveRecurringEventItem(ByVal ldr_event As DataRow) As Object
        ' The same recurrence id is stored on the master appointment under MASTEROUTLOOKID, which
        ' is how the series is found again.
        Dim ls_recid As String = ldr_event("event_recurrence_id").ToString()
        ' The first tagged appointment is taken as the master of the series.
        Dim ll_series As List(Of Outlook.AppointmentItem) = clsOutlookHelper.gf_GetAptListByMasterID("MASTEROUTLOOKID", ls_recid)
        If ll_series.Count > 0 Then
            Dim lo_master As Outlook.AppointmentItem = ll_series(0)
            ' Built unsaved and without attendees, only so its pattern can be compared with the
            ' Outlook one.
            Dim lo_aoApt As Outlook.AppointmentItem = CreateRecurringAppointment(ldr_event, False)
            ' No recurrence row, or identical patterns, keeps the Outlook series as it is.
            If lo_aoApt Is Nothing OrElse lf_CompareReccuringPattern(lo_aoApt.GetRecurrencePattern(), lo_master.GetRecurrencePattern()) Then Return lo_master
            ' The recurrence row's last change date is weighed against the master's
            ' LastModificationTime to pick the winning pattern.
            Select Case lf_GetApplicationRecordPriority(clsArchiOfficeHelper.gf_GetRecurrencePatternLastModifyDate(New Guid(ls_recid)), lo_master.LastModificationTime)
                Case Enm_RecordPeriority.ArchiOffice
                    ' The database pattern wins: every appointment tagged with the id is deleted,
                    ' and the code falls through to build the series anew.
                    lf_DeleteReccruingApt(ls_recid, True)
                Case Enm_RecordPeriority.Outlook
                    ' The Outlook pattern wins: it overwrites the existing recurrence row, and the
                    ' series is left alone.
                    lf_SaveRecurrence(lo_master, New Guid(ls_recid), False)
                    Return lo_master
                Case Else
                    Return lo_master
            End Select
        End If

        ' Saved with attendees and returns Nothing when the recurrence row is missing.
        Dim lo_apt As Outlook.AppointmentItem = CreateRecurringAppointment(ldr_event, True)
        If lo_apt Is Nothing Then Return Nothing
        ' The tag is set after CreateRecurringAppointment's save; lf_SaveSyncedEventItem saves the
        ' item again, which stores it.
        lf_SetObjectProperties(lo_apt, "MASTEROUTLOOKID", ls_recid)
        ' The series is tied to the first event row of the recurrence that reaches here, since
        ' gf_SyncEvents skips the rest.
        lf_SaveSyncedEventItem(lo_apt, CLng(ldr_event("event_id")))
        Return lo_apt
    End Function

    ''' <summary>
    ''' Saves the item with its user properties and writes the user's sync row for the event.
    ''' </summary>
    Private Shared Sub lf_SaveSyncedEventItem(ByVal lo_item As Object, ByVal eventid As Long)
        ' ls_OutlookID is a shared field; the value computed here is both stored on the item and
        ' written to the sync row.
        ls_OutlookID = lf_GetOutlookID(lo_item, eventid.ToString())
        lf_SetObjectProperties(lo_item, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(lo_item, "ArchiID", eventid.ToString())
        ' Type and ArchiOS get the same values lf_SaveAppointment writes on imported appointments.
        lf_SetObjectProperties(lo_item, "Type", "OLD")
        lf_SetObjectProperties(lo_item, "ArchiOS", "SAVE")
        ' The item is saved before the sync row is written, so a failing save leaves no row
        ' pointing at it.
        lo_item.Save()
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, eventid, GlobalOlClientID, ls_OutlookID, "user_sync_event", True)
    End Sub

    ''' <summary>
    ''' Writes the recurrence of an Outlook appointment as a new or as the existing event_recurrence row.
    ''' A pattern without end is range type 1, one with a number of occurrences 2, one with an end date 3.
    ''' </summary>
    Private Shared Sub lf_SaveRecurrence(ByVal lo_apt As Outlook.AppointmentItem, ByVal lo_recid As Guid, ByVal isnew As Boolean)
        ' Called with isnew True when importing an Outlook series and False when Outlook's pattern
        ' overwrites an existing row.
        Dim lo_pattern As Outlook.RecurrencePattern = lo_apt.GetRecurrencePattern()
        Dim li_patterntype, li_qualifier As Integer
        Dim ls_pattern As String = "", ls_daysofweek As String = ""
        ' Fills the database pattern name, pattern type, day codes and qualifier from the Outlook
        ' pattern.
        lf_SetReccurringPattern(li_patterntype, ls_pattern, ls_daysofweek, li_qualifier, lo_pattern)
        ' Example: NoEndDate gives 1; otherwise 10 occurrences give 2, and zero occurrences give
        ' 3, the end-date form.
        Dim li_range As Integer = If(lo_pattern.NoEndDate, 1, If(lo_pattern.Occurrences > 0, 2, 3))
        ' Joins the pattern's start date with its start time; example: PatternStartDate 3 March
        ' and StartTime 09:00 give 3 March 09:00; the stop value is built the same way from the
        ' end values.
        Dim ld_start As Date = lo_pattern.PatternStartDate.Add(lo_pattern.StartTime.TimeOfDay)
        Dim ld_stop As Date = lo_pattern.PatternEndDate.Add(lo_pattern.EndTime.TimeOfDay)
        If isnew Then
            clsArchiOfficeHelper.gf_CreateReccurrenceEntry(lo_apt.LastModificationTime, lo_recid, ls_pattern, li_patterntype, lo_pattern.Interval, ls_daysofweek, ld_start, ld_stop, li_range, lo_pattern.Occurrences, lo_pattern.PatternEndDate, li_qualifier, lo_pattern.DayOfMonth, lo_pattern.MonthOfYear)
        Else
            clsArchiOfficeHelper.gf_UpdateReccruingMaster(lo_apt.LastModificationTime, lo_recid, ls_pattern, li_patterntype, lo_pattern.Interval, ls_daysofweek, ld_start, ld_stop, li_range, lo_pattern.Occurrences, lo_pattern.PatternEndDate, li_qualifier, lo_pattern.DayOfMonth, lo_pattern.MonthOfYear)
        End If
    End Sub

    ''' <summary>
    ''' Makes a to-do event from an Outlook task, as lf_SaveAppointment does for appointments: the
    ''' subject's "[number][name]:title" gives the project, the user is its attendee, and the task gets
    ''' its user properties and sync row.
    ''' </summary>
    Private Shared Sub lf_SaveTask(ByVal lo_task As Outlook.TaskItem, ByVal defaultreceipt As String)
        ' Example: "[P-12][Main St]:Kickoff" gives project number "P-12" from between the first
        ' brackets, project name "Main St" from between "][" and "]:", and subject "Kickoff"; a
        ' subject without a leading "[" and "]:" is kept whole with empty project fields.
        Dim ls_subject As String = lo_task.Subject
        Dim ls_projectnumber As String = "", ls_projectname As String = ""
        If ls_subject.StartsWith("[") AndAlso ls_subject.Contains("]:") Then
            ls_projectnumber = ls_subject.Substring(1, ls_subject.IndexOf("]") - 1)
            ls_projectname = ls_subject.Substring(ls_subject.IndexOf("]") + 2, ls_subject.IndexOf("]:") - ls_subject.IndexOf("]") - 2)
            ls_subject = ls_subject.Substring(ls_subject.IndexOf("]:") + 2)
        End If
        ' A new event id is taken first so the attendee and sync rows can refer to it.
        Dim eventid As Long = clsArchiOfficeHelper.gf_GetNewTableID("event", "event_id")
        ' The user is the task's only attendee, marked with True as on the user's row in
        ' lf_SaveAppointment.
        clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, eventid, GlobalUserID.ToString, GlobalUserContactID.ToString, defaultreceipt, True)
        ' The task's start date fills three date positions and its due date the end, with the
        ' Complete flag as the done value and "<None>" as the assigned-to text.
        clsArchiOfficeHelper.gf_CreateNewEvent(ls_projectnumber, ls_projectname, eventid, ls_subject, lo_task.Body, gf_GetEventTypeID(gEventType.Todo), lo_task.StartDate, lo_task.StartDate, lo_task.DueDate, lo_task.StartDate, GlobalUserID, "<None>", lo_task.Complete, False, True)
        ' This row is made before lf_SaveSyncedEventItem, which then fills the user's sync entry
        ' with the task's Outlook id.
        clsArchiOfficeHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid, GlobalUserID, eventid, 1)
        lf_SaveSyncedEventItem(lo_task, eventid)
    End Sub

    ''' <summary>
    ''' Subject and body are always merged through lf_GetMergeVale with the given priority; the
    ''' dates and status block checks the shared go_RecordPr, which lf_SaveEventItem sets to the
    ''' same value it passes as lo_RecordP, and recipients are replaced only when the database wins.
    ''' </summary>
    Protected Shared Sub lf_InitilizeTask(ByRef la_task As Outlook.TaskItem,
                                     ByVal ls_subject As String,
                                     ByVal ls_description As String,
                                     ByVal ld_startdatetime As Date,
                                     ByVal lb_statuscompleted As Boolean,
                                     ByVal ld_enddatetime As DateTime?,
                                     ByVal ls_owner As String,
                                     ByVal ls_attendee() As String,
                                     ByVal li_eventID As String,
                                     ByVal ls_completed As String, ByVal lo_RecordP As Enm_RecordPeriority)


        With la_task
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)
            If go_RecordPr <> Enm_RecordPeriority.Outlook Then

                ' An empty status keeps the task's Complete flag; "DONE" in any letter case sets
                ' it, and any other text clears it.
                .Complete = If(Not String.IsNullOrEmpty(ls_completed), If(ls_completed.ToUpper <> "DONE", False, True), .Complete)

                ' The 1/1/4501 start from lf_SaveEventItem is swapped for the current time before
                ' it is written.
                If ld_startdatetime.ToString = Date.Parse("#1/1/4501#") Then
                    ld_startdatetime = Date.Now
                End If

                .StartDate = ld_startdatetime
                If lb_statuscompleted Then
                    .Status = OlTaskStatus.olTaskComplete
                Else
                    .Status = OlTaskStatus.olTaskInProgress
                End If

                ' The due date is set only for completed tasks whose end falls after the start.
                ' Example: start 1 May, end 3 May and done gives due 3 May; an open task keeps its
                ' due date.
                If .Status = OlTaskStatus.olTaskComplete AndAlso ld_enddatetime.HasValue Then
                    If ld_enddatetime > ld_startdatetime Then
                        If ld_enddatetime.ToString = Date.Parse("#1/1/4501#") Then
                            ld_enddatetime = Date.Now
                        End If
                        .DueDate = ld_enddatetime
                    End If
                End If
            End If

            ' Recipients are replaced only when the database wins and the list holds real
            ' addresses; an empty list, or one holding a single Nothing, leaves them alone.
            If lo_RecordP = Enm_RecordPeriority.ArchiOffice AndAlso Not ls_attendee.Count = 0 AndAlso Not (ls_attendee.Count = 1 AndAlso ls_attendee(0) Is Nothing) Then

                ' Deleted from the end because the collection is 1-based and removing an entry
                ' shifts the later ones down.
                For i As Integer = .Recipients.Count To 1 Step -1
                    .Recipients(i).Delete()
                Next

                For i As Integer = 0 To ls_attendee.Count - 1
                    .Recipients.Add(ls_attendee.GetValue(i))

                Next
            End If

        End With
    End Sub
    ''' <summary>
    ''' Subject and body are always merged with the given priority; all other fields are written
    ''' only when the shared go_RecordPr is not Outlook, in the order start, end, all-day, duration.
    ''' </summary>
    Protected Shared Sub lf_InitilizeAppointment(ByRef la_appointment As Outlook.AppointmentItem,
                                                     ByVal lb_alldayevent As String,
                                                     ByVal li_duration As String,
                                                     ByVal ld_startdatetime As DateTime,
                                                     ByVal ld_enddatetime As DateTime?,
                                                     ByVal ls_subject As String,
                                                     ByVal ls_description As String,
                                                     ByVal ls_eventattendee As String, ByVal li_eventID As String, ByVal ls_alldayevent As String, ByVal lo_RecordP As Enm_RecordPeriority)

        With la_appointment
            .Subject = lf_GetMergeVale(ls_subject, .Subject, lo_RecordP)
            .Body = lf_GetMergeVale(ls_description, .Body, lo_RecordP)

            If go_RecordPr <> Enm_RecordPeriority.Outlook Then
                ' From flag_all_day_event: any non-empty value other than "0" sets all-day, and an
                ' empty one clears it.
                .AllDayEvent = If(Not String.IsNullOrEmpty(lb_alldayevent), If(lb_alldayevent <> "0", 1, 0), 0)
                If ld_startdatetime.ToString = Date.Parse("#1/1/4501#") Then
                    ld_startdatetime = Date.Now
                End If
                .Start = ld_startdatetime

                If ld_enddatetime.HasValue Then
                    ' The end is written only when it falls after the start; otherwise the item
                    ' keeps its end.
                    If ld_enddatetime > ld_startdatetime Then
                        If ld_enddatetime.ToString = Date.Parse("#1/1/4501#") Then
                            ld_enddatetime = Date.Now
                        End If
                        .End = ld_enddatetime
                    End If
                End If
                ' all_day_event then overrides the flag through Val: "1" sets all-day, while "0"
                ' or non-numeric text clears it. Example: flag "1" with all_day_event "0" ends as
                ' not all-day.
                If Not String.IsNullOrEmpty(lb_alldayevent) Then
                    .AllDayEvent = If(Val(lb_alldayevent) > 0, 1, 0)
                End If
                ' Duration is set after the end, so it moves the end: start 9:00, end 12:00 and
                ' duration "1.5" leave the appointment 9:00 to 10:30, since Val gives 1.5 and
                ' times 60 gives 90 minutes.
                If Not String.IsNullOrEmpty(li_duration) Then
                    .Duration = Val(li_duration) * 60
                End If


                ' Every appointment merged from the database has its reminder turned off.
                .ReminderSet = False
                ' Attendees go in as a semicolon list of optional attendees, merged with what the
                ' item already has.
                .OptionalAttendees = lf_GetMergeVale(ls_eventattendee, .OptionalAttendees, lo_RecordP)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds a recurring appointment from the event's recurrence row; with saveNewObject False it
    ''' stays unsaved and without attendees for comparison. It returns Nothing when the row is
    ''' missing or on any error, which is reported.
    ''' </summary>
    Public Shared Function CreateRecurringAppointment(ByVal AoRecord As DataRow,
                                                     Optional ByVal saveNewObject As Boolean = True,
                                                     Optional ByRef outRecPatter As Outlook.RecurrencePattern = Nothing) As Outlook.AppointmentItem

        Try


            ' DataRow column lookup ignores case, so "event_Recurrence_id" reads the same column
            ' other methods call "event_recurrence_id".
            Dim tbl As DataTable = clsArchiOfficeHelper.gf_GetEventRecurrence(AoRecord.Item("event_Recurrence_id"))
            Dim fldr As Outlook.MAPIFolder = clsAOGeneral.gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            ' The item is added to the sync folder at once, also when it is only built for
            ' comparison.
            Dim Apt As Outlook.AppointmentItem = fldr.Items.Add(Outlook.OlItemType.olAppointmentItem)

            Dim recPatter As Outlook.RecurrencePattern = Apt.GetRecurrencePattern

            Dim strallday As String
            If tbl.Rows.Count > 0 Then
                Dim dtstart, dtstop As DateTime


                ' A value that will not parse leaves the date at DateTime.MinValue.
                DateTime.TryParse(tbl.Rows(0)("start_datetime"), dtstart)
                DateTime.TryParse(tbl.Rows(0)("stop_datetime"), dtstop)
                ' A stop before the start takes its date from gf_GetReccuringMaxDate and keeps its
                ' own time, and the row is updated. Example: start 2 Jan 09:00, stop 1 Jan 10:00
                ' and a max date of 30 Jun give a stop of 30 Jun 10:00.
                If dtstop < dtstart Then
                    Dim ddate As DateTime = clsArchiOfficeHelper.gf_GetReccuringMaxDate(AoRecord.Item("event_Recurrence_id").ToString)
                    Dim newdate As DateTime = ddate.Date
                    Dim newtime As TimeSpan = dtstop.TimeOfDay
                    dtstop = newdate.AddTicks(newtime.Ticks)
                    clsArchiOfficeHelper.gf_UpdateReccruingMasterStartStopDate(Guid.Parse(AoRecord.Item("event_Recurrence_id").ToString), dtstart, dtstop)

                End If



                ' A stop dated 1/1/4501 is moved to 12/31/4400 with its time kept; example:
                ' 1/1/4501 17:00 becomes 12/31/4400 17:00.
                If dtstop.Date = Date.Parse("1/1/4501 8:29:00 AM").Date Then
                    Dim dateAo As DateTime = dtstop

                    Dim newdate As DateTime = Date.Parse("12/31/4400 11:59:00").Date
                    Dim newtime As TimeSpan = dateAo.TimeOfDay
                    dtstop = newdate.AddTicks(newtime.Ticks)

                End If


                ' The first occurrence spans start to stop here; the pattern set below then uses
                ' these same values.
                Apt.Start = dtstart
                Apt.End = dtstop



                Dim ls_project_name As String = AoRecord("project_name").ToString
                Dim ls_project_number As String = AoRecord("project_number").ToString

                ' Subject in the same "[number][name]:title" layout lf_SaveEventItem uses, so
                ' imports can split it back.
                Apt.Subject = If(Not String.IsNullOrEmpty(ls_project_number), "[" & ls_project_number & "][" & ls_project_name & "]:" & AoRecord.Item("name").ToString, AoRecord.Item("name").ToString)
                Apt.Body = AoRecord.Item("description").ToString
                ' all_day_event wins and flag_all_day_event is read only when it is empty; any
                ' value but "0" sets all-day.
                strallday = AoRecord("all_day_event").ToString
                If String.IsNullOrEmpty(strallday) Then
                    strallday = AoRecord("flag_all_day_event").ToString
                End If
                Apt.AllDayEvent = If(String.IsNullOrEmpty(strallday), 0, If(strallday = "0", 0, 1))


                Dim days_of_week As String = tbl.Rows(0)("days_of_week").ToString

                ' Day codes are stored one per line, separated by a line feed, the same form
                ' lf_GetDaysOfWeek produces.
                Dim tValue As Char = vbLf
                If String.IsNullOrEmpty(days_of_week) Then
                    days_of_week = "0"
                End If


                ' Example: "1", "3" and "5" on separate lines add the Monday, Wednesday and Friday
                ' flags, 2 + 8 + 32 = 42.
                Dim cparam() As String = Split(days_of_week, tValue)
                Dim i As Long = 0

                ' Empty parts from doubled or trailing line feeds are skipped.
                For k As Short = 0 To cparam.Length - 1 Step 1
                    If String.IsNullOrEmpty(cparam.GetValue(k)) Then
                        Continue For
                    End If
                    ' Each code is text compared with whole numbers, which Option Strict Off
                    ' allows by converting it.
                    Select Case cparam.GetValue(k)

                        Case 0
                            i = i + OlDaysOfWeek.olSunday
                        Case 1
                            i = i + OlDaysOfWeek.olMonday
                        Case 2
                            i = i + OlDaysOfWeek.olTuesday
                        Case 3
                            i = i + OlDaysOfWeek.olWednesday
                        Case 4
                            i = i + OlDaysOfWeek.olThursday
                        Case 5
                            i = i + OlDaysOfWeek.olFriday
                        Case 6
                            i = i + OlDaysOfWeek.olSaturday
                        ' With the Outlook flag values Sunday 1 through Saturday 64, 127 sets
                        ' every day, 62 Monday to Friday and 65 Sunday plus Saturday.
                        Case 7
                            i = i + 127
                        Case 8
                            i = i + 62
                        Case 9
                            i = i + 65
                    End Select
                Next

                ' Every frequency is clamped to 1 through 99 and every qualifier to 1 through 5;
                ' example: frequency 0 gives interval 1, 150 gives 99 and 3 stays 3.
                Select Case tbl.Rows(0)("pattern")
                    Case "Daily"
                        recPatter.RecurrenceType = OlRecurrenceType.olRecursDaily
                        ' Pattern type 1 repeats every n days; any other type is stored as every
                        ' weekday, built as weekly Monday to Friday every week.
                        If tbl.Rows(0)("pattern_type") = 1 Then
                            If tbl.Rows(0)("frequency") > 0 AndAlso tbl.Rows(0)("frequency") < 100 Then
                                recPatter.Interval = tbl.Rows(0)("frequency")
                            ElseIf tbl.Rows(0)("frequency") < 1 Then
                                recPatter.Interval = 1
                            ElseIf tbl.Rows(0)("frequency") > 99 Then
                                recPatter.Interval = 99
                            End If

                        Else
                            recPatter.RecurrenceType = OlRecurrenceType.olRecursWeekly
                            recPatter.DayOfWeekMask = OlDaysOfWeek.olMonday Or OlDaysOfWeek.olTuesday Or OlDaysOfWeek.olWednesday Or OlDaysOfWeek.olThursday Or OlDaysOfWeek.olFriday
                            recPatter.Interval = 1

                        End If
                    ' Weekly series use the day mask added up above, with no pattern type branch.
                    Case "Weekly"
                        recPatter.RecurrenceType = OlRecurrenceType.olRecursWeekly
                        If tbl.Rows(0)("frequency") > 0 AndAlso tbl.Rows(0)("frequency") < 100 Then
                            recPatter.Interval = tbl.Rows(0)("frequency")
                        ElseIf tbl.Rows(0)("frequency") < 1 Then
                            recPatter.Interval = 1
                        ElseIf tbl.Rows(0)("frequency") > 99 Then
                            recPatter.Interval = 99
                        End If
                        recPatter.DayOfWeekMask = i
                    Case "Monthly"
                        ' Pattern type 1 is a fixed day of the month; any other type is the nth
                        ' weekday, with the qualifier as that n.
                        If tbl.Rows(0)("pattern_type") = 1 Then
                            recPatter.RecurrenceType = OlRecurrenceType.olRecursMonthly
                            If tbl.Rows(0)("frequency") > 0 AndAlso tbl.Rows(0)("frequency") < 100 Then
                                recPatter.Interval = tbl.Rows(0)("frequency")
                            ElseIf tbl.Rows(0)("frequency") < 1 Then
                                recPatter.Interval = 1
                            ElseIf tbl.Rows(0)("frequency") > 99 Then
                                recPatter.Interval = 99
                            End If

                            If tbl.Rows(0)("DayOfMonth") <= 31 AndAlso tbl.Rows(0)("DayOfMonth") >= 1 Then
                                ' TryParse writes into the DayOfMonth property through VB's
                                ' copy-back of a ByRef property argument.
                                Short.TryParse(tbl.Rows(0)("DayOfMonth"), recPatter.DayOfMonth)
                            End If

                        Else
                            recPatter.RecurrenceType = OlRecurrenceType.olRecursMonthNth
                            If tbl.Rows(0)("frequency") > 0 AndAlso tbl.Rows(0)("frequency") < 100 Then
                                recPatter.Interval = tbl.Rows(0)("frequency")
                            ElseIf tbl.Rows(0)("frequency") < 1 Then
                                recPatter.Interval = 1
                            ElseIf tbl.Rows(0)("frequency") > 99 Then
                                recPatter.Interval = 99
                            End If
                            If tbl.Rows(0)("qualifier") > 0 AndAlso tbl.Rows(0)("qualifier") < 6 Then
                                recPatter.Instance = tbl.Rows(0)("qualifier")
                            ElseIf tbl.Rows(0)("qualifier") < 1 Then
                                recPatter.Instance = 1
                            ElseIf tbl.Rows(0)("qualifier") > 5 Then
                                recPatter.Instance = 5
                            End If
                            recPatter.DayOfWeekMask = i
                        End If
                    Case "Yearly"
                        If tbl.Rows(0)("pattern_type") = 1 Then
                            recPatter.RecurrenceType = OlRecurrenceType.olRecursYearly
                            If tbl.Rows(0)("DayOfMonth") <= 31 AndAlso tbl.Rows(0)("DayOfMonth") >= 1 Then
                                Short.TryParse(tbl.Rows(0)("DayOfMonth"), recPatter.DayOfMonth)
                            End If
                            ' The month is stored from 0 (January) to 11, as the write-back stores it.
                            If tbl.Rows(0)("MonthOfYear") <= 11 AndAlso tbl.Rows(0)("MonthOfYear") >= 0 Then
                                Short.TryParse(tbl.Rows(0)("MonthOfYear"), recPatter.MonthOfYear)
                                ' Example: a stored 4 gives MonthOfYear 5, May.
                                recPatter.MonthOfYear = recPatter.MonthOfYear + 1
                            End If
                        Else
                            recPatter.RecurrenceType = OlRecurrenceType.olRecursYearNth
                            If tbl.Rows(0)("MonthOfYear") <= 11 AndAlso tbl.Rows(0)("MonthOfYear") >= 0 Then
                                Short.TryParse(tbl.Rows(0)("MonthOfYear"), recPatter.MonthOfYear)
                                recPatter.MonthOfYear = recPatter.MonthOfYear + 1
                            End If

                            If tbl.Rows(0)("qualifier") > 0 AndAlso tbl.Rows(0)("qualifier") < 6 Then
                                recPatter.Instance = tbl.Rows(0)("qualifier")
                            ElseIf tbl.Rows(0)("qualifier") < 1 Then
                                recPatter.Instance = 1
                            ElseIf tbl.Rows(0)("qualifier") > 5 Then
                                recPatter.Instance = 5
                            End If
                            recPatter.DayOfWeekMask = i
                        End If
                End Select
                ' StartTime and EndTime use the time part of start and stop, and the pattern dates
                ' their dates.
                recPatter.StartTime = dtstart
                recPatter.EndTime = dtstop
                recPatter.PatternStartDate = dtstart
                recPatter.PatternEndDate = dtstop

                ' Range type 1 keeps no end only for the comparison item; a saved series gets the
                ' count from gf_GetReccuringCount, at least 1, in place of no end.
                If tbl.Rows(0)("range_type") = 1 Then  'aoRange type = 1
                    If saveNewObject Then
                        Dim MaxCount As Integer = clsArchiOfficeHelper.gf_GetReccuringCount(AoRecord.Item("event_Recurrence_id").ToString)
                        If MaxCount < 1 Then
                            MaxCount = 1
                        End If
                        recPatter.NoEndDate = False
                        recPatter.Occurrences = MaxCount
                    Else
                        recPatter.NoEndDate = True
                    End If
                ElseIf tbl.Rows(0)("range_type") = 2 Then
                    recPatter.NoEndDate = False
                    ' Range type 2 uses the stored count; range type 3 replaces the end date set
                    ' above with occurrence_end_by.
                    recPatter.Occurrences = tbl.Rows(0)("number_of_occurrences")
                ElseIf tbl.Rows(0)("range_type") = 3 Then
                    recPatter.NoEndDate = False
                    DateTime.TryParse(tbl.Rows(0)("occurrence_end_by"), recPatter.PatternEndDate)
                End If


                ' The pattern is handed back only when the caller passed a non-Nothing pattern;
                ' with the default Nothing nothing is returned through it.
                If outRecPatter IsNot Nothing Then
                    outRecPatter = recPatter

                End If

                ' With saveNewObject False, the item is returned unsaved and without attendees.
                If saveNewObject Then
                    Dim OutlookAttendeelist As String
                    Dim attndeetbl = clsArchiOfficeHelper.gf_GetEventAttendees(AoRecord.Item("event_id"))
                    Dim emailarry = From use In attndeetbl.AsEnumerable()
                                    Select use.Field(Of String)("description")

                    ' Example: two attendees give "a@x;b@y"; with none, DefaultIfEmpty yields a
                    ' single Nothing, which String.Join turns into an empty string.
                    OutlookAttendeelist = String.Join(";", emailarry.DefaultIfEmpty.ToArray)

                    ' Attendees are merged with database priority, as for a new item.
                    Apt.OptionalAttendees = lf_GetMergeVale(OutlookAttendeelist, Apt.OptionalAttendees, Enm_RecordPeriority.ArchiOffice)
                    Apt.Save()
                End If
                Return Apt
            Else
                Return Nothing
            End If
        Catch ex As System.Exception
            ' After the report the function ends without a Return and so gives Nothing.
            OnAOOutlookErrorEvnt("CreateRecurringAppointment", New AOOutlookErrArgs(ex.ToString()))
        End Try


    End Function

    ''' <summary>
    ''' True only when all twelve properties match; the first difference returns False. Example: two
    ''' patterns alike but for Interval 1 and 2 give False.
    ''' </summary>
    Public Shared Function lf_CompareReccuringPattern(ByVal Aoobject As Outlook.RecurrencePattern, ByVal outlookobject As Outlook.RecurrencePattern) As Boolean

        If Aoobject.DayOfMonth <> outlookobject.DayOfMonth Then
            Return False
        ElseIf Aoobject.DayOfWeekMask <> outlookobject.DayOfWeekMask Then
            Return False
        ElseIf Aoobject.EndTime <> outlookobject.EndTime Then
            Return False
        ElseIf Aoobject.Instance <> outlookobject.Instance Then
            Return False
        ElseIf Aoobject.Interval <> outlookobject.Interval Then
            Return False
        ElseIf Aoobject.MonthOfYear <> outlookobject.MonthOfYear Then
            Return False
        ElseIf Aoobject.NoEndDate <> outlookobject.NoEndDate Then
            Return False
        ElseIf Aoobject.Occurrences <> outlookobject.Occurrences Then
            Return False
        ElseIf Aoobject.PatternEndDate <> outlookobject.PatternEndDate Then
            Return False
        ElseIf Aoobject.PatternStartDate <> outlookobject.PatternStartDate Then
            Return False
        ElseIf Aoobject.RecurrenceType <> outlookobject.RecurrenceType Then
            Return False
        ElseIf Aoobject.StartTime <> outlookobject.StartTime Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deletes every appointment tagged with the id under MASTEROUTLOOKID, or those from
    ''' gf_GetIndividualRecurringAppointmentList; an empty id returns False, and every other path
    ''' ends without a Return and gives Nothing.
    ''' </summary>
    Private Shared Function lf_DeleteReccruingApt(ByVal rec_id As String, Optional ByVal isMasterList As Boolean = False)
        If String.IsNullOrEmpty(rec_id) Then : Return False : End If

        Dim li_Apts As New List(Of Outlook.AppointmentItem)
        If isMasterList Then
            li_Apts = clsOutlookHelper.gf_GetAptListByMasterID("MASTEROUTLOOKID", rec_id)
        Else
            li_Apts = clsOutlookHelper.gf_GetIndividualRecurringAppointmentList(rec_id)
        End If
        For Each li_apt In li_Apts
            li_apt.Delete()
        Next

    End Function

    ''' <summary>
    ''' A pattern with an end gives the widest window, MinValue to MaxValue; an open-ended one gets
    ''' a window around now by recurrence type. Example: weekly runs from five years back to ten
    ''' years ahead.
    ''' </summary>
    Private Shared Sub lf_GetRecStartEndDate(ByVal _app As Outlook.AppointmentItem, ByRef startdate As Date, ByRef enddate As Date)

        If Not _app.GetRecurrencePattern.NoEndDate Then
            startdate = Date.MinValue
            enddate = Date.MaxValue
        ElseIf _app.GetRecurrencePattern.NoEndDate Then
            enddate = Date.Now.AddYears(2)
            Select Case _app.GetRecurrencePattern.RecurrenceType
                Case Outlook.OlRecurrenceType.olRecursDaily
                    startdate = Date.Now.AddYears(-1)
                    enddate = Date.Now.AddYears(1)
                Case Outlook.OlRecurrenceType.olRecursMonthly
                    startdate = Date.Now.AddYears(-10)
                    enddate = Date.Now.AddYears(10)
                Case Outlook.OlRecurrenceType.olRecursMonthNth
                    startdate = Date.Now.AddYears(-10)
                    enddate = Date.Now.AddYears(20)
                Case Outlook.OlRecurrenceType.olRecursWeekly
                    startdate = Date.Now.AddYears(-5)
                    enddate = Date.Now.AddYears(10)
                Case Outlook.OlRecurrenceType.olRecursYearly
                    startdate = Date.Now.AddYears(-15)
                    enddate = Date.Now.AddYears(25)
                Case Outlook.OlRecurrenceType.olRecursYearNth
                    startdate = Date.Now.AddYears(-15)
                    enddate = Date.Now.AddYears(50)

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Keeps the recurring items whose interval, occurrences, pattern end and start and end times
    ''' match the master and that start on or after its pattern start; a non-recurring master gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function gf_GetFilterReccuringAppointments(ByVal lo_masterTask As Outlook.AppointmentItem, ByVal ListOfApp As List(Of Outlook.AppointmentItem)) As List(Of Outlook.AppointmentItem)
        If lo_masterTask.IsRecurring Then
            Dim masterTaskPattern As Outlook.RecurrencePattern = lo_masterTask.GetRecurrencePattern
            Dim startdateFilter As Date = masterTaskPattern.PatternStartDate

            Dim enddateFilter As Date = Date.Now.AddMonths(1)
            If Not masterTaskPattern.NoEndDate Then
                enddateFilter = masterTaskPattern.PatternEndDate
            End If
            Dim filterList As List(Of Outlook.AppointmentItem) = ListOfApp.Where(Function(lst) lst.IsRecurring AndAlso lst.GetRecurrencePattern.Interval = masterTaskPattern.Interval AndAlso lst.GetRecurrencePattern.Occurrences = masterTaskPattern.Occurrences _
                                                                                           AndAlso lst.Start >= startdateFilter _
                                                                                           AndAlso lst.GetRecurrencePattern.PatternEndDate = masterTaskPattern.PatternEndDate _
                                                                                           AndAlso lst.GetRecurrencePattern.StartTime = masterTaskPattern.StartTime _
                                                                                           AndAlso lst.GetRecurrencePattern.EndTime = masterTaskPattern.EndTime).Select(Function(lst) lst).ToList
            Return filterList


        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns an Outlook day mask into day codes 0 to 6, one per line. Example: mask 42 takes off 32
    ''' for "5", then 8 for "3", then 2 for "1", building "5,3,1,"; reversing and replacing commas
    ''' gives a leading line feed, dropped at the end, so the result is "1", "3" and "5" on separate
    ''' lines.
    ''' </summary>
    Private Shared Function lf_GetDaysOfWeek(ByVal value As Integer) As String

        Dim daysOfWeek As String = String.Empty
        ' Each pass finds the highest set flag from the range the value falls in and removes it,
        ' so codes come out highest first.
        Dim ivalue As Short = value
        While ivalue > 0
            If ivalue <= 2 ^ 0 Then

                ivalue = ivalue - 2 ^ 0

                daysOfWeek = daysOfWeek & "0,"
            ElseIf ivalue <= 2 ^ 1 Then
                If ivalue = 2 ^ 1 Then
                    ivalue = ivalue - 2 ^ 1
                    daysOfWeek = daysOfWeek & "1,"
                Else
                    ivalue = ivalue - 2 ^ 0

                End If
            ElseIf ivalue <= 2 ^ 2 Then
                If ivalue = 2 ^ 2 Then
                    ivalue = ivalue - 2 ^ 2
                    daysOfWeek = daysOfWeek & "2,"
                Else
                    ivalue = ivalue - 2 ^ 1
                    daysOfWeek = daysOfWeek & "1,"
                End If
            ElseIf ivalue <= 2 ^ 3 Then
                If ivalue = 2 ^ 3 Then
                    ivalue = ivalue - 2 ^ 3
                    daysOfWeek = daysOfWeek & "3,"
                Else
                    ivalue = ivalue - 2 ^ 2
                    daysOfWeek = daysOfWeek & "2,"
                End If
            ElseIf ivalue <= 2 ^ 4 Then
                If ivalue = 2 ^ 4 Then
                    ivalue = ivalue - 2 ^ 4
                    daysOfWeek = daysOfWeek & "4,"
                Else
                    ivalue = ivalue - 2 ^ 3
                    daysOfWeek = daysOfWeek & "3,"
                End If
            ElseIf ivalue <= 2 ^ 5 Then
                If ivalue = 2 ^ 5 Then
                    ivalue = ivalue - 2 ^ 5
                    daysOfWeek = daysOfWeek & "5,"
                Else
                    ivalue = ivalue - 2 ^ 4
                    daysOfWeek = daysOfWeek & "4,"
                End If
            ElseIf ivalue <= 2 ^ 6 Then
                If ivalue = 2 ^ 6 Then
                    ivalue = ivalue - 2 ^ 6
                    daysOfWeek = daysOfWeek & "6,"
                Else
                    ivalue = ivalue - 2 ^ 5
                    daysOfWeek = daysOfWeek & "5,"
                End If
            ElseIf ivalue <= 2 ^ 7 Then
                If ivalue = 2 ^ 7 Then
                    ivalue = ivalue - (2 ^ 7 - 1)
                    daysOfWeek = daysOfWeek & "6,"
                Else
                    ivalue = ivalue - 2 ^ 6
                    daysOfWeek = daysOfWeek & "6,"
                End If

            End If

        End While
        Dim charArray As Char() = daysOfWeek.ToCharArray()
        ' Reversing the characters puts the codes in ascending order; this works because each code
        ' is a single digit.
        System.Array.Reverse(charArray)
        daysOfWeek = New String(charArray)

        Dim tValue As Char = vbLf
        daysOfWeek = daysOfWeek.Replace(",", tValue)
        ' Drops the leading line feed left by the reversed trailing comma; a one-character result
        ' is kept as it is.
        If daysOfWeek.Length > 1 Then
            daysOfWeek = daysOfWeek.Substring(1)
        End If

        Return daysOfWeek

    End Function

    ''' <summary>
    ''' Maps a single day flag to its code 0 to 6; a mask with several days or none matches no case
    ''' and gives 0, the default. Example: mask 42 gives 0.
    ''' </summary>
    Private Shared Function lf_GetAoDayValue(ByVal daysofweek As OlDaysOfWeek) As Short
        Select Case daysofweek

            Case OlDaysOfWeek.olSunday
                Return 0
            Case OlDaysOfWeek.olMonday
                Return 1
            Case OlDaysOfWeek.olTuesday
                Return 2
            Case OlDaysOfWeek.olWednesday
                Return 3
            Case OlDaysOfWeek.olThursday
                Return 4
            Case OlDaysOfWeek.olFriday
                Return 5
            Case OlDaysOfWeek.olSaturday
                Return 6
        End Select
    End Function
    ''' <summary>
    ''' PatternType comes out 2 exactly when the day mask is non-zero, whatever the interval, and 1
    ''' otherwise.
    ''' </summary>
    Private Shared Sub lf_SetReccurringPattern(ByRef PatternType As Integer, ByRef pattern As String, ByRef daysofweek As String, ByRef qualifier As Integer, ByVal _app As Outlook.RecurrencePattern)
        If _app.DayOfWeekMask = 0 And _app.Interval = 1 Then
            PatternType = 1
        ElseIf _app.DayOfWeekMask <> 0 And _app.Interval = 1 Then
            PatternType = 2
        ElseIf _app.DayOfWeekMask <> 0 And _app.Interval <> 1 Then
            PatternType = 2
        Else
            PatternType = 1
        End If

        Select Case _app.RecurrenceType

            Case OlRecurrenceType.olRecursDaily
                pattern = "Daily"
                If PatternType = 2 Then
                    ' The integer 6 is stored as the text "6" in the day codes.
                    daysofweek = 6
                End If
            Case OlRecurrenceType.olRecursWeekly
                pattern = "Weekly"
                ' A weekly mask of 62 with interval 0 is written as Daily with day code "6",
                ' matching how the reader builds its weekday form.
                If _app.DayOfWeekMask = 62 AndAlso _app.Interval = 0 Then
                    daysofweek = 6
                    pattern = "Daily"
                ElseIf PatternType = 2 Then
                    ' Other weekly masks are written as line-feed-separated day codes from
                    ' lf_GetDaysOfWeek.
                    daysofweek = lf_GetDaysOfWeek(_app.DayOfWeekMask)

                End If

            Case OlRecurrenceType.olRecursMonthly, OlRecurrenceType.olRecursMonthNth
                pattern = "Monthly"
                If PatternType = 2 Then
                    ' Monthly and nth-weekday series both map to "Monthly" and are told apart by
                    ' PatternType; the nth form stores one day code and Instance as the qualifier.
                    daysofweek = lf_GetAoDayValue(_app.DayOfWeekMask)
                    qualifier = _app.Instance
                End If
            ' Yearly patterns follow the same rule as monthly ones: a fixed date, or one weekday
            ' with its instance as the qualifier.
            Case OlRecurrenceType.olRecursYearly, OlRecurrenceType.olRecursYearNth
                pattern = "Yearly"
                If PatternType = 2 Then
                    daysofweek = lf_GetAoDayValue(_app.DayOfWeekMask)
                    qualifier = _app.Instance
                End If
        End Select
    End Sub
    ''' <summary>
    ''' A failing step stops the save; the caller reports the error, and the item stays unsynced.
    ''' </summary>
    Private Shared Sub lf_SaveAppointment(ByRef _app As Outlook.AppointmentItem, ByVal defaultreceipt As String, ByRef loginuserid As Guid, ByVal recid As Guid, Optional ByVal isReccuring As Boolean = False, Optional ByRef outlookidls As String = "")

        ' Each distinct recipient address is looked up once, whatever its recipient type.
        Dim ll_addresses = (From r As Recipient In _app.Recipients
                         Select r.Address).Distinct.ToList
        Dim usersids As New List(Of String)
        Dim toname As String
        Dim projname, projnumber As String
        Dim conid As Guid
        Dim eventid As Long
        For Each r In ll_addresses
            ' Quotes each address for the SQL list, doubling single quotes. Example: O'Neil@x
            ' becomes 'O''Neil@x'; a null address becomes ''.
            usersids.Add("'" & If(r, "").Replace("'", "''") & "'")
        Next


        ' Without recipients no query runs and no contact attendees are made; otherwise the
        ' contacts whose communication entry equals one of the addresses are fetched.
        Dim dt As DataTable = If(usersids.Count = 0, New DataTable, clsArchiOfficeHelper.gf_GetDataTable("select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c  on cm.contact_id=c.contact_id where cm.description in ( " & String.Join(",", usersids.ToArray) & " )", ""))

        Dim i As Short = 0
        Dim ls_asubject As String = _app.Subject

        ' Splits a subject in the "[number][name]:title" layout. Example: "[P-12][Main
        ' St]:Kickoff" gives projnumber "P-12", projname "Main St" and subject "Kickoff"; any other
        ' subject is kept whole.
        If ls_asubject Like gs_ProjectSubjectLayout Then
            projnumber = ls_asubject.Substring(1, ls_asubject.IndexOf("]", 1) - 1)
            projname = ls_asubject.Substring(ls_asubject.IndexOf("]") + 2)
            If projname.Length > 0 Then
                projname = projname.Substring(0, projname.IndexOf("]"))
            End If
            ls_asubject = ls_asubject.Substring(ls_asubject.IndexOf(":") + 1)

        End If
        ' The event id is taken before the attendee rows so they can refer to it.
        eventid = clsArchiOfficeHelper.gf_GetNewTableID("event", "event_id")
        ' Each matched contact becomes an attendee marked False, and i counts them for the
        ' assigned-to text.
        For Each dtr As DataRow In dt.Rows
            i = i + 1

            Guid.TryParse(dtr("contact_id").ToString, conid)
            ' Column 1 is clc_contact_name_display, by the order of the select list.
            toname = dtr(1).ToString()
            clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, eventid, GlobalUserID.ToString, conid.ToString, toname, False)

        Next

        ' The user is always added as an attendee marked True, in addition to any matched
        ' contacts.
        clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid, eventid, GlobalUserID.ToString, GlobalUserContactID.ToString, defaultreceipt, True)

        ' No matched contact gives "<None>", exactly one keeps that contact's name, and two or
        ' more give "<Multiple>".
        If i = 0 Then
            toname = "<None>"
        ElseIf i > 1 Then
            toname = "<Multiple>"


        End If

        ' The start fills three date positions; the recurrence flag and id tie this event to the
        ' row lf_SaveRecurrence wrote, and the duration is passed as well.
        clsArchiOfficeHelper.gf_CreateNewEvent(projnumber, projname, eventid, ls_asubject, _app.Body, gf_GetEventTypeID(gEventType.Appointment), _app.Start, _app.Start, _app.End, _app.Start, GlobalUserID, toname, False, _app.AllDayEvent, False, False, isReccuring, recid.ToString, _app.Duration)
        clsArchiOfficeHelper.gf_CreateUserSyncEventEntry(Guid.NewGuid,
                                           GlobalUserID, eventid, 1)

        ' Recurring items get an id from the global id and event id. They are also tagged with the
        ' recurrence id under MASTEROUTLOOKID, the property name lf_DeleteReccruingApt passes when
        ' isMasterList is set.
        If isReccuring Then
            ' Example: global id "G" and event 57 give "G_57"; the id is also handed back through
            ' outlookidls.
            ls_OutlookID = gs_GlobalID & "_" & eventid.ToString
            lf_SetObjectProperties(_app, "MASTEROUTLOOKID", recid.ToString)
            outlookidls = ls_OutlookID
        Else
            ' Non-recurring items get their id from lf_GetOutlookID with the new event id.
            ls_OutlookID = lf_GetOutlookID(_app, eventid.ToString, True)
        End If
        lf_SetObjectProperties(_app, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(_app, "Type", "OLD")
        lf_SetObjectProperties(_app, "ArchiOS", "SAVE")

        ' The item is saved before the sync row is written, so a failing save leaves the item
        ' unsynced.
        _app.Save()


        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, eventid, GlobalOlClientID, ls_OutlookID, "user_sync_event", True)

    End Sub

    ''' <summary>
    ''' Matches the exact type id text, so letter case and format must agree; any other id, empty
    ''' included, becomes Appointment.
    ''' </summary>
    Public Shared Function lf_GetEventType(ByVal li_eventTypeid As String) As gEventType
        Dim eventtype As gEventType
        Select Case li_eventTypeid

            Case "00000003-0000-0000-0000-000000000000"
                eventtype = gEventType.Appointment

            Case "00000002-0000-0000-0000-000000000000"
                eventtype = gEventType.Todo
            Case "00000001-0000-0000-0000-000000000000"
                eventtype = gEventType.Milestone
            Case "00000004-0000-0000-0000-000000000000"
                eventtype = gEventType.Submittal
            Case "00000005-0000-0000-0000-000000000000"
                eventtype = gEventType.RFI
            Case Else

                eventtype = gEventType.Appointment

        End Select
        Return eventtype
    End Function

End Class
