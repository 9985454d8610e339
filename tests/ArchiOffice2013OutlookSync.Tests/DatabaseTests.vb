''' <summary>
''' Exercises the database side of the business objects: Contact.save inserting and then updating a
''' contact with its addresses and communications, the last sync dates read and written through
''' clsAOGeneral, and the display name a Contact builds. Each test starts from NewDatabase and reads
''' the rows back with Sqlite.
''' </summary>
Public Class DatabaseTests
    Inherits Fixture

    ''' <summary>
    ''' A BoNew contact with one Business address (sync_flag 1) holding an e-mail, a business phone
    ''' and an empty fax; the address and communications carry the contact's id and the
    ''' communications also the address id.
    ''' </summary>
    Private Shared Function NewContact() As Contact
        Dim c As New Contact With {.MyState = BoState.BoNew, .first_name = "Jane", .last_name = "Doe", .job_title = "Architect", .misc_comments = "first", .create_date = #1/2/2026 10:00:00 AM#, .modify_date = #1/2/2026 10:00:00 AM#}
        Dim a As New Address With {.contact_id = c.contact_id, .first_name = "Jane", .last_name = "Doe", .address1 = "1 Main St", .city = "Springfield", .tab_name = "Business", .tab_number = 1, .sync_flag = 1}
        a.Communication.Add(New Communication(c.contact_id, a.address_id, gCommunicationType.EMail, "jane@acme.org"))
        a.Communication.Add(New Communication(c.contact_id, a.address_id, gCommunicationType.BusinessPhone, "555-0100"))
        a.Communication.Add(New Communication(c.contact_id, a.address_id, gCommunicationType.FAX, ""))
        c.Addresses.Add(a)
        Return c
    End Function

    <Fact>
    Public Sub SaveInsertsANewContactWithItsAddressesAndCommunicationsAndUpdatesADirtyOne()
        Dim db As String = NewDatabase()
        Dim c As Contact = NewContact()

        c.save()

        Assert.Equal("Doe, Jane|Architect|first", Sqlite(db, "select clc_contact_name_display||'|'||job_title||'|'||misc_comments from contact;"))
        Assert.Equal("1 Main St|Springfield|Business|1", Sqlite(db, "select address1||'|'||city||'|'||tab_name||'|'||sync_flag from address where contact_id='" & c.contact_id.ToString() & "';"))
        ' The empty fax is skipped; the e-mail is stored as system type 4 for the attendee and e-mail lookups.
        Assert.Equal("555-0100|1" & vbLf & "jane@acme.org|4", Sqlite(db, "select description||'|'||system_type_id from communications order by description;"))

        ' An update needs every level marked Dirty, the contact, its address and each
        ' communication; the counts of 1 afterward show nothing was inserted again.
        c.MyState = BoState.Dirty
        c.misc_comments = "second"
        c.modify_date = #2/3/2026 11:00:00 AM#
        c.Addresses(0).MyState = BoState.Dirty
        c.Addresses(0).city = "Shelbyville"
        c.Addresses(0).Communication.ForEach(Sub(com) com.MyState = BoState.Dirty)
        c.Addresses(0).Communication(0).description = "jane.doe@acme.org"
        c.save()

        Assert.Equal("1|second", Sqlite(db, "select count(*)||'|'||misc_comments from contact;"))
        Assert.Equal("1|Shelbyville", Sqlite(db, "select count(*)||'|'||city from address;"))
        Assert.Equal("1", Sqlite(db, "select count(*) from communications where description='jane.doe@acme.org';"))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ASavedContactWhoseStateWasNeverSetIsNotInsertedAgain()
        Dim db As String = NewDatabase()
        ' MyState is left at its default here.
        Dim c As New Contact With {.first_name = "Jane", .last_name = "Doe"}

        c.save()

        Assert.Equal("0", Sqlite(db, "select count(*) from contact;"))
    End Sub

    <Fact>
    Public Sub TheLastSyncDateIsFiveYearsBackUntilOneIsStoredAndEventsAndTasksShareIt()
        Dim db As String = NewDatabase("INSERT INTO user_sync_options (user_sync_options_id, user_id) VALUES ('22222222-2222-2222-2222-222222222222', '11111111-1111-1111-1111-111111111111');")

        Dim fallback As Date = clsAOGeneral.gf_GetLastSyncDate(OlItemType.olContactItem)
        ' With no date stored the fallback is five years before now, checked within a minute
        ' either way since Date.Now is read after the call.
        Assert.InRange(fallback, Date.Now.AddYears(-5).AddMinutes(-1), Date.Now.AddYears(-5).AddMinutes(1))

        clsAOGeneral.gf_SetLastSyncDate(OlItemType.olTaskItem, #3/4/2026 5:06:07 PM#)

        ' The date set for tasks is the one read for appointments, while contacts still get the
        ' fallback.
        Assert.Equal(#3/4/2026 5:06:07 PM#, clsAOGeneral.gf_GetLastSyncDate(OlItemType.olAppointmentItem))
        Assert.InRange(clsAOGeneral.gf_GetLastSyncDate(OlItemType.olContactItem), Date.Now.AddYears(-5).AddMinutes(-1), Date.Now.AddYears(-5).AddMinutes(1))
    End Sub

    <Fact>
    Public Sub TheDisplayNameFollowsTheStoredFormat()
        NewDatabase()

        Assert.Equal("Doe, Jane", New Contact With {.first_name = "Jane", .last_name = "Doe"}.clc_contact_name_display)
        ' With no first name the text keeps the comma and trailing space.
        Assert.Equal("Doe, ", New Contact With {.last_name = "Doe"}.clc_contact_name_display)
    End Sub
End Class
