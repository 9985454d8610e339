Imports System.IO

''' <summary>The built tool, run as the office program starts it, against a database and store of the test's own.</summary>
Public Class ToolTests
    Inherits Fixture

    Private Function RunTool(ByVal ParamArray args As String()) As Integer
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArchiOffice2013OutlookSyncTool.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(120000), "the tool did not end")
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>The store as the tool left it, read afresh from a copy of its file.</summary>
    Private Function StoreAfterRun() As Folders
        Dim copy As String = Path.Combine(WorkFolder, "after.bin")
        File.Copy(Environment.GetEnvironmentVariable("OUTLOOK_STORE"), copy)
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", copy)
        Return Session().Folders("Personal Folders").Folders("ArchiOffice").Folders
    End Function

    <Fact>
    Public Sub SyncOfContactsEventsAndEmailsWritesBothSides()
        Dim db As String = NewDatabase(ContactTests.Rows & EventTests.Rows)
        Dim mail As MailItem = clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders.Add("Contact eMails").Folders.Add("Doe, Jane").Items.Add(OlItemType.olMailItem)
        mail.Subject = "Hello Jane"
        mail.Save()
        mail.Move(clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders("Contact eMails").Folders("Doe, Jane"))

        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt")
        File.Delete(log)

        Assert.Equal(0, RunTool("CONTACT;EVENT;EMAIL", "SYNC", "0", "Data.|Source=" & db, UserID.ToString(), "1", "1", "YEAR:2026|MONTH:12|DAY:15|HOUR:10|MINUTE:0|SECOND:0"))

        Assert.Equal("1|3|1", Sqlite(db, "select (select count(*) from user_sync_contact where sync_id_outlook is not null)||'|'||(select count(*) from user_sync_event where sync_id_outlook is not null)||'|'||(select count(*) from user_sync_email);"))
        Assert.Equal("Hello Jane", Sqlite(db, "select email_subject from email;"))
        Dim store As Folders = StoreAfterRun()
        Assert.Equal("Doe", CType(store("ArchiOffice Contacts").Items(1), ContactItem).LastName)
        Assert.Equal(2, store("ArchiOffice Calendar").Items.Count)
        Assert.Equal("Send plans", CType(store("ArchiOffice Tasks").Items(1), TaskItem).Subject)
        Assert.False(File.Exists(log), "the tool logged an error")
    End Sub

    <Fact>
    Public Sub ATwoWayArgumentOfMinusOneSyncsOneWay()
        Dim db As String = NewDatabase(ContactTests.Rows)
        Dim item As ContactItem = clsAOGeneral.gf_GetArchiFolder(OlItemType.olContactItem).Items.Add(OlItemType.olContactItem)
        item.LastName = "Roe"
        item.Save()

        Assert.Equal(0, RunTool("CONTACT", "SYNC", "0", "Data.|Source=" & db, UserID.ToString(), "1", "-1"))

        Assert.Equal("Doe", Sqlite(db, "select group_concat(last_name) from contact;"))
        Assert.Equal(2, StoreAfterRun()("ArchiOffice Contacts").Items.Count)
    End Sub
End Class
