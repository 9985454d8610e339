' Stand-in for the parts of Outlook items (a host program that is not rebuilt here): user
' properties, recipients, attachments and recurrence patterns, kept with their item in the store.
Imports System.IO

<Serializable>
Public Class UserProperty
    Public Property Name As String
    Public Property Type As OlUserPropertyType
    Public Property Value As Object = ""
End Class

<Serializable>
Public Class UserProperties
    Inherits ItemCollection(Of UserProperty)

    ''' <summary>The property of that name, or Nothing when the item has none.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As UserProperty
        Get
            ' A numeric index is read as a name here, unlike Outlook, which also takes a 1-based
            ' position.
            Return List.FirstOrDefault(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal AddToFolderFields As Object = Nothing, Optional ByVal DisplayFormat As Object = Nothing) As UserProperty
        Dim existing As UserProperty = Item(Name)
        If existing IsNot Nothing Then Return existing
        Dim prop As New UserProperty With {.Name = Name, .Type = Type}
        List.Add(prop)
        Return prop
    End Function

End Class

<Serializable>
Public Class AddressEntry
    Public Property Address As String
    Public Property Type As String = "SMTP"
End Class

<Serializable>
Public Class Recipient
    Friend Owner As Recipients
    Public Property Name As String
    Public Property Address As String
    ''' <summary>To 1, CC 2, BCC 3 on mails; required 1, optional 2 on appointments.</summary>
    Public Property Type As Integer = 1
    Public Property Resolved As Boolean

    Public ReadOnly Property AddressEntry As AddressEntry
        Get
            Return If(Resolved, New AddressEntry With {.Address = Address}, Nothing)
        End Get
    End Property

    Public Sub Delete()
        Owner.List.Remove(Me)
    End Sub
End Class

<Serializable>
Public Class Recipients
    Inherits ItemCollection(Of Recipient)

    Default Public ReadOnly Property Item(ByVal Index As Object) As Recipient
        Get
            Return List(CInt(Index) - 1)
        End Get
    End Property

    Public Function Add(ByVal Name As String) As Recipient
        Dim r As New Recipient With {.Owner = Me, .Name = Name.Trim(), .Address = Name.Trim()}
        List.Add(r)
        Return r
    End Function

    ''' <summary>An address counts as resolved when it looks like an e-mail address.</summary>
    Public Function ResolveAll() As Boolean
        ' Resolution here only checks for an @ in the address, unlike Outlook, which looks the
        ' names up in its address books.
        For Each r As Recipient In List
            r.Resolved = r.Address.Contains("@")
        Next
        Return List.All(Function(r) r.Resolved)
    End Function

    Friend Function Names(ByVal type As Integer) As String
        Return String.Join("; ", List.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
    End Function

    Friend Sub SetNames(ByVal type As Integer, ByVal value As String)
        List.RemoveAll(Function(r) r.Type = type)
        If value Is Nothing Then Return
        For Each part As String In value.Split(";"c)
            If part.Trim().Length > 0 Then Add(part).Type = type
        Next
    End Sub

End Class

<Serializable>
Public Class Attachment
    Private ReadOnly _content As Byte()
    Public ReadOnly Property FileName As String
    Public ReadOnly Property Parent As OutlookItem

    Friend Sub New(ByVal parent As OutlookItem, ByVal source As String)
        Me.Parent = parent
        FileName = Path.GetFileName(source)
        _content = File.ReadAllBytes(source)
    End Sub

    Public Sub SaveAsFile(ByVal Path As String)
        File.WriteAllBytes(Path, _content)
    End Sub
End Class

<Serializable>
Public Class Attachments
    Inherits ItemCollection(Of Attachment)
    Private ReadOnly _owner As OutlookItem

    Friend Sub New(ByVal owner As OutlookItem)
        _owner = owner
    End Sub

    ''' <summary>Copies the file at Source into the item.</summary>
    Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
        ' Source is taken only as a file path here, unlike Outlook, which also accepts an Outlook
        ' item to attach.
        Dim a As New Attachment(_owner, CStr(Source))
        List.Add(a)
        Return a
    End Function

End Class

''' <summary>Times of day are kept on 12/30/1899 and pattern dates without their time, as Outlook keeps them.</summary>
<Serializable>
Public Class RecurrencePattern
    Private _startTime, _endTime, _patternStart As Date
    Private _patternEnd As Date = New Date(4501, 1, 1)

    Public Property RecurrenceType As OlRecurrenceType = OlRecurrenceType.olRecursWeekly
    Public Property Interval As Integer = 1
    Public Property DayOfWeekMask As OlDaysOfWeek
    Public Property DayOfMonth As Integer
    Public Property MonthOfYear As Integer
    Public Property Instance As Integer
    Public Property NoEndDate As Boolean = True
    Public Property Occurrences As Integer

    Public Property StartTime As Date
        Get
            Return _startTime
        End Get
        Set(ByVal value As Date)
            _startTime = New Date(1899, 12, 30).Add(value.TimeOfDay)
        End Set
    End Property

    Public Property EndTime As Date
        Get
            Return _endTime
        End Get
        Set(ByVal value As Date)
            _endTime = New Date(1899, 12, 30).Add(value.TimeOfDay)
        End Set
    End Property

    Public Property PatternStartDate As Date
        Get
            Return _patternStart
        End Get
        Set(ByVal value As Date)
            _patternStart = value.Date
        End Set
    End Property

    Public Property PatternEndDate As Date
        Get
            Return _patternEnd
        End Get
        Set(ByVal value As Date)
            _patternEnd = value.Date
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Join("|", RecurrenceType, Interval, DayOfWeekMask, DayOfMonth, MonthOfYear, Instance, NoEndDate, Occurrences, _startTime, _endTime, _patternStart, _patternEnd)
    End Function
End Class

''' <summary>What the stand-in's collections share: their entries, in order, and their count.</summary>
<Serializable>
Public MustInherit Class ItemCollection(Of T)
    Implements IEnumerable
    Friend ReadOnly List As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>Walks a copy, so that entries may be removed or moved meanwhile.</summary>
    Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToList().GetEnumerator()
    End Function
End Class
