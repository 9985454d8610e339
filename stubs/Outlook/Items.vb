' Stand-in for the Outlook items (a host program that is not rebuilt here): contacts, appointments,
' tasks and mails keep their values, user properties, recipients, attachments and recurrence.
' Save raises Write (a handler may cancel), stores the item and marks it saved; a later change to
' any value clears Saved again.
Imports System.Windows.Forms

<Serializable>
Public MustInherit Class OutlookItem
    Implements ItemEvents_10_Event

    <NonSerialized> Public Event Close As ItemEvents_10_CloseEventHandler Implements ItemEvents_10_Event.Close
    <NonSerialized> Public Event Write As ItemEvents_10_WriteEventHandler Implements ItemEvents_10_Event.Write
    <NonSerialized> Public Event Send As ItemEvents_10_SendEventHandler Implements ItemEvents_10_Event.Send

    Private _savedState As String = Nothing

    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property MessageClass As String = ""
    Public ReadOnly Property CreationTime As Date = TruncatedNow()
    Private _lastModificationTime As Date = TruncatedNow()
    Public Property LastModificationTime As Date
        Get
            Return _lastModificationTime
        End Get
        Private Set(ByVal value As Date)
            _lastModificationTime = value
        End Set
    End Property
    Public Property Parent As MAPIFolder
    Public ReadOnly Property UserProperties As New UserProperties()
    Public ReadOnly Property Recipients As New Recipients()
    Public ReadOnly Property Attachments As New Attachments(Me)

    Private Shared Function TruncatedNow() As Date
        Dim now As Date = Date.Now
        Return now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerSecond))
    End Function

    ''' <summary>True after Save while no value has changed since.</summary>
    Public ReadOnly Property Saved As Boolean
        Get
            Return _savedState IsNot Nothing AndAlso _savedState = State()
        End Get
    End Property

    ''' <summary>Every plain value of the item, its user properties and recipients, as one text.</summary>
    Protected Overridable Function State() As String
        Dim parts As New List(Of String)
        For Each p As System.Reflection.PropertyInfo In [GetType]().GetProperties()
            If p.GetIndexParameters().Length > 0 OrElse p.Name = "Saved" OrElse p.Name = "LastModificationTime" Then Continue For
            Dim t As Type = p.PropertyType
            If t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Date) Then parts.Add(p.Name & "=" & Convert.ToString(p.GetValue(Me, Nothing)))
        Next
        For Each u As UserProperty In UserProperties
            parts.Add("U:" & u.Name & "=" & Convert.ToString(u.Value))
        Next
        For Each r As Recipient In Recipients
            parts.Add("R:" & r.Type & "=" & r.Address)
        Next
        parts.Add("A:" & Attachments.Count)
        Return String.Join(vbLf, parts)
    End Function

    Public Sub Save()
        Dim cancel As Boolean = False
        RaiseEvent Write(cancel)
        If cancel Then Return
        If Not Parent.Items.List.Contains(Me) Then
            ' A new mail that is not sent is saved as a draft, as Outlook saves it.
            If TypeOf Me Is MailItem AndAlso Not CType(Me, MailItem).Sent Then Parent = New [NameSpace]().GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
            Parent.Items.List.Add(Me)
        End If
        LastModificationTime = TruncatedNow()
        _savedState = State()
        Store.Persist()
    End Sub

    Public Sub Delete()
        Parent.Items.List.Remove(Me)
        Store.Persist()
    End Sub

    Public Function Move(ByVal DestFldr As MAPIFolder) As Object
        Parent.Items.List.Remove(Me)
        Parent = DestFldr
        DestFldr.Items.List.Add(Me)
        Store.Persist()
        Return Me
    End Function

    ''' <summary>Shows the item in a plain window: its values in a grid and a Save button.</summary>
    Public Sub Display(Optional ByVal Modal As Object = False)
        ' Display opens a plain window with a property grid and a Save button here, unlike
        ' Outlook, which shows the item in its own inspector; Close is raised only when that
        ' window closes.
        Dim window As New Form With {.Text = If(String.IsNullOrEmpty(Subject), [GetType]().Name, Subject), .Width = 520, .Height = 640}
        Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = Me}
        Dim saveButton As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}
        AddHandler saveButton.Click, Sub() Save()
        AddHandler window.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                           Dim cancel As Boolean = False
                                           RaiseEvent Close(cancel)
                                           e.Cancel = cancel
                                       End Sub
        window.Controls.Add(grid)
        window.Controls.Add(saveButton)
        If CBool(Modal) Then
            window.ShowDialog()
        Else
            window.Show()
        End If
    End Sub
End Class

<Serializable>
Public Class ContactItem
    Inherits OutlookItem
    Public Property FirstName As String = ""
    Public Property LastName As String = ""
    Public Property MiddleName As String = ""
    Public Property Title As String = ""
    Public Property Suffix As String = ""
    Public Property CompanyName As String = ""
    Public Property JobTitle As String = ""
    Public Property Profession As String = ""
    Public Property BusinessAddressStreet As String = ""
    Public Property BusinessAddressCity As String = ""
    Public Property BusinessAddressState As String = ""
    Public Property BusinessAddressPostalCode As String = ""
    Public Property BusinessAddressCountry As String = ""
    Public Property HomeAddressStreet As String = ""
    Public Property HomeAddressCity As String = ""
    Public Property HomeAddressState As String = ""
    Public Property HomeAddressPostalCode As String = ""
    Public Property HomeAddressCountry As String = ""
    Public Property OtherAddressStreet As String = ""
    Public Property OtherAddressCity As String = ""
    Public Property OtherAddressState As String = ""
    Public Property OtherAddressPostalCode As String = ""
    Public Property OtherAddressCountry As String = ""
    Public Property Email1Address As String = ""
    Public Property Email2Address As String = ""
    Public Property Email3Address As String = ""
    Public Property MobileTelephoneNumber As String = ""
    Public Property BusinessTelephoneNumber As String = ""
    Public Property BusinessFaxNumber As String = ""
    Public Property CallbackTelephoneNumber As String = ""
    Public Property CompanyMainTelephoneNumber As String = ""
    Public Property HomeTelephoneNumber As String = ""
    Public Property Home2TelephoneNumber As String = ""
    Public Property HomeFaxNumber As String = ""
    Public Property OtherTelephoneNumber As String = ""
    Public Property OtherFaxNumber As String = ""
    Public Property PagerNumber As String = ""
    Public Property BusinessHomePage As String = ""
    Public Property PersonalHomePage As String = ""

    ''' <summary>The last name, a space and the first name.</summary>
    Public ReadOnly Property LastFirstSpaceOnly As String
        Get
            Return (LastName & " " & FirstName).Trim()
        End Get
    End Property
