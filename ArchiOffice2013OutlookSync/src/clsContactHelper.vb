' Keeps contacts in the user's database and the Outlook contact folder used by the sync in step
' with each other, and opens single contacts in Outlook. gf_SyncContacts and
' gf_CreateOutlookContact load database rows into Contact objects and find the matching Outlook
' item through its OUTLOOKID user property, adding a new item when there is none.
' lf_GetMergeContact then picks the winning side from the two modification times and runs
' gf_InitilizeContactBasic and gf_InitilizeOutlookContactBusinessAddress, which merge field by
' field and write each chosen value back to both sides. lf_SaveSyncedContact saves the item before
' the database contact and writes the sync row. Two-way sync runs the other way through
' lf_InitilizeAOContact and the business, home and other address builders, turning unknown Outlook
' items into new database contacts. Shared fields such as go_ContactItem, go_RecordPr and
' ls_OutlookID carry the current item, the winner and the Outlook id between these calls.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Public Class clsContactHelper : Inherits clsAOGeneral

#Region "View contacts On listview "
    ''' <summary>
    ''' Opens the Outlook item tied to contact_id in a modal window and keeps it in the shared
    ''' go_ContactItem; nothing is created or saved here. A missing item only gives the user a
    ''' notice, whether the lookup returns Nothing or raises the one COM error code checked below.
    ''' </summary>
    Public Shared Sub gf_ViewContactDetail(ByVal contact_id As Guid)
        Try
            go_ContactItem = lf_GetOutlookItemID(contact_id, Outlook.OlItemType.olContactItem, False, "")
            If go_ContactItem IsNot Nothing Then
                go_ContactItem.Display(True)
            Else
                MessageBox.Show("Info! This contact has not yet been added to outlook." & vbNewLine & " Please  make sure the contact is added to outlook before attempting to view the contact", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' Only this COM error code is treated as a missing item and gets the same notice as
            ' the Nothing case; every other COM error goes to the error event.
            If ex.ErrorCode = -2147221233 Then
                MessageBox.Show("Info! This contact has not yet been added to outlook." & vbNewLine & " Please  make sure the contact is added to outlook before attempting to view the contact", gs_MessageBoxTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            Else
                ' Errors are reported under the name gf_TransferOrViewContact rather than this
                ' method's name, so log searches must use that name.
                OnAOOutlookErrorEvnt("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub
#End Region

#Region "Sync and add contacts"
    ''' <summary>
    ''' Merges the user's synced contacts that changed since the last contact sync, are not yet in
    ''' Outlook, or whose Outlook item changed, into their Outlook items; the newer side wins. Two-way,
    ''' Outlook contacts the database does not know become new contacts. Items of contacts deleted in
    ''' the database are removed first. One failing contact does not stop the others.
    ''' </summary>
    Public Shared Sub gf_SyncContacts(ByVal TwoWaySync As Boolean)
        ' Raised for the whole run and cleared in Finally, so it is False again whether the sync
        ' ends normally or fails.
        gb_syncprocess = True
        Try
            ' Items of contacts deleted in the database are removed before the folder snapshot
            ' below is taken, so the snapshot does not hold them.
            gf_DeleteSyncDeletedItem(Outlook.OlItemType.olContactItem)
            ' Read before anything is saved. The new date is only written at the end of the outer
            ' Try, so a run that fails outside the per-contact handlers keeps the old date, and
            ' the next run looks at the same changes again.
            Dim ld_lastsync As Date = gf_GetLastSyncDate(Outlook.OlItemType.olContactItem)
            ' The folder's items are copied once into a list. Both loops below and the OUTLOOKID
            ' search in lf_GetMergeContact use this snapshot, so items added during the run are
            ' not in it.
            Dim lo_OutlookContacts As List(Of Object) = (From itm In gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items Select itm).ToList()
            Dim ldt_synced As DataTable = clsArchiOfficeHelper.gf_GetSyncedRecords("user_sync_contact", GlobalUserID)

            ' Contacts already in Outlook, and those whose Outlook item changed since the last sync.
            Dim ls_inOutlook As String = String.Join(",", (From r As DataRow In ldt_synced.Rows Where Not String.IsNullOrEmpty(r("sync_id_outlook").ToString()) Select "'" & r("contact_id").ToString() & "'").ToArray())
            ' Only items that carry an ArchiID user property and were modified after the last sync
            ' date count. Their ArchiID values form a list in the same quoted, comma-joined form.
            Dim ls_changed As String = String.Join(",", (From itm In lo_OutlookContacts Where itm.UserProperties("ArchiID") IsNot Nothing AndAlso itm.LastModificationTime > ld_lastsync Select "'" & itm.UserProperties("ArchiID").Value.ToString() & "'").ToArray())

            ' The last sync date and both quoted lists are handed to the query together, and it
            ' decides which rows come back.
            Dim ldt_contacts As DataTable = clsArchiOfficeHelper.gf_GetContacts(GlobalUserID, ld_lastsync, ls_inOutlook, ls_changed)
            Dim li_record As Integer = 0
            For Each ldr_contact As DataRow In ldt_contacts.Rows
                li_record += 1
                ' Progress is reported with the running count, from 1 to Rows.Count, before the
                ' contact is processed.
                AOOutlookSyncInPrograss("Syncing contact " & ldr_contact("clc_contact_name_display").ToString(), ldt_contacts.Rows.Count, li_record)
                ' A failure on one contact is reported with its contact_id, and the loop moves on
                ' to the next one.
                Try
                    Dim lo_AOContact As New Contact
                    gf_FillObjectProperties(lo_AOContact, ldr_contact)
                    ' An empty Outlook id means the contact has no sync row yet, and
                    ' lf_GetMergeContact then adds a new item.
                    Dim ls_oid As String = clsArchiOfficeHelper.gf_GetOutlookEntryID(lo_AOContact.contact_id, "user_sync_contact")
                    ' Passing true as isupdate lets the business address merge add any Outlook
                    ' communication values the contact lacks.
                    Dim lo_item As Outlook.ContactItem = lf_GetMergeContact(lo_AOContact, ls_oid, lo_OutlookContacts, True)
                    ' Nothing comes back when the contact has no sync addresses, and then nothing
                    ' is saved for it.
                    If lo_item IsNot Nothing Then lf_SaveSyncedContact(lo_item, lo_AOContact)
                Catch ex As Exception
                    OnAOOutlookErrorEvnt("gf_SyncContacts", New AOOutlookErrArgs("Contact:" & ldr_contact("contact_id").ToString() & Environment.NewLine & ex.ToString()))
                End Try
            Next

            If TwoWaySync Then
                ' The synced records are read again after the first loop, so contacts saved there
                ' count as known and are not imported back. Unlike the lists above, these ids are
                ' not quoted.
                Dim ls_known As String = String.Join(",", (From r As DataRow In clsArchiOfficeHelper.gf_GetSyncedRecords("user_sync_contact", GlobalUserID).Rows Select id = r("contact_id").ToString()).ToArray())
                ' The cast assumes every snapshot item is a ContactItem.
                Dim ll_new As List(Of Outlook.ContactItem) = lf_GetNewOutlookContactList((From itm In lo_OutlookContacts Select CType(itm, Outlook.ContactItem)).ToList(), ls_known)
                ' The ADDRESSTYPE rows give the tab names of the three addresses built for each
                ' imported contact.
                Dim ldt_addressTabs As DataTable = clsArchiOfficeHelper.gf_GetContactPrefrenceValues("ADDRESSTYPE")
                li_record = 0
                For Each lo_item As Outlook.ContactItem In ll_new
                    li_record += 1
                    AOOutlookSyncInPrograss("Importing contact " & lo_item.LastFirstSpaceOnly, ll_new.Count, li_record)
                    Try
                        ' The new contact keeps BoNew through lf_SaveSyncedContact, so its save
                        ' treats it as new.
                        Dim lo_AOContact As Contact = lf_InitilizeAOContact(lo_item, New Contact With {.MyState = BoState.BoNew}, ldt_addressTabs)
                        lf_SaveSyncedContact(lo_item, lo_AOContact)
                    Catch ex As Exception
                        OnAOOutlookErrorEvnt("gf_SyncContacts", New AOOutlookErrArgs("Outlook contact:" & lo_item.LastFirstSpaceOnly & Environment.NewLine & ex.ToString()))
                    End Try
                Next
            End If

            ' The date is stored five minutes before now. An item changed in the last minutes of
            ' this run then still has a modification time after the stored date, so the next sync
            ' looks at it again.
            gf_SetLastSyncDate(Outlook.OlItemType.olContactItem, DateTime.Now.AddMinutes(-5))
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_SyncContacts", New AOOutlookErrArgs(ex.ToString()))
        Finally
            gb_syncprocess = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies the database contact to Outlook and opens it: a contact synced before is merged into its
    ''' item, any other gets a new one. The shown item's Close and Write events go to lf_ItemClose and
    ''' lf_ItemSaved.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookContact(ByVal contact_id As Guid, ByVal operation As Enm_Operation)
        Try
            Dim ldt_contact As DataTable = clsArchiOfficeHelper.gf_getContactByID(contact_id)
            ' An unknown contact_id returns without a message.
            If ldt_contact.Rows.Count = 0 Then Return
            go_AOContact = New Contact
            gf_FillObjectProperties(go_AOContact, ldt_contact.Rows(0))
            Dim ls_oid As String = clsArchiOfficeHelper.gf_GetOutlookEntryID(contact_id, "user_sync_contact")
            ' Whether the contact already had a sync row is kept in the shared gi_ItemType.
            gi_ItemType = If(String.IsNullOrEmpty(ls_oid), enm_RecordType.NewRecord, enm_RecordType.EditedRecord)
            ' An empty list is passed, so the item is found only through the user-property search
            ' by its Outlook id, or else added.
            go_ContactItem = lf_GetMergeContact(go_AOContact, ls_oid, New List(Of Object), True)
            If go_ContactItem Is Nothing Then Return
            lf_SaveSyncedContact(go_ContactItem, go_AOContact)

            go_ItemType = Outlook.OlItemType.olContactItem
            go_DonotSaveItem = False
            ' The handlers are attached only after lf_SaveSyncedContact has saved the item, so
            ' that save does not reach lf_ItemSaved.
            AddHandler CType(go_ContactItem, Outlook.ItemEvents_10_Event).Close, AddressOf lf_ItemClose
            AddHandler CType(go_ContactItem, Outlook.ItemEvents_10_Event).Write, AddressOf lf_ItemSaved
            ' Display(True) shows the item modally.
            go_ContactItem.Display(True)
        Catch ex As Exception
            OnAOOutlookErrorEvnt("gf_CreateOutlookContact", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Saves the merged item with its user properties, then the database contact with its addresses
    ''' and communications (new or changed), stamped with the item's modification time so that neither
    ''' side is newer on the next sync, and writes the user's sync row.
    ''' </summary>
    Private Shared Sub lf_SaveSyncedContact(ByVal lo_item As Outlook.ContactItem, ByVal lo_AOContact As Contact)
        ' The id goes into the shared ls_OutlookID. It is stamped on the item as OUTLOOKID and
        ' written to the sync row below, which is how lf_GetMergeContact finds the item on the
        ' next run.
        ls_OutlookID = lf_GetOutlookID(lo_item, lo_AOContact.contact_id.ToString())
        lf_SetObjectProperties(lo_item, "OUTLOOKID", ls_OutlookID)
        lf_SetObjectProperties(lo_item, "ArchiID", lo_AOContact.contact_id.ToString())
        ' Type OLD marks the item as linked; lf_GetNewOutlookContactList treats any item without a
        ' Type property as new.
        lf_SetObjectProperties(lo_item, "Type", "OLD")
        lf_SetObjectProperties(lo_item, "ArchiOS", "SAVE")
        ' The item is saved before its LastModificationTime is read, so the stamped time includes
        ' this save. Saving it afterwards would leave the item newer than the database contact.
        lo_item.Save()

        ' New contacts keep BoNew; every other state becomes Dirty, so the save writes the
        ' changes.
        If lo_AOContact.MyState <> BoState.BoNew Then lo_AOContact.MyState = BoState.Dirty
        lo_AOContact.modify_date = lo_item.LastModificationTime
        lo_AOContact.save()
        clsArchiOfficeHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, lo_AOContact.contact_id, GlobalOlClientID, ls_OutlookID, "user_sync_contact")
    End Sub
