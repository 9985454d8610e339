' Shared base for the Outlook sync that keeps process-wide settings and the state of the item
' being handled, and has no per-instance data. It holds one cached database connection and command
' and one cached Outlook Application, and finds or creates the Outlook folder for each item type
' under a chosen top-level store. Callers set the connection string and GlobalUserID, then call
' gf_SetBaseFolder to settle folder names before gf_GetArchiFolder or lf_GetOutlookItemID run.
' Outlook items are matched to database rows through their OUTLOOKID user property, and the
' ArchiOS and Type user properties record save state. Conflicts are settled by comparing modify
' dates shifted by the server offset from gf_SetServerTimeDiff. Failure to reach the database,
' Outlook or the base folder shows a message and ends the process.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
Imports System.Reflection

''' <summary>
''' Every member is Shared, so all subclasses and callers read and write one copy of each setting
''' and of the current-item fields.
''' </summary>
Public Class clsAOGeneral
    Inherits AoOutlookRegistry

#Region "Public Enum"

    ''' <summary>
    ''' lf_GetMessagePrompt uses this value to pick the close prompt: NewRecord asks whether to save
    ''' a new item, EditedRecord asks whether to save changes.
    ''' </summary>
    Public Enum enm_RecordType
        NewRecord
        EditedRecord
    End Enum

#End Region

