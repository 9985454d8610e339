' Stand-in for the Outlook folder objects (a host program that is not rebuilt here): folders hold
' subfolders and saved items, and every change is written to the store file.
<Serializable>
Public Class MAPIFolder
    Public Property Name As String
    Public Property ShowAsOutlookAB As Boolean
    Public ReadOnly Property DefaultFolderType As OlDefaultFolders
    Public ReadOnly Property Parent As MAPIFolder
    Public ReadOnly Property Folders As Folders
    Public ReadOnly Property Items As Items

    Friend Sub New(ByVal name As String, ByVal type As OlDefaultFolders, ByVal parent As MAPIFolder)
        Me.Name = name
        DefaultFolderType = type
        Me.Parent = parent
        Folders = New Folders(Me)
        Items = New Items(Me)
    End Sub

    Public ReadOnly Property FolderPath As String
        Get
            Return If(Parent Is Nothing, "\\" & Name, Parent.FolderPath & "\" & Name)
        End Get
    End Property
End Class

<Serializable>
Public Class Folders
    Inherits ItemCollection(Of MAPIFolder)
    Private ReadOnly _owner As MAPIFolder

    Friend Sub New(ByVal owner As MAPIFolder)
        _owner = owner
    End Sub

    ''' <summary>By 1-based position or by name; Nothing when there is no such folder.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As MAPIFolder
        Get
            If TypeOf Index Is String Then Return List.FirstOrDefault(Function(f) f.Name = CStr(Index))
            Dim i As Integer = CInt(Index)
            Return If(i >= 1 AndAlso i <= List.Count, List(i - 1), Nothing)
        End Get
    End Property

    ''' <summary>A subfolder without a type takes the type of the folder it is made in.</summary>
    Public Function Add(ByVal Name As String, Optional ByVal Type As Object = Nothing) As MAPIFolder
        If List.Any(Function(f) f.Name = Name) Then Throw New System.Runtime.InteropServices.COMException("Cannot create the folder.")
        Dim folderType As OlDefaultFolders = If(Type Is Nothing, If(_owner Is Nothing, OlDefaultFolders.olFolderInbox, _owner.DefaultFolderType), CType(Type, OlDefaultFolders))
        Dim folder As New MAPIFolder(Name, folderType, _owner)
        List.Add(folder)
        Store.Persist()
        Return folder
    End Function

End Class

<Serializable>
Public Class Items
    Inherits ItemCollection(Of OutlookItem)
    Private ReadOnly _folder As MAPIFolder
    Private _sortProperty As String

    Friend Sub New(ByVal folder As MAPIFolder)
        _folder = folder
    End Sub

    Public Property IncludeRecurrences As Boolean

    Default Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            Return Sorted()(CInt(Index) - 1)
        End Get
    End Property

    ''' <summary>A new unsaved item of the given kind, or of the folder's kind; Save puts it in the folder.</summary>
    Public Function Add(Optional ByVal Type As Object = Nothing) As Object
        Dim kind As OlItemType
        If Type IsNot Nothing Then
            kind = CType(Type, OlItemType)
        Else
            Select Case _folder.DefaultFolderType
                Case OlDefaultFolders.olFolderCalendar : kind = OlItemType.olAppointmentItem
                Case OlDefaultFolders.olFolderContacts : kind = OlItemType.olContactItem
                Case OlDefaultFolders.olFolderTasks : kind = OlItemType.olTaskItem
                Case Else : kind = OlItemType.olMailItem
            End Select
        End If
        Dim newItem As OutlookItem
        Select Case kind
            Case OlItemType.olAppointmentItem : newItem = New AppointmentItem()
            Case OlItemType.olContactItem : newItem = New ContactItem()
            Case OlItemType.olTaskItem : newItem = New TaskItem()
            Case Else : newItem = New MailItem()
        End Select
        newItem.Parent = _folder
        Return newItem
    End Function

    ''' <summary>
    ''' The items whose property compares as the filter says, in the form "[Name] &gt;= 'value'"
    ''' (operators =, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;=); the value is read as the property's type.
    ''' </summary>
    Public Function Restrict(ByVal Filter As String) As Items
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Filter, "^\s*\[(\w+)\]\s*(<>|<=|>=|=|<|>)\s*'(.*)'\s*$")
        If Not m.Success Then Throw New ArgumentException("Cannot parse the condition: " & Filter)
        Dim restricted As New Items(_folder)
        For Each candidate As OutlookItem In List
            Dim prop As System.Reflection.PropertyInfo = candidate.GetType().GetProperty(m.Groups(1).Value)
            If prop Is Nothing Then Continue For
            Dim value As Object = prop.GetValue(candidate, Nothing)
            Dim order As Integer = Comparer.Default.Compare(value, Convert.ChangeType(m.Groups(3).Value, prop.PropertyType))
            Select Case m.Groups(2).Value
                Case "=" : If order = 0 Then restricted.List.Add(candidate)
                Case "<>" : If order <> 0 Then restricted.List.Add(candidate)
                Case "<" : If order < 0 Then restricted.List.Add(candidate)
                Case "<=" : If order <= 0 Then restricted.List.Add(candidate)
                Case ">" : If order > 0 Then restricted.List.Add(candidate)
                Case ">=" : If order >= 0 Then restricted.List.Add(candidate)
            End Select
        Next
        Return restricted
    End Function

    ''' <summary>Orders the items on a property named in brackets, such as "[Start]".</summary>
    Public Sub Sort(ByVal [Property] As String, Optional ByVal Descending As Object = False)
        _sortProperty = [Property].Trim("["c, "]"c)
        If CBool(Descending) Then _sortProperty = "-" & _sortProperty
    End Sub

    Private Function Sorted() As List(Of OutlookItem)
        If String.IsNullOrEmpty(_sortProperty) Then Return List.ToList()
        Dim name As String = _sortProperty.TrimStart("-"c)
        Dim keyOf As Func(Of OutlookItem, Object) = Function(i) If(i.GetType().GetProperty(name) Is Nothing, Nothing, i.GetType().GetProperty(name).GetValue(i, Nothing))
        Return If(_sortProperty.StartsWith("-"), List.OrderByDescending(keyOf).ToList(), List.OrderBy(keyOf).ToList())
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return Sorted().GetEnumerator()
    End Function
End Class
