' Stand-in for the Outlook application (a host program that is not rebuilt here). It keeps one store
' of folders and items, persisted between runs in the file named by OUTLOOK_STORE (default: a file
' in the user's home folder).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

<ProgId("Outlook.Application")>
<ComVisible(True)>
Public Class Application
    Private ReadOnly _session As New [NameSpace]()

    Public ReadOnly Property Session As [NameSpace]
        Get
            Return _session
        End Get
    End Property

    Public Function GetNamespace(ByVal Type As String) As [NameSpace]
        Return _session
    End Function
End Class

Public Class [NameSpace]
    Public ReadOnly Property Folders As Folders
        Get
            Return Store.Root
        End Get
    End Property

    ''' <summary>The default folder of that kind in the first top folder.</summary>
    Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
        Return Store.Root.Item(1).Folders.Cast(Of MAPIFolder)().First(Function(f) f.DefaultFolderType = FolderType)
    End Function
End Class

''' <summary>The whole store: top folders, their subfolders and items, read once and written on every change.</summary>
Public Module Store
    Private _root As Folders
    Private _loadedPath As String

    Public ReadOnly Property FilePath As String
        Get
            Dim path As String = Environment.GetEnvironmentVariable("OUTLOOK_STORE")
            If String.IsNullOrEmpty(path) Then path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "outlook-store.bin")
            Return path
        End Get
    End Property

    Public ReadOnly Property Root As Folders
        Get
            If _root Is Nothing OrElse _loadedPath <> FilePath Then
                _loadedPath = FilePath
                If File.Exists(FilePath) Then
                    Using stream As FileStream = File.OpenRead(FilePath)
                        _root = CType(New BinaryFormatter().Deserialize(stream), Folders)
                    End Using
                Else
                    _root = New Folders(Nothing)
                    Dim personal As MAPIFolder = _root.Add("Personal Folders", OlDefaultFolders.olFolderInbox)
                    personal.Folders.Add("Inbox", OlDefaultFolders.olFolderInbox)
                    personal.Folders.Add("Drafts", OlDefaultFolders.olFolderDrafts)
                    personal.Folders.Add("Sent Items", OlDefaultFolders.olFolderInbox)
                    personal.Folders.Add("Calendar", OlDefaultFolders.olFolderCalendar)
                    personal.Folders.Add("Contacts", OlDefaultFolders.olFolderContacts)
                    personal.Folders.Add("Tasks", OlDefaultFolders.olFolderTasks)
                End If
            End If
            Return _root
        End Get
    End Property

    Public Sub Persist()
        If _root Is Nothing Then Return
        Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(FilePath))
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Using stream As FileStream = File.Create(FilePath)
            Call New BinaryFormatter().Serialize(stream, _root)
        End Using
    End Sub
End Module
