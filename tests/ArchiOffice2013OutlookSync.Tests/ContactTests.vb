''' <summary>
''' Drives clsContactHelper against a database seeded from Rows and the contacts folder from
''' gf_GetArchiFolder, then reads both sides back. ContactTests covers gf_SyncContacts: one-way runs
''' (False) put database contacts into Outlook and carry changes from whichever side is newer,
''' two-way runs (True) also bring Outlook-only contacts into the database, and rows in
''' sync_deleted_items remove the matching Outlook item. ContactAddTests covers
''' gf_CreateOutlookContact and gf_ViewContactDetail, whose windows CloseWindowsWhenShown closes,
''' and what Closed records of them.
''' </summary>
Public Class ContactTests
    Inherits Fixture

    ''' <summary>
    ''' Jane's contact_id; the same text is expected in the ArchiID user property and, through New
    ''' Guid, is the id passed to the helper methods.
    ''' </summary>
    Friend Const Jane As String = "aaaaaaaa-0000-0000-0000-000000000001"
    ''' <summary>
    ''' One contact with a synced Business address (sync_flag 1), an e-mail (system type 4) and a
    ''' phone (system type 1) on that address, a user_sync_contact row for the user, and sync
    ''' options naming Personal Folders as the store. Its modify_date is a fixed value; tests make a
    ''' side newer by a later Outlook save or a database date one minute ahead of now.
    ''' </summary>
    Friend Const Rows As String =
        "INSERT INTO user_sync_options (user_sync_options_id, user_id, outlook_folder) VALUES ('22222222-2222-2222-2222-222222222222', '11111111-1111-1111-1111-111111111111', 'Personal Folders');" &
        "INSERT INTO contact (contact_id, first_name, last_name, job_title, clc_flag_sync, modify_date) VALUES ('" & Jane & "', 'Jane', 'Doe', 'Architect', 1, '2026-01-02 10:00:00');" &
        "INSERT INTO address (address_id, contact_id, first_name, last_name, company_name, address1, city, zip, tab_name, tab_number, sync_flag) VALUES ('bbbbbbbb-0000-0000-0000-000000000001', '" & Jane & "', 'Jane', 'Doe', 'Acme', '1 Main St', 'Springfield', '12345', 'Business', 1, 1);" &
        "INSERT INTO communications (communication_id, contact_id, address_id, description, system_type_id, sort_order, communication_type_id) VALUES ('cccccccc-0000-0000-0000-000000000001', '" & Jane & "', 'bbbbbbbb-0000-0000-0000-000000000001', 'jane@acme.org', 4, 1, '00000004-0000-0000-0000-0000000000c1');" &
        "INSERT INTO communications (communication_id, contact_id, address_id, description, system_type_id, sort_order, communication_type_id) VALUES ('cccccccc-0000-0000-0000-000000000002', '" & Jane & "', 'bbbbbbbb-0000-0000-0000-000000000001', '555-0100', 1, 2, '00000001-0000-0000-0000-0000000000c1');" &
        "INSERT INTO user_sync_contact (user_sync_contact_id, user_id, contact_id, flag_for_search) VALUES ('dddddddd-0000-0000-0000-000000000001', '11111111-1111-1111-1111-111111111111', '" & Jane & "', 1);"

    Private Function ContactsFolder() As MAPIFolder
        Return clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem)
    End Function

    <Fact>
    Public Sub OneWaySyncPutsContactsIntoOutlookAndCarriesTheNewerSideOver()
        Dim db As String = NewDatabase(Rows)

        clsContactHelper.gf_SyncContacts(False)

        ' Outlook's Items collection counts from 1, so Items(1) is the only contact after the
        ' first run.
        Dim item As ContactItem = ContactsFolder().Items(1)
        Assert.Equal(1, ContactsFolder().Items.Count)
        Assert.Equal({"Jane", "Doe", "Acme", "Springfield", "jane@acme.org", "555-0100"}, {item.FirstName, item.LastName, item.CompanyName, item.BusinessAddressCity, item.Email1Address, item.BusinessTelephoneNumber})
        Assert.Equal(Jane, item.UserProperties("ArchiID").Value)
        ' The OUTLOOKID user property and sync_id_outlook in user_sync_contact hold the same
        ' value, which links the two sides.
        Assert.Equal(item.UserProperties("OUTLOOKID").Value, Sqlite(db, "select sync_id_outlook from user_sync_contact;"))
        Assert.Empty(Errors)

        ' Outlook is the newer side now: its change goes to the database.
        Threading.Thread.Sleep(1100)
        ' The pause just before keeps the save time from sharing a second with the previous run;
        ' the database dates in these tests carry whole seconds only.
        item.BusinessAddressCity = "Shelbyville"
        item.BusinessTelephoneNumber = "555-0199"
        item.Save()
        clsContactHelper.gf_SyncContacts(False)
        ' address1 is untouched by the Outlook edit, so only the city changed on the existing row.
        Assert.Equal("1 Main St|Shelbyville", Sqlite(db, "select address1||'|'||city from address;"))
        Assert.Equal("555-0199", Sqlite(db, "select description from communications where system_type_id=1;"))

        ' Then the database is the newer side: its change goes to Outlook.
        Sqlite(db, "update address set city='Capital City'; update contact set modify_date='" & Date.Now.AddMinutes(1).ToString("yyyy-MM-dd HH:mm:ss") & "';")
        ' modify_date is now one minute ahead, in the same format as the seeded date, so the
        ' database is the newer side for this run.
        clsContactHelper.gf_SyncContacts(False)
        ' Still one item: the newer database row updated the existing contact instead of adding
        ' one.
        Assert.Equal(1, ContactsFolder().Items.Count)
        Assert.Equal("Capital City", CType(ContactsFolder().Items(1), ContactItem).BusinessAddressCity)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub TwoWaySyncBringsAnOutlookOnlyContactIntoTheDatabase()
        Dim db As String = NewDatabase(Rows)
        ' Bob exists only in Outlook, with a two-line business street, a home city and three
        ' numbers in CompanyMain, Callback and Other.
        Dim item As ContactItem = ContactsFolder().Items.Add(OlItemType.olContactItem)
        item.FirstName = "Bob"
        item.LastName = "Roe"
        item.BusinessAddressStreet = "1 Oak St" & vbCrLf & "Suite 2"
        item.BusinessAddressCity = "Ogdenville"
        item.HomeAddressCity = "North Haverbrook"
        item.Email1Address = "bob.fox@roe.org"
        item.CompanyMainTelephoneNumber = "555-0101"
        item.CallbackTelephoneNumber = "555-0102"
        item.OtherTelephoneNumber = "555-0103"
        item.Save()

        clsContactHelper.gf_SyncContacts(True)

        Dim bobID As String = Sqlite(db, "select contact_id from contact where first_name='Bob';")
        Assert.Equal(bobID, item.UserProperties("ArchiID").Value)
        ' Rows in tab_number order: Business with sync_flag 1, then Home and an Other row with no
        ' city, both 0; ifnull turns the missing city into empty text.
        Assert.Equal("Business|Ogdenville|1" & vbLf & "Home|North Haverbrook|0" & vbLf & "Other||0", Sqlite(db, "select tab_name||'|'||ifnull(city,'')||'|'||sync_flag from address where contact_id='" & bobID & "' order by tab_number;"))
        Assert.Equal("bob.fox@roe.org", Sqlite(db, "select description from communications where contact_id='" & bobID & "' and system_type_id=4;"))
        Assert.Equal(item.UserProperties("OUTLOOKID").Value, Sqlite(db, "select sync_id_outlook from user_sync_contact where contact_id='" & bobID & "';"))
        Assert.Equal(2, ContactsFolder().Items.Count)

        ' Merged back from the newer database, the two street lines and the three main numbers keep
        ' their places on both sides.
        Sqlite(db, "update contact set modify_date='" & Date.Now.AddMinutes(1).ToString("yyyy-MM-dd HH:mm:ss") & "' where contact_id='" & bobID & "';")
        ' The database is again made a minute newer, so this run merges it back into the item.
        clsContactHelper.gf_SyncContacts(True)
        item = ContactsFolder().Items.Cast(Of ContactItem)().Single(Function(c) c.LastName = "Roe")
        Assert.Equal({"1 Oak St" & vbCrLf & "Suite 2", "555-0101", "555-0102", "555-0103"}, {item.BusinessAddressStreet, item.CompanyMainTelephoneNumber, item.CallbackTelephoneNumber, item.OtherTelephoneNumber})
        ' The two street lines are split into address1 and address2 of the Business row.
        Assert.Equal("1 Oak St|Suite 2", Sqlite(db, "select address1||'|'||address2 from address where contact_id='" & bobID & "' and tab_number=1;"))
        ' The three numbers are stored on the Business address as system type 8 and, read in
        ' sort_order, keep the order CompanyMain, Callback, Other.
        Assert.Equal("555-0101|555-0102|555-0103", Sqlite(db, "select group_concat(description, '|') from (select description from communications where address_id=(select address_id from address where contact_id='" & bobID & "' and tab_number=1) and system_type_id=8 order by sort_order);"))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub OneWaySyncLeavesOutlookOnlyContactsOutOfTheDatabaseAndRemovesItemsDeletedThere()
        Dim db As String = NewDatabase(Rows)
        Dim item As ContactItem = ContactsFolder().Items.Add(OlItemType.olContactItem)
        item.LastName = "Roe"
        item.Save()
        clsContactHelper.gf_SyncContacts(False)
        ' One-way sync did not bring Roe in, so the only sync row, and with it oid, belongs to
        ' Jane's item.
        Dim oid As String = Sqlite(db, "select sync_id_outlook from user_sync_contact;")

        ' Jane's Outlook id is recorded as deleted and the sync row is dropped, so the next run
        ' removes her item from Outlook.
        Sqlite(db, "insert into sync_deleted_items (sync_id_outlook, user_id, item_type, contact_id) values ('" & oid & "', '11111111-1111-1111-1111-111111111111', 'CONTACT', '" & Jane & "'); delete from user_sync_contact;")
        clsContactHelper.gf_SyncContacts(False)

        ' Jane's contact row stays and Roe was never added, so the count is 1.
        Assert.Equal("1", Sqlite(db, "select count(*) from contact;"))
        Assert.Equal("Roe", CType(ContactsFolder().Items(1), ContactItem).LastName)
        Assert.Equal(1, ContactsFolder().Items.Count)
        ' The run consumes the deleted-item row.
        Assert.Equal("0", Sqlite(db, "select count(*) from sync_deleted_items;"))
    End Sub
End Class

Public Class ContactAddTests
    Inherits Fixture

    <Fact>
    Public Sub AddingAContactMakesItsItemAndSyncRowAndAChangeSavedInTheWindowGoesToTheDatabase()
        Dim db As String = NewDatabase(ContactTests.Rows)
        Dim item As ContactItem = Nothing
        ' The callback runs when the contact window opens and edits and saves the item there, as a
        ' user would.
        CloseWindowsWhenShown(Sub()
                                  item = clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem).Items(1)
                                  item.BusinessAddressCity = "Shelbyville"
                                  item.Save()
                              End Sub)

        clsContactHelper.gf_CreateOutlookContact(New Guid(ContactTests.Jane), Enm_Operation.Add)

        Assert.Equal({"Jane", "jane@acme.org"}, {item.FirstName, item.Email1Address})
        Assert.Equal(item.UserProperties("OUTLOOKID").Value, Sqlite(db, "select sync_id_outlook from user_sync_contact;"))
        ' The save made in the open window reached the address row.
        Assert.Equal("Shelbyville", Sqlite(db, "select city from address;"))
        ' Only the one contact window was shown.
        Assert.Single(Closed)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ViewingOpensTheSyncedContactAndTellsOfAnUnsyncedOne()
        Dim db As String = NewDatabase(ContactTests.Rows)
        clsContactHelper.gf_SyncContacts(False)
        CloseWindowsWhenShown()

        clsContactHelper.gf_ViewContactDetail(New Guid(ContactTests.Jane))
        clsContactHelper.gf_ViewContactDetail(Guid.NewGuid())

        ' Closed lists what each call showed, in call order: the ContactItem window for the synced
        ' contact, then a message box titled gs_MessageBoxTitle for the random guid, which no
        ' synced contact has.
        Assert.Equal({"ContactItem", clsAOGeneral.gs_MessageBoxTitle}, Closed)
    End Sub
End Class
