''' <summary>
''' Groups two folder strings, empty by default, with an Outlook Items collection that starts unset.
''' </summary>
Public Class clsEmailSyncHelper
    Public Property BaseFolder As String = String.Empty
    Public Property EmailParentFolder As String = String.Empty
    Public EmailCollection As Microsoft.Office.Interop.Outlook.Items

End Class
