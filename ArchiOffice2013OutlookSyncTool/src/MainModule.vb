Imports System.IO
Imports System.Resources
Imports ArchiOffice2013OutlookSync
Imports ArchiOffice2013OutlookSync.clsAOGeneral
Imports OlItemType = Microsoft.Office.Interop.Outlook.OlItemType


Module MainModule

    Public Const msgInfoOK As Integer = vbOKOnly + vbInformation 'Shows information OK Dialog Box 
    Public Const msgQYN As Integer = vbYesNo + vbQuestion 'Show Yes/No dialog
    Public Const msgCOK As Integer = vbOKOnly + vbCritical
    Public Const msgCYN As Integer = vbYesNo + vbCritical

    ''' <summary>
    ''' Event source for errors from the general class; ErrorLog is bound to its error event through
    ''' Handles as well as through the Register call in Main.
    ''' </summary>
    Private WithEvents ErrorOccured As clsAOGeneral

    Private WithEvents AOOutlookSyncPrograss As clsAOGeneral

    ''' <summary>
    ''' Main sets this and AppPath to the startup folder, so gp_GetUpdates and gf_GetWebDoc treat it
    ''' as non-empty and use the install folder for update files.
    ''' </summary>
    Dim gs_AutoUpdateFolder As String
    Dim AppPath As String

    Public Const REGFOLDER = "AOOL2013"

    ''' <summary>
    ''' ANSI entry point of the system sound function; gp_playSound passes SND_ASYNC so the call
    ''' returns without waiting for the sound to finish.
    ''' </summary>
    Public Declare Function sndPlaySound Lib "WINMM.DLL" Alias "sndPlaySoundA" (ByVal lpszSoundName As String, ByVal uFlags As Integer) As Integer
    Public gb_CancelPressed As Boolean
    Public Const SND_ASYNC As Short = 1
    ''' <summary>
    ''' Counts the error entries written by ErrorLog during this process, so each block in log.txt
    ''' carries a running number starting at 1.
    ''' </summary>
    Private ErrorEntries As Short = 0
    Private ErrorLogFileName As String = String.Empty
    ''' <summary>
    ''' Created once when the module loads and reused by every progress callback, so repeated
    ''' progress events update the same window instead of opening new ones.
    ''' </summary>
    Public go_SyncPrograssForm As New msgForm
    Public gb_FormIsInDialog As Boolean = False
    Public gs_AppName As String = "ArchiOffice"

    ''' <summary>
    ''' ANSI CopyFile: a bFailIfExists of 0 overwrites an existing target, and the return value is
    ''' nonzero on success and 0 on failure.
    ''' </summary>
    Public Declare Function CopyFile Lib "kernel32" Alias "CopyFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Integer) As Integer


    Sub Main(ls_arg() As String)

        Try

            gs_AutoUpdateFolder = Application.StartupPath
            AppPath = Application.StartupPath

            ' These separate-folder settings are set before any helper class runs, so contacts,
            ' appointments and tasks are handled in their own folders for the whole run.
            KeepArchiContactInSeperateFolder = True
            KeepArchiAppointmentInSeperaterFolder = True
            KeepArchiTasksInSeperaterFolder = True

            ' Passes the local handlers to the shared class, so errors raised inside the helpers
            ' are written to log.txt and sync progress drives go_SyncPrograssForm.
            Register(AddressOf ErrorLog)
            RegisterForSyncPrograss(AddressOf lf_AOOutlookSyncPrograssBar)
            gb_ShowLogErrMsg = True

            'command line options (Verbal|[Command]|[Comma Seperated List of ID for selected Items)
            Dim OutlookItemType As OlItemType = OlItemType.olJournalItem
            ' Defaults used when an argument is missing: a journal item type that Run has no case
            ' for, the ADD operation, an empty ID, an empty user GUID and two-way sync on.
            Dim Operation As Operation = Operation.TransferFromArchiToOutlook
            Dim ID As String = String.Empty
            Dim UserID As Guid = Guid.Empty
            Dim bTwoWaySync As Boolean = True
            Dim lsOutlookItem As String = ""

            ' Arguments are read by position: item type, operation verb, record ID, connection
            ' string, user GUID, client ID, two-way flag, server time zone; any later ones are
            ' ignored.
            For i As Integer = 0 To ls_arg.Length - 1

                Select Case i

                    Case 0 ' Outlook item Type
                        If ls_arg(0).ToUpper = "CONTACT" Then
                            OutlookItemType = OlItemType.olContactItem
                        ElseIf ls_arg(0).ToUpper = "EVENT" Then
                            OutlookItemType = OlItemType.olAppointmentItem
                        ElseIf ls_arg(0).ToUpper = "EMAIL" Then
                            OutlookItemType = OlItemType.olMailItem
                        End If
                        ' The raw upper-cased text is kept so that a value such as CONTACT;EVENT,
                        ' which matches none of the names above, can still be split into several
                        ' types later for SYNC.
                        lsOutlookItem = ls_arg(0).ToUpper

                    Case 1 ' Operation Type
                        If ls_arg(1).ToUpper = "VIEW" Then
                            Operation = Operation.View
                        ElseIf ls_arg(1).ToUpper = "ADD" Then
                            Operation = Operation.TransferFromArchiToOutlook
                        ElseIf ls_arg(1).ToUpper = "SYNC" Then
                            Operation = Operation.Sync
                        End If
                    Case 2 ' List Of ID
                        ID = ls_arg(2)

                    Case 3 'Connection String
                        gsArchiOfficeConnectionString = ls_arg(3)

                    Case 4 'User ID
                        Dim ls_userID As String = ls_arg(4)
                        ' If the GUID does not parse, TryParse leaves UserID as Guid.Empty instead
                        ' of throwing.
                        Guid.TryParse(ls_userID, UserID)

                    Case 5 ' OutLook client id
                        Dim ls_clientid As String = ls_arg(5)
                        Long.TryParse(ls_clientid, GlobalOlClientID)

                    Case 6 ' Two way sync
                        ' A value of -1 or 0 turns two-way sync off; anything else, including an
                        ' empty argument, leaves it on.
                        If Not String.IsNullOrEmpty(ls_arg(6)) AndAlso ls_arg(6) = "-1" OrElse ls_arg(6) = "0" Then
                            bTwoWaySync = False
                        Else
                            bTwoWaySync = True
                        End If

                    Case 7 ' Server time zone
                        gs_ServerTimeZoneInfo = ls_arg(7)

                End Select
            Next

            ' Published globally only after every argument has been read, so it holds Guid.Empty
            ' when no valid user GUID was given.
            GlobalUserID = UserID

            ' Without a connection argument (a start with no arguments shows the version) there is no
            ' database to read the base folder from.
            If gsArchiOfficeConnectionString IsNot Nothing Then
                ' The connection string reaches the tool as one argument with each space written
                ' as .| (for example Data.|Source=X), so the spaces are restored here before the
                ' OLE DB provider prefix is added.
                gsArchiOfficeConnectionString = gsArchiOfficeConnectionString.Replace(".|", " ")
                gsArchiOfficeConnectionString = "Provider=SQLOLEDB.1;" & gsArchiOfficeConnectionString

                'call basefolder
                gf_SetBaseFolder()
            End If

            ' Update checking runs before the no-argument check, so even a bare start that only
            ' shows the version looks for updates; MessageOnly True means a newer version is
            ' announced in a dialog instead of being downloaded.
            gs_AppName = clsAOGeneral.gs_AppName
            gp_GetUpdates(True)

            If ls_arg.Length = 0 Then
                MsgBox(" Version :" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
                Exit Sub
            End If

            ' Called once the connection string and base folder are set, and only when arguments
            ' were given, because the bare version start has already returned.
            gf_SetServerTimeDiff()

            Dim ls_ServerIP As String = String.Empty
            Dim Reg As Microsoft.Win32.RegistryKey
            ' An optional server address in the default-user registry hive replaces the Data
            ' Source of the connection string given on the command line.
            Reg = Microsoft.Win32.Registry.Users.OpenSubKey(".DEFAULT\Software\BRINOMEX\AO2013")
            If Not Reg Is Nothing Then
                ls_ServerIP = Reg.GetValue("ServerIP")
            End If

            If Not String.IsNullOrEmpty(ls_ServerIP) Then
                If Not String.IsNullOrEmpty(Reg.GetValue("Port")) Then
                    ls_ServerIP += "," & Reg.GetValue("Port")
                End If

                ' Spaces are turned into |. so that the Data Source key can be found as one token
                ' after splitting on semicolons. Example: ServerIP SRV and Port 1433 turn Data
                ' Source=OLD into Data Source=SRV,1433.
                Dim ls_sql() As String = gsArchiOfficeConnectionString.Replace(" ", "|.").Split(";")
                For i As Integer = 0 To ls_sql.Length - 1
                    If ls_sql(i).ToUpper.Contains("Data|.Source".ToUpper) Then
                        gsArchiOfficeConnectionString = gsArchiOfficeConnectionString.Replace(ls_sql(i).Replace("|.", " "), "Data Source=" & ls_ServerIP)
                        Exit For
                    End If
                Next

                ' DBMSSOCN selects the TCP/IP network library of the SQL Server OLE DB provider,
                ' so the overridden address plus port is reached over TCP.
                If Not gsArchiOfficeConnectionString.Contains("Network Library=DBMSSOCN") Then
                    gsArchiOfficeConnectionString = gsArchiOfficeConnectionString & ";Network Library=DBMSSOCN"
                End If

            End If

            ' A semicolon list of types under SYNC runs one sync per name in the given order; an
            ' unrecognised name reuses the type from the previous step. If the first name is
            ' unrecognised, the journal default has no case in Run and nothing happens for it.
            If Operation = Operation.Sync AndAlso lsOutlookItem.Contains(";") Then
                Dim lsOLItem As String() = lsOutlookItem.Split(";")
                For Each ls As String In lsOLItem
                    If ls.ToUpper = "CONTACT" Then
                        OutlookItemType = OlItemType.olContactItem
                    ElseIf ls.ToUpper = "EVENT" Then
                        OutlookItemType = OlItemType.olAppointmentItem
                    ElseIf ls.ToUpper = "EMAIL" Then
                        OutlookItemType = OlItemType.olMailItem
                    End If
                    Run(OutlookItemType, Operation, ID, UserID, bTwoWaySync)
                Next
            Else
                Run(OutlookItemType, Operation, ID, UserID, bTwoWaySync)
            End If

            Exit Sub
        Catch ex As System.Exception 'Unexpected Error Handler
            LogEntry(ex)
            gp_ExceptionHandler(ex)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Routes a type and operation to the matching helper. Contact and email IDs must be GUID text,
    ''' while event IDs are parsed as Short, so a value above 32767 or a malformed GUID throws and
    ''' is only written to the log under the name Run.
    ''' </summary>
    Private Sub Run(ByVal ls_type As OlItemType, ByVal lo_op As Operation, ByVal li_id As String, userid As Guid, TwoWaySync As Boolean)
        Try
            ' Any item type other than contact, appointment or mail, including the journal
            ' default, matches no case and does nothing.
            Select Case ls_type
                Case OlItemType.olContactItem

                    If lo_op = Operation.Sync Then
                        clsContactHelper.gf_SyncContacts(TwoWaySync)
                    ElseIf lo_op = Operation.TransferFromArchiToOutlook Then
                        Dim recordid As New Guid(li_id)
                        clsContactHelper.gf_CreateOutlookContact(recordid, Enm_Operation.Add)
                    Else
                        Dim recordid As New Guid(li_id)
                        clsContactHelper.gf_ViewContactDetail(recordid)
                    End If

                Case OlItemType.olAppointmentItem
                    If lo_op = Operation.Sync Then
                        clsEventHelper.gf_SyncEvents(TwoWaySync)
                    ElseIf lo_op = Operation.TransferFromArchiToOutlook Then
                        clsEventHelper.gf_CreateOutlookEvent(Short.Parse(li_id), Enm_Operation.Add)
                    Else
                        clsEventHelper.gf_ViewEventDetail(Short.Parse(li_id))
                    End If
                Case OlItemType.olMailItem

                    If lo_op = Operation.Sync Then
                        ' Email sync takes no two-way flag, so the seventh argument has no effect
                        ' on mail.
                        clsEmail.gf_SyncEmail()
                    ElseIf lo_op = Operation.TransferFromArchiToOutlook Then
                        Dim recordid As New Guid(li_id)
                        clsEmail.gf_CreateOutlookEmail(recordid)
                    Else
                        Dim recordid As New Guid(li_id)
                        clsEmail.gf_ViewEmailDetail(recordid)
                    End If


            End Select
        Catch ex As Exception
            ErrorLog("Run: ", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Progress callback from the sync helpers. On Error Resume Next skips any failing line, for
    ''' example a missing Synchronize-icon.ico in the working folder, so the progress display never
    ''' stops a sync.
    ''' </summary>
    Public Sub lf_AOOutlookSyncPrograssBar(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer) Handles AOOutlookSyncPrograss.OnAOOutlookSyncPrograss

        On Error Resume Next

        ' While gb_FormIsInDialog is False the window is shown and set up again on every callback;
        ' once it is True, only the text and the bar are updated.
        If Not gb_FormIsInDialog Then

            go_SyncPrograssForm.Show()
            go_SyncPrograssForm.ControlBox = True
            go_SyncPrograssForm.MinimizeBox = True
            go_SyncPrograssForm.Icon = New System.Drawing.Icon("Synchronize-icon.ico")
            go_SyncPrograssForm.ShowIcon = True

        End If

        go_SyncPrograssForm.Text = gs_AppName & " Outlook Sync Tool Progress"
        go_SyncPrograssForm.Text2.Text = message
        go_SyncPrograssForm.Text2.Width = 300
        go_SyncPrograssForm.txtProg.Text = ""
        go_SyncPrograssForm.txtProg.Width = 1
        go_SyncPrograssForm.cmdCancel.Visible = True
        ' Maximum is set before Value so the clamped value below is always within the new range.
        go_SyncPrograssForm.pbProg.Maximum = totalRecordToSync
        ' An out-of-range position is set to the end of the bar. Example: total 50 with current
        ' 51, or with current -1, shows 50 of 50.
        If CurrentRecordNo > totalRecordToSync OrElse CurrentRecordNo < 0 Then
            CurrentRecordNo = totalRecordToSync
        End If
        go_SyncPrograssForm.cmdCancel.Visible = False
        go_SyncPrograssForm.MinimizeBox = True
        go_SyncPrograssForm.pbProg.Value = CurrentRecordNo
        ' Lets the window repaint during a long sync that otherwise keeps the UI thread busy.
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Appends one numbered block per reported error to log.txt beside the executable: method name,
    ''' the argument message, then the full argument text.
    ''' </summary>
    Public Sub ErrorLog(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs) Handles ErrorOccured.OnAOOutlookError
        Try
            ErrorEntries += 1
            ErrorLogFileName = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\log.txt"
            Dim fs As FileStream = Nothing
            Dim LogFile As StreamWriter
            ' An empty log.txt is created first so that AppendText below always has a file to
            ' open.
            If Not File.Exists(ErrorLogFileName) Then
                fs = File.Create(ErrorLogFileName)
                Using fs
                    ' Add text to the file, as necessary  
                End Using
            End If
            If File.Exists(ErrorLogFileName) Then
                LogFile = File.AppendText(ErrorLogFileName)
                Using LogFile
                    LogFile.WriteLine()
                    LogFile.WriteLine("-----------------New Error Log Entry--------------------------------------")
                    LogFile.WriteLine("Version:" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
                    LogFile.WriteLine(" Err No:" & ErrorEntries.ToString)
                    LogFile.WriteLine("  Date :" & DateTime.Now.ToString)
                    LogFile.WriteLine(" Method Name:" & MethodName)
                    LogFile.WriteLine("--------------------------------------------------------")
                    LogFile.WriteLine(Args.message)
                    LogFile.WriteLine()
                    LogFile.WriteLine(Args.ToString)
                    LogFile.WriteLine("-----------------End--------------------------------------")
                End Using
            End If
        Catch ex As Exception
            'Deliberately supress exeption as logging is a secondary process
        End Try
    End Sub

    ''' <summary>
    ''' Writes an unhandled exception from Main to the same log.txt used by ErrorLog, but without an
    ''' error number and with its own header line.
    ''' </summary>
    Private Sub LogEntry(ByVal ex As Exception)
        Try
            Dim LogFileName As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\log.txt"
            Dim fs As FileStream = Nothing
            Dim LogFile As StreamWriter
            If Not File.Exists(LogFileName) Then
                fs = File.Create(LogFileName)
                Using fs
                    ' Add text to the file, as necessary  
                End Using
            End If
            If File.Exists(LogFileName) Then
                LogFile = File.AppendText(LogFileName)
                Using LogFile
                    LogFile.WriteLine()
                    LogFile.WriteLine("-----------------New Log Entry--------------------------------------")
                    LogFile.WriteLine("Version:" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
                    LogFile.WriteLine(" Log Date :" & DateTime.Now.ToString)
                    LogFile.WriteLine("--------------------------------------------------------")
                    LogFile.WriteLine(ex.Message)
                    LogFile.WriteLine()
                    LogFile.WriteLine(ex.ToString)
                    LogFile.WriteLine("-----------------End--------------------------------------")
                End Using
            End If
        Catch ex1 As Exception
            'Deliberately supress exeption as logging is a secondary process
        End Try
    End Sub

#Region "Auto Update"

    ''' <summary>
    ''' Checks for and offers updates. First it offers an installer that was downloaded earlier and
    ''' not yet run. Then it reads a remote text file of alternating label and value lines and
    ''' compares the version it lists with this executable's file version. On Error Resume Next
    ''' makes every failing step, such as a short or missing update file, fall through silently.
    ''' </summary>
    Public Sub gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False)
        On Error Resume Next
        Dim array() As String, ls_UpdateMessage As String, CurrentVMajor As String, CurrentVMinor As String, CurrentVBuild As String
        Dim ls_File As String = ""
        Dim gb_UseCommonFolder As Boolean = False

        'Check whether update is downloaded and the user wants to install it
        If gf_GetRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0") = "1" Then
            If MsgBox("Would you like to install the recently downloaded update?", vbQuestion + vbYesNo, gs_AppName & " Outlook Sync Tool") = vbYes Then
                ' The installer starts minimized with focus, the flag is cleared, and the process
                ' exits with code 1 so the installer can replace this program's files.
                Shell(AppPath & "\AOEOOLUpdate.exe", 2)
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                Environment.Exit(1)
            End If
        End If

        If gs_AutoUpdateFolder <> "" Then
            'If user has set an update folder, get the updates from the server and save the file in the common folder
            ls_File = gf_GetWebDoc("http://updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")

            ' A copy of the fetched update list is written to the update folder even when the
            ' fetch returned nothing, in which case the file is empty.
            Dim writer As New System.IO.StreamWriter(gs_AutoUpdateFolder & "\" & My.Resources.CompactProductCode & "Updates.txt")
            writer.Write(ls_File)
            writer.Close()
        Else
            'if user has not set an update folder, get the updatefile from the Internet
            ls_File = gf_GetWebDoc("http://updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")
            gb_UseCommonFolder = False
        End If

        ' Without an update list there is nothing to compare, so no message is shown even for a
        ' check started by the user.
        If String.IsNullOrEmpty(ls_File) Then Exit Sub
StartNoReturn:
        ' Line feeds are removed so that the split below breaks only on carriage returns. Each
        ' even entry is then a label and each odd entry the value that follows it.
        ls_File = ls_File.Replace(vbLf, "")

        Dim CheckVMajor As String = String.Empty
        Dim CheckVMinor As String = String.Empty
        Dim CheckVBuild As String = String.Empty
        Dim LatestUpdateFileURL As String = String.Empty
        Dim CheckBMajor As String = String.Empty
        Dim ls_installYesNo As String = String.Empty
        Dim obsoleteMajor As String = String.Empty
        Dim obsoleteMinor As String = String.Empty
        Dim ls_URL As String = String.Empty
        Dim ls_FirstNewFeature As String = String.Empty
        Dim ls_SecondNewFeature As String = String.Empty
        Dim ls_ThirdNewFeature As String = String.Empty
        array = ls_File.Split(vbCrLf)
        ' Values sit at odd positions 1 to 23: major, minor and build, installer URL, a block
        ' flag, an install flag, obsolete major and minor, a change-log URL and three feature
        ' lines.
        If UBound(array) > 0 Then
            CheckVMajor = array(1)
            CheckVMinor = array(3)
            CheckVBuild = array(5)
            LatestUpdateFileURL = array(7)
            CheckBMajor = array(9)
            ls_installYesNo = array(11)
            obsoleteMajor = array(13)
            obsoleteMinor = array(15)
            ls_URL = array(17)
            ls_FirstNewFeature = array(19)
            ls_SecondNewFeature = array(21)
            ls_ThirdNewFeature = array(23)
        End If


        ' Read from the file version resource of the running assembly; the integer parts are kept
        ' as strings so they can be joined into the dialog text below.
        CurrentVMajor = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart
        CurrentVMinor = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart
        CurrentVBuild = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart

        ' Version compares part by part, so a listed 5.2.10 counts as newer than a current 5.2.9,
        ' although 5.2.10 sorts before 5.2.9 as text.
        If New Version(CInt(CheckVMajor), CInt(CheckVMinor), CInt(CheckVBuild)) > New Version(CInt(CurrentVMajor), CInt(CurrentVMinor), CInt(CurrentVBuild)) Then
            ' A value of 1 in the block-flag line suppresses any offer or download for this newer
            ' version and ends the check silently.
            If CheckBMajor = "1" Then
                GoTo Finish
            End If

            ls_File = ""
            If Not MessageOnly Then  'this is an actual click from the menu where user wants to check for any update
                If gb_UseCommonFolder Then
                    Dim Source As String = gs_AutoUpdateFolder & "\AOEOOLUpdate.exe"
                    Dim Targeted As String = My.Application.Info.DirectoryPath & "\AOEOOLUpdate.exe"
                    Dim ret As Long = CopyFile(Source, Targeted, 0)
                    ' When the update folder is the program folder, the file cannot be copied onto
                    ' itself, so the copy is counted as a success.
                    If gs_AutoUpdateFolder.Equals(My.Application.Info.DirectoryPath) Then ret = 1
                    If ret <> 0 Then  ' 1 for success, 0 for failure
                        gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")  ' Setting Registry key if user chooses not to install. These settings are in line with the download from internet scenario, 1=has been downloaded
                        MessageBox.Show("Download from Network completed successfully!", "Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                ElseIf LatestUpdateFileURL.StartsWith("https://updates.example/", StringComparison.OrdinalIgnoreCase) Then
                    'the downloaded installer is run, so it is taken only over HTTPS from the update server itself
                    ls_File = gf_GetWebDoc(LatestUpdateFileURL, ShowProgress:=True)
                End If
            Else  'this is a coming from Form Load where application automatically checks for updates
                ' Automatic check: the new version, the current version and the three feature
                ' lines are built into RTF for the update dialog, and the change-log URL rides on
                ' the link label's Tag.
                Dim ls_version As String = CheckVMajor & "." & CheckVMinor & "." & CheckVBuild
                Dim ls_curversion As String = CurrentVMajor & "." & CurrentVMinor & "." & CurrentVBuild

                ls_UpdateMessage = ""
                ls_UpdateMessage = "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil Microsoft Sans Serif;}}"
                ls_UpdateMessage = ls_UpdateMessage & "\viewkind4\uc1\pard\b\fs24 There is a free " & gs_AppName & " Outlook Sync Application 2013 Update available. \b0\fs20 We recommend "
                ls_UpdateMessage = ls_UpdateMessage & "that you download it now. Updates are provided to you via Internet by BRINOMEX Software Inc., "
                ls_UpdateMessage = ls_UpdateMessage & "based on the most requested features and known problems.\par"
                ls_UpdateMessage = ls_UpdateMessage & "\par"

                ls_UpdateMessage = ls_UpdateMessage & "Your Current Version is\b\fs24  \fs20 " & ls_curversion & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\fs24 Upgrade Version available = " & ls_version & "\b0\i\f1\par"
                ls_UpdateMessage = ls_UpdateMessage & "\b\i0\f0\par"
                ls_UpdateMessage = ls_UpdateMessage & "\ul Whats New is this Version?\par"
                ls_UpdateMessage = ls_UpdateMessage & "\ulnone\b0\fs20 " & ls_FirstNewFeature & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\ulnone\b0\fs20 " & ls_SecondNewFeature & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\ulnone\b0\fs20 " & ls_ThirdNewFeature & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\par"
                ls_UpdateMessage = ls_UpdateMessage & "\b For detailed list of changes, click on the log file click below.\par"
                ls_UpdateMessage = ls_UpdateMessage & "\par}"

                Dim lo_update As New frmUpdate
                lo_update.txtMessage.Rtf = ls_UpdateMessage
                lo_update.lblLink.Tag = ls_URL
                ' ShowDialog blocks until the user closes the update window, so the steps after it
                ' run only once that window is gone.
                lo_update.ShowDialog()
                lo_update.BringToFront()
                Application.DoEvents()
            End If
            Exit Sub
        Else    'no update available check whether there is a separate update file for the same version that has no lock
            If gb_UseCommonFolder Then
                ls_File = gf_GetWebDoc("http://updates.example/UserService/AOQutlook2011Updates.txt")
                gb_UseCommonFolder = False
                GoTo StartNoReturn
            End If   'we check only once
        End If
        ' Reached only when no newer version was found, so a check started by the user confirms
        ' the current version, while the automatic check stays silent.
        If Not MessageOnly Then  'we know there is no updates, this is a click for an update 
            gp_ShowMessage("You are using the latest version of " & gs_AppName & " Outlooks Sync Tool")
        End If
Finish:
    End Sub
    ''' <summary>
    ''' Returns True only for an HTTP 200 reply. Any exception returns False, and any other status
    ''' falls through to the function's default of False.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        Try
            Dim myRequest As Net.HttpWebRequest = Net.HttpWebRequest.Create("http://www.google.com")
            Dim myResponse As Net.HttpWebResponse = myRequest.GetResponse ' attempt to go to google page
            ' Abort only drops the request; the status code was already received and is still read
            ' from the response below.
            myRequest.Abort() ' we got a response from somewhere, doesn't matter where, so drop the connection

            If myResponse.StatusCode = Net.HttpStatusCode.OK Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Sub gp_ShowMessage(ByVal lsMessage As String)

        MessageBox.Show(lsMessage, My.Resources.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Does a GET with a 5-second timeout and an optional credentialed proxy. With ShowProgress it
    ''' saves the response as AOEOOLUpdate.exe and returns "Done"; otherwise it returns the body
    ''' decoded as UTF-8. Any exception closes what was opened and returns an empty string, which
    ''' callers treat as no data.
    ''' </summary>
    Public Function gf_GetWebDoc(ByVal URL As String, Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal Domain As String = "", Optional ByVal ShowProgress As Boolean = False) As String
        Dim fs As System.IO.FileStream = Nothing
        Dim sBar As msgForm = Nothing
        Try
            Dim ReadBytes(999) As Byte, CountBytes As Integer
            Dim MyWebRequest As System.Net.WebRequest
            Dim MyWebResponse As System.Net.WebResponse
            Dim RetVal As String
            MyWebRequest = System.Net.WebRequest.Create(URL)
            If UseProxy Then
                Dim MyProxy As New Net.WebProxy(ProxyAddress, ProxyPort)
                If Domain <> "" Then
                    MyProxy.Credentials = New Net.NetworkCredential(UserName, PassWord, Domain)
                Else
                    MyProxy.Credentials = New Net.NetworkCredential(UserName, PassWord)
                End If

                MyWebRequest.Proxy = MyProxy
            End If
            MyWebRequest.Method = "GET"
            MyWebRequest.Timeout = 5000
            MyWebResponse = MyWebRequest.GetResponse

            If ShowProgress = True Then
                ' reset the RunUpdate status to 0 just in case update was not run from the previous time
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                ' The installer goes to the update folder when that folder exists, and to the
                ' program folder otherwise.
                If gs_AutoUpdateFolder <> "" Then  ' When update location is set at the cetral update folder
                    If System.IO.Directory.Exists(gs_AutoUpdateFolder) Then
                        fs = New System.IO.FileStream(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe", System.IO.FileMode.Create)
                    Else   'path is no longer valid
                        fs = New System.IO.FileStream(AppPath & "\AOEOOLUpdate.exe", System.IO.FileMode.Create)
                    End If
                Else  ' When update location is set at the same folder where the respective programs are installed
                    fs = New System.IO.FileStream(AppPath & "\AOEOOLUpdate.exe", System.IO.FileMode.Create)
                End If

                Dim MyStream As System.IO.Stream
                MyStream = MyWebResponse.GetResponseStream

                sBar = New msgForm
                sBar.cmdCancel.Visible = True
                sBar.Text2.Text = "Downloading Update:"
                sBar.Text = gs_AppName & " Outlook Sync Tool Progress"
                sBar.Show()
                ' The bar's range is the byte length the server reports for the response.
                sBar.pbProg.Maximum = MyWebResponse.ContentLength
                gb_CancelPressed = False
                Do
                    ' Reads up to 1000 bytes per pass until a read returns 0. The bar is kept from
                    ' passing its maximum. Example: 2500 bytes in chunks of 1000, 1000 and 500
                    ' shows Downloading 2kb of 2kb, because CInt rounds 2.44 down.
                    CountBytes = MyStream.Read(ReadBytes, 0, 1000)
                    fs.Write(ReadBytes, 0, CountBytes)
                    If CInt(sBar.pbProg.Value) + CInt(CountBytes) <= sBar.pbProg.Maximum Then
                        sBar.pbProg.Value += CountBytes
                    Else
                        sBar.pbProg.Value = sBar.pbProg.Maximum
                    End If
                    sBar.txtProg.Text = "Downloading " & CInt(sBar.pbProg.Value / 1024) & "kb of " & CInt(MyWebResponse.ContentLength / 1024) & "kb"
                    ' DoEvents lets the progress window redraw and lets gb_CancelPressed be set
                    ' while the loop runs.
                    Application.DoEvents()
                    ' A cancel jumps to Done, which skips setting the RunUpdate flag and the
                    ' install prompt, but the function still returns "Done".
                    If gb_CancelPressed = True Then
                        gb_CancelPressed = False
                        GoTo Done
                    End If
                Loop While CountBytes <> 0
                sBar.pbProg.Value = sBar.pbProg.Maximum

                If gs_AutoUpdateFolder <> "" Then
                    If System.IO.File.Exists(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe") Then
                        Dim Source As String = gs_AutoUpdateFolder & "\AOEOOLUpdate.exe"
                        Dim Targeted As String = AppPath & "\AOEOOLUpdate.exe"
                        Dim ret As Long = CopyFile(Source, Targeted, 0)  ' 1 for success, 0 for failure
                        If ret <> 0 Then gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")  ' Setting Registry key if user chooses not to install
                    End If
                Else
                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")  ' Setting Registry key if user chooses not to install
                End If

                MyStream.Close()
                fs.Close()
                sBar.Close()
                sBar = Nothing
                ' Set whatever the copy result above, so the next start offers this installer if
                ' the user declines the prompt below.
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")  ' Setting Registry key if user chooses not to install
                If MsgBox("Download completed successfully!." & vbCrLf & "Would you like to install the recently downloaded update?", vbQuestion + vbYesNo, gs_AppName & " Outlook Sync Tool") = vbYes Then
                    Shell(AppPath & "\AOEOOLUpdate.exe", 2)
                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                    Environment.Exit(1)
                End If
' Also reached after the user declines to install. The streams were already closed once, and the
' IsNot Nothing check covers sBar, which was already released on that path.
Done:
                MyStream.Close()
                fs.Close()
                If sBar IsNot Nothing Then sBar.Close()
                sBar = Nothing
                RetVal = "Done"
            Else 'just display the page
                Dim ReadStream As New System.IO.StreamReader(MyWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                RetVal = ReadStream.ReadToEnd()
                ReadStream.Close()
            End If
            Return RetVal
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            If sBar IsNot Nothing Then sBar.Close()
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads a value under HKEY_CURRENT_USER\SOFTWARE\&lt;vendor&gt;\AppName\Section. A missing key
    ''' returns DefaultValue untouched, while a found value is trimmed. Example: AOOL2013, GENERAL,
    ''' RunUpdate, "0" gives "0" until a "1" has been saved.
    ''' </summary>
    Public Function gf_GetRegSetting(ByVal AppName As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String)
        Dim RetVal As String
        Dim KeyCheck As Microsoft.Win32.RegistryKey

        Dim Key As String = Trim(KeyName)
        Dim Section As String = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)
        KeyCheck = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Section)

        If KeyCheck Is Nothing Then
            Return DefaultValue
        Else
            RetVal = KeyCheck.GetValue(Key, DefaultValue)
        End If
        RetVal = Trim(RetVal)
        If Not KeyCheck Is Nothing Then KeyCheck.Close()
        Return RetVal
    End Function
    ''' <summary>
    ''' CreateSubKey creates the key path when needed or opens it, and the value is stored as
    ''' trimmed text. Any registry failure is swallowed, so callers cannot tell whether the write
    ''' happened.
    ''' </summary>
    Public Sub gf_SaveRegSetting(ByRef AppName As String, ByRef SectionName As String, ByRef KeyName As String, ByRef KeyValue As Object)
        Try
            Dim SetKey As Microsoft.Win32.RegistryKey
            Dim Section As String
            Dim Key As String
            Dim Value As String
            Section = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)
            SetKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Section)
            Key = Trim(KeyName)
            Value = Trim(KeyValue)
            SetKey.SetValue(Key, Value)
            SetKey.Close()
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Builds a support message from the exception's source, message and stack trace. The exact
    ''' text "Disk or network error." gets a short reconnect notice instead; otherwise, unless
    ''' noMessage is set, the message is shown and an exception report is sent.
    ''' </summary>
    Public Sub gp_ExceptionHandler(ByRef ex As Exception, Optional ByVal noMessage As Boolean = False)
        Dim lsMessage As String

        lsMessage = gs_AppName & " has detected an error in the application. Please contact " & gs_AppName & vbCrLf
        lsMessage += "technical support for assistance. You can do so by sending an email" & vbCrLf
        ' The application name, compared without regard to case, chooses which support contact
        ' text appears in the message.
        If gs_AppName.ToLower = "archioffice" Then
            lsMessage += "to ""support@desk-one.example"" or by calling 555-0100. The error details are:" & vbCrLf & vbCrLf

        Else
            lsMessage += "to ""support@desk-two.example"" or by calling 555-0100. The error details are:" & vbCrLf & vbCrLf

        End If
        Dim ls_DupExceptionMsg As String = ""
        ls_DupExceptionMsg = "Error Source = " & ex.Source & vbCrLf
        ls_DupExceptionMsg = ls_DupExceptionMsg & "Error Message: " & ex.Message & vbCrLf
        ls_DupExceptionMsg = ls_DupExceptionMsg & ex.StackTrace & vbCrLf & vbCrLf
        lsMessage += ls_DupExceptionMsg
        lsMessage += "Thank You." & vbCrLf

        If ex.Message = "Disk or network error." Then
            MsgBox("The connection to the server is lost. Application will attempt to reconnect.")
        Else
            If Not noMessage Then
                MsgBox(lsMessage, MsgBoxStyle.Exclamation, "Warning")
                Application.DoEvents()

                Dim lo_msg As BQInstrument2013.frmSendMessage = New BQInstrument2013.frmSendMessage
                lo_msg.SetBRINOMEXServerAddress = "http://errors.example/ExceptionData/SendExceptionData.asp"
                ' This is used to select Mailing Message Subject
                lo_msg.SendErrorsToBRINOMEX("", "", ex.TargetSite.DeclaringType.FullName, "AOOL2011Net", ex)
                lo_msg = Nothing
            End If
        End If


    End Sub
    Public Sub gp_playSound(ByRef sndFile As String)
        Dim flag As Short
        flag = SND_ASYNC
        Dim ret As Short
        ret = sndPlaySound(sndFile, flag)
    End Sub

    ''' <summary>
    ''' The numeric values come from the verbs ADD, VIEW and SYNC. An unrecognised or missing verb
    ''' leaves the default of 0, which Run treats as a transfer that adds the record.
    ''' </summary>
    Public Enum Operation As Integer
        TransferFromArchiToOutlook = 0
        View = 1
        Sync = 2
    End Enum

    End Module
