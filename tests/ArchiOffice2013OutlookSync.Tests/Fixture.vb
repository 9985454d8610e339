Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own Outlook store file and resets the library's shared state, as a new run
''' of the tool would find it.
''' </summary>
Public MustInherit Class Fixture
    Implements IDisposable

    Protected ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "aoolsync-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(WorkFolder)
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", Path.Combine(WorkFolder, "store.bin"))
        clsAOGeneral.gs_OutlookBaseFolderName = "Personal Folders"
        clsAOGeneral.KeepArachiContactInSeperateFolder = True
        clsAOGeneral.KeepArchiAppointmentInSeperaterFolder = True
        clsAOGeneral.KeepArchiTasksInSeperaterFolder = True
    End Sub

    Protected Function Session() As [NameSpace]
        Return clsAOGeneral.gf_OutLookApplication().Session
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(WorkFolder, True)
    End Sub
End Class