#End Region

#Region "Helper Methods"
#Region "Gets"
#Region "Get Outlook Items to import"
    ''' <summary>
    ''' Returns the items that have no Type property, or whose ArchiID is not found in
    ''' ls_AOContactID. The test is substring containment on the comma-joined text, not a match on
    ''' whole entries. Example: with ls_AOContactID "A,B", an item with ArchiID B is kept out and an
    ''' item with ArchiID C is returned.
    ''' </summary>
    Private Shared Function lf_GetNewOutlookContactList(ByVal lo_contactlist As List(Of Outlook.ContactItem), ByVal ls_AOContactID As String) As List(Of Outlook.ContactItem)
        Dim ll_newContactList = (From lst As Outlook.ContactItem In lo_contactlist
                                 Where lst.UserProperties("Type") Is Nothing OrElse
                                       Not ls_AOContactID.Contains(lst.UserProperties("ArchiID").Value.ToString)
                                 Select lst).ToList

        Return ll_newContactList
    End Function

    ''' <summary>
    ''' Applies the same selection as lf_GetNewOutlookContactList to task items and a list of event
    ''' ids.
    ''' </summary>
    Private Shared Function lf_GetNewOutlookATaskList(ByVal lo_tasklist As List(Of Outlook.TaskItem), ByVal ls_AOEventID As String) As List(Of Outlook.TaskItem)
        Dim ll_newtasklist = (From lst As Outlook.TaskItem In lo_tasklist
                              Where lst.UserProperties("Type") Is Nothing OrElse
                                    Not ls_AOEventID.Contains(lst.UserProperties("ArchiID").Value.ToString)
                              Select lst).ToList

        Return ll_newtasklist
    End Function
