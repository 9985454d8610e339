Imports System.IO

''' <summary>The built tool, run as the office program starts it, against a database and store of the test's own.</summary>
Public Class ToolTests
    Inherits Fixture

    ''' <summary>
    ''' Starts the built tool under mono with each argument quoted. MONO_IOMAP=all makes mono's file
    ''' path matching lenient about case and separators. Fails the test if the tool runs longer than
    ''' two minutes, and otherwise returns its exit code.
    ''' </summary>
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
        ' The tool wrote the store from another process. OUTLOOK_STORE is pointed at a copy so
        ' this process reopens it. The copy lies in WorkFolder and is removed by Dispose.
        File.Copy(Environment.GetEnvironmentVariable("OUTLOOK_STORE"), copy)
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", copy)
        Return Session().Folders("Personal Folders").Folders("ArchiOffice").Folders
    End Function

    <Fact>
    Public Sub SyncOfContactsEventsAndEmailsWritesBothSides()
        Dim db As String = NewDatabase(ContactTests.Rows & EventTests.Rows)
        ' A saved mail placed under a folder named after a contact is what the email part of the
        ' sync files against that contact.
        Dim mail As MailItem = clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders.Add("Contact eMails").Folders.Add("Doe, Jane").Items.Add(OlItemType.olMailItem)
        mail.Subject = "Hello Jane"
        mail.Save()
        mail.Move(clsAOGeneral.gf_GetArchiFolder(OlItemType.olMailItem).Folders("Contact eMails").Folders("Doe, Jane"))

        ' The tool writes log.txt beside itself when it logs an error. Deleting it first means its
        ' presence afterwards shows that this run logged one.
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt")
        File.Delete(log)

        ' Contacts, events and emails in one run. The last argument gives a moment as
        ' pipe-separated parts, and exit code 0 is expected.
        Assert.Equal(0, RunTool("CONTACT;EVENT;EMAIL", "SYNC", "0", "Data.|Source=" & db, UserID.ToString(), "1", "1", "YEAR:2026|MONTH:12|DAY:15|HOUR:10|MINUTE:0|SECOND:0"))

        ' Expects 1 linked contact, 3 linked events and 1 email row.
        Assert.Equal("1|3|1", Sqlite(db, "select (select count(*) from user_sync_contact where sync_id_outlook is not null)||'|'||(select count(*) from user_sync_event where sync_id_outlook is not null)||'|'||(select count(*) from user_sync_email);"))
        Assert.Equal("Hello Jane", Sqlite(db, "select email_subject from email;"))
        Dim store As Folders = StoreAfterRun()
        Assert.Equal("Doe", CType(store("ArchiOffice Contacts").Items(1), ContactItem).LastName)
        ' Kickoff and Site visit; event 2 went to the task folder instead.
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

        ' Same arguments as a two-way run except the last is -1.
        Assert.Equal(0, RunTool("CONTACT", "SYNC", "0", "Data.|Source=" & db, UserID.ToString(), "1", "-1"))

        ' The Outlook-only contact was not imported, yet Outlook holds both the pushed contact and
        ' its own item.
        Assert.Equal("Doe", Sqlite(db, "select group_concat(last_name) from contact;"))
        Assert.Equal(2, StoreAfterRun()("ArchiOffice Contacts").Items.Count)
    End Sub

    ''' <summary>
    ''' The update notice of a start (gp_GetUpdates(True), as Main calls it), with an update list answered
    ''' by a server on this machine through the web proxy setting: 1.1.0 is newer than 1.0.0.
    ''' </summary>
    <Fact>
    Public Sub AStartTellsOfANewerVersionWhoseBuildIsNotHigher()
        ' The update list alternates key lines and value lines. Major 1, Minor 1 and Build 0 make
        ' version 1.1.0.
        Dim list As String = String.Join(vbCrLf, {"Major", "1", "Minor", "1", "Build", "0", "UpdateURL", "https://updates.example/AOEOOLUpdate.exe", "Blocked", "0", "Install", "Y", "ObsoleteMajor", "0", "ObsoleteMinor", "0", "ChangesURL", "https://updates.example/changes.html", "New1", "Faster contact sync", "New2", "", "New3", ""}) & vbCrLf
        ' Port 0 lets the system pick a free port. The proxy URL below reads it back.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        ' Answers a single request. It skips the request headers up to the blank line and then
        ' sends the list as an HTTP/1.0 body with its byte length.
        Dim answer As Threading.Tasks.Task = server.AcceptTcpClientAsync().ContinueWith(
            Sub(accepted)
                Using client As Net.Sockets.TcpClient = accepted.Result, stream As Net.Sockets.NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream)
                    Do While reader.ReadLine() <> ""
                    Loop
                    Dim reply As Byte() = Text.Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & Text.Encoding.UTF8.GetByteCount(list) & vbCrLf & vbCrLf & list)
                    stream.Write(reply, 0, reply.Length)
                End Using
            End Sub)
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' Requests made through the default proxy reach the local listener, which answers whatever
        ' it is asked.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & CType(server.LocalEndpoint, Net.IPEndPoint).Port)
        Dim notice As String = Nothing
        ' Before the update window is closed, its single RichTextBox text is captured as the
        ' notice.
        CloseWindowsWhenShown(Sub() notice = Windows.Forms.Application.OpenForms(0).Controls.OfType(Of Windows.Forms.RichTextBox)().Single().Text)
        Try
            ' gp_GetUpdates is found by name in the tool's assembly and invoked with True, as a
            ' start calls it.
            GetType(ArchiOffice2013OutlookSyncTool.frmUpdate).Assembly.GetType("ArchiOffice2013OutlookSyncTool.MainModule").GetMethod("gp_GetUpdates").Invoke(Nothing, {True})
        Finally
            ' The real proxy is restored and the listener stopped even if the call throws.
            Net.WebRequest.DefaultWebProxy = proxy
            server.Stop()
        End Try

        Assert.Contains("Upgrade Version available = 1.1.0", notice)
    End Sub
End Class
