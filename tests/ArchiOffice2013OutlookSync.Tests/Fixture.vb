Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own Outlook store file and database, and resets the library's shared state,
''' as a new run of the tool would find it.
''' </summary>
Public MustInherit Class Fixture
    Implements IDisposable

    Protected Shared ReadOnly UserID As New Guid("11111111-1111-1111-1111-111111111111")
    Protected ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "aoolsync-" & Guid.NewGuid().ToString("N"))

    ''' <summary>What the library reported through its error event during the test.</summary>
    Protected Shared ReadOnly Errors As New List(Of String)

    ''' <summary>The error and progress handlers are registered once, as the tool registers its own.</summary>
    Shared Sub New()
        clsAOGeneral.Register(Sub(method, args) Errors.Add(method & ": " & args.message))
        clsAOGeneral.RegisterForSyncPrograss(Sub(message, total, current)
                                             End Sub)
    End Sub

    Protected Sub New()
        Errors.Clear()
        Directory.CreateDirectory(WorkFolder)
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(WorkFolder, "store.bin"))
        clsAOGeneral.gs_OutlookBaseFolderName = "Personal Folders"
        clsAOGeneral.KeepArchiContactInSeperateFolder = True
        clsAOGeneral.KeepArchiAppointmentInSeperaterFolder = True
        clsAOGeneral.KeepArchiTasksInSeperaterFolder = True
    End Sub

    ''' <summary>
    ''' A new database made from the schema with sqlite3, plus the given rows, joined as the tool joins
    ''' it: connection string, user id, then gf_SetBaseFolder.
    ''' </summary>
    Protected Function NewDatabase(Optional ByVal rows As String = "") As String
        Dim db As String = Path.Combine(WorkFolder, "office.db")
        Sqlite(db, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) & rows)
        clsAOGeneral.ArchiOfficeConnection = Nothing
        clsAOGeneral.ArchiOfficeCommand = Nothing
        clsAOGeneral.gsArchiOfficeConnectionString = "Provider=SQLOLEDB.1;Data Source=" & db
        clsAOGeneral.GlobalUserID = UserID
        clsAOGeneral.gf_SetBaseFolder()
        Return db
    End Function

    ''' <summary>Runs SQL on the database with the sqlite3 program and returns what it prints.</summary>
    Protected Shared Function Sqlite(ByVal db As String, ByVal sql As String) As String
        Dim info As New ProcessStartInfo("sqlite3", "-batch """ & db & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(sql)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Protected Function Session() As [NameSpace]
        Return clsAOGeneral.gf_OutLookApplication().Session
    End Function

    ''' <summary>The titles of the windows the test closed.</summary>
    Protected ReadOnly Closed As New List(Of String)
    Private _closer As Windows.Forms.Timer

    ''' <summary>
    ''' Closes every window the code opens, as a user would, once it is shown; onShown runs first, on
    ''' the first window, as what the user does in it.
    ''' </summary>
    Protected Sub CloseWindowsWhenShown(Optional ByVal onShown As Action = Nothing)
        _closer = New Windows.Forms.Timer With {.Interval = 200}
        AddHandler _closer.Tick, Sub()
                                     Dim open As List(Of Windows.Forms.Form) = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
                                     If open.Count = 0 Then Return
                                     If onShown IsNot Nothing Then onShown()
                                     onShown = Nothing
                                     For Each window As Windows.Forms.Form In open
                                         Closed.Add(window.Text)
                                         window.Close()
                                     Next
                                 End Sub
        _closer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _closer IsNot Nothing Then _closer.Stop()
        Directory.Delete(WorkFolder, True)
    End Sub
End Class