#End Region

#Region "Get Merge Contact Item"
    ''' <summary>
    ''' Finds or creates the Outlook item for AOContact, sets the shared go_RecordPr to the winning
    ''' side and returns the merged item. It returns Nothing when gf_InitilizeContactBasic finds no
    ''' sync address. AOContact is changed in place.
    ''' </summary>
    Private Shared Function lf_GetMergeContact(ByRef AOContact As Contact, ByVal lsoid As String, ByRef lo_OutlookContacts As List(Of Object), ByVal isupdate As Boolean) As Outlook.ContactItem

        Dim lo_Contact As Outlook.ContactItem = Nothing

        ' With no Outlook id the search is skipped, and a new item is always added below.
        If Not String.IsNullOrEmpty(lsoid) Then
            For Each cnt In lo_OutlookContacts
                ' Items without an OUTLOOKID property are passed over; the first item whose
                ' OUTLOOKID text equals lsoid is taken.
                If cnt.UserProperties("OUTLOOKID") IsNot Nothing Then
                    If cnt.UserProperties("OUTLOOKID").Value.ToString = lsoid Then
                        Try
                            lo_Contact = cnt
                            Exit For
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
            ' When the snapshot holds no match, the item is looked up by that user-property id
            ' instead. This is always the case for the empty list passed by
            ' gf_CreateOutlookContact.
            If lo_Contact Is Nothing Then
                lo_Contact = clsOutlookHelper.gf_GetOutlookItemByUserPropertyID(Outlook.OlItemType.olContactItem, lsoid)
            End If
        End If

        If lo_Contact Is Nothing Then
            ' A brand-new item has nothing to keep, so the database side is given priority for
            ' every field.
            go_RecordPr = Enm_RecordPeriority.ArchiOffice
            ' The item is added to the sync folder but not saved here; lf_SaveSyncedContact saves
            ' it.
            lo_Contact = gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items.Add(Outlook.OlItemType.olContactItem)
            lf_SetObjectProperties(lo_Contact, "Type", "OLD")
            lf_SetObjectProperties(lo_Contact, "ArchiOS", "SAVE")
        Else
            ' The winner comes from the database modify_date and the item's LastModificationTime.
            go_RecordPr = lf_GetApplicationRecordPriority(AOContact.modify_date, lo_Contact.LastModificationTime)
            ' With no winner the item is returned untouched, and no field is merged.
            If go_RecordPr = Enm_RecordPeriority.None Then Return lo_Contact
            If go_RecordPr = Enm_RecordPeriority.Outlook Then
                ' When Outlook wins, the database contact takes the item's time before the merge.
                AOContact.modify_date = lo_Contact.LastModificationTime
            End If
        End If

        Return gf_InitilizeContactBasic(lo_Contact, AOContact, go_RecordPr, isupdate)

    End Function

#End Region

#Region "Initilize Contact"
    ''' <summary>
    ''' Merges the suffix, profession, job title, body and first and last name between item and
    ''' contact, then merges each of the contact's addresses into the item's business fields. Each
    ''' item field receives the merged value first and the contact field is then copied from it, so
    ''' both sides end with the same text.
    ''' </summary>
    Public Shared Function gf_InitilizeContactBasic(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, ByVal lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False) As Outlook.ContactItem
        With lo_contact
            .Suffix = lf_GetMergeVale(AOContact.name_suffix, .Suffix, lo_RecordPriority)
            .Profession = lf_GetMergeVale(AOContact.contact_type, .Profession, lo_RecordPriority)
            .JobTitle = lf_GetMergeVale(AOContact.job_title, .JobTitle, lo_RecordPriority)
            .Body = lf_GetMergeVale(AOContact.misc_comments, .Body, lo_RecordPriority)
            .FirstName = lf_GetMergeVale(AOContact.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(AOContact.last_name, .LastName, lo_RecordPriority)

            ' The address merge below may change the first and last name again, because it merges
            ' the address's names into the same item fields.
            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            AOContact.name_suffix = .Suffix
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
        End With

        ' With no sync address rows the result is Nothing and callers skip saving. The item fields
        ' already set above stay set on the item.
        Dim lt_AddrDetail As DataTable = clsArchiOfficeHelper.gf_GetContactSyncAddress(AOContact.contact_id)
        If lt_AddrDetail Is Nothing OrElse lt_AddrDetail.Rows.Count = 0 Then
            Return Nothing
        Else
            ' Addresses are loaded from the rows only when the contact holds none, so addresses
            ' already present are not added twice.
            If AOContact.Addresses.Count = 0 Then
                For Each tRow As DataRow In lt_AddrDetail.Rows
                    Dim o As Address = New Address
                    gf_FillObjectProperties(o, tRow)
                    AOContact.Addresses.Add(o)
                Next
            End If
            ' Every address is merged, one after another, into the same business fields of the one
            ' item.
            For Each tAddr As Address In AOContact.Addresses
                gf_InitilizeOutlookContactBusinessAddress(lo_contact, tAddr, lo_RecordPriority, isupdate)
                ' Marked Dirty so that the contact's save writes each address back.
                tAddr.MyState = BoState.Dirty
            Next
            Return lo_contact
        End If

    End Function

    ''' <summary>
    ''' Builds a database contact from an Outlook item for import. It copies the name, company,
    ''' profession, job title, body and both item times, sets the current user, and adds three
    ''' addresses (business, home, other) with tab numbers 1 to 3.
    ''' </summary>
    Private Shared Function lf_InitilizeAOContact(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, ByVal addressTab As DataTable) As Contact

        With lo_contact
            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            AOContact.clc_contact_name_display = .LastFirstSpaceOnly
            AOContact.middle_initial = .MiddleName
            AOContact.salutation = .Title
            AOContact.name_suffix = .Suffix
            AOContact.company_name = .CompanyName
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
            AOContact.create_date = .CreationTime
            AOContact.modify_date = .LastModificationTime
            AOContact.user_id = GlobalUserID
        End With


        ' Tab names come from the first three ADDRESSTYPE rows by position, falling back to
        ' Business, Home and Other. Example: with one row whose description is Office, the tabs
        ' become Office, Home and Other.
        Dim ls_AddrType As String = "Business"
        If addressTab IsNot Nothing AndAlso addressTab.Rows.Count > 0 Then
            ls_AddrType = addressTab.Rows(0).Item("description").ToString
        End If

        ' The builder sets its own tab name and number, and both are overwritten here.
        Dim oAddr As Address = lf_GetAOBusinessAddress(lo_contact, AOContact.contact_id)
        oAddr.tab_name = ls_AddrType
        oAddr.tab_number = 1
        AOContact.Addresses.Add(oAddr)


        If addressTab IsNot Nothing AndAlso addressTab.Rows.Count >= 2 Then
            ls_AddrType = addressTab.Rows(1).Item("description").ToString
        Else
            ls_AddrType = "Home"
        End If

        oAddr = lf_GetAOHomeAddress(lo_contact, AOContact.contact_id)
        oAddr.tab_name = ls_AddrType
        oAddr.tab_number = 2
        AOContact.Addresses.Add(oAddr)

        If addressTab IsNot Nothing AndAlso addressTab.Rows.Count >= 3 Then
            ls_AddrType = addressTab.Rows(2).Item("description").ToString
        Else
            ls_AddrType = "Other"
        End If

        oAddr = lf_GetAOOtherAddress(lo_contact, AOContact.contact_id)
        oAddr.tab_name = ls_AddrType
        oAddr.tab_number = 3
        AOContact.Addresses.Add(oAddr)

        Return AOContact

    End Function
