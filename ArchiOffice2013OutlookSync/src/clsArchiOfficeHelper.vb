Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Text
Imports Microsoft.Office.Interop

''' <summary>
''' Every member is Shared, so callers use the class without creating an instance. Several commands
''' are built by joining caller text or GUID strings into the SQL, while most values go through
''' positional parameters. Where both happen in one statement, only the ? markers count toward the
''' parameter order.
''' </summary>
Public Class clsArchiOfficeHelper
    Inherits clsAOGeneral
    ''' <summary>
    ''' Class-wide command slot that only gf_GetDataTable assigns and reads. Every other method
    ''' works on a local command obtained from gf_GetCommand.
    ''' </summary>
    Private Shared _cmd As OleDbCommand

#Region "Sql "
    ''' <summary>
    ''' One positional marker for the modification cutoff. Rows whose modify_date is NULL also
    ''' qualify, so a sync-flagged contact that was never stamped is returned whatever the cutoff.
    ''' </summary>
    Public Shared ls_allcontactSQL As String = "select * from contact where clc_flag_sync=1 and (modify_date>=? or modify_date is null ) "

    Public Shared ls_contactAddressSQL As String = "select * from [address] where contact_id=@id"
    ''' <summary>
    ''' Project and the per-user event sync table are outer-joined, so an event with no project or
    ''' no sync row still comes back, with NULLs in those columns. The only marker is the
    ''' modify_date cutoff, and only events flagged clc_flag_outlook=1 qualify.
    ''' </summary>
    Public Shared ls_alleventsSQL As String = "SELECT * FROM event e left outer join project p on e.project_id = p.project_id   left outer join user_sync_event use on e.event_id=use.event_id where e.clc_flag_outlook=1 and e.modify_date>= ? "
    Public Shared ls_allemailsSQL As String = "SELECT * FROM Email order by email_id"
    ''' <summary>
    ''' This query and the two below take the event type as their single marker. They differ only in
    ''' the ol_event_id test: any value here, NULL only next, and non-NULL only after that.
    ''' </summary>
    Public Shared ls_alleventsby_eventtypeSQL As String = "select * from event e where event_type_id=?"
    Public Shared ls_neweventsby_eventtypeSQL As String = "select * from [event] where ol_event_id is null and event_type_id=?"
    Public Shared ls_outlookeventsby_eventtypeSQL As String = "select * from [event] where ol_event_id is not null and event_type_id=?"
    ''' <summary>
    ''' Two markers, bound in the order contact id then tab number.
    ''' </summary>
    Public Shared gs_contactbusinessaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND tab_number = ?"
    ''' <summary>
    ''' Same address lookup as above, but limited to addresses whose sync_flag is 1.
    ''' gf_GetContactSyncAddress binds the contact id as its single value.
    ''' </summary>
    Public Shared gs_contactSyncaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND sync_flag = 1"
    ''' <summary>
    ''' The two inner joins drop any address that has no communications, and any communication whose
    ''' type row is missing. The type description comes back unaliased, next to the communication's
    ''' own description, which is aliased as Communicationdesc.
    ''' </summary>
    Public Shared gs_contactbusinessAddressWithDetailSQL As String = "SELECT a.*,c.description as Communicationdesc,pc.description FROM ( address a INNER JOIN communications c ON a.address_id = c.address_id ) INNER JOIN pref_communication_types pc ON c.communication_type_id = pc.communication_type_id where contact_id = @id AND tab_name =@tab"
    ''' <summary>
    ''' The left join keeps communications whose type id has no match, giving them a NULL
    ''' communicationtype. Rows are ordered by sort_order, and communication_id is repeated under
    ''' the alias id.
    ''' </summary>
    Public Shared gs_addressCommunicationDetailSQL As String = "SELECT c.*, pc.description as communicationtype,c.communication_id as id,c.sort_order ,c.system_type_id  FROM communications AS c left JOIN pref_communication_types  pc ON c.communication_type_id = pc.communication_type_id where c.address_id=? order by c.sort_order"
    Public Shared gs_eventAttendeeSQL As String = "SELECT * FROM event_attendee where event_id=?"
    ''' <summary>
    ''' Returns only the current maximum; gf_GetNewContactID adds one to it in code.
    ''' </summary>
    Public Shared ls_NewcontactIDSQL As String = "select max(contact_id) from contact"
    ''' <summary>
    ''' Matches the type by its exact description text and returns the first id column found.
    ''' </summary>
    Public Shared ls_communicationTypeIDSQL As String = "SELECT communication_type_id FROM pref_communication_types where description= ?"

    ''' <summary>
    ''' Fourteen markers come before four literal columns: active and sync set to 1, a fixed billing
    ''' image path, and the sync method text OutLook. After those come the create and modify date
    ''' markers, so values must be bound in exactly that order.
    ''' </summary>
    Public Shared gs_insertnewContactSQL As String = "insert into contact(contact_id,contact_type,contact_name,name_suffix,salutation,first_name,middle_initial,last_name,clc_contact_name_display,company_name,job_title,misc_comments,ol_client_id,clc_primary_communication,clc_flag_active,clc_flag_sync,clc_flag_billing,clc_Sync_Method,create_date,modify_date) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,'media:///checkbox_checked.gif','OutLook',?,?) "
    ''' <summary>
    ''' Five markers, bound in the order contact type, job title, comments, primary communication
    ''' and modify date, with the contact id last because it sits in the WHERE clause.
    ''' </summary>
    Public Shared gs_updateContactSQL As String = "update contact set contact_type=?,job_title=?,misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
    ''' <summary>
    ''' The last marker is an address id used by a subquery that computes the next sort_order: 1
    ''' when the address has no communications yet, otherwise the current maximum plus one. With
    ''' sort orders 1 and 3 present, the new row gets 4.
    ''' </summary>
    Public Shared gs_insertNewCommunicationSQL As String = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order) values(?,?,?,?,?,?,?,?,(select case when max(sort_order) is null then 1 else max(sort_order)+1 end  from communications where address_id=?))"

