Imports System.IO

Public Class EmailTests
    Inherits Fixture

    ''' <summary>
    ''' The syncing user is tied to contact 000000009 through user_table; Bob's e-mail is stored
    ''' with its apostrophe doubled as SQL text; Ann's id is used by the numbered folder; project
    ''' P-12 is named Main St; and one existing e-mail "Plans" has a document whose default contact
    ''' is Jane. Attachment upload is off unless a test updates the option.
    ''' </summary>
    Private Const Rows As String =
        "INSERT INTO user_table (user_id, contact_id, clc_user_name) VALUES ('11111111-1111-1111-1111-111111111111', 'aaaaaaaa-0000-0000-0000-000000000009', 'Pat Owner');" &
        "INSERT INTO user_sync_options (user_sync_options_id, user_id, flag_upload_attachment_on_server) VALUES ('22222222-2222-2222-2222-222222222222', '11111111-1111-1111-1111-111111111111', 0);" &
        "INSERT INTO contact (contact_id, first_name, last_name) VALUES ('aaaaaaaa-0000-0000-0000-000000000001', 'Jane', 'Doe');" &
        "INSERT INTO contact (contact_id, first_name, last_name) VALUES ('aaaaaaaa-0000-0000-0000-000000000002', 'Bob', 'Roe');" &
        "INSERT INTO communications (communication_id, contact_id, description, system_type_id) VALUES ('cccccccc-0000-0000-0000-000000000002', 'aaaaaaaa-0000-0000-0000-000000000002', 'bob.o''roe@roe.org', 4);" &
        "INSERT INTO contact (contact_id, first_name, last_name) VALUES ('000000ff-0000-0000-0000-000000000000', 'Ann', 'Numbered');" &
        "INSERT INTO project (project_id, project_number, project_name, folder) VALUES ('eeeeeeee-0000-0000-0000-000000000001', 'P-12', 'Main St', 'P12');" &
        "INSERT INTO email (email_id, document_id, email_subject, email_text_body, email_to) VALUES ('abababab-0000-0000-0000-000000000001', 'cdcdcdcd-0000-0000-0000-000000000001', 'Plans', 'see attached', 'jane@acme.org');" &
        "INSERT INTO document (document_id, title, description) VALUES ('cdcdcdcd-0000-0000-0000-000000000001', 'Plans', 'see attached');" &
        "INSERT INTO document_contact (document_contact_id, document_id, contact_id, is_default_contact) VALUES ('dcdcdcdc-0000-0000-0000-000000000001', 'cdcdcdcd-0000-0000-0000-000000000001', 'aaaaaaaa-0000-0000-0000-000000000001', 1);"

    ''' <summary>
    ''' Adds a mail with the subject, a body made from it and Bob's address as To, saves it, and
    ''' returns the item that Move hands back for the same folder.
    ''' </summary>
    Private Shared Function NewMail(ByVal folder As MAPIFolder, ByVal subject As String) As MailItem
        Dim mail As MailItem = folder.Items.Add(OlItemType.olMailItem)
        mail.Subject = subject
        mail.Body = "text of " & subject
        mail.To = "bob.o'roe@roe.org"
        mail.Save()
        Return mail.Move(folder)
    End Function

    <Fact>
    Public Sub SyncFilesMailsOfContactAndProjectFoldersOnceWithTheirDocumentsAndLinks()
        ' Attachment upload is switched on here, so the two files below are expected in
        ' email_attachment.
        Dim db As String = NewDatabase(Rows & "UPDATE user_sync_options SET flag_upload_attachment_on_server=1;")
        Dim mailFolder As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem)
        ' A "Contact eMails" subfolder named "Doe, Jane" files mail for Jane; a "Project eMails"
        ' subfolder named "P-12: Main St" files it for the project by number and name.
        Dim janeMail As MailItem = NewMail(mailFolder.Folders.Add("Contact eMails").Folders.Add("Doe, Jane"), "Hello Jane")
        For Each name As String In {"plan.pdf", "section.pdf"}
            ' Each attachment is a real file in WorkFolder whose content is its own name.
            File.WriteAllText(Path.Combine(WorkFolder, name), name)
            janeMail.Attachments.Add(Path.Combine(WorkFolder, name))
        Next
        janeMail.Save()
        Dim projectMail As MailItem = NewMail(mailFolder.Folders.Add("Project eMails").Folders.Add("P-12: Main St"), "Site report")
        ' A contact's folder may be named by the number its id is made of.
        NewMail(mailFolder.Folders("Contact eMails").Folders.Add("255"), "Numbered")

        clsEmail.gf_SyncEmail()

        Assert.Empty(Errors)
        Dim janeDoc As String = Sqlite(db, "select document_id from email where email_subject='Hello Jane';")
        Assert.Equal("Hello Jane|text of Hello Jane", Sqlite(db, "select title||'|'||description from document where document_id='" & janeDoc & "';"))
        ' Three contacts in contact_id order: Jane as default from the folder, Bob from the To
        ' address with its apostrophe, and the user's own contact from user_table, the last two
        ' not default.
        Assert.Equal("aaaaaaaa-0000-0000-0000-000000000001|1" & vbLf & "aaaaaaaa-0000-0000-0000-000000000002|0" & vbLf & "aaaaaaaa-0000-0000-0000-000000000009|0",
                     Sqlite(db, "select contact_id||'|'||is_default_contact from document_contact where document_id='" & janeDoc & "' order by contact_id;"))
        Dim projectDoc As String = Sqlite(db, "select document_id from email where email_subject='Site report';")
        Assert.Equal("eeeeeeee-0000-0000-0000-000000000001", Sqlite(db, "select project_id from document_project where document_id='" & projectDoc & "';"))
        Assert.Equal(janeMail.UserProperties("OUTLOOKID").Value, Sqlite(db, "select s.sync_id_outlook from user_sync_email s join email e on e.email_id=s.email_id where e.email_subject='Hello Jane';"))
        Assert.NotNull(projectMail.UserProperties("OUTLOOKID"))
        ' The folder named 255 leads to Ann's contact as the default.
        Assert.Equal("000000ff-0000-0000-0000-000000000000", Sqlite(db, "select dc.contact_id from document_contact dc join email e on e.document_id=dc.document_id where e.email_subject='Numbered' and dc.is_default_contact=1;"))
        ' Two attachment rows with two different encoded names.
        Assert.Equal("2|2", Sqlite(db, "select count(*)||'|'||count(distinct filename_encoded) from email_attachment;"))

        clsEmail.gf_SyncEmail()

        ' Leaving out the seeded "Plans" rows, the second run ends with three mails, three sync
        ' rows and five documents, so no mail was filed twice.
        Assert.Equal("3|3|5", Sqlite(db, "select (select count(*) from email where email_subject<>'Plans')||'|'||(select count(*) from user_sync_email)||'|'||(select count(*) from document where title<>'Plans');"))
        Assert.Empty(Errors)
    End Sub


    <Fact>
    Public Sub AddingAnEmailOpensItAndTheSavedDraftIsWrittenBackAndEndsInTheContactsFolder()
        Dim db As String = NewDatabase(Rows)
        Dim shown As MailItem = Nothing
        CloseWindowsWhenShown(Sub()
                                  ' The shown form holds a PropertyGrid whose selected object is
                                  ' the mail; the callback edits and saves it while the window is
                                  ' open.
                                  shown = Windows.Forms.Application.OpenForms(0).Controls.OfType(Of Windows.Forms.PropertyGrid)().First().SelectedObject
                                  shown.Subject = "Plans, revised"
                                  shown.Body = "see the new set"
                                  shown.Save()
                              End Sub)

        clsEmail.gf_CreateOutlookEmail(New Guid("abababab-0000-0000-0000-000000000001"))

        ' The first entry in Closed is the original subject, and the mail was addressed to Jane's
        ' address from the email row.
        Assert.Equal({"Plans", "jane@acme.org"}, Closed.Take(1).Concat({shown.To}))
        ' After the save the mail is in Jane's contact folder, Jane being the default contact of
        ' the e-mail's document.
        Assert.Equal("\\Personal Folders\ArchiOffice\Contact eMails\Doe, Jane", shown.Parent.FolderPath)
        ' The edited subject and body reach both the email row and its document's title and
        ' description.
        Assert.Equal("Plans, revised|see the new set", Sqlite(db, "select email_subject||'|'||email_text_body from email;"))
        Assert.Equal("Plans, revised|see the new set", Sqlite(db, "select title||'|'||description from document;"))
        Assert.Empty(Errors)

        ' The kept mail is synced: viewing opens it, and the e-mail sync does not file it again.
        clsEmail.gf_ViewEmailDetail(New Guid("abababab-0000-0000-0000-000000000001"))
        clsEmail.gf_SyncEmail()
        ' Viewing opened the kept mail with its revised subject, and the sync after it added no
        ' second email row.
        Assert.Equal("Plans, revised", Closed.Last())
        Assert.Equal("1", Sqlite(db, "select count(*) from email;"))
    End Sub

    <Fact>
    Public Sub SyncFilesEveryMailOfAFolderOf255()
        Dim db As String = NewDatabase(Rows)
        ' All 255 mails sit in one contact folder, and every one of them must be filed.
        Dim folder As MAPIFolder = clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders.Add("Contact eMails").Folders.Add("Doe, Jane")
        For i As Integer = 1 To 255
            Dim mail As MailItem = folder.Items.Add(OlItemType.olMailItem)
            mail.Subject = "Mail " & i
            mail.Save()
            mail.Move(folder)
        Next

        clsEmail.gf_SyncEmail()

        Assert.Equal("255", Sqlite(db, "select count(*) from email where email_subject<>'Plans';"))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ACompanyMailIsLinkedToContactsThatJoinTheCompanyAfterItWasFiled()
        ' Jane is in company Acme from the start; Bob joins it only after the first sync has filed
        ' the mail.
        Dim db As String = NewDatabase(Rows & "UPDATE contact SET company_name='Acme' WHERE last_name='Doe';")
        NewMail(clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders.Add("Company eMails").Folders.Add("Acme"), "Company news")
        clsEmail.gf_SyncEmail()
        Sqlite(db, "UPDATE contact SET company_name='Acme' WHERE last_name='Roe';")

        clsEmail.gf_SyncEmail()

        Assert.Empty(Errors)
        ' After the second run the company mail links both contacts, listed in contact_id order.
        Assert.Equal("aaaaaaaa-0000-0000-0000-000000000001,aaaaaaaa-0000-0000-0000-000000000002", Sqlite(db, "select group_concat(contact_id) from (select dc.contact_id from document_contact dc join email e on e.document_id=dc.document_id where e.email_subject='Company news' order by dc.contact_id);"))
    End Sub
End Class