End Class

<Serializable>
Public Class AppointmentItem
    Inherits OutlookItem
    Private _start As Date = Date.Today.AddHours(Date.Now.Hour + 1)
    Private _duration As Integer = 30
    Private _pattern As RecurrencePattern

    Public Property AllDayEvent As Boolean
    Public Property ReminderSet As Boolean

    Public Property Start As Date
        Get
            Return _start
        End Get
        Set(ByVal value As Date)
            _start = value
        End Set
    End Property

    ''' <summary>Setting the end keeps the start and changes the duration.</summary>
    Public Property [End] As Date
        Get
            Return _start.AddMinutes(_duration)
        End Get
        Set(ByVal value As Date)
            _duration = CInt(value.Subtract(_start).TotalMinutes)
        End Set
    End Property

    ''' <summary>In minutes; setting it moves the end.</summary>
    Public Property Duration As Integer
        Get
            Return _duration
        End Get
        Set(ByVal value As Integer)
            _duration = value
        End Set
    End Property

    Public Property OptionalAttendees As String
        Get
            Return Recipients.Names(2)
        End Get
        Set(ByVal value As String)
            Recipients.SetNames(2, value)
        End Set
    End Property

    Public ReadOnly Property IsRecurring As Boolean
        Get
            Return _pattern IsNot Nothing
        End Get
    End Property

    ''' <summary>The item's pattern; asking for it makes the item recurring.</summary>
    Public Function GetRecurrencePattern() As RecurrencePattern
        If _pattern Is Nothing Then _pattern = New RecurrencePattern With {.PatternStartDate = _start, .StartTime = _start, .EndTime = [End]}
        Return _pattern
    End Function

    Public Sub ClearRecurrencePattern()
        _pattern = Nothing
    End Sub

    Protected Overrides Function State() As String
        Return MyBase.State() & If(_pattern Is Nothing, "", vbLf & _pattern.ToString())
    End Function
End Class

<Serializable>
Public Class TaskItem
    Inherits OutlookItem
    Public Property StartDate As Date = Date.Today
    Public Property DueDate As Date = Date.Today
    Public Property Complete As Boolean
    Public Property Status As OlTaskStatus = OlTaskStatus.olTaskInProgress
End Class

<Serializable>
Public Class MailItem
    Inherits OutlookItem
    Public Property HTMLBody As String = ""
    Public Property SentOnBehalfOfName As String = ""
    Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
    Public Property SaveSentMessageFolder As MAPIFolder
    ''' <summary>
    ''' Sent can be set freely in this stub, unlike Outlook, where the property is read-only.
    ''' </summary>
    Public Property Sent As Boolean
    Public Property SentOn As Date = New Date(4501, 1, 1)
    Public Property ReceivedTime As Date = New Date(4501, 1, 1)

    Public Property [To] As String
        Get
            Return Recipients.Names(1)
        End Get
        Set(ByVal value As String)
            Recipients.SetNames(1, value)
        End Set
    End Property

    Public Property CC As String
        Get
            Return Recipients.Names(2)
        End Get
        Set(ByVal value As String)
            Recipients.SetNames(2, value)
        End Set
    End Property

    Public Property BCC As String
        Get
            Return Recipients.Names(3)
        End Get
        Set(ByVal value As String)
            Recipients.SetNames(3, value)
        End Set
    End Property
End Class