#Region "Public Event"

    Public Shared Event OnAOOutlookError As AOOutlookErrorDelegate
    ''' <summary>
    ''' Register appends handlers to this field with Delegate.Combine, so earlier handlers are kept
    ''' and called in registration order. Error paths call Invoke on this field directly, so at
    ''' least one handler must be registered before any of them can run.
    ''' </summary>
    Protected Shared OnAOOutlookErrorEvnt As AOOutlookErrorDelegate

    Public Shared Event OnAOOutlookSyncPrograss As AOOutlookSyncingPrograssDelegate

    ''' <summary>
    ''' RegisterForSyncPrograss appends subscribers here with Delegate.Combine; because the field is
    ''' public, any caller can also read or replace it directly.
    ''' </summary>
    Public Shared AOOutlookSyncInPrograss As AOOutlookSyncingPrograssDelegate

    Public Shared Sub Register(ByVal objSecond As AOOutlookErrorDelegate)
        OnAOOutlookErrorEvnt = CType([Delegate].Combine(OnAOOutlookErrorEvnt, objSecond), AOOutlookErrorDelegate)
    End Sub

    Public Shared Sub RegisterForSyncPrograss(ByVal subscriber As AOOutlookSyncingPrograssDelegate)
        AOOutlookSyncInPrograss = CType([Delegate].Combine(AOOutlookSyncInPrograss, subscriber), AOOutlookSyncingPrograssDelegate)
    End Sub

#End Region

#Region "Private Prperties"
    ''' <summary>
    ''' Read only when the connection is first built, so a change after that point does not affect
    ''' the cached connection.
    ''' </summary>
    Public Shared gsArchiOfficeConnectionString As String
    Private Shared lb_keepArchiContactInSeperateFolder As Boolean

    Public Shared ld_ServerClientTimeDifferenceInSeconds As Double
    Private Shared lb_keepArchiAppointmentInSeperateFolder As Boolean
    Private Shared lb_keepArchiTasksInSeperateFolder As Boolean
    ''' <summary>
    ''' Exposed as GlobalUserID and used as the key for sync options, sync dates and deleted-item
    ''' queries, so it must be set before those calls.
    ''' </summary>
    Private Shared li_userID As Guid
    Private Shared gcontactID As Guid
    Protected Shared ls_OutlookID As String

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' go_ItemType chooses which of go_ContactItem, go_Task or go_Appointment lf_ItemClose and
    ''' lf_ItemSaved read, so the matching item field must be set first. go_AOContact is the
    ''' database record that the contact path writes.
    ''' </summary>
    Protected Shared go_ItemType As OlItemType
    Protected Shared go_ContactItem As ContactItem
    Protected Shared go_AOContact As Contact

    ''' <summary>
    ''' A No answer in lf_ItemClose sets this to True, and lf_ItemSaved then returns without writing
    ''' anything.
    ''' </summary>
    Protected Shared go_DonotSaveItem As Boolean = False
    Protected Shared gi_ItemType As enm_RecordType = enm_RecordType.EditedRecord
    ''' <summary>
    ''' Row id of the event passed to gf_UpdateEvent and to the attendee calls in lf_ItemSaved.
    ''' </summary>
    Protected Shared gi_ItemID As Integer = 0
    Protected Shared go_RecordPr As Enm_RecordPeriority = Enm_RecordPeriority.ArchiOffice
    Protected Shared go_addressid As Integer = 0
    Protected Shared go_Appointment As AppointmentItem = Nothing
    Protected Shared go_Task As TaskItem = Nothing
    ''' <summary>
    ''' When True, lf_ItemSaved writes to the database even if Outlook reports the item as already
    ''' saved.
    ''' </summary>
    Protected Shared gb_syncprocess As Boolean = False
    ''' <summary>An event subject that names its project: "[number][name]:title".</summary>
    Protected Const gs_ProjectSubjectLayout As String = "[[]*][[]*]:*"
    ''' <summary>
    ''' First 13 characters of a new GUID (eight hex digits, a dash and four hex digits), made once
    ''' per process. lf_GetOutlookID puts it in front of new OUTLOOKID values.
    ''' </summary>
    Protected Shared gs_GlobalID As String = Guid.NewGuid().ToString().Substring(0, 13)
    ''' <summary>
    ''' Filled on first use by gf_OutLookApplication and reused after that.
    ''' </summary>
    Protected Shared lo_OutlookApp As Microsoft.Office.Interop.Outlook.Application = Nothing
    ''' <summary>
    ''' Set by gf_SetServerTimeDiff and added to dates by lf_GetServerTime; zero means no shift.
    ''' </summary>
    Private Shared gd_ServerTimeDiffinSecond As Decimal = 0
    ''' <summary>
    ''' Holds "KEY:value" pieces for gf_SetServerTimeDiff to parse; that method also rewrites this
    ''' field in place.
    ''' </summary>
    Public Shared gs_ServerTimeZoneInfo As String = ""

    ''' <summary>
    ''' show messge dialoag in case of error if true
    ''' else not showing any message to the user 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared gb_ShowLogErrMsg As Boolean = True
    ''' <summary>
    ''' used to get parent folder name from user 
    ''' this property is set by gf_SetBaseFolder Function fetching the value from 
    ''' user sync option field outlook_folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared gs_OutlookBaseFolderName As String = "Personal Folders"
    Public Shared gs_AOEOFolder As String = "ArchiOffice"

#End Region

#Region "OutLook Private Properties"
    ''' <summary>
    ''' name of the contact folder in outlook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ls_archiContactFolderNameInOutlook As String = "ArchiOffice Contacts"
    ''' <summary>
    ''' name of the application folder under the base folder in outlook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ApplicationFolderNameInOutlook As String = "ArchiOffice"
    ''' <summary>
    ''' name of the calendar folder in outlook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ls_archiAppointmentFolderNameInOutlook As String = "ArchiOffice Calendar"
    ''' <summary>
    ''' name of the task folder in outlook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ls_archiTaskFolderNameInOutlook As String = "ArchiOffice Tasks"
    ''' <summary>
    ''' name of the email folder in outlook
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ls_archiEmailFolderNameInOutlook As String = "ArchiOffice"
    ''' <summary>
    ''' Exposed as GlobalOlClientID; lf_ItemSaved converts it with CInt to pass as the creator id
    ''' for task attendees.
    ''' </summary>
    Private Shared li_olclientID As Long = 1

#End Region

#Region "Public Outlook Property"
    ''' <summary>
    ''' When one of the three Keep flags is True, gf_GetArchiFolder uses a dedicated subfolder for
    ''' that item type. When it is False, gf_GetArchiFolder returns Nothing for that type.
    ''' </summary>
    Public Shared Property KeepArchiContactInSeperateFolder() As Boolean
        Get
            Return lb_keepArchiContactInSeperateFolder
        End Get
        Set(value As Boolean)
            lb_keepArchiContactInSeperateFolder = value
        End Set
    End Property

    ''' <summary>
    ''' gf_GetArchiFolder matches folder names exactly, case included. gf_SetBaseFolder can replace
    ''' all of these names with an alternate set.
    ''' </summary>
    Public Shared Property ArchiContactFolderNameInOutlook() As String
        Get
            Return ls_archiContactFolderNameInOutlook
        End Get
        Set(value As String)
            ls_archiContactFolderNameInOutlook = value
        End Set
    End Property
    Public Shared Property KeepArchiAppointmentInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiAppointmentInSeperateFolder
        End Get
        Set(value As Boolean)
            lb_keepArchiAppointmentInSeperateFolder = value
        End Set
    End Property

    ''' <summary>
    ''' This folder is found or created directly under the base store, and every per-type folder
    ''' sits inside it.
    ''' </summary>
    Public Shared Property ApplicationFolderName() As String
        Get
            Return ApplicationFolderNameInOutlook
        End Get
        Set(value As String)
            ApplicationFolderNameInOutlook = value
        End Set
    End Property
    Public Shared Property ArchiAppointmentFolderNameInOutlook() As String
        Get
            Return ls_archiAppointmentFolderNameInOutlook
        End Get
        Set(value As String)
            ls_archiAppointmentFolderNameInOutlook = value
        End Set
    End Property
    Public Shared Property KeepArchiTasksInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiTasksInSeperateFolder
        End Get
        Set(value As Boolean)
            lb_keepArchiTasksInSeperateFolder = value
        End Set
    End Property
    Public Shared Property ArchiTaskFolderNameInOutlook() As String
        Get
            Return ls_archiTaskFolderNameInOutlook
        End Get
        Set(value As String)
            ls_archiTaskFolderNameInOutlook = value
        End Set
    End Property

    ''' <summary>
    ''' If this name equals the application folder's name, gf_GetArchiFolder returns the application
    ''' folder itself for mail.
    ''' </summary>
    Public Shared Property ArchiEmailFolderNameInOutlook() As String
        Get
            Return ls_archiEmailFolderNameInOutlook
        End Get
        Set(value As String)
            ls_archiEmailFolderNameInOutlook = value
        End Set
    End Property
    ''' <summary>
    ''' Converted with CInt in lf_ItemSaved, so a value outside the Integer range throws there and
    ''' is reported through the error delegate.
    ''' </summary>
    Public Shared Property GlobalOlClientID() As Long
        Get
            Return li_olclientID
        End Get
        Set(value As Long)
            li_olclientID = value
        End Set
    End Property

    Public Shared Property GlobalUserID() As Guid
        Get
            Return li_userID
        End Get
        Set(value As Guid)
            li_userID = value
        End Set
    End Property


    Public Shared Property GlobalUserContactID() As Guid
        Get
            Return gcontactID
        End Get
        Set(value As Guid)
            gcontactID = value
        End Set
    End Property

#End Region

#Region " Online Service "


#End Region

#Region "Registry "
    Private Shared ls_basevalue = "Software\BRINOMEX\"
    Private Shared AOVKEY As String = "AO2011"

    ''' <summary>
    ''' Built on each read from ls_basevalue and AOVKEY, so setting AoVersion changes the path this
    ''' returns.
    ''' </summary>
    Public Shared Property KeyBaseValue() As String
        Get
            Return ls_basevalue & AOVKEY
        End Get
        Private Set(ByVal value As String)

        End Set
    End Property

    Public Shared Property AoVersion() As String
        Get
            Return AOVKEY
        End Get
        Set(ByVal value As String)
            AOVKEY = value
        End Set
    End Property

#End Region
#Region "Form Messages"
    Public Shared gs_AppName As String = "ArchiOffice"
    Public Shared gs_MessageBoxTitle = "ArchiOffice Outlook Sync Application"
    Private Shared ls_NewRecordSaveMessage As String = "Do you want to save this record in outLook?"
    Private Shared ls_EditedRecordMessage As String = "Do you want to save the changes?"

    Public Shared Property gs_EditedRecordMessage() As Object
        Get
            Return ls_EditedRecordMessage
        End Get
        Set(value As Object)
            ls_EditedRecordMessage = value
        End Set
    End Property
    Public Shared Property gs_NewRecordSaveMessage() As Object
        Get
            Return ls_NewRecordSaveMessage
        End Get
        Set(value As Object)
            ls_NewRecordSaveMessage = value
        End Set
    End Property

#End Region
#Region "Public  method"
    ''' <summary>
    ''' used to set base folder for reading and saving data 
    ''' Note: Only sub folder of this folder will be manipulated
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub gf_SetBaseFolder()
        ' GlobalUserID must already be set because it selects the option row. Any failure,
        ' including one inside the helper calls, is swallowed, so the defaults or any values
        ' assigned before the failure stay in effect.
        Try
            Dim ldt_option As DataTable = clsArchiOfficeHelper.gf_GetUserSyncOption(GlobalUserID)
            If Not (ldt_option Is Nothing) AndAlso ldt_option.Rows.Count > 0 Then
                ' Only the first option row is read. A blank or whitespace-only value keeps the
                ' current base folder name.
                Dim ls_foldername As String = ldt_option.Rows(0).Item("outlook_folder").ToString().Trim()


                If Not String.IsNullOrEmpty(ls_foldername) Then
                    gs_OutlookBaseFolderName = ls_foldername
                End If
            End If


            Dim ls_versionNo As String = clsArchiOfficeHelper.gf_GetEOVersion()

            ' A version string equal to "1" after trimming switches every folder name, the dialog
            ' title and gs_AppName to the alternate set. Any other value keeps the current names.
            If Not String.IsNullOrEmpty(ls_versionNo) AndAlso ls_versionNo.Trim() = "1" Then

                ApplicationFolderNameInOutlook = "EngineerOffice"
                ls_archiEmailFolderNameInOutlook = "EngineerOffice"
                ls_archiTaskFolderNameInOutlook = "EngineerOffice Tasks"
                ls_archiAppointmentFolderNameInOutlook = "EngineerOffice Calendar"
                ls_archiContactFolderNameInOutlook = "EngineerOffice Contacts"
                gs_MessageBoxTitle = "EngineerOffice Outlook Sync Application"
                gs_AppName = "EngineerOffice"
            End If
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' A single connection and a single command are shared by the whole process.
    ''' </summary>
    Public Shared ArchiOfficeConnection As OleDbConnection = Nothing
    Public Shared ArchiOfficeCommand As OleDbCommand = Nothing

    Public Shared Function gf_BuildConnection() As OleDbConnection
        ' Replaces the cached connection on every call. With an empty connection string the
        ' connection becomes Nothing.
        ArchiOfficeConnection = If(Not String.IsNullOrEmpty(gsArchiOfficeConnectionString), New OleDbConnection(gsArchiOfficeConnectionString), Nothing)
        Return ArchiOfficeConnection
    End Function

    Public Shared Function gf_OpenArchiOfficeConnection() As Boolean
        Try
            If ArchiOfficeConnection Is Nothing Then
                gf_BuildConnection()
            End If
            ' With an empty connection string the connection is Nothing, so reading State throws
            ' and the catch below ends the process.
            If ArchiOfficeConnection.State = ConnectionState.Closed Then
                ArchiOfficeConnection.Open()
            End If
            Return True
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_OpenArchiOfficeConnection", New AOOutlookErrArgs("ConnectinString:" & gsArchiOfficeConnectionString & Environment.NewLine & ex.ToString()))
            MessageBox.Show("Sync tool is unable to connect with " & gs_AppName & " database. Please make sure it is running.", CStr(gs_MessageBoxTitle), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            ' Environment.Exit ends the process, so the Return False after it never runs; a call
            ' that returns always returns True.
            Environment.Exit(0)
            Return False
        End Try
    End Function

    Public Shared Function gf_InitializeArchiOfficeCommand() As Boolean
        Try
            ' The command is created only once. Later calls return True without checking whether
            ' the connection has since closed.
            If ArchiOfficeCommand Is Nothing Then
                If gf_OpenArchiOfficeConnection() Then ArchiOfficeCommand = ArchiOfficeConnection.CreateCommand()
            End If
            Return True
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_OpenArchiOfficeConnection", New AOOutlookErrArgs(ex.ToString()))
            Environment.Exit(0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every call returns the same command object with its parameters and text cleared. A caller
    ''' must finish with it before anything else calls gf_GetCommand, because the next call resets
    ''' it.
    ''' </summary>
    Public Shared Function gf_GetCommand() As OleDbCommand
        Try
            If gf_InitializeArchiOfficeCommand() Then
                ArchiOfficeCommand.Parameters.Clear()
                ArchiOfficeCommand.CommandType = CommandType.Text
                ArchiOfficeCommand.CommandText = String.Empty

                Return ArchiOfficeCommand
            Else
                Return Nothing
            End If
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function gf_OutLookApplication() As Microsoft.Office.Interop.Outlook.Application
        Try
            ' The instance is created once and cached for the life of the process. Failure
            ' exits the process.
            If lo_OutlookApp Is Nothing Then
                ' CreateObject binds late through COM, so any failure to start or attach to
                ' Outlook lands in the catch below.
                lo_OutlookApp = CreateObject("Outlook.Application")

            End If

            Return lo_OutlookApp
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_OutLookApplication", New AOOutlookErrArgs(ex.ToString))
            MessageBox.Show("Sync tool was unable to connect with  outlook on this system. Please make sure it is running.", CStr(gs_MessageBoxTitle), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Environment.Exit(0)

        End Try
    End Function

    ''' <summary>
    ''' Works in two steps: first it finds the application folder under a top-level store, then it
    ''' finds the per-type folder inside that. It returns Nothing when the type's Keep flag is
    ''' False, for any other item type, and for mail when no folder has the mail folder name.
    ''' </summary>
    Public Shared Function gf_GetArchiFolder(ByVal le_ItemType As OlItemType) As MAPIFolder
        Dim lo_basefolder As MAPIFolder = Nothing

        Dim los_namespace As Folders = gf_OutLookApplication().GetNamespace("MAPI").Folders
        Dim lo_ArchiFolder As MAPIFolder = Nothing

        For Each lo_namespacefolder As MAPIFolder In los_namespace
            ' This first search compares store names exactly. The fallback below trims both sides
            ' and ignores case.
            If lo_namespacefolder.Name = gs_OutlookBaseFolderName Then
                ' DefaultIfEmpty().First() gives Nothing when no subfolder has the application
                ' name, and that case makes the code below create the folder as a mail-type
                ' folder.
                lo_ArchiFolder = (From lofolder In lo_namespacefolder.Folders Where lofolder.name = ApplicationFolderName Select lofolder).DefaultIfEmpty().First()
                If lo_ArchiFolder Is Nothing Then
                    lo_ArchiFolder = lo_namespacefolder.Folders.Add(ApplicationFolderName, OlDefaultFolders.olFolderInbox)
                End If
                Exit For
            End If
        Next

        'if above scripts do not find the defined folder under outlook namespace then lets check for any 
        'outlook existing data file and try to find the folder 
        If lo_ArchiFolder Is Nothing Then


            ' As a fallback, the code uses a store named Outlook Data File and saves that name in
            ' gs_OutlookBaseFolderName, so later calls find it in the first loop.
            For Each lo_namespacefolder As MAPIFolder In los_namespace
                If lo_namespacefolder.Name.ToUpper().Trim() = ("Outlook Data File").ToUpper().Trim() Then
                    gs_OutlookBaseFolderName = "Outlook Data File"
                    lo_ArchiFolder = (From lofolder In lo_namespacefolder.Folders Where lofolder.name = ApplicationFolderName Select lofolder).DefaultIfEmpty().First()
                    If lo_ArchiFolder Is Nothing Then
                        lo_ArchiFolder = lo_namespacefolder.Folders.Add(ApplicationFolderName, OlDefaultFolders.olFolderInbox)
                    End If
                    Exit For
                End If
            Next
        End If

        ' When neither store exists, the user is told and the process ends, so code after this
        ' point always has an application folder.
        If lo_ArchiFolder Is Nothing Then
            MessageBox.Show("Sync tool cannot find the specified outlook folder. Please check the outlook folder name under prefrences/user/sync ", CStr(gs_MessageBoxTitle), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Environment.Exit(0)
        End If

        Select Case le_ItemType
            Case OlItemType.olContactItem
                ' Returns an existing subfolder with the exact name if there is one; otherwise it
                ' creates one. A newly created contact folder is also shown in the Outlook address
                ' book.
                If (KeepArchiContactInSeperateFolder) Then
                    For Each foldr As MAPIFolder In lo_ArchiFolder.Folders
                        If foldr.Name = ArchiContactFolderNameInOutlook Then
                            Return foldr
                        End If
                    Next
                    lo_basefolder = lo_ArchiFolder.Folders.Add(ArchiContactFolderNameInOutlook, OlDefaultFolders.olFolderContacts)
                    lo_basefolder.ShowAsOutlookAB = True
                End If

            Case OlItemType.olAppointmentItem
                If (KeepArchiAppointmentInSeperaterFolder) Then
                    For Each foldr As MAPIFolder In lo_ArchiFolder.Folders
                        If foldr.Name = ArchiAppointmentFolderNameInOutlook Then
                            Return foldr
                        End If
                    Next
                    lo_basefolder = lo_ArchiFolder.Folders.Add(ArchiAppointmentFolderNameInOutlook, OlDefaultFolders.olFolderCalendar)
                End If
            Case OlItemType.olTaskItem
                If (KeepArchiTasksInSeperaterFolder) Then
                    For Each foldr As MAPIFolder In lo_ArchiFolder.Folders
                        If foldr.Name = ArchiTaskFolderNameInOutlook Then
                            Return foldr
                        End If
                    Next
                    lo_basefolder = lo_ArchiFolder.Folders.Add(ArchiTaskFolderNameInOutlook, OlDefaultFolders.olFolderTasks)
                End If
            Case OlItemType.olMailItem
                ' Mail never creates a folder: it uses the application folder when the names
                ' match, or a direct subfolder with that name, and otherwise falls through to
                ' Nothing.
                If ArchiEmailFolderNameInOutlook = lo_ArchiFolder.Name Then
                    Return lo_ArchiFolder
                Else
                    For Each foldr As MAPIFolder In lo_ArchiFolder.Folders
                        If foldr.Name = ArchiEmailFolderNameInOutlook Then
                            Return foldr
                        End If
                    Next
                End If
        End Select
        ' Nothing for every path that did not return or create a folder above.
        Return lo_basefolder
    End Function
    ''' <summary>
    ''' Chooses the prompt from gi_ItemType, so that field must describe the current item before the
    ''' dialog is shown.
    ''' </summary>
    Private Shared Function lf_GetMessagePrompt() As String
        If (gi_ItemType = enm_RecordType.NewRecord) Then
            Return gs_NewRecordSaveMessage
        ElseIf gi_ItemType = enm_RecordType.EditedRecord Then
            Return gs_EditedRecordMessage
        Else
            Return String.Empty
        End If
    End Function
    Private Shared Function lf_GetDialogResult() As MsgBoxResult
        ' Shows Yes/No/Cancel with Yes as the default, on the default desktop. The DialogResult is
        ' stored as a MsgBoxResult, whose Yes, No and Cancel values are the same numbers.
        Dim ln_DialogResult As MsgBoxResult = MessageBox.Show(lf_GetMessagePrompt(), gs_MessageBoxTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
        Return ln_DialogResult
    End Function
    ''' <summary>
    ''' Runs when the current Outlook item is closing. Only an unsaved item causes a prompt: Yes
    ''' tags it SAVE, No tags it DEL and stops the later database write, and Cancel only sets
    ''' lb_cancel. Both Yes and No save the item, so the tag is stored in Outlook.
    ''' </summary>
    Protected Shared Sub lf_ItemClose(ByRef lb_cancel As Boolean)
        Try

            Dim ln_DialogResult As MsgBoxResult
            If go_ItemType = OlItemType.olContactItem Then
                If Not go_ContactItem.Saved Then
                    ln_DialogResult = lf_GetDialogResult()

                    If ln_DialogResult = MsgBoxResult.Yes Then
                        ' The ArchiOS user property must already exist on the item, because its
                        ' Value is set here without the check that lf_SetObjectProperties makes.
                        go_ContactItem.UserProperties("ArchiOS").Value = "SAVE"
                        gi_ItemType = enm_RecordType.EditedRecord
                        go_ContactItem.Save()
                    ElseIf ln_DialogResult = MsgBoxResult.No Then
                        ' The item is still saved so that the DEL tag is kept; go_DonotSaveItem
                        ' makes lf_ItemSaved skip the database write that would otherwise follow.
                        go_DonotSaveItem = True
                        go_ContactItem.UserProperties("ArchiOS").Value = "DEL"
                        go_ContactItem.Save()
                    Else
                        ' Cancel saves nothing and only reports back to the caller through
                        ' lb_cancel.
                        lb_cancel = True
                    End If
                End If

            ElseIf go_ItemType = OlItemType.olTaskItem Then
                If Not go_Task.Saved Then
                    ln_DialogResult = lf_GetDialogResult()

                    If ln_DialogResult = MsgBoxResult.Yes Then
                        go_Task.UserProperties("ArchiOS").Value = "SAVE"
                        go_Task.Save()
                    ElseIf ln_DialogResult = MsgBoxResult.No Then
                        go_DonotSaveItem = True
                        go_Task.UserProperties("ArchiOS").Value = "DEL"
                        go_Task.Save()
                    Else
                        lb_cancel = True
                    End If
                End If

            ElseIf go_ItemType = OlItemType.olAppointmentItem Then
                If Not go_Appointment.Saved Then
                    ln_DialogResult = lf_GetDialogResult()

                    If ln_DialogResult = MsgBoxResult.Yes Then
                        go_Appointment.UserProperties("ArchiOS").Value = "SAVE"
                        go_Appointment.Save()
                    ElseIf ln_DialogResult = MsgBoxResult.No Then
                        go_DonotSaveItem = True
                        go_Appointment.UserProperties("ArchiOS").Value = "DEL"
                        go_Appointment.Save()
                    Else
                        lb_cancel = True
                    End If
                End If
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' An item that was moved or deleted while open is ignored by matching this exact
            ' message text. Every other COM error is rethrown.
            If Not ex.Message = "The item has been moved or deleted." Then Throw ex
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current Outlook item to the database when the item is unsaved or gb_syncprocess
    ''' is set. Contacts go through go_AOContact, while appointments and tasks update event
    ''' gi_ItemID and add attendees. Any error is sent to the error delegate and not rethrown.
    ''' </summary>
    Protected Shared Sub lf_ItemSaved(ByRef lb_cancel As Boolean)
        Try
            If go_DonotSaveItem Then Return
            If go_ItemType = OlItemType.olContactItem Then
                If Not go_ContactItem.Saved OrElse gb_syncprocess Then
                    ' Copies the Outlook fields into go_AOContact with Outlook as the winning
                    ' side, marks the record dirty and saves it. The SAVE and OLD tags are then
                    ' set on the Outlook item, but the item is not saved again here.
                    clsContactHelper.gf_InitilizeContactBasic(go_ContactItem, go_AOContact, Enm_RecordPeriority.Outlook, True)
                    go_AOContact.MyState = BoState.Dirty
                    go_AOContact.save()
                    lf_SetObjectProperties(go_ContactItem, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_ContactItem, "Type", "OLD")
                    gi_ItemType = enm_RecordType.EditedRecord
                End If

            ElseIf go_ItemType = OlItemType.olAppointmentItem Then
                If Not go_Appointment.Saved OrElse gb_syncprocess Then
                    Dim ll_contactId As Guid = Guid.Empty

                    Dim ls_reciepent As String
                    ' Recipient summary: more than one recipient gives "<Multiple>"; exactly one
                    ' gives that contact's name, or "<None>" when no contact matches the address;
                    ' none gives an empty string.
                    If go_Appointment.Recipients.Count() > 1 Then
                        ls_reciepent = "<Multiple>"
                    ElseIf go_Appointment.Recipients.Count() = 1 Then
                        If (clsArchiOfficeHelper.gf_GetContactIDByEmail(go_Appointment.Recipients.Item(1).Address) = Guid.Empty) Then
                            ls_reciepent = "<None>"
                        Else
                            ls_reciepent = clsArchiOfficeHelper.gf_GetContactNameByEmail(go_Appointment.Recipients.Item(1).Address)
                        End If
                    Else
                        ls_reciepent = String.Empty
                    End If
                    Dim ls_multipleadd As String = ""
                    Dim ls_Prjna As String = ""
                    Dim ls_subject As String = ""
                    Try
                        ls_subject = go_Appointment.Subject
                        ' Expects a bracketed project name, a second bracketed part, then a colon
                        ' before the subject; any other subject is kept whole.
                        If ls_subject Like gs_ProjectSubjectLayout Then
                            ' Example: "[P100][Addon]:Meeting" gives a project of "P100" (text
                            ' between index 1 and the first "]" at index 5), an add-on of "Addon"
                            ' (from index 7 up to the next "]"), and a subject of "Meeting"
                            ' (everything after the colon).
                            ls_Prjna = ls_subject.Substring(1, ls_subject.IndexOf("]", 1) - 1)

                            ls_multipleadd = ls_subject.Substring(ls_subject.IndexOf("]") + 2)
                            If ls_multipleadd.Length > 0 Then
                                ls_multipleadd = ls_multipleadd.Substring(0, ls_multipleadd.IndexOf("]"))
                            End If

                            ls_subject = ls_subject.Substring(ls_subject.IndexOf(":") + 1)
                        End If
                    Catch ex As System.Exception

                    End Try

                    ' If reading the subject threw an error it is still the initial empty string,
                    ' and a subject of Nothing also becomes empty.
                    If ls_subject Is Nothing Then ls_subject = ""

                    ' The appointment's Start fills both of the first two date arguments and End
                    ' follows them. The task call below passes its StartDate and DueDate in the
                    ' same positions.
                    clsArchiOfficeHelper.gf_UpdateEvent(gi_ItemID, ls_subject, _
                                                        go_Appointment.Body, _
                                                        go_Appointment.Start, _
                                                        go_Appointment.Start, _
                                                        go_Appointment.End, _
                                                        go_Appointment.CreationTime, _
                                                        False, _
                                                        go_Appointment.LastModificationTime, _
                                                        go_Appointment.AllDayEvent, _
                                                        go_Appointment.Duration, _
                                                        ls_reciepent, False, ls_Prjna, ls_multipleadd)

                    ' Tags are written only when the ArchiOS property already exists on the
                    ' appointment, while the contact and task paths add the tags when they are
                    ' missing.
                    If go_Appointment.UserProperties("ArchiOS") IsNot Nothing Then
                        lf_SetObjectProperties(go_Appointment, "ArchiOS", "SAVE")
                        lf_SetObjectProperties(go_Appointment, "Type", "OLD")
                        gi_ItemType = enm_RecordType.EditedRecord
                    End If

                    Dim lo_userid As Guid = GlobalUserID
                    For Each lo_attendee As Recipient In go_Appointment.Recipients

                        ' An attendee is created only when updating the existing row returns 0 and
                        ' a contact matches the recipient's address; recipients with no matching
                        ' contact are skipped.
                        If clsArchiOfficeHelper.gf_UpdateEventAttendee(gi_ItemID, lo_attendee.Address) = 0 Then
                            ll_contactId = clsArchiOfficeHelper.gf_GetContactIDByEmail(lo_attendee.Address)
                            If ll_contactId <> Guid.Empty Then
                                clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, lo_userid.ToString(), ll_contactId.ToString(), lo_attendee.Name, False)
                            End If
                        End If
                    Next


                End If
            ElseIf go_ItemType = OlItemType.olTaskItem Then
                If Not go_Task.Saved OrElse gb_syncprocess Then
                    Dim ls_reciepent As String
                    ' A single recipient is checked with gf_GetContactIDByName on its Name, and
                    ' the stored name then comes from gf_GetContactNameByEmail on its Address.
                    If go_Task.Recipients.Count() > 1 Then
                        ls_reciepent = "<Multiple>"
                    ElseIf go_Task.Recipients.Count() = 1 Then
                        If (clsArchiOfficeHelper.gf_GetContactIDByName(go_Task.Recipients.Item(1).Name) = Guid.Empty) Then
                            ls_reciepent = "<None>"
                        Else
                            ls_reciepent = clsArchiOfficeHelper.gf_GetContactNameByEmail(go_Task.Recipients.Item(1).Address)
                        End If
                    Else
                        ls_reciepent = String.Empty
                    End If

                    Dim ls_subject As String, ls_projectName As String = ""
                    Dim ls_projectAddon As String = ""

                    Try
                        ls_subject = go_Task.Subject
                        ' Same split as the appointment path. A subject that does not fit the
                        ' layout is kept whole, and because ls_subject has no initial value, a
                        ' failed read leaves it Nothing until the check below.
                        If ls_subject Like gs_ProjectSubjectLayout Then
                            ls_projectName = ls_subject.Substring(1, ls_subject.IndexOf("]", 1) - 1)

                            ls_projectAddon = ls_subject.Substring(ls_subject.IndexOf("]") + 2)
                            If ls_projectAddon.Length > 0 Then
                                ls_projectAddon = ls_projectAddon.Substring(0, ls_projectAddon.IndexOf("]"))
                            End If

                            ls_subject = ls_subject.Substring(ls_subject.IndexOf(":") + 1)
                        End If

                    Catch ex As System.Exception

                    End Try
                    If ls_subject Is Nothing Then ls_subject = ""


                    ' Tasks pass go_Task.Complete in the slot where appointments pass False, pass
                    ' False for all-day, pass a fixed duration of 1, and set the trailing flag to
                    ' True.
                    clsArchiOfficeHelper.gf_UpdateEvent(gi_ItemID, ls_subject, _
                                                        go_Task.Body, _
                                                        go_Task.StartDate, _
                                                        go_Task.StartDate, _
                                                        go_Task.DueDate, _
                                                        go_Task.CreationTime, _
                                                        go_Task.Complete, _
                                                        go_Task.LastModificationTime, _
                                                        False, 1, ls_reciepent, True, ls_projectName, ls_projectAddon)

                    lf_SetObjectProperties(go_Task, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_Task, "Type", "OLD")
                    gi_ItemType = enm_RecordType.EditedRecord
                    Dim ll_contactId As Guid = Guid.Empty
                    Dim ll_outLookclientId As Integer = CInt(GlobalOlClientID)
                    For Each lo_attendee As Recipient In go_Task.Recipients

                        ' Task attendees are matched by recipient Name and created with the client
                        ' id as creator and the Address as display text, while appointments use
                        ' the address and the user id.
                        If clsArchiOfficeHelper.gf_UpdateEventAttendee(gi_ItemID, lo_attendee.Name) = 0 Then
                            ll_contactId = clsArchiOfficeHelper.gf_GetContactIDByEmail(lo_attendee.Address)
                            If ll_contactId <> Guid.Empty Then
                                clsArchiOfficeHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, CStr(ll_outLookclientId), ll_contactId.ToString(), lo_attendee.Address, False)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
            ' Errors are reported but not rethrown, so a failed database write does not stop
            ' Outlook's own save.
            OnAOOutlookErrorEvnt.Invoke("lf_ItemSaved:    Item type  " & go_ItemType.ToString, New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Late-bound, so it works on any item that has UserProperties. It adds a text property when
    ''' the name is missing, sets its value, and returns False on any failure. It never saves the
    ''' item.
    ''' </summary>
    Protected Shared Function lf_SetObjectProperties(ByRef userObject As Object, ByVal PropertyName As String, ByVal PropertyValue As String) As Boolean
        Try
            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            End If
            userObject.UserProperties(PropertyName).Value = PropertyValue
            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' When the property is missing it is created with an empty value, which changes the unsaved
    ''' item. It then returns "0" if isInttype is set, or otherwise the empty value. A Value of
    ''' Nothing throws and gives String.Empty.
    ''' </summary>
    Protected Shared Function lf_GetObjectProperty(ByRef userObject As Object, ByVal PropertyName As String, Optional ByVal isInttype As Boolean = False) As String
        Try
            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText).value = ""
                If isInttype Then Return "0"
            End If
            Return userObject.UserProperties(PropertyName).Value.ToString
        Catch ex As System.Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' A non-empty OUTLOOKID already on the item always wins. Otherwise, with gs_GlobalID
    ''' "1a2b3c4d-5e6f" and othervalue "42", the result is "1a2b3c4d-5e6f_42", or "" when returnval
    ''' is False. On an exception it returns a new random 13-character prefix that does not use
    ''' othervalue.
    ''' </summary>
    Protected Shared Function lf_GetOutlookID(ByRef userObject As Object, ByVal othervalue As String, Optional ByVal returnval As Boolean = True) As String
        Dim ls_otId As String
        Try
            If userObject.UserProperties("OUTLOOKID") IsNot Nothing Then
                If Not String.IsNullOrEmpty(userObject.UserProperties("OUTLOOKID").Value.ToString()) Then

                    ls_otId = userObject.UserProperties("OUTLOOKID").Value.ToString()

                    Return ls_otId
                End If
            End If
            If returnval Then
                Return gs_GlobalID & "_" & othervalue
            Else
                Return ""
            End If

        Catch ex As System.Exception
            Return Guid.NewGuid().ToString().Substring(0, 13)
        End Try

    End Function
    ''' <summary>
    ''' Appointments and tasks share the "event" sync stamp. A missing stamp, or any other item
    ''' type, gives the Date default, which is replaced by the time five years before now.
    ''' </summary>
    Public Shared Function gf_GetLastSyncDate(ByVal ItemType As OlItemType) As Date
        Dim ld_retdate As Date = Nothing
        Select Case ItemType
            Case OlItemType.olAppointmentItem, OlItemType.olTaskItem
                ld_retdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "event")
            Case OlItemType.olContactItem
                ld_retdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "contact")
            Case OlItemType.olMailItem
                ld_retdate = clsArchiOfficeHelper.gf_GetSyncDate(GlobalUserID, "email")
        End Select
        If ld_retdate = Nothing Then
            ld_retdate = DateTime.Now.AddYears(-5)
        End If
        Return ld_retdate
    End Function

    ''' <summary>
    ''' Other item types update nothing, and the result is always True whatever the helper does.
    ''' </summary>
    Public Shared Function gf_SetLastSyncDate(ByVal ItemType As OlItemType, ByVal Syncdate As Date) As Boolean
        Select Case ItemType
            Case OlItemType.olAppointmentItem, OlItemType.olTaskItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "event", Syncdate)
            Case OlItemType.olContactItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "contact", Syncdate)
            Case OlItemType.olMailItem
                clsArchiOfficeHelper.gf_UpdateSyncDate(GlobalUserID, "email", Syncdate)
        End Select
        Return True
    End Function

    Public Shared Function gf_NumbertoGUID(ByVal lNumber As Integer) As Guid
        Dim lc_cnst As String = "-0000-0000-0000-000000000000"
        Dim lo_guid As New Guid
        Dim lc_hexanbr As String = lNumber.ToString("X")
        ' Left-pads the hex form to eight digits by dropping one "0" for each hex digit: 4096
        ' gives "1000" and then "00001000". A negative number already has eight digits, so -1
        ' gives FFFFFFFF.
        lc_hexanbr = ("00000000").Remove(0, lc_hexanbr.Length) & lc_hexanbr

        ' Example: 255 gives 000000FF-0000-0000-0000-000000000000.
        Guid.TryParse(lc_hexanbr & lc_cnst, lo_guid)
        Return lo_guid

    End Function
    ''' <summary>
    ''' An empty side yields the other side, and values that differ only in case keep the database
    ''' text. When they differ otherwise, ArchiOffice priority keeps the database value and any
    ''' other priority, None included, takes Outlook's: "A" and "B" with Outlook priority give "B".
    ''' </summary>
    Protected Shared Function lf_GetMergeVale(ByVal ls_AoValue As String, ByVal ls_OutlookValue As String, ByVal lo_RecordPeriority As Enm_RecordPeriority) As String
        If String.IsNullOrEmpty(ls_AoValue) Then Return ls_OutlookValue
        If String.IsNullOrEmpty(ls_OutlookValue) Then Return ls_AoValue
        If ls_AoValue.ToUpper() = ls_OutlookValue.ToUpper() Then Return ls_AoValue
        If ls_AoValue.ToUpper() <> ls_OutlookValue.ToUpper() Then
            Return If(lo_RecordPeriority = Enm_RecordPeriority.ArchiOffice, ls_AoValue, ls_OutlookValue)
        End If
        Return ls_AoValue
    End Function

    Protected Shared Function lf_ConvertToString(ByVal lo_object As Object) As String
        Return If(lo_object Is Nothing, String.Empty, lo_object.ToString)
    End Function

    ''' <summary>
    ''' Finds the Outlook item whose OUTLOOKID equals the given id, or the id stored for item_id in
    ''' the matching sync field. Appointments are searched in the calendar folder first and then in
    ''' the task folder; other types are searched in their own folder. It returns Nothing when there
    ''' is no folder, no id or no match.
    ''' </summary>
    Protected Shared Function lf_GetOutlookItemID(ByVal item_id As Object, ByVal itemtype As OlItemType, Optional ByVal strongtype As Boolean = False, Optional ByVal itemOutlookID As String = "") As Object
        Dim ls_fieldname As String

        Dim lo_itemfolder As MAPIFolder = Nothing
        Dim ls_entryID As String = String.Empty
        Dim ln_eventtype As gEventType
        Select Case itemtype
            Case OlItemType.olAppointmentItem
                ls_fieldname = "user_sync_event"
                If Not String.IsNullOrEmpty(itemOutlookID) Then
                    ls_entryID = itemOutlookID
                Else
                    ls_entryID = clsArchiOfficeHelper.gf_GetOutlookEntryID(item_id, ls_fieldname)
                End If

                ln_eventtype = gEventType.Appointment

                ' With strongtype True the event row is not read, so the type stays Appointment
                ' and the calendar is always searched first.
                If Not strongtype Then
                    Dim ldt_event As DataTable = clsArchiOfficeHelper.gf_GetEventDetailByID(CType(item_id, Integer))
                    For Each ldr_row As DataRow In ldt_event.Rows
                        ln_eventtype = clsEventHelper.lf_GetEventType(ldr_row("event_type_id").ToString())
                        Exit For
                    Next
                End If
                Dim lo_appointfolder As MAPIFolder
                ' An id of 14 or more characters, or an Appointment or Milestone type, sends the
                ' search to the calendar folder.
                If ls_entryID.Length >= 14 OrElse ln_eventtype = gEventType.Appointment OrElse ln_eventtype = gEventType.Milestone Then
                    lo_appointfolder = gf_GetArchiFolder(OlItemType.olAppointmentItem)
                    Dim items As Microsoft.Office.Interop.Outlook.Items = lo_appointfolder.Items
                    ' Recurring appointments are expanded and the items are sorted by Start, so
                    ' the first match in start order is returned.
                    items.IncludeRecurrences = True
                    items.Sort("[Start]")
                    Dim lo_appointment As Object = (From itm In items Where itm.UserProperties("OUTLOOKID") IsNot Nothing AndAlso itm.UserProperties("OUTLOOKID").value = ls_entryID Select itm).DefaultIfEmpty().First()


                    ' An ID that is not found among appointments falls through to a search of
                    ' the task folder with the same ID.
                    If lo_appointment Is Nothing Then
                        lo_itemfolder = gf_GetArchiFolder(OlItemType.olTaskItem)
                        Exit Select
                    End If
                    Return lo_appointment
                ElseIf ln_eventtype = gEventType.Todo Then
                    lo_itemfolder = gf_GetArchiFolder(OlItemType.olTaskItem)
                End If
            Case OlItemType.olTaskItem
                ls_fieldname = "user_sync_event"
                lo_itemfolder = gf_GetArchiFolder(OlItemType.olTaskItem)

            Case OlItemType.olContactItem
                ls_fieldname = "user_sync_contact"

                lo_itemfolder = gf_GetArchiFolder(OlItemType.olContactItem)

            Case OlItemType.olMailItem
                ls_fieldname = "user_sync_email"

                lo_itemfolder = clsEmail.gf_GetMailFolder(item_id, Nothing, False)

        End Select

        ' A Keep flag set to False makes gf_GetArchiFolder return Nothing, and that ends the
        ' search here.
        If lo_itemfolder Is Nothing Then Return Nothing
        ' The id is resolved again with the same precedence, because the Select cases above other
        ' than appointment did not set it.
        If Not String.IsNullOrEmpty(itemOutlookID) Then
            ls_entryID = itemOutlookID
        Else
            ls_entryID = clsArchiOfficeHelper.gf_GetOutlookEntryID(item_id, ls_fieldname)
        End If

        If Not String.IsNullOrEmpty(ls_entryID.Trim) Then
            Dim lo_outltitm As Object = Nothing

            ' Compares the OUTLOOKID text exactly and returns the first match, or Nothing when
            ' there is none.
            lo_outltitm = (From otitm In lo_itemfolder.Items Where otitm.UserProperties("OUTLOOKID") IsNot Nothing AndAlso otitm.UserProperties("OUTLOOKID").Value.ToString() = ls_entryID).DefaultIfEmpty.First()

            Return lo_outltitm
        Else
            Return Nothing

        End If


    End Function

    ''' <summary>
    ''' Copies each non-null column into the public property with the same name, matched
    ''' case-sensitively. Columns with no such property are skipped. A value whose type does not
    ''' suit the property makes SetValue throw, and that exception reaches the caller.
    ''' </summary>
    Public Shared Sub gf_FillObjectProperties(ByRef _Objtype As Object, ByVal _datarow As DataRow)
        Dim t As System.Type = _Objtype.GetType()

        Dim properties() As PropertyInfo = t.GetProperties()


        Dim ls_colname As String
        Dim objProperty As PropertyInfo
        For Each ldc_col As DataColumn In _datarow.Table.Columns
            If _datarow(ldc_col) Is DBNull.Value Then Continue For
            ls_colname = ldc_col.ColumnName

            objProperty = t.GetProperty(ls_colname)
            If Not objProperty Is Nothing Then
                objProperty.SetValue(_Objtype, _datarow(ldc_col), Nothing)
            End If

        Next


    End Sub
    ''' <summary>
    ''' Chooses the SQL type from the property's type name and returns the value, with DBNull
    ''' standing for Nothing.
    ''' </summary>
    Public Shared Sub gf_SetPrmSQlTypeAndValue(ByVal classObject As Object, ByVal ObjectProperty As Reflection.PropertyInfo, ByRef prmsqltype As SqlDbType, ByRef _prmvalue As Object)
        Dim lo_Fieldvalue As Object
        ' Because the match uses Contains, nullable wrappers such as Nullable of Int32 also match.
        ' A type matching none of these branches leaves prmsqltype as the caller passed it.
        If ObjectProperty.PropertyType.FullName.Contains("System.Int32") Then
            prmsqltype = SqlDbType.Int
            lo_Fieldvalue = ObjectProperty.GetValue(classObject, Nothing)

        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Guid") Then
            prmsqltype = SqlDbType.UniqueIdentifier
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.DateTime") Then
            prmsqltype = SqlDbType.DateTime

        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Double") Then
            prmsqltype = SqlDbType.Decimal
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.String") Then
            prmsqltype = SqlDbType.VarChar

        End If
        lo_Fieldvalue = ObjectProperty.GetValue(classObject, Nothing)
        ' Strings that are Nothing or empty become DBNull. For Variant, _prmvalue is left
        ' unchanged, and other types pass their value through unless it is Nothing.
        If prmsqltype = SqlDbType.VarChar Then
            If lo_Fieldvalue Is Nothing OrElse String.IsNullOrEmpty(lo_Fieldvalue.ToString()) Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = lo_Fieldvalue
            End If
        ElseIf prmsqltype = SqlDbType.Variant Then
        Else
            If lo_Fieldvalue Is Nothing Then
                _prmvalue = DBNull.Value
            Else
                _prmvalue = lo_Fieldvalue
            End If
        End If


    End Sub
    ''' <summary>
    ''' Longer text keeps maxLength - 3 characters plus " ...". Example: 15 characters with a limit
    ''' of 10 give 7 + 4 = 11 characters. The limit must be at least 3 when the text is longer.
    ''' </summary>
    Public Shared Function TruncateString(ByVal strText As String, ByVal maxLength As Integer) As String
        If String.IsNullOrEmpty(strText) Then
            Return strText
        ElseIf strText.Length > maxLength Then
            ' A maxLength below 3 gives a negative Substring length and throws when the text is
            ' longer than the limit.
            Return strText.Substring(0, maxLength - 3) + " ..."
        Else
            Return strText
        End If
    End Function
    ''' <summary>
    ''' Returns the same GUIDs that gf_NumbertoGUID builds from 3, 2, 1 and 4. Any other event type
    ''' falls off the end and returns Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetEventTypeID(ByVal eventType As gEventType) As Guid
        Select Case eventType
            Case gEventType.Appointment
                Return New Guid("00000003-0000-0000-0000-000000000000")

            Case gEventType.Todo
                Return New Guid("00000002-0000-0000-0000-000000000000")
            Case gEventType.Milestone
                Return New Guid("00000001-0000-0000-0000-000000000000")
            Case gEventType.Submittal
                Return New Guid("00000004-0000-0000-0000-000000000000")
        End Select
    End Function

#Region "Delete sync deleted item "
    ''' <summary>
    ''' For each deleted-item row of this type, the code deletes the matching Outlook item and then
    ''' removes all handled rows from sync_deleted_items in one statement. Rows whose item is not
    ''' found are still removed, while rows for recurring items are left for a later run.
    ''' </summary>
    Public Shared Sub gf_DeleteSyncDeletedItem(ByVal s_type As OlItemType)
        Try
            Dim ldt_deletedItem As DataTable = clsArchiOfficeHelper.gf_GetSyncedDeletedItem(s_type, GlobalUserID)
            Dim ls_deleteStr As String = ""
            Dim lo_outlookitm As Object
            For Each lr_deleteItem As Object In ldt_deletedItem.Rows
                If Not String.IsNullOrEmpty(lr_deleteItem("sync_id_outlook").ToString()) Then
                    lo_outlookitm = lf_GetOutlookItemID("", s_type, True, lr_deleteItem("sync_id_outlook").ToString().Trim())

                    If Not lo_outlookitm Is Nothing Then
                        Try
                            ' A recurring item is skipped before its id is added to the delete
                            ' list. If reading IsRecurring throws, for example on an item without
                            ' it, the deletion goes ahead.
                            If lo_outlookitm.IsRecurring Then
                                Continue For
                            End If
                        Catch ex As System.Exception

                        End Try
                        lo_outlookitm.Delete()
                    End If
                    ' Single quotes are doubled for the SQL literal, so O'Neil becomes 'O''Neil'.
                    ' Each entry ends with a comma, and the statement below removes the last one.
                    ls_deleteStr &= "'" & lr_deleteItem("sync_id_outlook").ToString().Trim().Replace("'", "''") & "',"
                End If
            Next
            If Not String.IsNullOrEmpty(ls_deleteStr) Then
                ls_deleteStr = "Delete From sync_deleted_items where sync_id_outlook in(" & ls_deleteStr.Substring(0, ls_deleteStr.Length - 1) & ")"

                clsArchiOfficeHelper.gf_ExecuteNonQuery(ls_deleteStr)
            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt.Invoke("gf_DeleteSyncDeletedItem", New AOOutlookErrArgs(ex.ToString))

        End Try
    End Sub

    ''' <summary>
    ''' used to get CurrentTime time different in seconds difference is 
    ''' calculated in second to get exact 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub gf_SetServerTimeDiff()
        Try
            ' With no server data the existing offset stays as it is.
            If String.IsNullOrEmpty(gs_ServerTimeZoneInfo) Then Exit Sub
            gs_ServerTimeZoneInfo = gs_ServerTimeZoneInfo.Replace("#", " ")
            Dim strArr() As String
            Dim ln_day, ln_Hour, ln_minute, ln_month, ln_year, ln_second, ln_Millisecond As Integer
            Dim ld_serverTime As DateTime

            ' After "#" becomes a space, the text is split on "|" and "." into "KEY:value" pieces,
            ' and each value is taken from the text after the first colon.
            strArr = gs_ServerTimeZoneInfo.Split("|.".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim ls_timezone As String
            ld_serverTime = New DateTime

            For Each ls_row As String In strArr
                Select Case ls_row.Split(":")(0)
                    Case "ZONEID"
                        ls_timezone = ls_row.Split(":")(1)
                    Case "YEAR"
                        ln_year = CInt(ls_row.Split(":")(1))
                    Case "MONTH"
                        ln_month = CInt(ls_row.Split(":")(1))
                    Case "DAY"
                        ln_day = CInt(ls_row.Split(":")(1))
                    Case "HOUR"
                        ln_Hour = CInt(ls_row.Split(":")(1))
                    Case "MINUTE"
                        ln_minute = CInt(ls_row.Split(":")(1))
                    Case "SECOND"
                        ln_second = CInt(ls_row.Split(":")(1))
                    Case "MILLISECOND"
                        ln_Millisecond = CInt(ls_row.Split(":")(1))

                End Select

            Next
            ' A missing YEAR, MONTH or DAY leaves that part at 0, so building the date throws and
            ' the catch sets the offset to 0.
            ld_serverTime = New Date(ln_year, ln_month, ln_day, ln_Hour, ln_minute, ln_second, ln_Millisecond)
            Dim ld_datetime As Date = DateTime.Now
            ' Local time minus server time, in seconds. The result is positive when the local
            ' clock is ahead, and adding it converts server timestamps to local time.
            Dim ldb_seconds As Double = ld_datetime.Subtract(ld_serverTime).TotalSeconds
            gd_ServerTimeDiffinSecond = CDec(ldb_seconds)

        Catch ex As System.Exception
            gd_ServerTimeDiffinSecond = 0
        End Try
    End Sub
    ''' <summary>
    ''' return server modify time according to archioffice server time zone
    ''' </summary>
    ''' <param name="modifydate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function lf_GetServerTime(ByVal modifydate As DateTime) As DateTime
        ' With an offset of 120 seconds, a server stamp of 10:00:00 becomes 10:02:00.
        Dim ld_timeseconds As Double = Convert.ToDouble(gd_ServerTimeDiffinSecond)
        Return modifydate.AddSeconds(ld_timeseconds)
    End Function

    ''' <summary>
    ''' Compares the row's modify_date, shifted by the server offset, with the Outlook date. Equal
    ''' dates give None, an Outlook date of 1/1/4501 gives ArchiOffice, and otherwise the later date
    ''' wins. An empty or unparsable modify_date gives Outlook.
    ''' </summary>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal lo_AORecord As DataRow, ByVal lo_OutlookRecordModificationDate As Date) As Enm_RecordPeriority
        Dim aoDate As Date
        If String.IsNullOrEmpty(lo_AORecord("modify_date").ToString) Then Return Enm_RecordPeriority.Outlook
        If Date.TryParse(lo_AORecord("modify_date"), aoDate) Then
            aoDate = lf_GetServerTime(aoDate)
            ' Example: with an offset of 3600, a row modified at 10:00 counts as 11:00, so against
            ' an Outlook date of 10:30 the result is ArchiOffice.
            If Date.Compare(aoDate, Date.Parse(lo_OutlookRecordModificationDate)) = 0 Then
                Return Enm_RecordPeriority.None
            ElseIf Date.Compare(Date.Parse(lo_OutlookRecordModificationDate), Date.Parse("1/1/4501")) = 0 Then
                Return Enm_RecordPeriority.ArchiOffice
            Else
                Return If(Date.Compare(aoDate, lo_OutlookRecordModificationDate) > 0, Enm_RecordPeriority.ArchiOffice, Enm_RecordPeriority.Outlook)
            End If
        Else
            Return Enm_RecordPeriority.Outlook
        End If
    End Function


    ''' <summary>
    ''' Same rules as the DataRow overload for a date that is already known. The database date is
    ''' shifted before the equality and 1/1/4501 checks, and later wins otherwise.
    ''' </summary>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal ld_AODate As Date, ByVal ld_outlookDate As Date) As Enm_RecordPeriority

        ld_AODate = lf_GetServerTime(ld_AODate)
        If Date.Compare(ld_AODate, ld_outlookDate) = 0 Then
            Return Enm_RecordPeriority.None
        ElseIf Date.Compare(Date.Parse(ld_outlookDate), Date.Parse("1/1/4501")) = 0 Then
            Return Enm_RecordPeriority.ArchiOffice
        Else
            Return If(Date.Compare(ld_AODate, ld_outlookDate) > 0, Enm_RecordPeriority.ArchiOffice, Enm_RecordPeriority.Outlook)
        End If
    End Function

#End Region
#End Region

End Class
