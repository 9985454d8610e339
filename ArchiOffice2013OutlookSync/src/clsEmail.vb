Option Explicit On
Imports System.IO
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Shared-only class that moves e-mails between the database (through clsArchiOfficeHelper) and
''' Outlook folders, in both directions: composing a database e-mail in Outlook, and importing
''' Outlook mails into the database. All state lives in shared fields. The compose path and the sync
''' path overwrite the same CurrentMailID and _contactFolder, and gf_CreateEmailAttachment reads
''' both. Each caller therefore sets them immediately before calling it.
''' </summary>
Public Class clsEmail
    Inherits clsAOGeneral
    ''' <summary>
    ''' Id of the e-mail opened by gf_CreateOutlookEmail. lf_MoveSavedMail uses it to find the
    ''' draft, lf_MailSaved to write the edited fields back, and gf_SyncAttachment to prune
    ''' attachment rows.
    ''' </summary>
    Private Shared li_currentemilid As Guid
    ''' <summary>
    ''' E-mail id that gf_CreateEmailAttachment uses in its queries, storage paths and new rows. It
    ''' is set by gf_CreateOutlookEmail and again for every mail imported by lf_AddNewEmailsToAO and
    ''' lf_AddNewEmailToAO.
    ''' </summary>
    Private Shared CurrentMailID As Guid
    ''' <summary>
    ''' Set by lf_MailClose when the user answers No. gf_CreateOutlookEmail checks it after the
    ''' modal Display returns and deletes the item.
    ''' </summary>
    Private Shared lp_IsMailDeletd As Boolean = False
    ''' <summary>
    ''' Set by lf_MailClose when the draft is kept. gf_CreateOutlookEmail then moves the draft out
    ''' of Drafts and records the sync entry.
    ''' </summary>
    Private Shared lp_IsMailSaved As Boolean = False
    ''' <summary>
    ''' Document id of the e-mail being composed, parsed in lf_CreateNewMail. When it is not
    ''' Guid.Empty, lf_MailSaved also updates the document description and recipient links. A failed
    ''' TryParse sets it to Guid.Empty, but an empty document_id column leaves the earlier value in
    ''' place.
    ''' </summary>
    Protected Shared li_EmailDocID As Guid = Guid.Empty
    ''' <summary>
    ''' Mail being composed. The Close and Write handlers read its Saved, Sent and field values
    ''' because the event signatures do not pass the item.
    ''' </summary>
    Private Shared go_newmail As Outlook.MailItem = Nothing
    ''' <summary>
    ''' Target Outlook folder. It is set by gf_GetMailFolder, or to the mail's parent during sync.
    ''' It serves as the sent-items folder, the move target for a kept draft, and the folder whose
    ''' parent name decides project versus contact storage in gf_CreateEmailAttachment.
    ''' </summary>
    Private Shared _contactFolder As Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' FolderPath of the last folder resolved by gf_GetMailFolder. lf_MailSaved stores it with the
    ''' e-mail.
    ''' </summary>
    Private Shared EmailFolderPath As String = String.Empty
    ''' <summary>
    ''' Set False just before and True just after each attachment upload in the two import methods.
    ''' </summary>
    Private Shared AttachmentCreated As Boolean = False
    ''' <summary>
    ''' The four second-level folders under the mail root. gf_GetMailFolder maps them to "Contact
    ''' eMails", "Company eMails", "Project eMails" and "General eMails".
    ''' </summary>
    Enum Enm_AOEmailFolder
        Contact_eMails
        Company_eMails
        Project_eMails
        General_eMails
    End Enum
    ''' <summary>
    ''' When True, lf_MailSaved also deletes database attachment rows whose file names are no longer
    ''' attached to the mail.
    ''' </summary>
    Private Shared syncAttachments As Boolean = False
    ''' <summary>
    ''' Reads the e-mail's stored Outlook sync id, then finds the folder to search. The folder comes
    ''' from email_path through GetFolderByPath, or is recomputed with gf_GetMailFolder when that
    ''' column is empty. The method opens the first item whose OUTLOOKID user property equals the
    ''' sync id. If nothing matches, nothing opens and no error is raised.
    ''' </summary>
    Public Shared Sub gf_ViewEmailDetail(ByVal email_id As Guid)
        Try
            Dim lo_AOcontactList As DataTable = clsArchiOfficeHelper.gf_GetEmailDetail(email_id)
            ' The id saved in user_sync_email. gf_CreateOutlookEmail records email_id.ToString()
            ' there and also stamps it as OUTLOOKID, so composed mails match here.
            Dim outlookID As String = clsArchiOfficeHelper.gf_GetOutlookEntryID(email_id, "user_sync_email")

            Dim lo_folder = Nothing
            ' Only the first row is read, because the loop exits after one pass. With no rows
            ' lo_folder stays Nothing, lo_folder.Items fails, and the general Catch reports the
            ' error.
            For Each dr In lo_AOcontactList.Rows
                If Not String.IsNullOrEmpty(dr("email_path").ToString()) Then
                    lo_folder = GetFolderByPath(dr("email_path").ToString())
                ElseIf lo_folder Is Nothing Then
                    lo_folder = gf_GetMailFolder(email_id, "")
                End If
                Exit For
            Next
            ' Items are late-bound. Items without an OUTLOOKID property are passed over.
            For Each loitem In lo_folder.Items
                If loitem.UserProperties("OUTLOOKID") IsNot Nothing Then
                    If loitem.UserProperties("OUTLOOKID").Value.ToString = outlookID Then
                        ' Modal display. The method returns only after the user closes the item.
                        loitem.display(True)
                        Exit Sub
                    End If
                End If
            Next

        Catch ex As Runtime.InteropServices.COMException
            ' This single COM error code is ignored without a report. Every other COM error goes
            ' to the error event.
            If ex.ErrorCode = -2147221233 Then
            Else
                OnAOOutlookErrorEvnt.Invoke("gf_ViewEventDetail", New AOOutlookErrArgs(ex.ToString))

            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_ViewEmailDetail", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub
    ''' <summary>
    ''' Resolves a folder path to a MAPIFolder by walking from the session's top-level store down
    ''' one name at a time. Relative paths are first prefixed with the base folder and the fixed
    ''' sub-folder. For example, "\Project eMails\P-101: Tower" becomes
    ''' "\\&lt;base&gt;\&lt;fixed&gt;\Project eMails\P-101: Tower" and splits into four names. Any
    ''' error during the walk, such as indexing a missing child name, jumps to NotFound and the
    ''' method returns Nothing.
    ''' </summary>
    Public Shared Function GetFolderByPath(ByVal FolderPath As String) As Outlook.MAPIFolder
        ' Called with the contact item type. Its return value is not used here.
        gf_GetArchiFolder(Outlook.OlItemType.olContactItem)

        ' The test is a substring check, so any path that already contains the prefix anywhere is
        ' left unchanged.
        If Not FolderPath.Contains("\\" + gs_OutlookBaseFolderName + "\ArchiOffice") Then
            FolderPath = "\\" + gs_OutlookBaseFolderName + "\ArchiOffice" + FolderPath
        End If


        ' From here on, every runtime error transfers to NotFound instead of raising.
        On Error GoTo NotFound

        ' Removing the leading two backslashes makes Split yield the store name first rather than
        ' two empty strings.
        If Left$(FolderPath, 2) = "\\" Then
            FolderPath = Right$(FolderPath, Len(FolderPath) - 2)
        End If

        Dim sArray As Object = Split(FolderPath, "\")
        ' The first segment names the store and is looked up in Session.Folders by name.
        Dim objParent As Outlook.MAPIFolder = gf_OutLookApplication.Session.Folders(sArray(0))
        Dim i As Integer

        If Not (objParent Is Nothing) Then
            ' Each remaining segment is looked up among the current folder's children, descending
            ' one level per segment.
            For i = 1 To UBound(sArray, 1)
                Dim objFolders As Outlook.Folders = objParent.Folders
                objParent = objFolders(sArray(i))
                If objParent Is Nothing Then
                    GetFolderByPath = Nothing
                End If
            Next
        End If

        ' Returning here keeps the success path from falling into the NotFound label.
        Return objParent
NotFound:
        Return Nothing
    End Function
    ''' <summary>
    ''' Attaches every file found in the DownloadedFiles folder beside the add-in assembly to the
    ''' given mail. On Error Resume Next means a file that cannot be attached is skipped and the
    ''' loop continues. A missing folder adds nothing.
    ''' </summary>
    Public Shared Sub gf_AddAttachment(ByVal emailid As Guid, ByRef _emal As Outlook.MailItem)
        On Error Resume Next
        ' The folder is located relative to the executing assembly, not the working directory.
        Dim AttachmentPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\DownloadedFiles"

        If IO.Directory.Exists(AttachmentPath) Then
            For Each file In IO.Directory.GetFiles(AttachmentPath)
                ' Missing.Value for the type, position and display-name arguments lets Outlook
                ' apply its defaults.
                _emal.Attachments.Add(file, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Opens the database e-mail as a new mail in its folder, tagged with its id as OUTLOOKID. The
    ''' mail's Close, Write and Send events go to lf_MailClose, lf_MailSaved and lf_MailSend; a draft the
    ''' user keeps is moved from Drafts into the e-mail's folder and gets its sync row, and one the user
    ''' declines is deleted.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookEmail(ByVal email_id As Guid)
        Try
            ' Both ids and both flags are reset before each compose, so values left by a previous
            ' mail or a sync run do not carry over.
            li_currentemilid = email_id
            CurrentMailID = email_id
            lp_IsMailSaved = False
            lp_IsMailDeletd = False
            ' lf_CreateNewMail returns Nothing only when it fails before Items.Add. A partly
            ' filled mail is still returned and displayed.
            go_newmail = lf_CreateNewMail(email_id)
            If go_newmail Is Nothing Then Return
            ' Attachments are added before the OUTLOOKID stamp and before display, so the user
            ' sees them in the open mail.
            gf_AddAttachment(email_id, go_newmail)
            ' Tagging the draft with the database id is what lets lf_MoveSavedMail pick it out of
            ' Drafts, and later lets gf_ViewEmailDetail match it against the sync id recorded
            ' below.
            lf_SetObjectProperties(go_newmail, "OUTLOOKID", email_id.ToString())

            ' The handlers must be attached before Display. Otherwise the Close prompt and the
            ' Write update would not run for this inspector.
            AddHandler CType(go_newmail, Outlook.ItemEvents_10_Event).Close, AddressOf lf_MailClose
            AddHandler CType(go_newmail, Outlook.ItemEvents_10_Event).Write, AddressOf lf_MailSaved
            AddHandler CType(go_newmail, Outlook.ItemEvents_10_Event).Send, AddressOf lf_MailSend
            ' Display(True) is modal. The flag checks below run only after the window closes, by
            ' which time lf_MailClose has set them.
            go_newmail.Display(True)

            ' The delete flag is checked first. A No answer has already saved the item in
            ' lf_MailClose, and it is removed here.
            If lp_IsMailDeletd Then
                go_newmail.Delete()
            ElseIf lp_IsMailSaved Then
                ' The kept draft moves into the resolved folder. The sync entry then records the
                ' e-mail id as its Outlook id, the same value stamped as OUTLOOKID.
                lf_MoveSavedMail()
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, email_id, GlobalOlClientID, email_id.ToString(), "user_sync_email")
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub
    ''' <summary>
    ''' Loads the e-mail row unless one is passed in. It resolves the target folder through
    ''' gf_GetMailFolder, which also sets _contactFolder and EmailFolderPath. It then adds a mail
    ''' item to that folder and fills it from the row. With no row, a blank mail in the resolved
    ''' folder is returned. Errors are reported and whatever lo_newMail holds at that point is
    ''' returned.
    ''' </summary>
    Private Shared Function lf_CreateNewMail(ByVal li_emailid As Guid, Optional lo_MailDetail As DataRow = Nothing, Optional isSentMail As Boolean = False) As Outlook.MailItem
        Dim lo_newMail As Outlook.MailItem
        Try

            If lo_MailDetail Is Nothing Then
                Dim ao_Detail As DataTable = clsArchiOfficeHelper.gf_GetEmailDetail(li_emailid)
                ' An empty result gives a Nothing row, which leads to the blank-mail return
                ' further down.
                lo_MailDetail = If(ao_Detail.Rows.Count > 0, ao_Detail.Rows(0), Nothing)

            End If
            Dim ls_email_contacts As String = String.Empty
            Dim li_IsProjectEmail As Boolean = False
            ' gf_GetMailFolder does not assign ls_email_contacts, so the EmailContacts property
            ' written below is an empty string.
            _contactFolder = gf_GetMailFolder(li_emailid, ls_email_contacts, li_IsProjectEmail)

            lo_newMail = _contactFolder.Items.Add(Outlook.OlItemType.olMailItem)

            If lo_MailDetail Is Nothing Then Return lo_newMail

            Dim htmlSignature As String = Nothing
            Dim plainText As String = Nothing
            Dim signature As String
            Dim isBodyhtml As Boolean = False
            Dim isHTMLEmail As Boolean = False

            ' The query returns "type~text". ISNULL turns missing parts into empty strings, so a
            ' found row always contains "~". For example, "HTML~Regards" gives htmlSignature
            ' "HTML" and plainText "Regards". With no row the scalar is empty and both stay
            ' Nothing.
            signature = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(email_signature_type ,'')+'~'+ISNULL(email_signature,'')  as email_signature from user_sync_options where user_id='" & GlobalUserID.ToString + "'")
            If Not String.IsNullOrEmpty(signature) AndAlso signature.Contains("~") Then
                htmlSignature = signature.Split("~")(0).Trim
                plainText = signature.Split("~")(1).Trim
            End If

            With lo_newMail
                ' The literal text "(NULL)", in any case, is treated as an empty field. Other
                ' values are copied unchanged.
                .BCC = If(lo_MailDetail("email_bcc").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_bcc").ToString())
                .CC = If(lo_MailDetail("email_cc").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_cc").ToString())
                .Subject = If(lo_MailDetail("email_subject").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_subject").ToString())
                .Body = lo_MailDetail("email_text_body").ToString()
                .To = If(lo_MailDetail("email_to").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_to").ToString())
                ' The row's sender goes into SentOnBehalfOfName, not into the account used for
                ' sending.
                .SentOnBehalfOfName = If(lo_MailDetail("email_from").ToString().ToUpper() = "(NULL)", String.Empty, lo_MailDetail("email_from").ToString())
                .MessageClass = "IPM.Note"
                If lo_MailDetail("email_subject").ToString().Contains("RE:") Then
                    isBodyhtml = True
                ElseIf lo_MailDetail("email_subject").ToString().StartsWith("FW:") Then
                    isBodyhtml = True
                End If

                ' Only a signature type of "HTML", after trimming and in any case, switches to
                ' HTML format with the body from email_html_body. Any other type, or none, leaves
                ' the mail in plain format.
                If Not String.IsNullOrEmpty(htmlSignature) AndAlso htmlSignature.Trim.ToUpper = "HTML" Then
                    isHTMLEmail = True
                End If
                .Body = lo_MailDetail("email_text_body").ToString()
                If isHTMLEmail Then
                    .BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                    .HTMLBody = lo_MailDetail("email_html_body").ToString()

                Else
                    .BodyFormat = Outlook.OlBodyFormat.olFormatPlain
                End If
                ' Outlook files the sent copy in the resolved contact, company or project folder
                ' instead of the default Sent Items.
                .SaveSentMessageFolder = _contactFolder

            End With
            ' Project mails carry the project name as a user property. gf_GetMailFolder sets the
            ' flag only when a project name was found.
            If li_IsProjectEmail Then
                lf_SetObjectProperties(lo_newMail, "PROJECTNAME", lo_MailDetail("clc_project_name").ToString())
            End If
            lf_SetObjectProperties(lo_newMail, "EmailContacts", ls_email_contacts)

            ' The parsed id goes into the shared li_EmailDocID, which lf_MailSaved reads later.
            If Not String.IsNullOrEmpty(lo_MailDetail("document_id").ToString()) Then
                Guid.TryParse(lo_MailDetail("document_id").ToString(), li_EmailDocID)
            End If

            ' When the stored signature text is empty, the signature file
            ' %APPDATA%\Microsoft\Signatures\<gs_AppName>.htm is placed above the existing HTML
            ' body. If the file cannot be read, only the line breaks are added.
            If String.IsNullOrEmpty(plainText) Then
                Dim signpath As String = Environ("appdata") + "\Microsoft\Signatures\" + clsAOGeneral.gs_AppName + ".htm"
                lo_newMail.HTMLBody = "<br><br>" + GetSignature(signpath) + "<br>" + lo_newMail.HTMLBody
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("lf_CreateNewMail", New AOOutlookErrArgs(ex.ToString()))
        End Try

        Return lo_newMail
    End Function
    ''' <summary>
    ''' Reads the whole file through the Scripting.FileSystemObject COM object. OpenAsTextStream(1,
    ''' -2) opens it for reading in the system default encoding. Any failure, such as a missing
    ''' file, yields an empty string.
    ''' </summary>
    Private Shared Function GetSignature(sFile As String) As String
        Try
            Dim env As Object = CreateObject("Scripting.FileSystemObject")
            Dim filePath As Object = env.GetFile(sFile)
            Dim file As Object = filePath.OpenAsTextStream(1, -2)
            GetSignature = file.readall()
            file.Close()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Picks the second-level folder and the leaf folder for an e-mail. A project name always wins
    ''' and gives Project eMails\&lt;project full name&gt;. Otherwise a linked contact gives Company
    ''' eMails\&lt;company&gt; or Contact eMails\&lt;last, first&gt;, falling back to the contact id
    ''' as the name. Without a contact the result is General eMails\eMails. Missing folders are
    ''' created, and _contactFolder and EmailFolderPath are updated. For example, contact Ann Lee
    ''' without a company maps to Contact eMails\Lee, Ann.
    ''' </summary>
    Public Shared Function gf_GetMailFolder(ByVal li_emailid As Guid, ByRef ls_email_contacts As String, Optional ByRef isprojectemail As Boolean = False) As Outlook.MAPIFolder
        Dim lo_Contact_eEmailFolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim EmailFolderType As Enm_AOEmailFolder = Enm_AOEmailFolder.General_eMails

        Dim mailfolderString As String = String.Empty
        ' A non-empty project full name makes this a project mail and skips the contact lookup
        ' entirely.
        mailfolderString = clsArchiOfficeHelper.gf_GetProjectFullName(li_emailid)

        Dim SubFolderName As String
        If Not String.IsNullOrEmpty(mailfolderString) Then
            isprojectemail = True
            EmailFolderType = Enm_AOEmailFolder.Project_eMails
        Else
            ' Contacts are first looked up with True. Only if that returns nothing is the lookup
            ' repeated with False.
            Dim lo_AOcontactList As DataTable = clsArchiOfficeHelper.gf_GetContactsDetailByEmailid(li_emailid, True)
            Dim lo_Contact As DataRow = Nothing

            If lo_AOcontactList IsNot Nothing AndAlso lo_AOcontactList.Rows.Count > 0 Then

                lo_Contact = lo_AOcontactList.Rows(0)

            Else
                lo_AOcontactList = clsArchiOfficeHelper.gf_GetContactsDetailByEmailid(li_emailid, False)
                ' A single row is used as is. With several rows, the first whose contact_id
                ' differs from GlobalUserID is taken. If every row matches GlobalUserID,
                ' lo_Contact stays Nothing and the mail falls to General eMails.
                If lo_AOcontactList IsNot Nothing AndAlso lo_AOcontactList.Rows.Count = 1 Then
                    lo_Contact = lo_AOcontactList.Rows(0)

                ElseIf lo_AOcontactList IsNot Nothing AndAlso lo_AOcontactList.Rows.Count > 1 Then
                    For Each dr In lo_AOcontactList.Rows
                        If dr("contact_id") IsNot Nothing AndAlso CType(dr("contact_id"), Guid).ToString <> GlobalUserID.ToString() Then
                            lo_Contact = dr
                            Exit For
                        End If
                    Next

                End If
            End If

            If lo_Contact IsNot Nothing Then
                ' A company name takes precedence over the person's name. A person's name is used
                ' only when both first and last names are present.
                If Not String.IsNullOrEmpty(lo_Contact("Company_Name").ToString()) Then
                    EmailFolderType = Enm_AOEmailFolder.Company_eMails
                    mailfolderString = lo_Contact("Company_Name").ToString()
                ElseIf Not String.IsNullOrEmpty(lo_Contact("first_name").ToString()) AndAlso Not String.IsNullOrEmpty(lo_Contact("last_name").ToString()) Then
                    mailfolderString = lo_Contact("last_name").ToString() + ", " + lo_Contact("first_name").ToString()
                    EmailFolderType = Enm_AOEmailFolder.Contact_eMails
                Else
                    ' With no company and an incomplete name, the contact id text becomes the
                    ' folder name.
                    mailfolderString = lo_Contact("contact_id").ToString()
                    EmailFolderType = Enm_AOEmailFolder.Contact_eMails
                End If
            End If
        End If


        ' The shared folder is cleared so that a failure further down does not leave the previous
        ' mail's folder in place.
        _contactFolder = Nothing
        Dim loEmailFolder As Outlook.MAPIFolder = Nothing


        ' The nested If maps the enum to its folder name. General eMails is the fallback for any
        ' other value.
        SubFolderName = If(EmailFolderType = Enm_AOEmailFolder.Contact_eMails, "Contact eMails", If(EmailFolderType = Enm_AOEmailFolder.Company_eMails, "Company eMails", If(EmailFolderType = Enm_AOEmailFolder.Project_eMails, "Project eMails", "General eMails")))
        For Each lo_subfolder As Outlook.MAPIFolder In lo_Contact_eEmailFolder.Folders
            If lo_subfolder.Name = SubFolderName Then
                loEmailFolder = lo_subfolder
                Exit For
            End If
        Next


        If loEmailFolder Is Nothing Then
            ' A missing second-level folder is created under the mail root. The olFolderInbox
            ' argument makes it a mail folder.
            loEmailFolder = lo_Contact_eEmailFolder.Folders.Add(SubFolderName, Outlook.OlDefaultFolders.olFolderInbox)

        End If
        ' General mails, and any case that produced no name, share the single leaf "eMails".
        If String.IsNullOrEmpty(mailfolderString) Or EmailFolderType = Enm_AOEmailFolder.General_eMails Then mailfolderString = "eMails"
        Dim folderindex As Integer = 0
        For Each lo_subfolder As Outlook.MAPIFolder In loEmailFolder.Folders

            ' Only an exact name match reuses an existing leaf folder.
            If lo_subfolder.Name = mailfolderString Then
                _contactFolder = lo_subfolder
                Exit For
            ElseIf lo_subfolder.Name.Contains(mailfolderString) AndAlso EmailFolderType = Enm_AOEmailFolder.Contact_eMails AndAlso lo_subfolder.Name = mailfolderString Then
                folderindex += 1
            End If
        Next
        If _contactFolder Is Nothing Then
            If folderindex > 0 And EmailFolderType <> Enm_AOEmailFolder.Company_eMails Then
                mailfolderString += "[" + folderindex.ToString + "]"
            End If
            ' Without an exact match a new leaf folder is created, so later calls for the same
            ' name find it.
            _contactFolder = loEmailFolder.Folders.Add(mailfolderString)
        End If
        ' Recorded here so that lf_MailSaved can store the folder location with the e-mail.
        EmailFolderPath = _contactFolder.FolderPath
        Return _contactFolder
    End Function
    ''' <summary>
    ''' Close handler for the composed mail. For an unsaved mail it asks Yes/No/Cancel. Yes marks
    ''' the mail kept and saves it. No marks it for deletion but still saves it, and
    ''' gf_CreateOutlookEmail deletes it after Display returns. Cancel keeps the window open. For an
    ''' already saved mail, the kept flag is set only if the mail was not sent.
    ''' </summary>
    Private Shared Sub lf_MailClose(ByRef lb_cancel As Boolean)
        Try

            If go_newmail.Saved = False Then
                Dim msg As MsgBoxResult
                ' MessageBox.Show returns a DialogResult that is compared with MsgBoxResult. This
                ' works because Yes, No and Cancel have the same numeric values in both enums.
                msg = MessageBox.Show("Do You Want To Save Changes?", gs_MessageBoxTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
                If msg = MsgBoxResult.Yes Then

                    lp_IsMailSaved = True

                    go_newmail.Save()
                ElseIf msg = MsgBoxResult.No Then
                    lp_IsMailDeletd = True
                    go_newmail.Save()
                ElseIf msg = MsgBoxResult.Cancel Then
                    ' Setting the ByRef argument to True tells Outlook to cancel the close.
                    lb_cancel = True
                End If
            Else

                ' A sent mail is not treated as a kept draft, so gf_CreateOutlookEmail neither
                ' moves it nor writes a sync entry.
                If go_newmail.Sent Then
                    lp_IsMailSaved = False
                Else
                    lp_IsMailSaved = True

                End If
            End If

        Catch ex As Runtime.InteropServices.COMException

            ' Only this exact message text is ignored. Every other COM error and every other
            ' exception is rethrown to the event's caller.
            If ex.Message = "The item has been moved or deleted." Then
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Scans the default Drafts folder for the mail whose OUTLOOKID equals li_currentemilid and
    ''' moves the first match into _contactFolder. Nothing moves if no item matches or if
    ''' _contactFolder is Nothing. Every item in Drafts is cast to MailItem before it is checked.
    ''' </summary>
    Private Shared Sub lf_MoveSavedMail()
        Dim newMailFolder As Outlook.Items = gf_OutLookApplication().GetNamespace("mapi").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts).Items

        For Each item In newMailFolder


            Dim mail As Outlook.MailItem = DirectCast(item, Outlook.MailItem)
            If mail.UserProperties("OUTLOOKID") IsNot Nothing AndAlso mail.UserProperties("OUTLOOKID").Value.ToString = li_currentemilid.ToString AndAlso _contactFolder IsNot Nothing Then
                ' The loop stops at the first match, which also avoids continuing over a
                ' collection the move has just changed.
                mail.Move(_contactFolder)
                Exit For
            End If
        Next
    End Sub
    Private Shared Sub lf_MailSend(ByRef lb_cancel As Boolean)

    End Sub
    ''' <summary>
    ''' Write handler for the composed mail. While Saved is still False, it copies the mail's fields
    ''' back to the e-mail row with status "Sent" and the resolved folder path. If a document id is
    ''' known, it also updates the document description and the recipient links. Attachment upload
    ''' runs on every write, whether or not there were changes.
    ''' </summary>
    Private Shared Sub lf_MailSaved(ByRef lb_cancel As Boolean)
        Try

            If go_newmail.Saved = False Then

                clsArchiOfficeHelper.gf_UpdateEmailByID(li_currentemilid, go_newmail.BCC, go_newmail.CC, go_newmail.SentOnBehalfOfName, go_newmail.Subject, go_newmail.Body, go_newmail.To, go_newmail.HTMLBody, "Sent", go_newmail.LastModificationTime, EmailFolderPath)

                ' Comparing the text forms is the same as testing li_EmailDocID against
                ' Guid.Empty.
                If li_EmailDocID.ToString <> Guid.Empty.ToString Then
                    clsArchiOfficeHelper.gf_UpdateDocumentDescByID(li_EmailDocID, go_newmail.Subject, go_newmail.Body)
                    lf_CreateMailRecipients(go_newmail, li_EmailDocID)
                End If
            End If

            ' Repeated saves do not add duplicate rows, because gf_CreateEmailAttachment skips any
            ' file name that already has a stored path for CurrentMailID.
            gf_CreateEmailAttachment(go_newmail.Attachments)
            If syncAttachments Then
                gf_SyncAttachment(go_newmail.Attachments)
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Copies the mail's attachments into storage, but only when the user's
    ''' flag_upload_attachment_on_server option is not "0". The caller must set CurrentMailID and
    ''' _contactFolder first. For each new attachment it creates a document row and an attachment
    ''' row, then saves the file to the local FilestoUpload\EmailID_&lt;id&gt; folder. An empty
    ''' attachment list or a disabled option returns False immediately.
    ''' </summary>
    Public Shared Function gf_CreateEmailAttachment(ByVal AOattachment As Outlook.Attachments, Optional ByVal isOutlookMail As Boolean = False) As Boolean
        Try

            Dim useragree As Object
            ' ISNULL makes a missing flag read as 0, which disables the upload.
            useragree = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" + GlobalUserID.ToString() + "'")
            If useragree.ToString.Trim = "0" Then Return False


            If AOattachment.Count = 0 Then Return False


            Dim AOfolderPath As String
            Dim projectName As String
            Dim projectNumber As String
            Dim projectNameFull As String
            Dim clc_Project_folder As String
            Dim projectid As Guid
            Dim emailtype As Enm_AOEmailFolder = Enm_AOEmailFolder.Project_eMails
            ' The branch is chosen from the Outlook folder layout, not the database. A parent
            ' folder whose name contains "PROJECT EMAILS" in any case means project storage. Any
            ' other parent means contact storage.
            If _contactFolder.Parent.Name.ToUpper.Contains("Project eMails".ToUpper) Then
                emailtype = Enm_AOEmailFolder.Project_eMails
                ' Project number, names, folder and id are all taken from the first returned row.
                Dim dtdatasource As DataTable = clsArchiOfficeHelper.gf_GetProjectNumberByEmailid(CurrentMailID)

                If dtdatasource IsNot Nothing AndAlso dtdatasource.Rows.Count > 0 Then

                    projectNameFull = dtdatasource.Rows(0)("project_name").ToString
                    projectNumber = dtdatasource.Rows(0)("project_number").ToString()
                    projectName = dtdatasource.Rows(0)("clc_project_name_full").ToString()
                    clc_Project_folder = dtdatasource.Rows(0)("folder").ToString()
                    Guid.TryParse(dtdatasource.Rows(0)("project_id").ToString(), projectid)
                End If

                ' Without a project number AOfolderPath stays unassigned and is passed on that way
                ' to gf_CreateNewDocument.
                If Not String.IsNullOrEmpty(projectNumber) Then
                    AOfolderPath = "Project Docs/" + clc_Project_folder + "/EmailAttachments/EmailID_" + CurrentMailID.ToString() + "/"

                End If

            Else
                emailtype = Enm_AOEmailFolder.Contact_eMails
                Dim dtdatasource As DataTable = clsArchiOfficeHelper.gf_GetContactIDsByEmailid(CurrentMailID)
                If dtdatasource Is Nothing OrElse dtdatasource.Rows.Count = 0 Then Return False
                Dim lo_contact As DataRow

                ' The contact whose folder receives the files is chosen in order: the default
                ' contact (is_default_contact "1"), then the first contact other than
                ' GlobalUserID, then GlobalUserID itself, then simply the first row.
                lo_contact = (From cntcts In dtdatasource.AsEnumerable() Where Not String.IsNullOrEmpty(cntcts.Field(Of String)("is_default_contact")) AndAlso cntcts.Field(Of String)("is_default_contact") = "1" Select cntcts).FirstOrDefault()
                If lo_contact Is Nothing Then
                    lo_contact = (From cntcts In dtdatasource.AsEnumerable() Where cntcts.Field(Of Guid)("contact_id") <> GlobalUserID Select cntcts).FirstOrDefault()
                End If

                If lo_contact Is Nothing Then
                    lo_contact = (From cntcts In dtdatasource.AsEnumerable() Where cntcts.Field(Of Guid)("contact_id") = GlobalUserID Select cntcts).FirstOrDefault()
                End If


                If lo_contact Is Nothing Then
                    lo_contact = (From cntcts In dtdatasource.AsEnumerable Select cntcts).FirstOrDefault()

                End If

                If lo_contact Is Nothing Then Return False


                ' Example: contact X and mail Y give "Contact
                ' Docs/CX/EmailAttachments/EmailID_Y/".
                AOfolderPath = "Contact Docs/" + "C" + lo_contact("contact_id").ToString + "/EmailAttachments/EmailID_" + CurrentMailID.ToString() + "/"

            End If
            ' CreateDirectory also returns the existing folder when it is already there, so
            ' repeated calls reuse the same staging folder.
            Dim autoAttachmentPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\FilestoUpload\EmailID_" + CurrentMailID.ToString()
            Dim AttachmentFolder As IO.DirectoryInfo = IO.Directory.CreateDirectory(autoAttachmentPath)
            ' The counter grows only for attachments actually stored, so stored names within one
            ' call run -0, -1, -2 after the fixed prefix.
            Dim attachmentCount As Int16 = 0
            Dim filestoDownload As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\DownloadedFiles"
            Dim listOfdownloadedFiles As String() = Nothing
            If IO.Directory.Exists(filestoDownload) Then
                listOfdownloadedFiles = IO.Directory.GetFiles(filestoDownload)
            End If
            For Each lo_attachment As Outlook.Attachment In AOattachment
                ' Attachments whose file name matches a file in DownloadedFiles, the files
                ' gf_AddAttachment attached, are passed over.
                If listOfdownloadedFiles IsNot Nothing AndAlso listOfdownloadedFiles.Any(Function(downloadedFile) Path.GetFileName(downloadedFile) = lo_attachment.FileName) Then
                    Continue For
                End If

                ' Single quotes in the file name are doubled so the name fits inside the SQL
                ' string literal.
                Dim filepath As Object =
                    clsArchiOfficeHelper.gf_ExecuteScalar("select  filepath from email_attachment ea where filename_original='" + lo_attachment.FileName.Replace("'", "''") + "' and email_id='" + CurrentMailID.ToString() + "'")
                Dim filepathString As String = String.Empty
                If filepath IsNot Nothing Then filepathString = filepath.ToString()
                ' An existing row with a non-empty filepath for this name and mail means the file
                ' is already stored, so it is skipped.
                If Not String.IsNullOrEmpty(filepathString) Then Continue For

                ' GetFileName drops any directory part of the attachment name before it is
                ' combined with the staging folder. The prefix test then skips any name whose
                ' resolved full path falls outside that folder.
                Dim attachmentFile As String = Path.GetFullPath(Path.Combine(AttachmentFolder.FullName, Path.GetFileName(lo_attachment.FileName)))
                If Not attachmentFile.StartsWith(AttachmentFolder.FullName.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim filetype As String = String.Empty
                ' The extension is the text after the last dot: "plan.v2.pdf" gives "pdf". A name
                ' without a dot gives an empty type.
                If lo_attachment.FileName.Contains(".") Then
                    filetype = lo_attachment.FileName.Substring(lo_attachment.FileName.LastIndexOf(".") + 1)
                End If
                ' The new document's id is passed to the attachment row as well, which links the
                ' two records.
                Dim previousID As Guid = Guid.NewGuid()
                clsArchiOfficeHelper.gf_CreateNewDocument(previousID, lo_attachment.Parent.CreationTime, lo_attachment.Parent.LastModificationTime, lo_attachment.Parent.CreationTime, lo_attachment.FileName, lo_attachment.FileName, GlobalOlClientID, GlobalUserID, projectNumber, projectNameFull, projectName, AOfolderPath, clc_Project_folder, 1, Guid.Empty, projectid, lo_attachment.FileName, "EmailAttachments/EmailID_" + CurrentMailID.ToString() + "/", filetype)
                clsArchiOfficeHelper.gf_CreateEmailAttachment(Guid.NewGuid(), CurrentMailID, "EmailAttachments/EmailID_" + CurrentMailID.ToString() + "/", DateTime.Now, GlobalUserID, GlobalUserID, DateTime.Now, GlobalOlClientID, previousID, lo_attachment.FileName, "F9K-A050203-0-" + attachmentCount.ToString() + "." + filetype, lo_attachment.FileName)
                ' The local file is written only after both database rows exist.
                lo_attachment.SaveAsFile(attachmentFile)
                attachmentCount += 1

            Next
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Function
    ''' <summary>
    ''' Deletes this mail's database attachment rows whose original file name is no longer attached
    ''' in Outlook. It applies the same user option gate as the upload and returns False early when
    ''' the option is disabled or the mail has no attachments. Example: the database holds a.pdf and
    ''' b.pdf and the mail keeps only a.pdf, so the query returns b.pdf's id and that row is
    ''' deleted.
    ''' </summary>
    Public Shared Function gf_SyncAttachment(ByVal AOattachment As Outlook.Attachments) As Boolean
        Try
            Dim useragree As Object
            useragree = clsArchiOfficeHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" + GlobalUserID.ToString() + "'")
            If useragree.ToString.Trim = "0" Then Return False
            If AOattachment.Count = 0 Then Return False

            ' Each attachment name is single-quoted with inner quotes doubled and joined with
            ' commas, giving for example 'a.pdf','b''s.doc'.
            Dim namelist As String = String.Join(",", AOattachment.Cast(Of Object).Select(Function(atch) "'" & atch.FileName.Replace("'", "''") & "'").ToArray())

            ' Each id is wrapped in "|." markers in SQL, so the joined list can be turned into
            ' quoted literals with one Replace.
            Dim ldt_attachmentids As DataTable = clsArchiOfficeHelper.gf_GetDataTable("select '|.'+CONVERT(varchar(50), email_attachment_id)+'|.' as ID  from email_attachment where filename_original not in(" + namelist + ") and email_id='" + li_currentemilid.ToString + "'", "")
            If ldt_attachmentids IsNot Nothing AndAlso ldt_attachmentids.Rows.Count > 0 Then
                namelist = String.Join(",", (From t In ldt_attachmentids.AsEnumerable Select t.Field(Of String)("ID")).ToArray())

                ' "|.id1|.,|.id2|." becomes "'id1','id2'", ready for the IN list of the delete.
                namelist = namelist.Replace("|.", "'")
                clsArchiOfficeHelper.gf_ExecuteNonQuery("delete from email_attachment where email_attachment_id in(" + namelist + ")")
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Function

    ''' <summary>
    ''' Imports Outlook mails changed since the last sync date. The helper groups them by folder:
    ''' BaseFolder is the second-level name and EmailParentFolder the leaf. For each folder it
    ''' resolves the project, contact or company and builds the list of contact ids to link. It then
    ''' creates database records for mails not yet synced. A failing folder or mail marks the run
    ''' failed without stopping it. The sync date moves forward only when every folder succeeded.
    ''' </summary>
    Public Shared Function gf_SyncEmail() As Boolean
        Dim lastsyncdate As DateTime = gf_GetLastSyncDate(Outlook.OlItemType.olMailItem)
        Dim listOfBaseFolder As List(Of clsEmailSyncHelper) = clsOutlookHelper.gf_GetEmailSyncHelperCollection(lastsyncdate)
        Dim contact_id As Guid = Guid.Empty
        Dim processedFolderCount As Int64 = 1
        Dim isSyncSuccessful As Boolean = True
        ' The signed-in user's contact id starts every folder's link list, except for company
        ' folders, where the list is replaced.
        Dim loginusercontactid As Guid = clsArchiOfficeHelper.gf_GetContactIDByUserID(GlobalUserID)
        Dim syncOutlookIDs As List(Of String)
        For Each folder As clsEmailSyncHelper In listOfBaseFolder
            Try
                contact_id = Guid.Empty
                ' Progress arguments: the message, the number of mails in this folder, and a
                ' 1-based folder counter.
                AOOutlookSyncInPrograss.Invoke("Checking  " + folder.BaseFolder + " for new emails ", folder.EmailCollection.Count, CInt(processedFolderCount))
                processedFolderCount += 1

                Dim folderContactid As Guid = Guid.Empty
                Dim projectid As Guid = Guid.Empty
                Dim isProjectFolder As Boolean = False
                Dim parent_folder As Guid = Guid.Empty
                Dim clc_project_folder As String
                Dim projectname As String = String.Empty
                Dim projectnumber As String = String.Empty
                Dim listofemails As List(Of Object) = Nothing
                Dim StorageStructureString As String
                Dim lo_datatable As DataTable
                Dim projectnamefull As String
                Dim dtEmailSyncMessages As DataTable = Nothing
                Dim EmailContactID As New List(Of String)
                EmailContactID.Add(loginusercontactid.ToString())

                Select Case folder.BaseFolder.ToUpper
                    Case "Project eMails".ToUpper
                        ' The leaf name is split at the last colon. "P-101: Office Tower" gives
                        ' number "P-101" and name "Office Tower" after trimming, and the full name
                        ' "P-101: Office Tower". A name without a colon leaves the folder treated
                        ' as non-project with no sync-id filter.
                        If Not String.IsNullOrEmpty(folder.EmailParentFolder) AndAlso folder.EmailParentFolder.Contains(":") Then
                            projectname = folder.EmailParentFolder.Substring(folder.EmailParentFolder.LastIndexOf(":") + 1)
                            projectnumber = folder.EmailParentFolder.Substring(0, folder.EmailParentFolder.LastIndexOf(":"))
                            isProjectFolder = True
                            projectnamefull = projectnumber.Trim + ": " + projectname.Trim
                            ' The project is matched on its number in any case. An unknown number
                            ' skips the whole folder.
                            lo_datatable = clsArchiOfficeHelper.gf_GetDataTable("select *  from project where upper(project_number)='" + projectnumber.ToUpper().Replace("'", "''") + "'", "")
                            If lo_datatable IsNot Nothing AndAlso lo_datatable.Rows.Count > 0 Then
                                Guid.TryParse(lo_datatable.Rows(0)("project_id").ToString(), projectid)
                                ' Emails for the project are stored under "Storage/Project
                                ' Docs/<folder>/Emails/".
                                clc_project_folder = lo_datatable.Rows(0)("folder")
                                StorageStructureString = "Storage/Project Docs/" + clc_project_folder + "/Emails/"
                                parent_folder = clsArchiOfficeHelper.gf_GetDocumentParentID(projectid, GlobalOlClientID)
                            Else
                                Continue For
                            End If
                            ' Outlook ids already recorded for this project. They are used below
                            ' to skip mails synced before.
                            dtEmailSyncMessages = clsArchiOfficeHelper.gf_GetEmailSyncOutlookIDs(folder.BaseFolder.ToUpper(), projectid.ToString())
                        End If
                    Case "Contact eMails".ToUpper
                        ' A numeric leaf name is converted with gf_NumbertoGUID. A "last, first"
                        ' name is split at the last comma, so "Lee, Ann" gives last "Lee" and
                        ' first "Ann", and is looked up by name. An unmatched name skips the
                        ' folder.
                        If IsNumeric(folder.EmailParentFolder) Then
                            folderContactid = gf_NumbertoGUID(folder.EmailParentFolder)
                        ElseIf folder.EmailParentFolder.Contains(",") Then
                            Dim firstname As String = folder.EmailParentFolder.Substring(folder.EmailParentFolder.LastIndexOf(",") + 1)
                            Dim lastname As String = folder.EmailParentFolder.Substring(0, folder.EmailParentFolder.LastIndexOf(","))
                            folderContactid = clsArchiOfficeHelper.gf_GetContactsIDbyFirstnamelastName(firstname.Trim(), lastname.Trim())
                            If folderContactid = Guid.Empty Then Continue For
                        End If
                        ' The folder is processed only if exactly one contact row has this id.
                        If clsArchiOfficeHelper.gf_ExecuteScalar("select count(*) from contact where contact_id='" + folderContactid.ToString + "'").ToString <> "1" Then Continue For
                        dtEmailSyncMessages = clsArchiOfficeHelper.gf_GetEmailSyncOutlookIDs(folder.BaseFolder.ToUpper(), folderContactid.ToString())
                        contact_id = folderContactid

                    Case "Company eMails".ToUpper
                        ' For a company folder every contact of the company gets a link. The
                        ' signed-in user's contact id becomes the default contact, marked with
                        ' flag 1.
                        lo_datatable = clsArchiOfficeHelper.gf_GetCompanyContactsIDList(folder.EmailParentFolder)
                        contact_id = loginusercontactid
                        If lo_datatable IsNot Nothing AndAlso lo_datatable.Rows.Count > 0 Then

                            ' The list is replaced, so the signed-in user is linked only if the
                            ' company list contains that id.
                            EmailContactID = (From t In lo_datatable.AsEnumerable Select t.Field(Of String)("id")).ToList
                        Else
                            Continue For
                        End If
                End Select
                ' For project and company folders folderContactid is Guid.Empty. The import
                ' methods skip that entry through their Guid.Empty case.
                If Not EmailContactID.Contains(folderContactid.ToString) Then
                    EmailContactID.Add(folderContactid.ToString)
                End If

                If folder.BaseFolder.ToUpper <> "Company eMails".ToUpper Then


                    If dtEmailSyncMessages IsNot Nothing AndAlso dtEmailSyncMessages.Rows.Count > 0 Then

                        ' A mail is kept if it has no OUTLOOKID property, or if its OUTLOOKID is
                        ' non-empty and not among the recorded ids. A mail whose OUTLOOKID
                        ' property exists but holds an empty value is left out.
                        syncOutlookIDs = (From es In dtEmailSyncMessages.AsEnumerable Where Not String.IsNullOrEmpty(es.Field(Of String)("sync_id_outlook")) Select es.Field(Of String)("sync_id_outlook")).ToList()
                        listofemails = (From ml In folder.EmailCollection Where (ml.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(ml.UserProperties("OUTLOOKID").Value.ToString()) AndAlso Not syncOutlookIDs.Contains(ml.UserProperties("OUTLOOKID").Value.ToString())) OrElse ml.UserProperties("OUTLOOKID") Is Nothing Select ml).ToList()
                    Else
                        ' With no recorded ids for this folder, every changed mail is imported.
                        listofemails = (From ml In folder.EmailCollection Select ml).ToList
                    End If
                    If listofemails IsNot Nothing Then
                        lf_AddNewEmailsToAO(loginusercontactid, folderContactid, isProjectFolder, parent_folder, projectid, projectname, projectnumber, projectnamefull, StorageStructureString, clc_project_folder, listofemails, EmailContactID, folder.EmailParentFolder, contact_id)
                    End If
                Else

                    listofemails = (From ml In folder.EmailCollection Select ml).ToList
                    Dim processedEmailCount As Int64 = 1
                    For Each AOmail In listofemails

                        AOOutlookSyncInPrograss.Invoke("syncing emails from " + folder.EmailParentFolder, listofemails.Count, CInt(processedEmailCount))
                        processedEmailCount += 1
                        Try
                            Dim lo_Email As Outlook.MailItem = AOmail
                            ' Cleared for each mail so a previous mail's id is never reused.
                            ls_OutlookID = String.Empty
                            If lo_Email.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(lo_Email.UserProperties("OUTLOOKID").Value.ToString) Then
                                ls_OutlookID = lo_Email.UserProperties("OUTLOOKID").Value.ToString
                            End If

                            If Not String.IsNullOrEmpty(ls_OutlookID) Then
                                ' A company mail already in the database under this leaf name and
                                ' OUTLOOKID is not imported again. Its existing document is linked
                                ' to each company contact instead.
                                Dim lo_companyemail_tbl As DataTable = clsArchiOfficeHelper.gf_GetCompanyEmailInfo(folder.EmailParentFolder.ToUpper(), ls_OutlookID)
                                If lo_companyemail_tbl IsNot Nothing AndAlso lo_companyemail_tbl.Rows.Count > 0 Then
                                    Dim lo_documentid As Guid
                                    Guid.TryParse(lo_companyemail_tbl.Rows(0)("document_id").ToString(), lo_documentid)
                                    For Each contctid In EmailContactID
                                        ' The signed-in user's link is skipped when
                                        ' gf_IsEmailExists returns 1 for this Outlook id.
                                        If contctid = loginusercontactid.ToString Then
                                            Dim email_id As Int64 = clsArchiOfficeHelper.gf_IsEmailExists(loginusercontactid, ls_OutlookID)
                                            If email_id = 1 Then
                                                Continue For
                                            End If
                                        End If
                                        clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), lo_documentid, New Guid(contctid), GlobalOlClientID, 0)
                                    Next

                                Else
                                    ' A company mail with an OUTLOOKID but no database record is
                                    ' imported as a new e-mail.
                                    lf_AddNewEmailToAO(loginusercontactid, folderContactid, isProjectFolder, parent_folder, projectid, projectname, projectnumber, projectnamefull, StorageStructureString, clc_project_folder, lo_Email, EmailContactID, folder.EmailParentFolder, contact_id)
                                End If
                            Else

                                lf_AddNewEmailToAO(loginusercontactid, folderContactid, isProjectFolder, parent_folder, projectid, projectname, projectnumber, projectnamefull, StorageStructureString, clc_project_folder, lo_Email, EmailContactID, folder.EmailParentFolder, contact_id)
                            End If

                        Catch ex As Exception
                            OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs("BaseFolder:" + folder.BaseFolder + ": EmailParentFolder:" + folder.EmailParentFolder + ex.ToString))
                            ' The error is reported per mail and the loop continues, but the sync
                            ' date is then not advanced.
                            isSyncSuccessful = False
                        End Try
                    Next

                End If

            Catch ex As Exception
                OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs("BaseFolder:" + folder.BaseFolder + ": EmailParentFolder:" + folder.EmailParentFolder + ex.ToString))
                isSyncSuccessful = False

            End Try

        Next

        If isSyncSuccessful Then
            ' The next window starts five minutes before now, so items modified near the end of
            ' this run are examined again next time.
            gf_SetLastSyncDate(Outlook.OlItemType.olMailItem, DateTime.Now.AddMinutes(-5))
        End If
        Return isSyncSuccessful
    End Function
    ''' <summary>
    ''' Imports each mail in the list. For every mail it creates new e-mail and document rows, links
    ''' the project, the contacts and the resolved recipients, and stamps the OUTLOOKID and other
    ''' user properties. It then uploads attachments, records the sync entry and saves the item. A
    ''' mail that fails is reported and the next one is processed.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailsToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid, ByVal isProjectMail As Boolean, ByVal parentid As Guid, ByVal projectid As Guid, ByVal projectname As String, ByVal projectnumber As String, ByVal projectnamefull As String, ByVal filestoragestructure As String, ByVal projectFolder As String, ByRef listOfemail As List(Of Object), EmailContactID As List(Of String), ByVal parentfolder As String, ByVal defaultcontact_id As Guid)
        Dim doc_id As Guid
        Dim folderpath As String
        Dim emailOuter As Integer = 0
        Dim processedEmailCount As Int64 = 1
        For Each email In listOfemail
            Try
                AOOutlookSyncInPrograss.Invoke("syncing emails from " + parentfolder, listOfemail.Count, CInt(processedEmailCount))
                processedEmailCount += 1
                Dim omail As Outlook.MailItem
                ' Items that cannot be assigned to a MailItem are skipped without any record being
                ' created.
                Try
                    omail = email
                Catch ex As Exception
                    Continue For
                End Try


                ' The Outlook folder path is stored with the e-mail so the folder can be found
                ' again from the database.
                folderpath = email.Parent.FolderPath
                doc_id = Guid.NewGuid()
                Dim newemailid As Guid = Guid.NewGuid()

                ' Fresh ids are created for every mail, so importing the same item twice produces
                ' separate records. gf_SyncEmail's OUTLOOKID filter is what prevents that.
                clsArchiOfficeHelper.gf_CreateNewEmail(newemailid, email.CreationTime, doc_id, email.BCC, email.CC, email.CreationTime, email.HTMLBody, email.SentOn, "Sent", email.Subject, email.Body, email.To, email.SentOnBehalfOfName, email.ReceivedTime, GlobalOlClientID, email.LastModificationTime, isProjectMail, projectname, folderpath)
                ' The e-mail document has no file name, sits in "Emails/" with type "eml", and
                ' takes flag 0 where attachment documents take 1.
                clsArchiOfficeHelper.gf_CreateNewDocument(doc_id, email.CreationTime, email.LastModificationTime, email.CreationTime, email.Body, email.Subject, GlobalOlClientID, GlobalUserID, projectnumber, projectname, projectnamefull, filestoragestructure, projectFolder, 0, parentid, projectid, "", "Emails/", "eml")
                If isProjectMail Then
                    clsArchiOfficeHelper.gf_CreateProjectDocument(doc_id, projectid, GlobalOlClientID)
                End If

                ' Link rules: Guid.Empty entries are skipped. For non-project mails only, the
                ' signed-in user's link is skipped when gf_IsEmailExists returns 1 for the mail's
                ' existing OUTLOOKID. The contact equal to defaultcontact_id is linked with flag 1
                ' and all others with 0.
                For Each con_id In EmailContactID
                    Select Case con_id
                        Case Guid.Empty.ToString()
                            Continue For
                        Case Else

                            If Not isProjectMail AndAlso con_id = loginusercontactid.ToString Then
                                If omail.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(omail.UserProperties("OUTLOOKID").Value.ToString) Then
                                    emailOuter = clsArchiOfficeHelper.gf_IsEmailExists(loginusercontactid, omail.UserProperties("OUTLOOKID").Value)
                                    If emailOuter = 1 Then
                                        Continue For
                                    End If
                                End If

                            End If
                            ' For a Guid, Nothing means Guid.Empty, so this first checks that a
                            ' default contact was given and then compares ids without regard to
                            ' case.
                            If defaultcontact_id <> Nothing AndAlso defaultcontact_id.ToString.ToUpper = con_id.ToUpper Then
                                clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), doc_id, New Guid(con_id), GlobalOlClientID, 1)
                            Else
                                clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), doc_id, New Guid(con_id), GlobalOlClientID, 0)
                            End If
                    End Select
                Next
                lf_CreateMailRecipients(email, doc_id)
                ' The returned id is written both to the item and to the sync entry, so the next
                ' run's filter recognises the mail.
                ls_OutlookID = lf_GetOutlookID(email, newemailid.ToString, True)
                lf_SetObjectProperties(email, "OUTLOOKID", ls_OutlookID)
                lf_SetObjectProperties(email, "ArchiOS", "SAVE")
                lf_SetObjectProperties(email, "Type", "OLD")
                ' CurrentMailID and _contactFolder are set to this mail just before the upload,
                ' because gf_CreateEmailAttachment reads them for its queries and storage path.
                AttachmentCreated = False
                CurrentMailID = newemailid
                _contactFolder = email.Parent
                gf_CreateEmailAttachment(email.Attachments, True)
                AttachmentCreated = True
                clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, newemailid, GlobalOlClientID, ls_OutlookID, "user_sync_email", False)

                ' Saving persists the new user properties on the Outlook item itself.
                email.Save()
            Catch ex As Exception
                OnAOOutlookErrorEvnt.Invoke("lf_addNewEmails", New AOOutlookErrArgs(ex.ToString()))
            End Try
        Next


    End Sub
    ''' <summary>
    ''' Single-mail form of lf_AddNewEmailsToAO, used for company folders. It has no Try block, so
    ''' any error propagates to gf_SyncEmail's per-mail handler, which marks the run failed.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid, ByVal isProjectMail As Boolean, ByVal parentid As Guid, ByVal projectid As Guid, ByVal projectname As String, ByVal projectnumber As String, ByVal projectnamefull As String, ByVal filestoragestructure As String, ByVal projectFolder As String, ByVal lo_Email As Outlook.MailItem, EmailContactID As List(Of String), ByVal parentfolder As String, ByVal defaultuser_id As Guid)
        Dim folderpath As String = lo_Email.Parent.FolderPath
        Dim doc_id As Guid = Guid.NewGuid()
        Dim estoreEmail_id As Guid = Guid.NewGuid()
        Dim emailOuter As Int64
        clsArchiOfficeHelper.gf_CreateNewEmail(estoreEmail_id, lo_Email.CreationTime, doc_id, lo_Email.BCC, lo_Email.CC, lo_Email.CreationTime, lo_Email.HTMLBody, lo_Email.SentOn, "Sent", lo_Email.Subject, lo_Email.Body, lo_Email.To, lo_Email.SentOnBehalfOfName, lo_Email.ReceivedTime, GlobalOlClientID, lo_Email.LastModificationTime, isProjectMail, projectname, folderpath)
        clsArchiOfficeHelper.gf_CreateNewDocument(doc_id, lo_Email.CreationTime, lo_Email.LastModificationTime, lo_Email.CreationTime, lo_Email.Body, lo_Email.Subject, GlobalOlClientID, GlobalUserID, projectnumber, projectname, projectnamefull, filestoragestructure, projectFolder, 0, parentid, projectid, "", "Emails/", "eml")
        If isProjectMail Then
            clsArchiOfficeHelper.gf_CreateProjectDocument(doc_id, projectid, GlobalOlClientID)
        End If

        For Each con_id In EmailContactID
            Select Case con_id
                Case Guid.Empty.ToString()
                    Continue For
                Case Else
                    ' Unlike the list version, the existing-mail check for the signed-in user
                    ' applies to project mails as well.
                    If con_id = loginusercontactid.ToString Then
                        If lo_Email.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(lo_Email.UserProperties("OUTLOOKID").Value.ToString) Then
                            emailOuter = clsArchiOfficeHelper.gf_IsEmailExists(loginusercontactid, lo_Email.UserProperties("OUTLOOKID").Value)
                            If emailOuter = 1 Then
                                Continue For
                            End If
                        End If

                    End If
                    ' Company folders pass the signed-in user's contact id here, so that link is
                    ' created with flag 1.
                    If defaultuser_id <> Nothing AndAlso defaultuser_id.ToString.ToUpper = con_id.ToUpper Then
                        clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), doc_id, New Guid(con_id), GlobalOlClientID, 1)

                    Else
                        clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), doc_id, New Guid(con_id), GlobalOlClientID, 0)

                    End If
            End Select

        Next
        lf_CreateMailRecipients(lo_Email, doc_id)
        ls_OutlookID = lf_GetOutlookID(lo_Email, estoreEmail_id.ToString, True)

        lf_SetObjectProperties(lo_Email, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(lo_Email, "ArchiOS", "SAVE")
        lf_SetObjectProperties(lo_Email, "Type", "OLD")
        AttachmentCreated = False
        CurrentMailID = estoreEmail_id
        _contactFolder = lo_Email.Parent
        gf_CreateEmailAttachment(lo_Email.Attachments, True)
        AttachmentCreated = True
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, estoreEmail_id, GlobalOlClientID, ls_OutlookID, "user_sync_email", False)

        lo_Email.Save()


    End Sub

    Private Shared Sub lf_CreateMailRecipients(ByVal mail As Outlook.MailItem, ByVal doc_id As Guid)
        Try

            Dim ls_email_values As String = String.Empty
            Dim s_emailAddress As String = String.Empty
            Dim PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"

            ' Recipients are resolved first so that Address and AddressEntry are filled in.
            mail.Recipients.ResolveAll()
            For Each Recip As Outlook.Recipient In mail.Recipients


                ' Recipients without an address are skipped.
                If String.IsNullOrEmpty(Recip.Address) Then Continue For

                If Recip.AddressEntry IsNot Nothing AndAlso Recip.AddressEntry.Type <> "EX" Then


                    ' An address longer than three characters that is already wrapped in single
                    ' quotes is added as is. Any other address is quoted with inner quotes
                    ' doubled.
                    If Recip.Address.Length > 3 AndAlso Recip.Address.Substring(0, 1) = "'" AndAlso Recip.Address.Substring(Recip.Address.Length - 1, 1) = "'" Then

                        ls_email_values += Recip.Address + ", "
                    Else
                        ls_email_values += "'" + Recip.Address.Replace("'", "''") + "' ,"
                    End If
                Else
                    s_emailAddress = GetSMTPAddress(Recip, PR_SMTP_ADDRESS)
                    If Not String.IsNullOrEmpty(s_emailAddress) Then
                        If "'" + s_emailAddress + "'" = s_emailAddress Then
                            ls_email_values += s_emailAddress + ", "
                        Else
                            ls_email_values += "'" + s_emailAddress.Replace("'", "''") + "' ,"

                        End If
                    End If


                End If
            Next
            If Not String.IsNullOrEmpty(ls_email_values) Then
                ' Removes the final character, which is the comma left by the last entry.
                If ls_email_values.Length > 0 Then ls_email_values = ls_email_values.Substring(0, ls_email_values.Length - 1)
                Dim lo_contacts As DataTable = clsArchiOfficeHelper.gf_GetContactByEmailID(ls_email_values)
                If lo_contacts IsNot Nothing Then
                    For Each contct As DataRow In lo_contacts.Rows
                        Try
                            If contct("contact_id") Is Nothing Then


                            Else
                                ' One failed link is ignored so the remaining contacts are still
                                ' linked.
                                clsArchiOfficeHelper.gf_CreateContactDocument(Guid.NewGuid(), doc_id, contct("contact_id"), GlobalOlClientID, 0)

                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If

            End If

        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("lf_CreateMailRecipients", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string for a missing or unresolved recipient, or when reading the MAPI SMTP
    ''' address property through PropertyAccessor fails. Otherwise it returns that property's value
    ''' as text.
    ''' </summary>
    Private Shared Function GetSMTPAddress(ByVal recip As Outlook.Recipient, ByVal PR_SMTP_ADDRESS As String) As String
        Try
            If recip IsNot Nothing Then
                If Not recip.Resolved Then Return String.Empty
                Return CType(recip, Object).PropertyAccessor.GetProperty(PR_SMTP_ADDRESS).ToString()
            End If
            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
    Public Shared Function lf_GetMailReceipentAddress(ByVal lo_mail As Outlook.MailItem, ByVal ls_seperator As String) As String
        Dim mailaddress As String = String.Empty

        Try
            lo_mail.Recipients.ResolveAll()
            For Each recip As Outlook.Recipient In lo_mail.Recipients
                If String.IsNullOrEmpty(recip.Address) Then

                ElseIf recip.Address.Contains("/OU=") Then
                    mailaddress += recip.Name + ls_seperator

                Else
                    If Not String.IsNullOrEmpty(lo_mail.CC) Then

                        If lo_mail.CC.Contains(recip.Address) Then Continue For

                    End If
                    If Not String.IsNullOrEmpty(lo_mail.BCC) Then

                        If lo_mail.BCC.Contains(recip.Address) Then Continue For

                    End If
                    mailaddress += recip.Address + ls_seperator

                End If
            Next

        Catch ex As Exception
        End Try
        Return mailaddress
    End Function
    ''' <summary>
    ''' True when any mail in the list has an OUTLOOKID equal to the given id. Mails without the
    ''' property are ignored.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_MailCollection As List(Of Outlook.MailItem), ByVal ls_Emailid As String) As Boolean
        For Each mailrecord As Outlook.MailItem In ls_MailCollection
            If mailrecord.UserProperties("OUTLOOKID") IsNot Nothing AndAlso mailrecord.UserProperties("OUTLOOKID").Value.ToString = ls_Emailid Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' True when any row's email_id text equals the given id. The comparison is an exact,
    ''' case-sensitive string match.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_AOEmails As DataTable, ByVal ls_EmailID As String) As Boolean
        For Each row As DataRow In ls_AOEmails.Rows
            If row("email_id").ToString() = ls_EmailID Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the first late-bound item whose OUTLOOKID equals the given id, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Shared Function lf_GetMailFromCollection(ByRef mailCollection As List(Of Object), ByVal ls_Emailid As String) As Outlook.MailItem
        Dim lo_mail As Outlook.MailItem = Nothing
        lo_mail = (From mailrecord As Object In mailCollection Where mailrecord.UserProperties("OUTLOOKID") IsNot Nothing AndAlso mailrecord.UserProperties("OUTLOOKID").Value.ToString = ls_Emailid Select mailrecord).FirstOrDefault

        Return lo_mail
    End Function
End Class