#End Region

#Region "Initilize Business address"
    ''' <summary>
    ''' Merges one address into the item's names, company, business address, phone, e-mail and web
    ''' fields, then copies each merged value back into the address and its communications. With
    ''' isupdate, Outlook values the address lacks are also added as new communications.
    ''' </summary>
    Protected Shared Sub gf_InitilizeOutlookContactBusinessAddress(ByRef _contact As Outlook.ContactItem, ByVal _addr As Address, ByVal lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False)

        With _contact
            .FirstName = lf_GetMergeVale(_addr.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(_addr.last_name, .LastName, lo_RecordPriority)
            .MiddleName = lf_GetMergeVale(_addr.middle_initial, .MiddleName, lo_RecordPriority)
            .Title = lf_GetMergeVale(_addr.salutation, .Title, lo_RecordPriority)
            .CompanyName = lf_GetMergeVale(_addr.company_name, .CompanyName, lo_RecordPriority)

            _addr.first_name = .FirstName
            _addr.last_name = .LastName
            _addr.middle_initial = .MiddleName
            _addr.salutation = .Title
            _addr.company_name = .CompanyName

            Dim ls_Address1 As String
            Dim ls_Address2 As String

            Try
                ' When the database wins, its address lines are kept as they are; when Outlook
                ' wins, the item's street is split at the first carriage return.
                If lo_RecordPriority = Enm_RecordPeriority.ArchiOffice Then
                    ls_Address1 = _addr.address1
                    ls_Address2 = _addr.address2.ToString
                ElseIf lo_RecordPriority = Enm_RecordPeriority.Outlook Then
                    Dim lsAddress As String
                    lsAddress = .BusinessAddressStreet
                    If lsAddress IsNot Nothing Then
                        If lsAddress.Contains(vbCr) Then
                            ls_Address1 = lsAddress.Substring(0, lsAddress.IndexOf(vbCr))
                            ' The line break is left out of both lines: "1 Main St" CR LF "Suite 2"
                            ' splits into "1 Main St" and "Suite 2".
                            ls_Address2 = lsAddress.Substring(lsAddress.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                        Else
                            ls_Address1 = .BusinessAddressStreet
                            ls_Address2 = String.Empty
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

            ' The street is rebuilt as line one, a carriage return and line feed, and line two, so an
            ' empty line two still leaves a trailing new line, and the split above finds the line break
            ' on every platform. This reads _addr before it is overwritten below.
            Dim ls_Address = String.Concat(_addr.address1, vbCrLf, _addr.address2)

            ' lf_GetMergeVale chooses between the rebuilt street and the item's street. The
            ' address itself keeps the lines held in ls_Address1 and ls_Address2, not this merged
            ' street.
            .BusinessAddressStreet = lf_GetMergeVale(ls_Address, .BusinessAddressStreet, lo_RecordPriority)
            .BusinessAddressCity = lf_GetMergeVale(_addr.city, .BusinessAddressCity, lo_RecordPriority)
            .BusinessAddressCountry = lf_GetMergeVale(_addr.country, .BusinessAddressCountry, lo_RecordPriority)
            .BusinessAddressPostalCode = lf_GetMergeVale(_addr.zip, .BusinessAddressPostalCode, lo_RecordPriority)
            .BusinessAddressState = lf_GetMergeVale(_addr.state, .BusinessAddressState, lo_RecordPriority)

            ' The address lines come from the values worked out before the merge, not from the
            ' merged street.
            _addr.address1 = ls_Address1
            _addr.address2 = ls_Address2
            _addr.city = .BusinessAddressCity
            _addr.country = .BusinessAddressCountry
            _addr.zip = .BusinessAddressPostalCode
            _addr.state = .BusinessAddressState

            ' Communications are loaded for this address only when none are held yet, and each one
            ' loaded is marked Dirty.
            If _addr.Communication.Count = 0 Then

                Dim comTab As DataTable = clsArchiOfficeHelper.gf_GetCommunicationDetailByAddress(_addr.address_id)
                For Each tRow As DataRow In comTab.Rows
                    Dim oCom As New Communication
                    gf_FillObjectProperties(oCom, tRow)
                    oCom.MyState = BoState.Dirty
                    _addr.Communication.Add(oCom)
                Next
            End If
            ' Only the first three e-mails fill Email1 to Email3, only the first two home phones
            ' fill the home numbers, and the first three main phones fill the company main,
            ' callback and other numbers. Later entries are counted but never written to the
            ' contact.
            Dim emailcount As Byte = 1
            Dim homephone As Integer = 1
            Dim mainphone As Integer = 1

            ' Each communication's ItemImage picks the Outlook field. A type not listed here is
            ' marked Dirty but not written to the item.
            For Each tCommu As Communication In _addr.Communication

                tCommu.MyState = BoState.Dirty

                Select Case tCommu.ItemImage

                    ' Business2 and Mobile share the mobile field, so whichever of these comes
                    ' later merges against the value the earlier one left.
                    Case gCommunicationType.Business2, gCommunicationType.Mobile
                        .MobileTelephoneNumber = lf_GetMergeVale(tCommu.description, .MobileTelephoneNumber, lo_RecordPriority)
                        tCommu.description = .MobileTelephoneNumber

                    Case gCommunicationType.EMail
                        If emailcount = 1 Then
                            .Email1Address = lf_GetMergeVale(tCommu.description, .Email1Address, lo_RecordPriority)
                            tCommu.description = .Email1Address
                        ElseIf emailcount = 2 Then
                            .Email2Address = lf_GetMergeVale(tCommu.description, .Email2Address, lo_RecordPriority)
                            tCommu.description = .Email2Address
                        ElseIf emailcount = 3 Then
                            .Email3Address = lf_GetMergeVale(tCommu.description, .Email3Address, lo_RecordPriority)
                            tCommu.description = .Email3Address
                        End If
                        emailcount = emailcount + 1

                    Case gCommunicationType.FAX
                        .BusinessFaxNumber = lf_GetMergeVale(tCommu.description, .BusinessFaxNumber, lo_RecordPriority)
                        tCommu.description = .BusinessFaxNumber

                    Case gCommunicationType.HomePhone
                        If homephone = 1 Then
                            .HomeTelephoneNumber = lf_GetMergeVale(tCommu.description, .HomeTelephoneNumber, lo_RecordPriority)
                            tCommu.description = .HomeTelephoneNumber
                        ElseIf homephone = 2 Then
                            .Home2TelephoneNumber = lf_GetMergeVale(tCommu.description, .Home2TelephoneNumber, lo_RecordPriority)
                            tCommu.description = .Home2TelephoneNumber
                        End If
                        homephone = homephone + 1
                    Case gCommunicationType.Pager
                        .PagerNumber = lf_GetMergeVale(tCommu.description, .PagerNumber, lo_RecordPriority)
                        tCommu.description = .PagerNumber

                    Case gCommunicationType.Main_Phone
                        If mainphone = 1 Then
                            .CompanyMainTelephoneNumber = lf_GetMergeVale(tCommu.description, .CompanyMainTelephoneNumber, lo_RecordPriority)
                            tCommu.description = .CompanyMainTelephoneNumber
                        ElseIf mainphone = 2 Then
                            .CallbackTelephoneNumber = lf_GetMergeVale(tCommu.description, .CallbackTelephoneNumber, lo_RecordPriority)
                            tCommu.description = .CallbackTelephoneNumber
                        ElseIf mainphone = 3 Then
                            .OtherTelephoneNumber = lf_GetMergeVale(tCommu.description, .OtherTelephoneNumber, lo_RecordPriority)
                            tCommu.description = .OtherTelephoneNumber
                        End If
                        mainphone = mainphone + 1

                    Case gCommunicationType.WebSite
                        .BusinessHomePage = lf_GetMergeVale(tCommu.description, .BusinessHomePage, lo_RecordPriority)
                        tCommu.description = .BusinessHomePage

                    Case gCommunicationType.BusinessPhone
                        .BusinessTelephoneNumber = lf_GetMergeVale(tCommu.description, .BusinessTelephoneNumber, lo_RecordPriority)
                        tCommu.description = .BusinessTelephoneNumber
                End Select
            Next
        End With
        ' if it is update Then from outlook, then look for other communcicaiton items then sync those items
        If isupdate Then
            ' When updating, every Outlook communication value whose text is not already on this
            ' address is added. Empty values are skipped, and any failure here is ignored.
            Try
                ' The thirteen Outlook values are built with this address's contact and address
                ' ids.
                Dim ltcommu As List(Of Communication) = gf_GetBusinessCommunication(_addr.contact_id, _addr.address_id, _contact)
                ' The check compares description text only, so an Outlook value equal to one
                ' already present under another type is not added.
                Dim nontpCom() As String = (From cm As Communication In _addr.Communication Select cm.description).ToArray

                Dim ltNewCommu As List(Of Communication) = (From ncm As Communication In ltcommu
                                                             Where Not nontpCom.Contains(ncm.description)
                                                             Select ncm).ToList
                For Each ncm As Communication In ltNewCommu
                    If String.IsNullOrEmpty(ncm.description) = False Then
                        _addr.Communication.Add(ncm)
                    End If
                Next
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds the business address of a new database contact from an item, splitting the street at
    ''' the first carriage return. When the street is Nothing, Contains throws, the error is caught
    ''' and both lines stay Nothing. Only this address gets sync_flag 1.
    ''' </summary>
    Protected Shared Function lf_GetAOBusinessAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As Guid) As Address
        Dim oAddr As New Address
        With outlookcontact

            Dim ls_Address1 As String
            Dim ls_Address2 As String

            Try
                Dim lsAddress As String
                lsAddress = .BusinessAddressStreet
                If lsAddress.Contains(vbCr) Then
                    ls_Address1 = lsAddress.Substring(0, lsAddress.IndexOf(vbCr))
                    ls_Address2 = lsAddress.Substring(lsAddress.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    ls_Address1 = .BusinessAddressStreet
                    ls_Address2 = String.Empty
                End If
            Catch ex As Exception
            End Try

            oAddr.create_date = outlookcontact.CreationTime
            oAddr.modify_date = outlookcontact.LastModificationTime
            oAddr.first_name = .FirstName
            oAddr.last_name = .LastName
            oAddr.middle_initial = .MiddleName
            oAddr.salutation = .Title
            oAddr.company_name = .CompanyName
            oAddr.tab_name = "Business"
            oAddr.tab_number = 1
            oAddr.address1 = ls_Address1
            oAddr.address2 = ls_Address2
            oAddr.city = .BusinessAddressCity
            oAddr.country = .BusinessAddressCountry
            oAddr.zip = .BusinessAddressPostalCode
            oAddr.state = .BusinessAddressState
            oAddr.contact_id = contact_id
            oAddr.sync_flag = 1
            ' This replaces any communications the new Address held, and empty Outlook values are
            ' kept as entries.
            oAddr.Communication = gf_GetBusinessCommunication(contact_id, oAddr.address_id, outlookcontact)
        End With

        Return oAddr

    End Function

    ''' <summary>
    ''' Always returns thirteen entries, empty values included. The company main, callback and other
    ''' numbers are all typed as Main_Phone, in the order in which the merge fills them back.
    ''' </summary>
    Public Shared Function gf_GetBusinessCommunication(ByVal contact_id As Guid, ByVal address_id As Guid, ByVal outlookcontact As Outlook.ContactItem) As List(Of Communication)

        Dim ltcommu As New List(Of Communication)
        With outlookcontact
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.Mobile, .MobileTelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.EMail, .Email1Address))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.EMail, .Email2Address))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.EMail, .Email3Address))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.FAX, .BusinessFaxNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.Pager, .PagerNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.BusinessPhone, .BusinessTelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.Main_Phone, .CompanyMainTelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.Main_Phone, .CallbackTelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.WebSite, .BusinessHomePage))
            ' Home phones here belong to the business address. lf_GetAOHomeAddress also reads
            ' HomeTelephoneNumber, typed Main_Phone there, so an import carries it on both
            ' addresses.
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.HomePhone, .HomeTelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.HomePhone, .Home2TelephoneNumber))
            ltcommu.Add(New Communication(contact_id, address_id, gCommunicationType.Main_Phone, .OtherTelephoneNumber))
        End With
        Return ltcommu

    End Function