#End Region

    ''' <summary>
    ''' Returns sync-flagged contacts, chosen by a modification cutoff and by optional id lists that
    ''' are written straight into IN clauses. Which query runs depends on includebothlist first,
    ''' then on whether excludelist is empty, and then on isincludelist.
    ''' </summary>
    Public Shared Function gf_GetContacts(ByVal lastmodifydate As Date?, Optional ByVal excludelist As String = "",
                                          Optional ByVal includelist As String = "", Optional ByVal isexcludelist As Boolean = True,
                                          Optional ByVal isincludelist As Boolean = False, Optional ByVal includebothlist As Boolean = False) As DataTable
        ' A missing cutoff becomes Date.MinValue, so the modify_date>=? test accepts every dated
        ' row.
        If Not lastmodifydate.HasValue Then lastmodifydate = Date.MinValue
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                If Not lastmodifydate.HasValue Then
                    .CommandText = "select distinct * from contact where clc_flag_sync=1  order by contact_id "
                Else
                    ' When both lists are in play, an empty list is replaced with "0" so neither
                    ' IN clause is empty. After the exchanges through the temporary names, each
                    ' list still holds its own value, or "0".
                    If includebothlist Then
                        Dim excludeliststr = If(String.IsNullOrEmpty(includelist.Trim()), "0", includelist)
                        includelist = excludeliststr
                        Dim includeliststr = If(String.IsNullOrEmpty(excludelist.Trim()), "0", excludelist)
                        excludelist = includeliststr

                        ' Contacts named in includelist are unioned with contacts that were
                        ' changed at or after the cutoff, carry no modify_date, or are absent from
                        ' excludelist; distinct then collapses the rows that satisfy both halves.
                        ' Example: include 5 and exclude 5,6 returns 5, returns any contact in
                        ' neither list, and returns 6 only when it changed since the cutoff.
                        .CommandText = "select distinct * from  (select * from contact where clc_flag_sync=1 and contact_id  in ( " & includelist &
                                       " ) union all select * from contact where clc_flag_sync=1 and ((modify_date>=? or modify_date is null )  or contact_id not in ( " & excludelist & " ))) as temp order by contact_id"
                        ' The union has only one marker, in its second half, so exactly one
                        ' parameter is bound.
                        .Parameters.Add(New OleDbParameter()).Value = lastmodifydate

                    ElseIf Not String.IsNullOrEmpty(excludelist) Then
                        ' isincludelist is consulted only when excludelist is non-empty. It then
                        ' returns exactly the listed include ids, ignores the cutoff and binds no
                        ' parameter.
                        If isincludelist Then
                            .CommandText = "select * from contact where clc_flag_sync=1 and contact_id  in ( " & includelist & " )"
                        Else
                            ' Returns contacts changed since the cutoff or undated, plus every
                            ' contact not named in excludelist. A contact named in the list comes
                            ' back only when its own modify_date passes the test.
                            .CommandText = "select * from contact where clc_flag_sync=1 and ((modify_date>=? or modify_date is null )  or contact_id not in ( " &
                                           excludelist & " ))"
                            .Parameters.Add(New OleDbParameter()).Value = lastmodifydate
                        End If
                    Else
                        ' With no exclude list and includebothlist off, the cutoff plays no part,
                        ' and every sync-flagged contact is returned ordered by id.
                        .CommandText = "select * from contact where clc_flag_sync=1  order by contact_id "
                    End If
                End If
                .CommandType = CommandType.Text
            End With
            ' The adapter runs the command once, and Fill adds one row per contact with the
            ' columns inferred from the result set.
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Contact")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Contacts linked to the user through user_sync_contact qualify when any one of three tests
    ''' holds: they appear in outlookchangedrecordids, they changed on or after the cutoff day, or
    ''' they are absent from contactlist.
    ''' </summary>
    Public Shared Function gf_GetContacts(ByVal user_id As Guid, ByVal lastsyncdate As Date, ByVal contactlist As String, ByVal outlookchangedrecordids As String) As DataTable

        ' Each empty list is replaced with the quoted empty GUID, so both IN clauses always hold
        ' one value. Both lists are placed into the SQL text as given, so their items must already
        ' be quoted.
        If String.IsNullOrEmpty(contactlist.Trim()) Then contactlist = "'" & Guid.Empty.ToString & "'"
        If String.IsNullOrEmpty(outlookchangedrecordids.Trim()) Then outlookchangedrecordids = "'" & Guid.Empty.ToString & "'"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                ' The user id is written into the text as a GUID string, and the cutoff is the
                ' only bound value. The explicit column list names every field the caller
                ' receives, and distinct removes identical rows when the join repeats a contact.
                .CommandText =
                    "select distinct contact_name, c.ol_client_id, company_name, c.contact_id, category, c.user_id,  account_number, job_title, clc_primarycommunication, first_name,  last_name, salutation, name_suffix, middle_initial, clc_flag_active, clc_flag_sync, flag_lock, clc_contact_name_display, clc_sync_method,  misc_comments, misc_keywords, misc_referred,  create_date, modify_date, created_by_id, modified_by_id,  contact_type,   clc_primary_communication ,flag_for_search from contact c  inner join user_sync_contact usc on usc.contact_id=c.contact_id where usc.user_id='" & user_id.ToString() & "' and  (c.contact_id   in (" & outlookchangedrecordids & ") or (modify_date>=? or c.contact_id  not in (" & contactlist & ")))  order by c.contact_id "

                .CommandType = CommandType.Text

                ' .Date drops the time of day, so a cutoff at 14:30 admits every contact modified
                ' since midnight of that day.
                .Parameters.Add(New OleDbParameter()).Value = lastsyncdate.Date
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Contact")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns the id of the first contact whose stored first and last names, trimmed on both
    ''' sides, equal the arguments.
    ''' </summary>
    Public Shared Function gf_GetContactsIDbyFirstnamelastName(ByVal firstName As String, ByVal lastname As String) As Guid
        ' Both names are required: a missing one returns Guid.Empty without touching the database.
        If String.IsNullOrEmpty(firstName) OrElse String.IsNullOrEmpty(lastname) Then Return Guid.Empty
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select contact_id from contact where rtrim(ltrim(first_name))=? and rtrim(ltrim(last_name))=?  "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = firstName
                .Parameters.Add(New OleDbParameter()).Value = lastname
            End With
            Dim miD = Guid.Empty
            ' ExecuteScalar gives Nothing when no row matches. A NULL id becomes empty text that
            ' TryParse rejects, so both cases leave miD at Guid.Empty.
            Dim objectID = cmd.ExecuteScalar()
            If objectID IsNot Nothing Then
                Guid.TryParse(objectID.ToString, miD)
            End If
            Return miD
        End If
    End Function

    ''' <summary>
    ''' Finds the folder document titled Emails, in any letter case, that is linked to the project
    ''' through document_project. The project id is written into the text, and with several matches
    ''' ExecuteScalar returns the first row's id.
    ''' </summary>
    Public Shared Function gf_GetDocumentParentID(ByVal projectID As Guid, olclientid As Integer) As Guid
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select d.document_id from document d inner join document_project dp on dp.document_id=d.document_id  where upper(title) = 'EMAILS'  and is_folder=1 and dp.project_id='" & projectID.ToString() & "'"
                .CommandType = CommandType.Text
            End With
            Dim miD = Guid.Empty
            Dim objectID = cmd.ExecuteScalar()
            If objectID IsNot Nothing Then
                Guid.TryParse(objectID.ToString, miD)
            End If
            Return miD
        End If
    End Function

    Public Shared Function gf_GetAddressByContact(ByVal _contactid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = ls_contactAddressSQL
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter("@id", OleDbType.Integer)
            param.Value = _contactid
            cmd.Parameters.Add(param)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_ContactAddress")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Maps a preference-type name to a value-list id, CUSTOMCHECKBOX to 20 and ADDRESSTYPE to 19,
    ''' and returns that list's rows in sort_order. Any other name leaves the id at 0. The match
    ''' ignores letter case because the name is upper-cased, and prefType must not be Nothing
    ''' because ToUpper is called on it.
    ''' </summary>
    Public Shared Function gf_GetContactPrefrenceValues(ByVal prefType As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim prefvalueids As Short = 0
            Select Case prefType.ToUpper
                Case "CUSTOMCHECKBOX"
                    prefvalueids = 20
                Case "ADDRESSTYPE"
                    prefvalueids = 19
            End Select
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "Select * FROM [value_lists_values] WHERE vl_id=" & prefvalueids.ToString & " order by sort_order"
                .CommandType = CommandType.Text
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("userPref")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Follows the user's user_sync_options_id from user_table to the options row and returns its
    ''' columns. A user with no options id, or an unknown user, yields an empty table.
    ''' </summary>
    Public Shared Function gf_GetUser_EmailSyncOption(ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select us.* from user_sync_options us inner join [user_table] u on u.user_sync_options_id=us.user_sync_options_id  where u.user_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = user_id
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Eamil_sync")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Runs caller-built SQL on the class-wide _cmd and returns the rows. The table name defaults
    ''' to TempTable when none is given.
    ''' </summary>
    Public Shared Function gf_GetDataTable(ByVal sSQL As String, Optional ByVal tablename As String = "") As DataTable
        If gf_OpenArchiOfficeConnection() Then
            _cmd = gf_GetCommand()
            ' Cleared so that values bound on this command object by an earlier use are not sent
            ' along with the new text.
            _cmd.Parameters.Clear()
            With _cmd
                .CommandText = sSQL
                .CommandType = CommandType.Text
            End With
            Dim da As New OleDbDataAdapter(_cmd)
            If String.IsNullOrEmpty(tablename) Then tablename = "TempTable"
            Dim dt As New DataTable(tablename)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Any exception is swallowed and Nothing is returned. ExecuteScalar also gives Nothing when no
    ''' rows come back, so callers cannot tell a failure from an empty result.
    ''' </summary>
    Public Shared Function gf_ExecuteScalar(ByVal sSQL As String) As Object
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText = sSQL
                    .CommandType = CommandType.Text
                End With
                Return cmd.ExecuteScalar
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of rows affected, or 0 on any exception. A failed statement therefore
    ''' looks the same as one that matched no rows.
    ''' </summary>
    Public Shared Function gf_ExecuteNonQuery(ByVal sSQL As String) As Integer
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText = sSQL
                    .CommandType = CommandType.Text
                End With
                Return cmd.ExecuteNonQuery
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' get all sync address by contact id
    ''' </summary>
    ''' <param name="_contactid">contact id</param>
    ''' <returns>datatable of sync address</returns>
    ''' <remarks>get all address</remarks>
    Public Shared Function gf_GetContactSyncAddress(ByVal _contactid As Guid) As DataTable
        ' Only the contact's addresses with sync_flag=1 come back. The single unnamed parameter
        ' carries the contact GUID into gs_contactSyncaddressSQL.
        If gf_OpenArchiOfficeConnection() Then

            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = gs_contactSyncaddressSQL
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter
            param.Value = _contactid
            cmd.Parameters.Add(param)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_ContactAddress")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Finds emails synced under the given Outlook id whose document is linked to any contact of
    ''' the company. The company name is upper-cased in SQL and in code, so letter case does not
    ''' matter.
    ''' </summary>
    Public Shared Function gf_GetCompanyEmailInfo(ByVal companyName As String, ByVal outlookid As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select distinct e.email_id,e.document_id from user_sync_email se inner join email e on e.email_id=se.email_id inner join document_contact dc on dc.document_id=e.document_id inner join contact c on c.contact_id=dc.contact_id where upper(company_name)=? and sync_id_outlook=? "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = companyName.ToUpper()
                .Parameters.Add(New OleDbParameter()).Value = outlookid
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("projectInfo")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The key column is chosen from the upper-cased table name: contact_id, event_id, or email_id
    ''' for any other table. The user id is written into the text, and the returned DataTable is
    ''' named after the upper-cased table name.
    ''' </summary>
    Public Shared Function gf_GetSyncedRecords(ByVal tablename As String, ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            tablename = tablename.ToUpper
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select distinct user_id," &
                               If(tablename = "user_sync_contact".ToUpper, "contact_id", If(tablename = "user_sync_event".ToUpper, "event_id", "email_id")) &
                               " ,sync_id_outlook from  " & tablename & " where user_id='" & user_id.ToString() & "'"
                .CommandType = CommandType.Text
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable(tablename)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Unlike gf_GetSyncedRecords, the table name is compared without changing case. Only the exact
    ''' lowercase names select contact_id or event_id, and any other spelling falls back to
    ''' email_id.
    ''' </summary>
    Public Shared Function gf_GetOutlookEntryID(ByVal _itemid As Object, ByVal tablename As String) As String
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select sync_id_outlook from  " & tablename & " where " &
                               If(tablename = "user_sync_contact", "contact_id",
                                  If(tablename = "user_sync_event", "event_id", "email_id")) &
                               " =? and sync_id_outlook is not null"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = _itemid
            End With
            Dim outlookid = cmd.ExecuteScalar()
            ' A missing row yields an empty string. NULL ids cannot arrive, because the query
            ' already filters them out.
            Return If(outlookid Is Nothing, String.Empty, outlookid.ToString)
        End If
    End Function

    ''' <summary>
    ''' Returns the project id and its folder joined by a colon, with '0' in place of a NULL folder,
    ''' so a project without a folder yields its id followed by ':0'. An empty project number, or no
    ''' matching project, gives an empty string.
    ''' </summary>
    Public Shared Function gf_GetProjectIDPlusFolder(ByVal projectnumber As String) As String
        If String.IsNullOrEmpty(projectnumber) Then Return String.Empty
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select convert(varchar,project_id)+':'+isnull(folder,'0')  from project where project_number=? "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = projectnumber
            End With
            Dim outlookid = cmd.ExecuteScalar()
            If outlookid Is Nothing Then Return String.Empty
            Return If(String.IsNullOrEmpty(outlookid.ToString), String.Empty, outlookid.ToString)
        End If
    End Function

    ''' <summary>
    ''' Returns address rows joined to each communication and its type, for one contact and one tab
    ''' name. Both parameters are created with names and explicit OleDb types and are added in the
    ''' order id, then tab.
    ''' </summary>
    Public Shared Function gf_GetAddressWithCommunicationDetailByContact(ByVal _contactid As Integer,
                                                                         ByVal _addresstype As String) _
                                                                         As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = gs_contactbusinessAddressWithDetailSQL
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter("@id", OleDbType.Integer)
            param.Value = _contactid
            Dim param1 As New OleDbParameter("@tab", OleDbType.VarChar)
            param1.Value = _addresstype
            cmd.Parameters.Add(param)
            cmd.Parameters.Add(param1)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_ContactAddressWithCommunicatio")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' ItemImage comes from a correlated subquery that takes one matching type row. A communication
    ''' whose type is missing therefore still appears, with a NULL image, whereas the inner-joined
    ''' gs_contactbusinessAddressWithDetailSQL would drop it.
    ''' </summary>
    Public Shared Function gf_GetCommunicationDetailByAddress(ByVal _addressid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "SELECT c.*, c.communication_id as id,c.sort_order ,(select top(1) item_image from pref_communication_types pc where c.communication_type_id = pc.communication_type_id) as ItemImage   FROM communications AS c    where c.address_id=? order by c.sort_order"
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter
            param.Value = _addressid
            cmd.Parameters.Add(param)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_AddressCommunicatioDetail")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns the user's synced events, with project number, name and id from the outer-joined
    ''' project, plus the Outlook id and search flag from that user's user_sync_event row.
    ''' </summary>
    Public Shared Function gf_GetEvents(ByVal LastModificationDate As Date?, ByVal user_id As Guid,
                                         Optional ByVal lstevent_id As String = "",
                                         Optional ByVal mustincludelist As String = "") As DataTable
        ' Both empty lists become "0", so the two IN clauses stay valid.
        If String.IsNullOrEmpty(lstevent_id.Trim()) Then lstevent_id = "0"
        If String.IsNullOrEmpty(mustincludelist.Trim()) Then mustincludelist = "0"
        ' When no must-include list is given, any supplied cutoff is replaced by ten years before
        ' now. The caller's date takes effect only when must-include ids are passed.
        If mustincludelist = "0" Then
            LastModificationDate = Date.Now.AddYears(-10)
        End If
        If gf_OpenArchiOfficeConnection() Then
            ' A null cutoff gets the same ten-year default. This branch can fire only when
            ' mustincludelist was non-empty, since the earlier branch already set a value
            ' otherwise.
            If Not LastModificationDate.HasValue Then
                LastModificationDate = Date.Now.AddYears(-10)
            End If
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                ' An event the user syncs qualifies when it is absent from lstevent_id, was
                ' modified at or after the cutoff, or is listed in mustincludelist. The user id is
                ' written into the text, and the cutoff is the single bound value.
                .CommandText =
                    "SELECT distinct e.*,p.project_number ,p.project_name ,p.project_id,s.sync_id_outlook,s.flag_for_search FROM event e left outer join project p on e.project_id = p.project_id inner  join user_sync_event s on s.event_id=e.event_id where s.user_id='" &
                    user_id.ToString() & "' and" & _
                    " ( (e.event_id not in (" & lstevent_id &
                    ") or  e.modify_date>= ? )  or e.event_id in (" & mustincludelist & "))"
                .CommandType = CommandType.Text

                .Parameters.Add(New OleDbParameter()).Value = LastModificationDate.Value
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Events")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Loads the recurrence pattern row; the recurrence id is written into the SQL as a GUID
    ''' string, so no parameters are bound.
    ''' </summary>
    Public Shared Function gf_GetEventRecurrence(ByVal Rec_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select * from event_recurrence where event_recurrence_id = '" & Rec_id.ToString() & "'"
                .CommandType = CommandType.Text
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_event_recurrence")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns Date.MinValue when no row exists, when the stored value is NULL, or when its text
    ''' does not parse as a date; otherwise the parsed modify_date is returned.
    ''' </summary>
    Public Shared Function gf_GetRecurrencePatternLastModifyDate(ByVal Rec_id As Guid) As Date
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select modify_date from event_recurrence where event_recurrence_id = '" & Rec_id.ToString() & "'"
                .CommandType = CommandType.Text
            End With
            Dim mod_date As Date = Date.MinValue
            Dim objectvalue As Object = cmd.ExecuteScalar()
            Return If(objectvalue Is Nothing OrElse String.IsNullOrEmpty(objectvalue.ToString), mod_date, If(Date.TryParse(objectvalue, mod_date), mod_date, mod_date))
        End If
    End Function

    ''' <summary>
    ''' Returns every value of one column as text, in a column named id and ordered by the raw
    ''' column. The table and column names are placed directly into the SQL, so they must be real
    ''' identifiers.
    ''' </summary>
    Public Shared Function gf_GetAllIDOfTable(ByVal tablename As String, ByVal columnname As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select convert(varchar(10)," & columnname & ") as  id from " & tablename & " order by " &
                               columnname
                .CommandType = CommandType.Text
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Events")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns every email modified on or after lastsyncdate, plus every email whose id is not in
    ''' the list. An empty list becomes "0", so the IN clause stays valid.
    ''' </summary>
    Public Shared Function gf_GetAllEmails(ByVal lastsyncdate As Date, ByVal emailidslist As String) As DataTable
        If String.IsNullOrEmpty(emailidslist.Trim()) Then emailidslist = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "SELECT * FROM Email where modify_date>=? or email_id not in ( " & emailidslist & " ) order by email_id"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = lastsyncdate
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Emails")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Reads the largest contact_id inside the caller's transaction, so the read takes part in that
    ''' transaction's locks and ordering.
    ''' </summary>
    Public Shared Function gf_GetNewContactID(ByRef _con As OleDbConnection, ByRef _trn As OleDbTransaction) As Long
        Dim cmd As OleDbCommand = gf_GetCommand()
        With cmd
            .CommandText = ls_NewcontactIDSQL
            .CommandType = CommandType.Text
            .Transaction = _trn
        End With
        ' The scalar is converted to Long before one is added, so a maximum of 41 yields 42.
        Return CType(cmd.ExecuteScalar, Long) + 1
    End Function

    ''' <summary>
    ''' Returns the next id for an integer column of any table: the maximum plus one. The table and
    ''' column names are placed directly into the text.
    ''' </summary>
    Public Shared Function gf_GetNewTableID(ByVal lt_tablename As String, ByVal ls_column As String) As Integer
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select max( " & ls_column & " )from " & lt_tablename
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            ' On an empty table MAX returns NULL, which ToString turns into empty text, so 1 is
            ' returned; a maximum of 9 returns 10.
            Dim stringvalue As String = cmd.ExecuteScalar.ToString
            If Not String.IsNullOrEmpty(stringvalue) Then
                Return CType(stringvalue, Integer) + 1
            Else
                Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the first contact whose address matches all five values, after each side is trimmed
    ''' and upper-cased. Both the user_sync_contact columns and the address columns come back in the
    ''' row.
    ''' </summary>
    Public Shared Function gf_GetContactDetail(ByVal firstname As String, ByVal lastname As String,
                                                ByVal companyname As String, ByVal address As String,
                                                ByVal zip As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select top(1) * from contact c inner join address a on c.contact_id=a.contact_id left outer join user_sync_contact us on c.contact_id=us.contact_id where  upper( rtrim( ltrim(a.first_name)))=upper(?)  and upper( rtrim( ltrim(a.last_name))   )=upper(?)  and upper( rtrim( ltrim(a.company_name))  )=upper(?)  and upper( rtrim( ltrim(a.address1)  ))=upper(?)  and upper( rtrim( ltrim(a.zip) ))=upper(?) "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' lf_GetFieldValue turns an empty argument into NULL, and under the default rules
                ' an equality test with NULL is never true. Leaving any of the five values blank
                ' therefore returns no row.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(firstname)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(lastname)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(companyname)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(address)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(zip)
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Contact")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Counts synced emails carrying this Outlook id whose document is linked to the contact.
    ''' Returns 0 when nothing matches, when the result is not numeric, or when any exception
    ''' occurs.
    ''' </summary>
    Public Shared Function gf_IsEmailExists(ByVal contact_id As Guid, ByVal lsoutlookid As String) As Integer
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText =
                        "select count(sync_id_outlook) from document_contact dc inner join email e on dc.document_id=e.document_id   inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.contact_id='" &
                        contact_id.ToString() & "' and sync_id_outlook =?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter()).Value = lsoutlookid
                End With

                Dim result As Object = cmd.ExecuteScalar()
                If result IsNot Nothing AndAlso IsNumeric(result) Then
                    Return CInt(result)
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks up the first event matching the given name and project, returned together with its
    ''' outer-joined user_sync_event row; the description argument is not part of either query.
    ''' </summary>
    Public Shared Function gf_GetEventDetail(ByVal projectNumber As String, ByVal projectname As String,
                                              ByVal eventname As String, ByVal desc As String, ByVal Start As Date,
                                              ByVal eventdate As Date, ByVal Enddate As Date,
                                              Optional ByVal isToDO As Boolean = False) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                ' To-do items match on name and project only. Other events must also match the
                ' start, the end and the event date exactly.
                If (isToDO) Then
                    .CommandText =
                        "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id  where upper(rtrim( ltrim(name) ))=upper(?) and   upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                Else
                    .CommandText =
                       "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id  where upper(rtrim( ltrim(name) ))=upper(?)  and  start_datetime=? and end_datetime=? and event_date =? and upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                End If
                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' Markers are positional, so the three date values are added between the name and
                ' the project values to line up with the non-task SQL. The to-do SQL has only
                ' three markers and skips them.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(eventname)
                If Not isToDO Then
                    .Parameters.Add(New OleDbParameter()).Value = Start
                    .Parameters.Add(New OleDbParameter()).Value = Enddate
                    ' .Date strips the time, so event_date is compared against midnight of that
                    ' day.
                    .Parameters.Add(New OleDbParameter()).Value = eventdate.Date
                End If

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectname)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectNumber)
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Emails")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Counts the events that share a recurrence id; the id is bound as text.
    ''' </summary>
    Public Shared Function gf_GetReccuringCount(ByVal recid As String) As Integer
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select count(*) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = recid.ToString()
            End With

            ' COUNT(*) returns a row even when nothing matches, so the result is "0" rather than
            ' Nothing and converts to 0.
            Dim result As String = cmd.ExecuteScalar.ToString()
            Return If(String.IsNullOrEmpty(result), 0, Convert.ToInt32(result))

        End If
    End Function

    ''' <summary>
    ''' Reads eo_version from the first ol_client row. A NULL version gives an empty string, and any
    ''' exception, including the one raised by calling ToString on Nothing when the table is empty,
    ''' returns "0".
    ''' </summary>
    Public Shared Function gf_GetEOVersion() As String
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText = "select eo_version  from ol_client"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With

                Dim result As String = cmd.ExecuteScalar.ToString()
                Return If(String.IsNullOrEmpty(result), String.Empty, result)

            End If
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' MAX over no matching events still returns one row holding NULL; its text is empty, so
    ''' Date.MinValue is returned.
    ''' </summary>
    Public Shared Function gf_GetReccuringMaxDate(ByVal recid As String) As Date
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select max(event_date) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = recid
            End With
            Dim result As Object = cmd.ExecuteScalar()
            Return If(String.IsNullOrEmpty(result.ToString()), Date.MinValue, Convert.ToDateTime(result))
        End If
    End Function

    ''' <summary>
    ''' The email list is turned into bound parameters by lf_AddInListParameters while the text is
    ''' assembled, so the IN clause holds only markers. Each contact id is also returned as text in
    ''' an id column.
    ''' </summary>
    Public Shared Function gf_GetContactsIDByOnEmailID(ByVal ls_emailid As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select distinct convert(varchar(10),c.contact_id) as id, c.* from contact c inner join address a on c.contact_id=a.contact_id  inner join communications cm  on cm.address_id=a.address_id where cm.description in (" & lf_AddInListParameters(cmd, ls_emailid) & ")"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns the options rows stored directly under the user id, which is written into the text;
    ''' gf_GetUser_EmailSyncOption instead reaches options through user_table.
    ''' </summary>
    Public Shared Function gf_GetUserSyncOption(ByVal user_Id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select * from user_sync_options where user_id='" & user_Id.ToString() & "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The company match ignores letter case because both the stored name and the argument are
    ''' upper-cased. Ids come back as text in an id column, with duplicates removed.
    ''' </summary>
    Public Shared Function gf_GetCompanyContactsIDList(ByVal companyName As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select distinct convert(varchar(50), c.contact_id) as id from contact c where  upper( company_name)=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = companyName.ToUpper()
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' BaseFolder, compared upper-cased, picks the query. Project emails filter by project id,
    ''' contact emails by contact id, and company emails by company name, and in each case id fills
    ''' the single marker.
    ''' </summary>
    Public Shared Function gf_GetEmailSyncOutlookIDs(ByVal BaseFolder As String, ByVal id As String) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()

            With cmd
                Select Case True
                    Case BaseFolder.ToUpper = "Project eMails".ToUpper
                        .CommandText =
                            "select sync_id_outlook from document_project dp inner join email e on dp.document_id=e.document_id inner join user_sync_email se on se.email_id=e.email_id where project_id=?"
                    Case BaseFolder.ToUpper = "Contact eMails".ToUpper
                        .CommandText =
                            "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id   inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.contact_id=?"
                    Case BaseFolder.ToUpper = "Company eMails".ToUpper
                        .CommandText =
                            "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id   inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.company_name=?"
                End Select
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = id
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The parameter's name is only a label: OLE DB binds it to the one ? in
    ''' ls_alleventsby_eventtypeSQL by position.
    ''' </summary>
    Public Shared Function gf_GetAllEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = ls_alleventsby_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter("@event_typeid", OleDbType.Integer)
            param.Value = _eventtypeid
            cmd.Parameters.Add(param)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Events")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Same as gf_GetAllEventsByEventType, but limited to events whose ol_event_id is NULL.
    ''' </summary>
    Public Shared Function gf_GetNewEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = ls_neweventsby_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            Dim param As New OleDbParameter("@event_typeid", OleDbType.Integer)
            param.Value = _eventtypeid
            cmd.Parameters.Add(param)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Events")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns communications of system type 4 that have a description, for every contact listed as
    ''' an attendee of the event; distinct removes identical rows.
    ''' </summary>
    Public Shared Function gf_GetEventAttendees(ByVal ls_eventid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select distinct * from communications where  description is not null and system_type_id=4 and contact_id in (select distinct contact_id from event_attendee where event_id=?)"
                .CommandType = CommandType.Text
            End With
            cmd.Parameters.Add(New OleDbParameter()).Value = ls_eventid
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_EventAttendee")
            da.Fill(dt)
            Return dt
        End If
    End Function

#Region "Update Statement"

    ''' <summary>
    ''' Inserts one contact with the active and sync flags set and the sync method fixed to OutLook.
    ''' The stored contact_name is assembled from the first, last and middle names rather than
    ''' passed in.
    ''' </summary>
    Public Shared Sub gf_CreaterContact(ByVal li_contact_id As Guid, ByVal ls_contact_type As String,
                                        ByVal ls_name_suffix As String,
                                        ByVal ls_salutation As String, ByVal ls_firstname As String,
                                        ByVal ls_middle_name As String,
                                        ByVal ls_last_name As String, ByVal ls_display As String,
                                        ByVal ls_company_name As String,
                                        ByVal ls_job_title As String, ByVal ls_ol_contact_id As String,
                                        ByVal ls_comments As String,
                                        ByVal ls_clc_primary_communication As String, ByVal lo_createdate As Date,
                                        ByVal lo_modifydate As Date)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = gs_insertnewContactSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            cmd.Parameters.Add(New OleDbParameter()).Value = li_contact_id
            cmd.Parameters.Add(New OleDbParameter()).Value = ls_contact_type
            ' The name is built as first, last and middle separated by spaces, then cut to 99
            ' characters, so Ann, Lee and B give "Ann Lee B". Because of the spaces the text is
            ' never empty, so it is never stored as NULL.
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_firstname & " " & ls_last_name & " " &
                                                                              ls_middle_name, 99)
            ' Every text value goes through lf_GetFieldValue with its column's cap, such as 5 for
            ' the suffix and 49 for the salutation, and empty values are stored as NULL.
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_name_suffix, 5)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_salutation, 49)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_firstname, 49)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_middle_name, 5)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_last_name, 49)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_display, 99)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_company_name, 49)
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_job_title, 49)

            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_comments, 2999)
            ' ol_client_id takes the global client id, not a caller argument.
            cmd.Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_clc_primary_communication, 49)
            ' The two date markers follow the four literal columns in VALUES, so they are bound
            ' last, creation date first.
            cmd.Parameters.Add(New OleDbParameter()).Value = lo_createdate
            cmd.Parameters.Add(New OleDbParameter()).Value = lo_modifydate
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a user_sync_contact row with flag_for_search set to 1 and the global client id. The
    ''' three ids are bound as Long values in the column order.
    ''' </summary>
    Public Shared Sub gf_CreaterUserSyncContact(ByVal user_sync_contact_id As Long, ByVal user_id As Long,
                                                ByVal contact_id As Long)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values(?,?,?,1,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            cmd.Parameters.Add(New OleDbParameter()).Value = user_sync_contact_id
            cmd.Parameters.Add(New OleDbParameter()).Value = user_id
            cmd.Parameters.Add(New OleDbParameter()).Value = contact_id
            cmd.Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Records the Outlook entry id for a database item. It first updates the existing sync row
    ''' and, when no row was changed, inserts a new one.
    ''' </summary>
    Public Shared Sub gf_CreateorUpdatUserSyncEntry(ByVal user_id As Guid, ByVal column_id As Object,
                                                    ByVal ol_client_id As Long,
                                                    ByVal sync_id_outlook As String, ByVal tablename As String,
                                                    Optional ByVal isevent As Boolean = False)
        If gf_OpenArchiOfficeConnection() Then
            ' The key column is contact_id for user_sync_contact, event_id for user_sync_event,
            ' and email_id for any other name; this comparison is case-sensitive.
            Dim secolumnname As String =
                    If(tablename = "user_sync_contact", "contact_id",
                       If(tablename = "user_sync_event", "event_id", "email_id"))

            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                ' The update matches the key column and the global user id, which is written into
                ' the text. The Outlook id is the first marker and the key the second.
                Dim commandtext = "update " & tablename & " set sync_id_outlook=? where " & secolumnname & " =? and " & _
                                  "user_id='" & GlobalUserID.ToString() & "'"
                .CommandText = commandtext

                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter()).Value = sync_id_outlook
            ' Event keys are bound as Long and all other keys as Guid, so column_id must convert
            ' to that type or the conversion throws.
            If isevent Then
                cmd.Parameters.Add(New OleDbParameter()).Value = CLng(column_id)
            Else
                cmd.Parameters.Add(New OleDbParameter()).Value = CType(column_id, Guid)
            End If

            ' Zero updated rows means no sync row exists yet, so a new one is inserted with a
            ' freshly generated GUID as its key.
            If Not cmd.ExecuteNonQuery() > 0 Then
                With cmd
                    ' Here the table name is matched ignoring case. Contact and event rows get
                    ' flag_for_search=1, while email rows leave that column out.
                    If (tablename.ToUpper = "user_sync_contact".ToUpper) Then
                        .CommandText = "insert into " & tablename & " ( " & tablename & "_id,user_id," & secolumnname & ",ol_client_id,sync_id_outlook,flag_for_search) values('" &
                                       Guid.NewGuid.ToString & "',?,?,?,?,1)"
                    ElseIf (tablename.ToUpper = "user_sync_email".ToUpper) Then
                        .CommandText = "insert into " & tablename & " ( " & tablename & "_id,user_id," & secolumnname & ",ol_client_id,sync_id_outlook) values('" &
                                       Guid.NewGuid.ToString & "',?,?,?,?)"
                    ElseIf (tablename.ToUpper = "user_sync_event".ToUpper) Then
                        .CommandText = "insert into " & tablename & " ( " & tablename & "_id,user_id," & secolumnname &
                                       ",ol_client_id,sync_id_outlook,flag_for_search) values('" &
                                       Guid.NewGuid.ToString & "',?,?,?,?,1)"
                    End If
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With
                ' The update's two values are cleared before the four insert values are bound in
                ' column order: user, key, client id, then Outlook id.
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New OleDbParameter()).Value = user_id
                ' column_id is bound exactly as passed, without the Long or Guid conversion
                ' applied in the update.
                cmd.Parameters.Add(New OleDbParameter()).Value = column_id
                cmd.Parameters.Add(New OleDbParameter()).Value = ol_client_id
                cmd.Parameters.Add(New OleDbParameter()).Value = sync_id_outlook
                cmd.ExecuteNonQuery()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports whether the user already has a sync row with this Outlook id whose parent record
    ''' still exists.
    ''' </summary>
    Public Shared Function gf_CheckUserSyncEntry(ByVal user_id As Guid, ByVal sync_id_outlook As String,
                                                  ByVal tablename As String,
                                                  ByVal parenttable As String) As Boolean
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim secolumnname As String =
                       If(tablename = "user_sync_contact", "contact_id",
                          If(tablename = "user_sync_event", "event_id", "email_id"))
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    ' The join relies on both tables carrying a column named after the parent
                    ' table plus _id. For example, parenttable contact joins contact.contact_id to
                    ' user_sync_contact.contact_id.
                    .CommandText =
                        "select count(*) from  " & tablename & " inner join " & parenttable & " on " & parenttable & "." & _
                        parenttable & "_id=" & tablename & "." & parenttable & "_id" & _
                        " where   sync_id_outlook=? and " & tablename & ".user_id='" & user_id.ToString() & "'"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With
                cmd.Parameters.Add(New OleDbParameter()).Value = sync_id_outlook
                Dim objectresult As Object = cmd.ExecuteScalar()
                ' True only for a numeric count above zero. NULL, a missing row or any exception
                ' yields False.
                If objectresult IsNot Nothing AndAlso Not objectresult Is DBNull.Value Then
                    If IsNumeric(objectresult.ToString()) AndAlso Integer.Parse(objectresult.ToString()) > 0 Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a user_contact link and returns the affected-row count, 1 on success. The client id
    ''' column is filled from GlobalOlClientID.
    ''' </summary>
    Public Shared Function gf_CreateUserContact(ByVal user_contact_id As Guid, ByVal user_id As Guid,
                                                 ByVal contact_id As Guid, ByVal ol_client_id As Integer) As Integer

        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into user_contact ( user_contact_id,user_id ,contact_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            cmd.Parameters.Add(New OleDbParameter()).Value = user_contact_id
            cmd.Parameters.Add(New OleDbParameter()).Value = user_id
            cmd.Parameters.Add(New OleDbParameter()).Value = contact_id
            cmd.Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
            Dim responsevalue As Integer = cmd.ExecuteNonQuery()
            Return responsevalue
        End If
    End Function

    Public Shared Sub gf_UpdateContactByID(ByVal ls_contact_type As String,
                                           ByVal ls_name_suffix As String, ByVal ls_salutation As String,
                                           ByVal ls_firstname As String,
                                           ByVal ls_middle_name As String, ByVal ls_last_name As String,
                                           ByVal ls_display As String,
                                           ByVal ls_company_name As String, ByVal ls_job_title As String,
                                           ByVal ls_contact_id As String,
                                           ByVal ls_comments As String, ByVal ld_lastmodificationdate As Date, Optional ByVal ls_primarycom As String = "")

        ' Writes only misc_comments, capped at 2990 characters, clc_primary_communication and
        ' modify_date, for the contact whose id is bound last.
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "update contact set misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_comments, 2990)
            ' A cap of 0 makes lf_GetFieldValue skip truncation, so the primary communication is
            ' stored at full length, or as NULL when empty.
            cmd.Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_primarycom, 0)
            cmd.Parameters.Add(New OleDbParameter()).Value = Convert.ToDateTime(ld_lastmodificationdate)
            cmd.Parameters.Add(New OleDbParameter()).Value = ls_contact_id
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every email column from the arguments. Address lists are capped at 999 characters,
    ''' the sender at 99, the subject at 199 and the status at 299, while both bodies and the path
    ''' are stored whole. The email id is the final marker.
    ''' </summary>
    Public Shared Sub gf_UpdateEmailByID(ByVal li_ID As Guid, ByVal ls_Bcc As String, ByVal ls_CC As String,
                                         ByVal ls_From As String, ByVal ls_Subject As String,
                                         ByVal ls_textBody As String,
                                         ByVal ls_To As String, ByVal ls_htmlbody As String, ByVal ls_status As String,
                                         ByVal ld_modify_date As Date, Optional ByVal path As String = "")
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "update email set email_bcc = ?, email_cc = ? , email_from = ? , email_subject = ?,email_text_body = ?,email_to = ?,email_html_body=? ,email_status=? ,modify_date=?, email_path=? where email_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_Bcc, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_CC, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_From, 99)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_Subject, 199)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_textBody)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_To, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_htmlbody)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_status, 299)
                .Parameters.Add(New OleDbParameter()).Value = ld_modify_date
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(path)
                .Parameters.Add(New OleDbParameter()).Value = li_ID
            End With

            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' create_date and document_date are both set from the row's current modify_date, because every
    ''' right-hand side in the SET list reads the row as it was before the update.
    ''' </summary>
    Public Shared Sub gf_UpdateDocumentDescByID(ByVal li_ID As Guid, ByVal ls_title As String, ByVal ls_desc As String)

        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "update document set description = ?, title = ?,create_date=modify_date,document_date=modify_date  where document_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_desc)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_title)
                .Parameters.Add(New OleDbParameter()).Value = li_ID
                .ExecuteNonQuery()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Inserts one address with 18 bound values in column order, capping each text field, for
    ''' example 54 characters for each address line and 15 for the zip.
    ''' </summary>
    Public Shared Sub gf_CreateContactAddress(ByVal li_address_id As Guid, ByVal li_contact_id As Guid,
                                              ByVal ls_salutation As String,
                                              ByVal ls_first_name As String, ByVal ls_middle_initial As String,
                                              ByVal ls_last_name As String,
                                              ByVal ls_company_name As String, ByVal ls_address1 As String,
                                              ByVal ls_address2 As String,
                                              ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String,
                                              ByVal ls_country As String, ByVal ls_tabname As String,
                                              ByVal li_tabno As Integer, ByVal ls_syncflag As Integer,
                                              ByVal ls_mailing_flag As Boolean)

        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into  address (address_id,contact_id,salutation,first_name,middle_initial,last_name,company_name,address1,address2,city,zip,state,country,tab_name,tab_number,sync_flag,mailing_flag," &
                    "ol_client_id) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_address_id
                .Parameters.Add(New OleDbParameter()).Value = li_contact_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_salutation, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_first_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_middle_initial, 5)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_last_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_company_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_address1, 54)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_address2, 54)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_city, 28)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_zip, 15)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_state, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_country, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_tabname, 15)
                .Parameters.Add(New OleDbParameter()).Value = li_tabno
                .Parameters.Add(New OleDbParameter()).Value = ls_syncflag
                ' The Boolean mailing flag is stored as 1 or 0.
                .Parameters.Add(New OleDbParameter()).Value = If(ls_mailing_flag, 1, 0)
                .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID

            End With

            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Updates an address by integer id with no length caps, leaving address2 untouched.
    ''' </summary>
    Public Shared Sub gf_UpdateAddress(ByVal li_address_id As Integer, ByVal ls_salutation As String,
                                       ByVal ls_first_name As String, ByVal ls_middle_initial As String,
                                       ByVal ls_last_name As String,
                                       ByVal ls_company_name As String, ByVal ls_address1 As String,
                                       ByVal ls_city As String,
                                       ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String)

        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "update   address set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,city=?,zip=?,state=?,country=? where address_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_salutation)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_first_name)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_middle_initial)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_last_name)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_company_name)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_address1)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_city)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_zip)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_state)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_country)
                .Parameters.Add(New OleDbParameter()).Value = li_address_id

            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' syncType, upper-cased, picks the column to write: CONTACT, EVENT or EMAIL map to
    ''' last_sync_contacts, last_sync_events and last_sync_emails.
    ''' </summary>
    Public Shared Sub gf_UpdateSyncDate(ByVal userid As Guid, ByVal syncType As String, ByVal syncdate As DateTime)
        If gf_OpenArchiOfficeConnection() Then
            Dim FieldName As String
            Select Case syncType.ToUpper
                Case "CONTACT"
                    FieldName = "last_sync_contacts"
                Case "EVENT"
                    FieldName = "last_sync_events"
                Case "EMAIL"
                    FieldName = "last_sync_emails"
            End Select
            Dim cmd As OleDbCommand = gf_GetCommand()
            cmd.CommandText = "update user_sync_options set " & FieldName &
                              "=? where user_sync_options_id=(select top(1) user_sync_options_id from [user_table] u where u.user_id='" & userid.ToString() & "')"

            ' Updates the user_sync_options row whose user_id matches; the sync date is the only
            ' bound value.
            cmd.CommandText = "update user_sync_options set " & FieldName &
                             "=?  where user_id='" & userid.ToString() & "'"
            cmd.CommandType = CommandType.Text
            cmd.Transaction = Nothing
            cmd.Parameters.Add(New OleDbParameter()).Value = syncdate
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored sync date for CONTACT, EVENT or EMAIL, read from every options row of the
    ''' user.
    ''' </summary>
    Public Shared Function gf_GetSyncDate(ByVal userid As Guid, ByVal syncType As String) As DateTime
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            Dim FieldName As String
            Select Case syncType.ToUpper
                Case "CONTACT"
                    FieldName = "last_sync_contacts"
                Case "EVENT"
                    FieldName = "last_sync_events"
                Case "EMAIL"
                    FieldName = "last_sync_emails"
            End Select
            With cmd
                .CommandText = "select " & FieldName & " from  user_sync_options where user_id='" & userid.ToString() & "'"

                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' The floor is five years before now. A stored date later than that is returned; an
            ' older or missing one yields the floor; and with several rows the latest date wins.
            Dim latesyncDate As Date = Now.AddYears(-5)
            Dim synctable As Date = Date.MinValue
            synctable = synctable.AddYears(50)
            Dim o As Object
            For Each o In dt.Rows
                If Not o(FieldName) Is DBNull.Value AndAlso
                   Not o(FieldName) Is Nothing Then
                    ' TryParse receives the field converted to text, and values that do not parse
                    ' are ignored.
                    If Date.TryParse(o(FieldName), synctable) Then
                        If synctable > latesyncDate Then latesyncDate = synctable
                    End If

                End If
            Next
            Return latesyncDate
        End If
    End Function

    ''' <summary>
    ''' Updates a full address by GUID. A multi-line first line is split across address1 and
    ''' address2 before the values are bound.
    ''' </summary>
    Public Shared Sub gf_UpdateContactAddress(ByVal li_address_id As Guid, ByVal ls_salutation As String,
                                              ByVal ls_first_name As String, ByVal ls_middle_initial As String,
                                              ByVal ls_last_name As String,
                                              ByVal ls_company_name As String, ByVal ls_address1 As String,
                                              ByVal ls_address2 As String,
                                              ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String,
                                              ByVal ls_country As String)

        If gf_OpenArchiOfficeConnection() Then
            Dim ls_ad1 As String
            Dim ls_ad2 As String
            Try

                Select Case True
                    ' A carriage return in address1 splits it: the text before it becomes
                    ' address1, and the rest, stripped of leading CR and LF, replaces address2.
                    ' "Line A" CR LF "Line B" therefore gives "Line A" and "Line B".
                    Case ls_address1.Contains(vbCr)
                        ls_ad1 = ls_address1.Substring(0, ls_address1.IndexOf(vbCr))
                        ls_ad2 = ls_address1.Substring(ls_address1.IndexOf(vbCr)).TrimStart(ControlChars.Cr, ControlChars.Lf)
                        Exit Select
                    Case Else
                        ls_ad1 = ls_address1
                        ls_ad2 = ls_address2
                End Select
            Catch ex As Exception
                ls_ad1 = ls_address1
                ls_ad2 = ls_address2
            End Try
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "update address  set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,address2=?,city=?,zip=?,state=?,country=? where address_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                ' The caps match those in gf_CreateContactAddress, so values written here fit the
                ' same columns.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_salutation, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_first_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_middle_initial, 5)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_last_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_company_name, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_ad1, 54)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_ad2, 54)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_city, 28)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_zip, 15)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_state, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_country, 48)
                .Parameters.Add(New OleDbParameter()).Value = li_address_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first address on tab 1 of the contact, or -1 when there is none or its id is
    ''' NULL.
    ''' </summary>
    Public Shared Function gf_GetContactAddressID(ByVal li_contactID As Long) As Integer
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select top(1) address_id from address where  tab_number=1 and contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = li_contactID
            End With
            Dim retval As Object = cmd.ExecuteScalar()
            If retval IsNot Nothing AndAlso Not String.IsNullOrEmpty(retval.ToString()) Then
                Return CInt(retval)
            End If
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the first communication of the contact with the given type, or -1 when there is
    ''' none.
    ''' </summary>
    Public Shared Function gf_GetCommunicationID(ByVal li_contactID As Long,
                                                 ByVal ls_communicationtype As Integer) As Integer
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select top(1) communication_id from communications where contact_id=? and communication_type_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_contactID
                .Parameters.Add(New OleDbParameter()).Value = ls_communicationtype
            End With
            Dim retval As Object = cmd.ExecuteScalar()
            If retval IsNot Nothing AndAlso Not String.IsNullOrEmpty(retval.ToString()) Then
                Return CInt(retval)

            End If
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Inserts one communication for an address, resolving its type from the image id and appending
    ''' it at the end of the address's sort order.
    ''' </summary>
    Public Shared Sub gf_CreateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String,
                                             ByVal li_contactid As Guid,
                                             ByVal li_olclient_id As Integer, ByVal imageid As Integer,
                                             ByVal li_address_id As Guid,
                                             ByVal li_system_type_id As Short, ByVal li_sort_order As Integer)
        ' An empty description creates nothing.
        If String.IsNullOrEmpty(ls_description) Then Return
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            Dim typeid As Guid
            With cmd
                ' The type id comes from the first pref_communication_types row whose item_image
                ' equals imageid. With no match it stays Guid.Empty, and that value is inserted.
                .CommandText = "select top(1) communication_type_id from pref_communication_types where item_image=" & imageid
                Dim objectvar = .ExecuteScalar()
                If objectvar IsNot Nothing Then Guid.TryParse(objectvar.ToString, typeid)
            End With
            Dim sortorder As Integer
            With cmd
                ' Next sort order for the address: 1 when it has no communications, otherwise the
                ' maximum plus one.
                .CommandText = "select top(1) case when max(sort_order) is null then 1 else max(sort_order)+1 end " &
                               " from communications where address_id='" & li_address_id.ToString() & "'"
                Dim objectvalue = .ExecuteScalar()
                If objectvalue IsNot Nothing Then Integer.TryParse(objectvalue, sortorder)
            End With
            With cmd
                .CommandText = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order) " &
                               " values(?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_communication_id
                ' Only a telephone number has an extension after its last "x".
                Dim hasExtension As Boolean = imageid <> gCommunicationType.EMail AndAlso imageid <> gCommunicationType.WebSite AndAlso ls_description.IndexOf("x") > -1
                ' With an extension, description takes everything before the last x, and extension
                ' takes the x and what follows: "555-0100 x12" gives "555-0100 " and "x12". The
                ' two parts are capped at 49 and 9 characters.
                .Parameters.Add(New OleDbParameter()).Value =
                    lf_GetFieldValue(
                        If(hasExtension,
                           ls_description.Substring(0, ls_description.LastIndexOf("x")), ls_description), 49)
                .Parameters.Add(New OleDbParameter()).Value =
                    lf_GetFieldValue(
                        If(hasExtension, ls_description.Substring(ls_description.LastIndexOf("x")),
                           ""), 9)
                .Parameters.Add(New OleDbParameter()).Value = li_contactid
                .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
                .Parameters.Add(New OleDbParameter()).Value = typeid
                .Parameters.Add(New OleDbParameter()).Value = li_address_id
                .Parameters.Add(New OleDbParameter()).Value = li_system_type_id
                ' The sort order computed above is the value stored.
                .Parameters.Add(New OleDbParameter()).Value = sortorder
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a contact checkbox linked to a value-list entry. It always starts unselected, with
    ''' its visibility and sort order supplied by the caller.
    ''' </summary>
    Public Shared Sub gf_CreateContactCheckBox(ByVal ls_contact_check_box_id As Guid, ByVal ls_contact_id As Guid,
                                               ByVal lb_is_visible As Integer, ByVal li_sort_order As Integer,
                                               ByVal li_olclient_id As Integer, ByVal ls_vl_values_id As Guid)

        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into contact_checkbox(contact_check_box_id,contact_id,is_visible,sort_order,ol_client_id,vl_values_id,is_selected) values(?,?,?,?,?,?,0)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = ls_contact_check_box_id
                .Parameters.Add(New OleDbParameter()).Value = ls_contact_id
                .Parameters.Add(New OleDbParameter()).Value = lb_is_visible
                .Parameters.Add(New OleDbParameter()).Value = li_sort_order
                .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
                .Parameters.Add(New OleDbParameter()).Value = ls_vl_values_id
            End With

            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' The description is capped at 49 characters, and an empty one is written as NULL.
    ''' </summary>
    Public Shared Sub gf_UpdateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_description, 49)
                .Parameters.Add(New OleDbParameter()).Value = li_communication_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' An empty description returns 0 without a database call. Otherwise every communication of
    ''' that type on the address is updated, and the number of rows changed is returned.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String,
                                                  ByVal li_communication_type_id As Integer,
                                                  ByVal li_address_id As Integer) As Integer
        If String.IsNullOrEmpty(ls_description) Then Return 0
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_type_id=? and address_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDbParameter()).Value = li_communication_type_id
                .Parameters.Add(New OleDbParameter()).Value = li_address_id
            End With
            Return cmd.ExecuteNonQuery()
        End If
    End Function

    ''' <summary>
    ''' Same empty-description guard; updates one communication by integer id and returns the row
    ''' count.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String, ByVal li_Communication_id As Integer) _
        As Integer
        If String.IsNullOrEmpty(ls_description) Then Return 0
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDbParameter()).Value = li_Communication_id
            End With
            Return cmd.ExecuteNonQuery()
        End If
    End Function

    ''' <summary>
    ''' Looks the type up by its exact description through ls_communicationTypeIDSQL.
    ''' </summary>
    Public Shared Function gf_GetCommunicationTypeID(ByVal ls_typename As String) As Long
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = ls_communicationTypeIDSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = ls_typename
            End With
            Return CType(cmd.ExecuteScalar, Long) + 1
        End If
    End Function

    Public Shared Function gf_GetCommunicationType() As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select * from pref_communication_types"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_CommunicationTypes")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The value is matched against event_Recurrence_id, so every event row of that series is
    ''' deleted; an empty id becomes "0". gf_DeleteEventAttendees and gf_DeletuserSyncRecord find
    ''' events through the same recurrence id, so they see nothing once these rows are gone.
    ''' </summary>
    Public Shared Function gf_DeleteEvents(ByVal eventid As String) As Integer
        If String.IsNullOrEmpty(eventid) Then eventid = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "delete from event where event_Recurrence_id  =?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = eventid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function

    ''' <summary>
    ''' Deletes the attendees of every event in the series; an empty id becomes "0". It must run
    ''' while the event rows still exist.
    ''' </summary>
    Public Shared Function gf_DeleteEventAttendees(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then event_Recurrence_id = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "delete from  event_attendee where event_id  in (select event_id from event where  event_Recurrence_id= ?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = event_Recurrence_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function

    ''' <summary>
    ''' Deletes the email's own document when that document is flagged is_attachment=1, and returns
    ''' the count removed.
    ''' </summary>
    Public Shared Function gf_DeleteDocument(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then emailid = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "delete from   document where is_attachment=1 and document_id in (select  document_id from email where email_id=? )"

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = emailid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function

    ''' <summary>
    ''' Deletes every attachment row of the email and returns how many were removed.
    ''' </summary>
    Public Shared Function gf_DeleteEmailAttachment(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then emailid = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "delete from   email_attachment where  email_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = emailid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function

    ''' <summary>
    ''' Deletes user_sync_event rows for every event of the series; it must also run before the
    ''' events themselves are removed.
    ''' </summary>
    Public Shared Function gf_DeletuserSyncRecord(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then event_Recurrence_id = "0"
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "delete from   user_sync_event where event_id in (select event_id from event where  event_Recurrence_id=? )"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = event_Recurrence_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function

    ''' <summary>
    ''' Inserts an event or task with an explicit event id, resolving the project id and event type
    ''' name first. It then chooses one of four INSERT shapes and binds values in the chosen shape's
    ''' column order.
    ''' </summary>
    Public Shared Sub gf_CreateNewEvent(ByVal clc_project_number As String, ByVal clc_project_name As String,
                                    ByVal li_event_id As Long,
                                    ByVal ls_name As String, ByVal ls_desc As String, ByVal li_event_type As Guid,
                                    ByVal ld_eventdate As Date, ByVal ld_startdate As Date,
                                    ByVal ld_enddate As Date, ByVal ld_create_date As Date,
                                    ByVal li_createdbyid As Guid,
                                    Optional ByVal ls_assigned_user As String = "",
                                    Optional ByVal ls_event_status As Boolean = False,
                                    Optional ByVal lb_alldayevent As Boolean = False, Optional ByVal istask As Boolean = False, Optional ByVal isDefaultuse As Boolean = False,
                                    Optional ByVal isreccurringevent As Boolean = False, Optional ByVal recid As String = "", Optional ByVal li_duration As Integer = 0)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            Dim projectID As Guid = Guid.Empty
            ' The project number resolves to a project id. Parameters are cleared straight after,
            ' so the insert's values start at its first marker.
            If Not String.IsNullOrEmpty(clc_project_number) Then
                With cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    .Parameters.Add(New OleDbParameter()).Value = clc_project_number
                    Dim projid = .ExecuteScalar
                    .Parameters.Clear()
                    If projid IsNot Nothing Then Guid.TryParse(projid.ToString, projectID)
                End With
            End If
            Dim eventtypename As String
            With cmd
                ' The event type's name is looked up for the event_type column. With no match it
                ' stays Nothing and is stored as NULL.
                .CommandText = "SELECT top(1) name FROM event_type where event_type_id='" & li_event_type.ToString() & "'"
                Dim eventTypenameobj As Object = cmd.ExecuteScalar
                If (eventTypenameobj IsNot Nothing) Then
                    eventtypename = eventTypenameobj.ToString
                End If
            End With
            With cmd
                ' Tasks include clc_eventstatus and no duration, non-tasks include duration and no
                ' status, and recurring variants add flag_repeating_event=1 plus a recurrence id
                ' marker.
                If istask Then
                    If isreccurringevent Then
                        .CommandText =
                                "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText =
                                "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If
                Else
                    Dim durationvalue As Single = 0.0
                    If isreccurringevent Then
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If
                    ' Duration is stored in hours: 24 for an all-day event, 0 when no minutes were
                    ' given, and otherwise minutes divided by 60, so 90 minutes stores 1.5.
                    If lb_alldayevent Then
                        durationvalue = 24
                    Else
                        If li_duration = 0 Then
                            durationvalue = 0
                        Else
                            durationvalue = li_duration / 60
                        End If

                    End If
                    ' Added before the event id because duration is the first column of the
                    ' non-task inserts.
                    .Parameters.Add(New OleDbParameter()).Value = durationvalue
                End If

                .CommandType = CommandType.Text
                ' IDENTITY_INSERT is turned on around the insert, so that an explicit value can be
                ' written to the table's identity column, and turned off again in the same batch.
                .CommandText = " SET IDENTITY_INSERT event ON " & Environment.NewLine & .CommandText & _
                               Environment.NewLine & " SET IDENTITY_INSERT event OFF "
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = li_event_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_desc, 900)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_name, 95)
                .Parameters.Add(New OleDbParameter()).Value = li_event_type
                ' lf_GetDate replaces the literal 1/1/4501 date. For tasks it tries the end date
                ' first and otherwise falls back to now. The start_time and end_time columns take
                ' the time of day of the resolved dates.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_startdate, ld_enddate, istask).TimeOfDay
                .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_enddate, ld_enddate, istask).TimeOfDay
                .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                ' An all-day event stores its start value as end_datetime.
                If lb_alldayevent Then
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                Else
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_enddate, ld_enddate, istask)
                End If

                ' create_date and event_date both receive the resolved start date.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
                ' An empty assignee gives <None>, a comma list of several names gives <Multiple>,
                ' and a single name is stored as is unless isDefaultuse forces <None>.
                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDbParameter()).Value = "<None>"
                Else
                    If ls_assigned_user.Split(",").Length > 1 Then
                        .Parameters.Add(New OleDbParameter()).Value = "<Multiple>"
                    Else
                        If (isDefaultuse) Then
                            .Parameters.Add(New OleDbParameter()).Value = "<None>"
                        Else
                            .Parameters.Add(New OleDbParameter()).Value = ls_assigned_user
                        End If
                    End If

                End If

                .Parameters.Add(New OleDbParameter()).Value = li_createdbyid
                ' Only task inserts have the clc_eventstatus marker. ls_event_status also sets
                ' flag_progress_done to 1 or 0 for both kinds.
                If istask Then
                    .Parameters.Add(New OleDbParameter()).Value = If(ls_event_status, "Done", "Pending")
                End If
                .Parameters.Add(New OleDbParameter()).Value = If(ls_event_status, 1, 0)
                .Parameters.Add(New OleDbParameter()).Value = If(lb_alldayevent, 1, 0)
                If (isreccurringevent) Then
                    ' recid must be a GUID string when isreccurringevent is set, or Guid.Parse
                    ' throws.
                    .Parameters.Add(New OleDbParameter()).Value = Guid.Parse(recid)
                End If
                ' modify_date is the current local time, not a caller value.
                .Parameters.Add(New OleDbParameter()).Value = DateTime.Now()
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(clc_project_number, 48)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(clc_project_name, 48)
                ' clc_project_name_full is "number:name" capped at 148 characters, or NULL without
                ' a project number. project_id is the looked-up id as text, or NULL when none was
                ' found.
                If String.IsNullOrEmpty(clc_project_number) Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(clc_project_number & ":" & clc_project_name, 148)
                End If
                .Parameters.Add(New OleDbParameter()).Value = If(projectID = Guid.Empty, DBNull.Value, CObj(projectID.ToString))
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(eventtypename, 28)
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a recurrence pattern row with 14 bound values in column order, ending with
    ''' modify_date.
    ''' </summary>
    Public Shared Sub gf_CreateReccurrenceEntry(ByVal modify_date As Date, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patterntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As Date, ByVal stop_datetime As Date, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As Date, ByVal qualifier As Integer, Optional ByVal daysofmonth As Integer = 32,
                                                        Optional ByVal monthofyear As Integer = 13)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "insert into event_recurrence(event_recurrence_id,pattern,pattern_type,frequency,days_of_week,start_datetime,stop_datetime,range_type,number_of_occurrences,occurrence_end_by,qualifier,dayofmonth,monthofyear,modify_date)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = event_recurrence_id
                .Parameters.Add(New OleDbParameter()).Value = pattern
                .Parameters.Add(New OleDbParameter()).Value = patterntype
                .Parameters.Add(New OleDbParameter()).Value = frequency
                .Parameters.Add(New OleDbParameter()).Value = lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDbParameter()).Value = start_datetime
                .Parameters.Add(New OleDbParameter()).Value = stop_datetime
                .Parameters.Add(New OleDbParameter()).Value = range_type
                .Parameters.Add(New OleDbParameter()).Value = number_of_occurrences
                .Parameters.Add(New OleDbParameter()).Value = occurrence_end_by
                .Parameters.Add(New OleDbParameter()).Value = qualifier
                ' daysofmonth is stored only when it is from 0 to 30; the default 32 and any other
                ' value store NULL.
                If daysofmonth > 30 OrElse daysofmonth < 0 Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = daysofmonth
                End If
                ' monthofyear from 0 to 12 is stored one lower, so 3 stores 2, while the default
                ' 13 and any other value store NULL.
                If monthofyear > 12 OrElse monthofyear < 0 Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = monthofyear - 1
                End If
                .Parameters.Add(New OleDbParameter()).Value = modify_date
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Applies the same value rules as gf_CreateReccurrenceEntry. The recurrence id is the final
    ''' marker because it appears in the WHERE clause.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMaster(ByVal modify_date As Date, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patterntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As Date, ByVal stop_datetime As Date, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As Date, ByVal qualifier As Integer, Optional ByVal daysofmonth As Integer = 32, Optional ByVal monthofyear As Integer = 13)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "update event_recurrence set pattern=?,pattern_type=?,frequency=?,days_of_week=?,start_datetime=?,stop_datetime=?,range_type=?,number_of_occurrences=?,occurrence_end_by=?,qualifier=?,dayofmonth=?,monthofyear=?,modify_date=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = pattern
                .Parameters.Add(New OleDbParameter()).Value = patterntype
                .Parameters.Add(New OleDbParameter()).Value = frequency
                .Parameters.Add(New OleDbParameter()).Value = lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDbParameter()).Value = start_datetime
                .Parameters.Add(New OleDbParameter()).Value = stop_datetime
                .Parameters.Add(New OleDbParameter()).Value = range_type
                .Parameters.Add(New OleDbParameter()).Value = number_of_occurrences
                .Parameters.Add(New OleDbParameter()).Value = occurrence_end_by
                .Parameters.Add(New OleDbParameter()).Value = qualifier

                If daysofmonth > 30 OrElse daysofmonth < 0 Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = daysofmonth
                End If
                If monthofyear > 12 OrElse monthofyear < 0 Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = monthofyear - 1
                End If
                .Parameters.Add(New OleDbParameter()).Value = modify_date
                .Parameters.Add(New OleDbParameter()).Value = event_recurrence_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Function

    ''' <summary>
    ''' Changes only the start and stop dates of the series, leaving modify_date as it was.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMasterStartStopDate(ByVal event_recurrence_id As Guid, ByVal start_datetime As Date, ByVal stop_datetime As Date)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "update event_recurrence set start_datetime=?,stop_datetime=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = start_datetime
                .Parameters.Add(New OleDbParameter()).Value = stop_datetime
                .Parameters.Add(New OleDbParameter()).Value = event_recurrence_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Function

    ''' <summary>
    ''' Inserts one user_sync_event link, binding the caller's search flag and the global client id.
    ''' </summary>
    Public Shared Sub gf_CreateUserSyncEventEntry(ByVal user_sync_event_id As Guid, ByVal user_id As Guid, ByVal event_id As Long, ByVal flag_for_search As Long)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into user_sync_event (user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id)values(?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = user_sync_event_id
                .Parameters.Add(New OleDbParameter()).Value = user_id
                .Parameters.Add(New OleDbParameter()).Value = event_id
                .Parameters.Add(New OleDbParameter()).Value = flag_for_search
                .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Returns the date unchanged unless its text equals the literal 1/1/4501. In that case a task
    ''' gets duedatestr parsed as a date, when it parses and is not that same literal, and
    ''' everything else gets the current time.
    ''' </summary>
    Private Shared Function lf_GetDate(ByVal lo_OutlookDate As Date, Optional ByVal duedatestr As String = "",
                                       Optional ByVal istask As Boolean = False) As Date
        If lo_OutlookDate.ToString = #1/1/4501# Then
            Dim duedate As Date
            If istask AndAlso
               Date.TryParse(duedatestr, duedate) AndAlso duedate.ToShortDateString <> #1/1/4501# Then
                Return duedate
            End If

            lo_OutlookDate = Date.Now
        End If
        Return lo_OutlookDate
    End Function

    ''' <summary>
    ''' Updates an event or task in place, with separate SQL for each. Duration is written into the
    ''' non-task text as a literal rather than bound as a parameter.
    ''' </summary>
    Public Shared Sub gf_UpdateEvent(ByVal li_event_id As Long, ByVal ls_name As String, ByVal ls_desc As String,
                                     ByVal ld_eventdate As Date, ByVal ld_startdate As Date,
                                     ByVal ld_enddate As Date, ByVal ld_create_date As Date, ByVal ls_event_status As String, ByVal modify_date As Date, ByVal li_alldayevent As Boolean, ByVal li_duration As Integer,
                                     Optional ByVal ls_assigned_user As String = "", Optional ByVal istask As Boolean = False, Optional ByVal projectNumber As String = "", Optional ByVal projectName As String = "")
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            Dim miD As Guid = Guid.Empty
            ' The project lookup works as in gf_CreateNewEvent but trims the number first; the id
            ' stays Guid.Empty when no project matches.
            If Not String.IsNullOrEmpty(projectNumber) Then
                With cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    .Parameters.Add(New OleDbParameter()).Value = projectNumber.Trim
                    Dim objectId = .ExecuteScalar
                    .Parameters.Clear()
                    If objectId IsNot Nothing Then
                        Guid.TryParse(objectId.ToString(), miD)
                    End If
                End With
            End If
            With cmd

                ' Tasks keep a stored start or end when that value, cut to midnight, equals the
                ' supplied date, and replace it otherwise. Non-task text overwrites every time
                ' column and carries a [DURATION] placeholder that is filled in below.
                If istask Then
                    .CommandText =
                                "update  event set description=?,name=?, start_datetime=case when DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) =? then start_datetime else ? end, end_datetime=case when  DATEADD(D, 0, DATEDIFF(D, 0, end_datetime)) =? then end_datetime else ? end, event_date=?,clc_assigned_user=?,clc_eventstatus=?,flag_progress_done=?,flag_all_day_event=?,clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?,modify_date=? where event_id=?"
                Else
                    .CommandText =
                                "update  event set description=?,name=?,start_time=?,end_time=?,start_datetime=?,end_datetime=?,event_date=?,clc_assigned_user=?,flag_progress_done=?,flag_all_day_event=? , [DURATION] clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?, modify_date=? where event_id=?"
                End If
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_desc, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_name, 99)
                ' For an all-day item, the end is moved onto the start before any time values are
                ' bound.
                If li_alldayevent Then
                    If ld_enddate = ld_startdate Then

                    Else
                        ld_enddate = ld_startdate
                    End If
                End If
                If Not istask Then
                    .Parameters.Add(New OleDbParameter()).Value = ld_startdate.TimeOfDay.ToString("t")
                    .Parameters.Add(New OleDbParameter()).Value = ld_enddate.TimeOfDay.ToString("t")
                    .Parameters.Add(New OleDbParameter()).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter()).Value = ld_enddate
                Else
                    ' Tasks are never stored as all-day. Each date is bound twice: once for the
                    ' CASE test and once as the replacement value.
                    li_alldayevent = False
                    .Parameters.Add(New OleDbParameter()).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter()).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter()).Value = ld_enddate
                    .Parameters.Add(New OleDbParameter()).Value = ld_enddate
                End If

                ' event_date takes the start date.
                .Parameters.Add(New OleDbParameter()).Value = ld_startdate

                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDbParameter()).Value = "<None>"
                Else
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(ls_assigned_user)
                End If

                If istask Then

                    ' ls_event_status is a String converted to Boolean here, so it must hold text
                    ' such as True or False, or a number.
                    .Parameters.Add(New OleDbParameter()).Value = If(ls_event_status, "Done", "pending")

                End If
                .Parameters.Add(New OleDbParameter()).Value = If(ls_event_status, 1, 0)
                .Parameters.Add(New OleDbParameter()).Value = If(li_alldayevent, 1, 0)

                ' Duration goes into the text in hours, with an invariant decimal point: 24 for
                ' all-day, 0 when no minutes were given, and 1.5 for 90 minutes. Task text has no
                ' placeholder, so Replace leaves it unchanged.
                If li_alldayevent Then
                    .CommandText =
                        .CommandText.Replace("[DURATION]", "duration=24,")
                Else
                    If li_duration = 0 Then
                        .CommandText =
                       .CommandText.Replace("[DURATION]", "duration=0,")
                    Else
                        .CommandText =
                      .CommandText.Replace("[DURATION]", "duration=" & (li_duration / 60).ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                    End If

                End If

                ' Without a project number, all four project columns become NULL. Otherwise the
                ' number, the name, the looked-up id or NULL, and "number:name" are bound in SET
                ' order.
                If String.IsNullOrEmpty(projectNumber) Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectNumber)
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectName)

                    If Not miD = Guid.Empty Then
                        .Parameters.Add(New OleDbParameter()).Value = miD
                    Else
                        .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                    End If

                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectNumber & ":" & projectName)
                End If

                .Parameters.Add(New OleDbParameter()).Value = modify_date
                .Parameters.Add(New OleDbParameter()).Value = li_event_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Counts attendee rows of the event whose contact is the first contact owning a communication
    ''' with this description; 0 means no such attendee row exists.
    ''' </summary>
    Public Shared Function gf_UpdateEventAttendee(ByVal li_event_id As Long, ByVal address As String) As Integer
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select count(contact_id) from  event_attendee where event_id=? and contact_id=(select  top(1)contact_id from communications where description=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_event_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(address)
            End With
            Return Convert.ToInt32(cmd.ExecuteScalar)
        End If
    End Function

    ''' <summary>
    ''' Adds a contact as an attendee of an event once, storing the contact's display name and, for
    ''' users, the user id.
    ''' </summary>
    Public Shared Sub gf_CreaterNewEventAttendee(ByVal li_event_attendee_id As Guid, ByVal li_event_id As Long,
                                                 Optional ByVal li_user_id As String = "", Optional ByVal li_contact_id As String = "", Optional ByVal ls_clc_user As String = "Null", Optional ByVal isUser As Boolean = False)
        Try
            ' An empty user name or contact id ends the call. The default text "Null" for
            ' ls_clc_user is not empty, so leaving it out does not stop the insert.
            If String.IsNullOrEmpty(ls_clc_user) Then Exit Sub
            If String.IsNullOrEmpty(li_contact_id) Then Exit Sub
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText = "select count(*) from  event_attendee  where event_id=" & li_event_id.ToString &
                                   " And contact_id=?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter()).Value = li_contact_id.ToString
                End With

                ' Any existing row for this event and contact ends the call, so attendees are
                ' never duplicated.
                Dim result As String = cmd.ExecuteScalar().ToString
                If result <> "0" Then
                    Exit Sub
                End If
                Dim contactName As String
                With cmd
                    ' This query reuses the contact id parameter still bound from the count, since
                    ' both have one marker; the parameters are cleared only before the insert.
                    .CommandText = "select top(1)clc_contact_name_display from contact  where contact_id=?"
                    Dim contactNameObject As Object = cmd.ExecuteScalar
                    If contactNameObject IsNot Nothing Then
                        contactName = contactNameObject.ToString()
                    End If
                End With
                With cmd
                    .CommandText =
                        "insert into event_attendee(event_attendee_id,event_id,contact_id,clc_user_name,ol_client_id,user_id) values(?,?,?,?,?,?)"

                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.Add(New OleDbParameter()).Value = li_event_attendee_id
                    .Parameters.Add(New OleDbParameter()).Value = li_event_id
                    .Parameters.Add(New OleDbParameter()).Value = li_contact_id
                    ' The display name is stored, or NULL when the contact has none.
                    .Parameters.Add(New OleDbParameter()).Value = If(String.IsNullOrEmpty(contactName), DBNull.Value, CObj(contactName))

                    .Parameters.Add(New OleDbParameter()).Value = GlobalOlClientID
                    ' user_id is filled only for user attendees and is NULL otherwise.
                    If isUser Then
                        .Parameters.Add(New OleDbParameter()).Value = li_user_id
                    Else
                        .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                    End If
                End With
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            ' Failures are reported through OnAOOutlookErrorEvnt, with the method name and full
            ' exception text, instead of being thrown to the caller.
            OnAOOutlookErrorEvnt("gf_CreaterNewEventAttendee", New AOOutlookErrArgs(ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one attachment row. The path and the three file names are stored without length
    ''' caps, and empty ones become NULL.
    ''' </summary>
    Public Shared Sub gf_CreateEmailAttachment(ByVal email_attachment_id As Guid, ByVal email_id As Guid, ByVal filepath As String, ByVal created_date As Date, ByVal created_by_id As Guid, ByVal modified_by_id As Guid, ByVal modify_date As Date, ByVal ol_client_id As Integer, ByVal document_id As Guid, ByVal filename_original As String, ByVal filename_encoded As String, ByVal filename_used As String)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "insert into email_attachment(email_attachment_id,email_id,filepath,create_date,created_by_id,modified_by_id,modify_date,ol_client_id,document_id,filename_original,filename_encoded,filename_used)values(?,?,?,?,?,?,?,?,?,?,?,?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = email_attachment_id
                .Parameters.Add(New OleDbParameter()).Value = email_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filepath)
                .Parameters.Add(New OleDbParameter()).Value = created_date
                .Parameters.Add(New OleDbParameter()).Value = created_by_id
                .Parameters.Add(New OleDbParameter()).Value = modified_by_id
                .Parameters.Add(New OleDbParameter()).Value = modify_date
                .Parameters.Add(New OleDbParameter()).Value = ol_client_id
                .Parameters.Add(New OleDbParameter()).Value = document_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filename_original)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filename_encoded)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filename_used)
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Exact match on contact_name. The first match's id is converted to Guid, and no row gives
    ''' Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByName(ByVal ls_clc_user As String) As Guid
        If String.IsNullOrEmpty(ls_clc_user) Then Return Guid.Empty
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select contact_id from contact where contact_name=?"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = ls_clc_user
            End With
            Dim objectvalue = cmd.ExecuteScalar()
            If objectvalue Is Nothing Then
                Return Guid.Empty
            Else
                Return objectvalue
            End If
        End If
    End Function

    ''' <summary>
    ''' No match returns Nothing, which converts to Guid.Empty for the Guid return type.
    ''' </summary>
    Public Shared Function gf_GetContactIDByEmail(ByVal emailaddress As String) As Guid
        If String.IsNullOrEmpty(emailaddress) Then Return Guid.Empty
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select  top(1) contact_id from communications where description=?"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = emailaddress
            End With
            Return cmd.ExecuteScalar()

        End If
    End Function

    ''' <summary>
    ''' Returns the display name of the first contact owning a communication with this description.
    ''' Nothing from a missing row becomes an empty string through the concatenation.
    ''' </summary>
    Public Shared Function gf_GetContactNameByEmail(ByVal emailaddress As String) As String
        If String.IsNullOrEmpty(emailaddress) Then Return String.Empty
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select clc_contact_name_display from contact where contact_id=( select  top(1) contact_id  from communications where description=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = emailaddress
            End With
            Return Convert.ToString(cmd.ExecuteScalar & "")

        End If
    End Function

    ''' <summary>
    ''' Returns doc_storage_path_win from the first preferences row, or an empty string when it is
    ''' empty or NULL.
    ''' </summary>
    Public Shared Function gf_GetDocLocation() As String
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select doc_storage_path_win from preferences"
                .Transaction = Nothing
                .CommandType = CommandType.Text
            End With
            Dim objectvalue = cmd.ExecuteScalar()
            Return If(String.IsNullOrEmpty(objectvalue.ToString), String.Empty, objectvalue.ToString)

        End If
    End Function

    ''' <summary>
    ''' is_default_contact is converted to text, so callers read it as a string.
    ''' </summary>
    Public Shared Function gf_GetContactIDsByEmailid(ByVal emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select contact_id,convert(varchar,is_default_contact) as is_default_contact  from document_contact where document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = emailid
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("ArchiOffice Project Detail")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns the projects linked, through document_project, to the document of the first email
    ''' with this id.
    ''' </summary>
    Public Shared Function gf_GetProjectNumberByEmailid(ByVal emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select p.* from project p inner join document_project dp on dp.project_id=p.project_id where dp.document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = emailid
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("ArchiOffice Project Detail")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' An empty list returns an empty table without querying. Otherwise each address becomes its
    ''' own bound parameter.
    ''' </summary>
    Public Shared Function gf_GetContactByEmailID(ByVal emailidslist As String) As DataTable
        If String.IsNullOrEmpty(emailidslist) Then Return New DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c  on cm.contact_id=c.contact_id where cm.description in ( " & lf_AddInListParameters(cmd, emailidslist) & " )"
                .Transaction = Nothing
                .CommandType = CommandType.Text

            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_ContactDetial")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The argument is matched against user_table.user_id, and the user's clc_user_name is
    ''' returned; no row or a NULL gives an empty string.
    ''' </summary>
    Public Shared Function gf_GetUserNameByID(ByVal contact_id As Guid) As String
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "(select u.clc_user_name from [user_table] u where u.user_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = contact_id
            End With

            Dim objectValue = cmd.ExecuteScalar
            If objectValue Is Nothing Then
                Return String.Empty
            ElseIf objectValue Is DBNull.Value Then
                Return String.Empty
            Else
                Return CType(objectValue, String)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the contact linked to the user. No row gives Guid.Empty, and any failure, such as a
    ''' NULL that cannot be cast, is caught and also gives Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByUserID(ByVal user_id As Guid) As Guid
        Try
            If gf_OpenArchiOfficeConnection() Then
                Dim cmd As OleDbCommand = gf_GetCommand()
                With cmd
                    .CommandText = "(select u.contact_id from [user_table] u where u.user_id=?)"
                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter()).Value = user_id
                End With

                Dim objectValue = cmd.ExecuteScalar
                If objectValue Is Nothing Then
                    Return Guid.Empty
                Else
                    Return CType(objectValue, Guid)
                End If
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the contact row with this id; the table is empty when the id is unknown.
    ''' </summary>
    Public Shared Function gf_getContactByID(ByVal li_contact_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select * from contact where contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_contact_id
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_SingleContact")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' The event's columns are returned with the outer-joined project columns, so an event without
    ''' a project still yields one row.
    ''' </summary>
    Public Shared Function gf_GetEventDetailByID(ByVal li_event_id As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "SELECT * FROM event e left outer join project p on e.project_id = p.project_id where event_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = li_event_id
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_EventDetail")
            da.Fill(dt)
            Return dt
        End If
    End Function

    Public Shared Function gf_GetEmailDetail(ByVal li_emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select * from email where email_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = li_emailid
            End With
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable("Archi_Email")
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' By default only contacts marked is_default_contact=1 on the email's document are returned;
    ''' with isdefaultcontact False, every linked contact comes back.
    ''' </summary>
    Public Shared Function gf_GetContactsDetailByEmailid(ByVal li_mailID As Guid, Optional ByVal isdefaultcontact As Boolean = True) _
        As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                If isdefaultcontact Then
                    .CommandText =
                        "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where dc.is_default_contact=1 and e.email_id=?"
                Else
                    .CommandText =
                        "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where  e.email_id=?"
                End If

                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = li_mailID
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        End If
    End Function

    ''' <summary>
    ''' Returns the full project name of the first project linked to the email's document, or an
    ''' empty string when there is none or it is NULL.
    ''' </summary>
    Public Shared Function gf_GetProjectFullName(ByVal li_mailID As Guid) As String
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "select p.clc_project_name_full from project  p inner join document_project dp on p.project_id=dp.project_id inner join email e on e.document_id=dp.document_id where e.email_id=?"

                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter()).Value = li_mailID
            End With
            Dim objectvalue = cmd.ExecuteScalar
            If objectvalue Is Nothing Then
                Return String.Empty
            Else
                Return If(String.IsNullOrEmpty(objectvalue.ToString), String.Empty, objectvalue.ToString)
            End If
        End If
    End Function

    ''' <summary>
    ''' Lists items the user deleted of one kind, contact, email or appointment. RNo counts the sync
    ''' rows of that kind that still hold the same Outlook id.
    ''' </summary>
    Public Shared Function gf_GetSyncedDeletedItem(ByVal s_type As Outlook.OlItemType, ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                If s_type = Outlook.OlItemType.olContactItem Then
                    .CommandText =
                        "select isnull(sync_id_outlook,'') as sync_id_outlook,contact_id  ,(select COUNT(*) from user_sync_contact us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" & user_id.ToString() & "' and RTRIM(ltrim(UPPER(item_type)))='CONTACT'"
                ElseIf s_type = Outlook.OlItemType.olMailItem Then
                    .CommandText =
                        "select isnull(sync_id_outlook,'') as sync_id_outlook,email_id  ,(select COUNT(*) from user_sync_email us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" & user_id.ToString() & "' and RTRIM(ltrim(UPPER(item_type)))='EMAIL'"
                ElseIf s_type = Outlook.OlItemType.olAppointmentItem Then
                    .CommandText =
                        "select isnull(sync_id_outlook,'') as sync_id_outlook,event_id  ,(select COUNT(*) from user_sync_event us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" & user_id.ToString() & "' and RTRIM(ltrim(UPPER(item_type)))='EVENT'"
                End If
                ' Appended to whichever query was chosen, so rows with a NULL Outlook id are
                ' dropped.
                .CommandText += " And sync_id_outlook is not null"
                .CommandType = CommandType.Text
            End With
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(cmd)

            da.Fill(dt)

            Return dt
        End If
    End Function

    ''' <summary>
    ''' Project emails add clc_project_name as the last marker, trimmed, with Nothing turned into
    ''' empty text. category is fixed to a literal, and created_by_id takes GlobalUserID.
    ''' </summary>
    Public Shared Sub gf_CreateNewEmail(ByVal email_id As Guid, ByVal create_date As Date,
                                        ByVal document_id As Guid,
                                        ByVal email_bcc As String, ByVal email_cc As String, ByVal email_date As Date,
                                        ByVal email_html_body As String, ByVal email_sent_on As Date,
                                        ByVal email_status As String, ByVal email_subject As String,
                                        ByVal email_text_body As String,
                                        ByVal email_to As String, ByVal email_from As String, ByVal receive_date As Date,
                                        ByVal ol_client_id As Integer,
                                        ByVal lo_modify_date As Date,
                                        ByVal isProjectemail As Boolean, ByVal projectname As String, ByVal emailpath As String)
        If gf_OpenArchiOfficeConnection() Then

            Dim cmd As OleDbCommand = gf_GetCommand()

            With cmd
                If isProjectemail Then
                    If String.IsNullOrEmpty(projectname) Then projectname = ""
                    projectname = projectname.Trim()
                    .CommandText =
                        "insert into Email (email_id, create_date, document_id,email_bcc, email_cc,email_date,email_html_body, email_sent_on,email_status, email_subject, email_text_body,  email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id,clc_project_name) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ArchiOffice',?,?,?,? )"
                Else
                    .CommandText =
                        "insert into Email (email_id, create_date, document_id,email_bcc, email_cc,email_date,email_html_body, email_sent_on,email_status, email_subject, email_text_body,  email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ArchiOffice',?,?,?)"

                End If
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = email_id
                .Parameters.Add(New OleDbParameter()).Value = create_date
                .Parameters.Add(New OleDbParameter()).Value = document_id
                ' The address lists, subject and sender are capped, while the bodies and status
                ' are stored whole; empty values become NULL.
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_bcc, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_cc, 999)
                .Parameters.Add(New OleDbParameter()).Value = email_date
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_html_body)
                .Parameters.Add(New OleDbParameter()).Value = email_sent_on
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_status)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_subject, 199)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_text_body)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_to, 999)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(email_from, 99)
                .Parameters.Add(New OleDbParameter()).Value = receive_date
                .Parameters.Add(New OleDbParameter()).Value = ol_client_id
                .Parameters.Add(New OleDbParameter()).Value = lo_modify_date
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(emailpath, 299)
                .Parameters.Add(New OleDbParameter()).Value = GlobalUserID
                If isProjectemail Then
                    .Parameters.Add(New OleDbParameter()).Value = projectname
                End If
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    Private Shared Function lf_AddInListParameters(ByVal cmd As OleDbCommand, ByVal valueList As String) As String
        Dim values As New List(Of String)
        If valueList Is Nothing Then valueList = String.Empty
        Dim i As Integer = 0
        Do While i < valueList.Length
            Dim c As Char = valueList(i)
            If Char.IsWhiteSpace(c) OrElse c = ","c Then
                i += 1
            ElseIf c = "'"c Then
                Dim sb As New StringBuilder
                i += 1
                Do While i < valueList.Length
                    If valueList(i) = "'"c Then
                        ' Two quotes in a row inside a quoted item add one quote, a single quote
                        ' ends the item, and an unclosed quote runs to the end of the text.
                        If i + 1 < valueList.Length AndAlso valueList(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(valueList(i))
                        i += 1
                    End If
                Loop
                values.Add(sb.ToString())
            Else
                ' An unquoted item runs to the next comma, or to the end of the text, and is
                ' trimmed.
                Dim nextComma As Integer = valueList.IndexOf(","c, i)
                If nextComma < 0 Then nextComma = valueList.Length
                values.Add(valueList.Substring(i, nextComma - i).Trim())
                i = nextComma
            End If
        Loop
        ' An empty list binds one NULL, so IN (?) stays valid and matches no row.
        If values.Count = 0 Then
            cmd.Parameters.Add(New OleDbParameter()).Value = DBNull.Value
            Return "?"
        End If
        Dim placeholders As New List(Of String)
        ' Parameters are appended after any already on cmd, so this must be called at the place in
        ' the text where these markers appear.
        For Each value As String In values
            cmd.Parameters.Add(New OleDbParameter()).Value = value
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

    ''' <summary>
    ''' Empty text or Nothing becomes DBNull. With NoofChar above 0, longer text is cut to that many
    ''' characters, so "abcdef" with 3 gives "abc"; 0 means no limit.
    ''' </summary>
    Private Shared Function lf_GetFieldValue(ByVal ls_fieldval As String, Optional ByVal NoofChar As Short = 0) As Object
        If String.IsNullOrEmpty(ls_fieldval) Then
            Return DBNull.Value
        Else
            If NoofChar > 0 Then
                If ls_fieldval.Length >= NoofChar Then
                    Return ls_fieldval.Substring(0, NoofChar)
                Else
                    Return ls_fieldval
                End If

            Else
                Return ls_fieldval
            End If
        End If
    End Function

    ''' <summary>
    ''' Inserts a document row, resolving its type from the file extension. The icon paths, record
    ''' type and status are fixed literals in the text.
    ''' </summary>
    Public Shared Sub gf_CreateNewDocument(ByVal document_id As Guid, ByVal create_date As Date,
                                           ByVal modify_date As Date, ByVal document_date As Date,
                                           ByVal description As String, ByVal title As String, ByVal ol_client_id As Integer,
                                           ByVal li_createdby_id As Guid, ByVal projectnumber As String, ByVal projectName As String, ByVal projectNameFull As String,
                                           ByVal filestructure As String, ByVal projectfolder As String,
                                           ByVal isAttachment As Short, ByVal parentid As Guid, ByVal projectid As Guid,
                                           Optional ByVal filename As String = "", Optional ByVal docpath As String = "", Optional ByVal file_ext As String = "")
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            Dim pref_document_Type_ID As Guid = Guid.Empty
            Dim filetype As String
            ' With an extension, the first document type whose upper-cased ext_pc contains it is
            ' used, so "pdf" searches for "%PDF%"; its ext_type and id are kept.
            If Not String.IsNullOrEmpty(file_ext) Then

                With cmd
                    .CommandText =
                        "select top(1) * from pref_document_type where upper( ext_pc) like ?"
                    .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue("%" & file_ext.ToUpper() & "%")
                End With
                Dim dt As New DataTable
                Dim da As New OleDbDataAdapter(cmd)
                da.Fill(dt)
                cmd.Parameters.Clear()
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' A failure reading either column is ignored, leaving any value not yet read
                    ' at its default.
                    Try
                        filetype = dt.Rows(0)("ext_type").ToString
                        pref_document_Type_ID = dt.Rows(0)("pref_document_type_id")
                    Catch ex As Exception

                    End Try

                End If
            End If
            With cmd
                .CommandText =
                    "Insert into document(document_id ,create_date, modify_date,document_date,description,title,ol_client_id,pref_document_type_id,record_type,clc_file_type,clc_file_type_id,clc_file_type_icon,clc_file_type_icon_fullsize,clc_file_ext, document_status,doc_path, is_email,created_by_id,clc_project_number,clc_project_name,clc_project_name_full,file_storage_structure,clc_project_folder,is_attachment,parent_id,clc_project_id ,file_name)" &
                    "values(?,?,?,?,?,?,?,?,'Document',?,?,'../AO_Images/EMail.jpg','../AO_Images/EMail.jpg',?,'Active',?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter()).Value = document_id
                .Parameters.Add(New OleDbParameter()).Value = create_date
                .Parameters.Add(New OleDbParameter()).Value = modify_date
                .Parameters.Add(New OleDbParameter()).Value = document_date
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(description, 950)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(title, 95)
                .Parameters.Add(New OleDbParameter()).Value = ol_client_id
                ' The type id fills both pref_document_type_id and clc_file_type_id, and is NULL
                ' when none was found.
                If (pref_document_Type_ID = Guid.Empty) Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = pref_document_Type_ID
                End If

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filetype)
                If (pref_document_Type_ID = Guid.Empty) Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = pref_document_Type_ID
                End If

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(file_ext)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(docpath)
                ' is_email is NULL for attachments (isAttachment=1) and 1 otherwise.
                If (isAttachment = 1) Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = 1
                End If

                .Parameters.Add(New OleDbParameter()).Value = li_createdby_id
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectnumber)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectName)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectNameFull)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filestructure)
                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(projectfolder)
                .Parameters.Add(New OleDbParameter()).Value = isAttachment
                ' Empty parent and project GUIDs are stored as NULL.
                If parentid = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = parentid
                End If
                If projectid = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter()).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter()).Value = projectid
                End If

                .Parameters.Add(New OleDbParameter()).Value = lf_GetFieldValue(filename)
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' An empty contact id creates no link. An existing link between the same document and contact
    ''' is left alone, so repeated calls do not duplicate it.
    ''' </summary>
    Public Shared Sub gf_CreateContactDocument(ByVal document_contact_id As Guid, ByVal document_id As Guid,
                                               ByVal contact_id As Guid, ByVal ol_client_id As Integer, Optional ByVal isdefault As Byte = 0)
        If contact_id = Guid.Empty Then Exit Sub
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText = "select count(*) from document_contact where contact_id='" & contact_id.ToString() & "' and document_id='" & document_id.ToString() & "'"
            End With

            Dim objectvalue = cmd.ExecuteScalar()
            If (objectvalue Is Nothing) OrElse (objectvalue = 0) Then
                With cmd
                    .CommandText =
                        "Insert into document_contact(document_contact_id,document_id ,contact_id,ol_client_id,is_default_contact)" &
                        "values(?,?,?,?," & isdefault & ")"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter()).Value = document_contact_id
                    .Parameters.Add(New OleDbParameter()).Value = document_id
                    .Parameters.Add(New OleDbParameter()).Value = contact_id
                    .Parameters.Add(New OleDbParameter()).Value = ol_client_id
                End With
                cmd.ExecuteNonQuery()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each call adds a new link row with a fresh GUID key; unlike gf_CreateContactDocument, it
    ''' does not check for an existing link.
    ''' </summary>
    Public Shared Sub gf_CreateProjectDocument(ByVal document_id As Guid, ByVal project_id As Guid,
                                               ByVal ol_client_id As Integer)
        If gf_OpenArchiOfficeConnection() Then
            Dim cmd As OleDbCommand = gf_GetCommand()
            With cmd
                .CommandText =
                    "insert into document_project(document_project_id,document_id,project_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter()).Value = System.Guid.NewGuid
                .Parameters.Add(New OleDbParameter()).Value = document_id
                .Parameters.Add(New OleDbParameter()).Value = project_id
                .Parameters.Add(New OleDbParameter()).Value = ol_client_id
            End With

            cmd.ExecuteNonQuery()
        End If
    End Sub

#End Region

End Class