#End Region
#End Region

#End Region

#Region "From Here the code for new contact management start"

#Region "Initilize Address Detail"
    ''' <summary>
    ''' Builds the home address of a new database contact from the item's home fields, splitting the
    ''' street the same way as the business street. Its three communications are the home fax, the
    ''' home phone typed as Main_Phone and the personal home page, empty values included, and no
    ''' sync_flag is set.
    ''' </summary>
    Protected Shared Function lf_GetAOHomeAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As Guid) As Address
        Dim oAddr As New Address
        With outlookcontact
            Dim ls_Address1 As String
            Dim ls_Address2 As String

            Try
                Dim lsAddress As String
                lsAddress = .HomeAddressStreet
                If lsAddress.Contains(vbCr) Then
                    ls_Address1 = lsAddress.Substring(0, lsAddress.IndexOf(vbCr))
                    ls_Address2 = lsAddress.Substring(lsAddress.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    ls_Address1 = .HomeAddressStreet
                    ls_Address2 = String.Empty
                End If
            Catch ex As Exception

            End Try
            oAddr.first_name = .FirstName
            oAddr.last_name = .LastName
            oAddr.middle_initial = .MiddleName
            oAddr.salutation = .Title
            oAddr.company_name = .CompanyName
            oAddr.tab_name = "Home"
            oAddr.tab_number = 2
            oAddr.address1 = ls_Address1
            oAddr.address2 = ls_Address2
            oAddr.city = .HomeAddressCity
            oAddr.country = .HomeAddressCountry
            oAddr.zip = .HomeAddressPostalCode
            oAddr.state = .HomeAddressState
            oAddr.create_date = outlookcontact.CreationTime
            oAddr.modify_date = outlookcontact.LastModificationTime
            oAddr.contact_id = contact_id
            oAddr.Communication.Add(New Communication(contact_id, oAddr.address_id, gCommunicationType.FAX, .HomeFaxNumber))
            oAddr.Communication.Add(New Communication(contact_id, oAddr.address_id, gCommunicationType.Main_Phone, .HomeTelephoneNumber))
            oAddr.Communication.Add(New Communication(contact_id, oAddr.address_id, gCommunicationType.WebSite, .PersonalHomePage))

        End With

        Return oAddr

    End Function

    ''' <summary>
    ''' Works like lf_GetAOHomeAddress for the other address, with two communications: the other fax
    ''' and the other phone typed as Main_Phone. OtherTelephoneNumber is also the last entry of the
    ''' business list, so an import carries it on both addresses.
    ''' </summary>
    Protected Shared Function lf_GetAOOtherAddress(ByVal outlookcontact As Outlook.ContactItem, ByVal contact_id As Guid) As Address
        Dim oAddr As New Address
        With outlookcontact
            Dim ls_Address1 As String
            Dim ls_Address2 As String

            Try
                Dim lsAddress As String
                lsAddress = .OtherAddressStreet
                If lsAddress.Contains(vbCr) Then
                    ls_Address1 = lsAddress.Substring(0, lsAddress.IndexOf(vbCr))
                    ls_Address2 = lsAddress.Substring(lsAddress.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Else
                    ls_Address1 = .OtherAddressStreet
                    ls_Address2 = String.Empty
                End If
            Catch ex As Exception

            End Try
            oAddr.first_name = .FirstName
            oAddr.last_name = .LastName
            oAddr.middle_initial = .MiddleName
            oAddr.salutation = .Title
            oAddr.company_name = .CompanyName
            oAddr.tab_name = "Other"
            oAddr.tab_number = 3
            oAddr.address1 = ls_Address1
            oAddr.address2 = ls_Address2
            oAddr.city = .OtherAddressCity
            oAddr.country = .OtherAddressCountry
            oAddr.zip = .OtherAddressPostalCode
            oAddr.state = .OtherAddressState
            oAddr.contact_id = contact_id
            oAddr.create_date = outlookcontact.CreationTime
            oAddr.modify_date = outlookcontact.LastModificationTime
            oAddr.Communication.Add(New Communication(contact_id, oAddr.address_id, gCommunicationType.FAX, .OtherFaxNumber))
            oAddr.Communication.Add(New Communication(contact_id, oAddr.address_id, gCommunicationType.Main_Phone, .OtherTelephoneNumber))
        End With

        Return oAddr

    End Function

    ''' <summary>
    ''' Looks up a communication item id in a table where column 1 holds a type name, column 2 an
    ''' integer id and column 3 an integer sort order. The type name is matched against the enum
    ''' member's name without regard to case.
    ''' </summary>
    Protected Shared Function lf_GetCommunicationItemID(ByVal lt_communicationDetail As DataTable, ByVal lo_CommunicationType As gCommunicationType, Optional ByVal li_sortOrder As Integer = 0) As String
        ' A positive li_sortOrder picks the nth match by sort order, counting from 1. Example:
        ' EMail rows (sort 2, id 7) and (sort 1, id 5) with li_sortOrder 2 return "7". With fewer
        ' matches the loop ends and the function returns Nothing.
        If li_sortOrder > 0 Then
            Dim lresult = From t In lt_communicationDetail.AsEnumerable
                          Where t.Field(Of String)(1).ToUpper = lo_CommunicationType.ToString.ToUpper Order By t.Field(Of Integer)(3) Select t
            Dim li_Count As Integer = 1
            For Each tr In lresult
                If li_sortOrder = li_Count Then
                    Return tr.Field(Of Integer)(2).ToString
                End If
                li_Count = li_Count + 1
            Next
        Else
            ' Without a sort order the first match in table order is returned. With no match,
            ' DefaultIfEmpty yields 0 and the result is "0".
            Dim lresult = From t In lt_communicationDetail.AsEnumerable
                          Where t.Field(Of String)(1).ToUpper = lo_CommunicationType.ToString.ToUpper Select t.Field(Of Integer)(2)
            Return lresult.DefaultIfEmpty.First

        End If
    End Function
#End Region

#End Region

End Class
