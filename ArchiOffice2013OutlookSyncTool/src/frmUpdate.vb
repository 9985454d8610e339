''' <summary>
''' Tells of an available update: its text, and a link to the list of changes, whose address is in
''' the link's Tag.
''' </summary>
Public Class frmUpdate
    Inherits Form

    Friend WithEvents txtMessage As New RichTextBox With {.Left = 12, .Top = 12, .Width = 460, .Height = 300, .ReadOnly = True}
    Friend WithEvents lblLink As New LinkLabel With {.Left = 12, .Top = 320, .Width = 460, .Text = "Click here for the detailed list of changes"}

    Public Sub New()
        ClientSize = New Drawing.Size(484, 350)
        StartPosition = FormStartPosition.CenterScreen
        Text = gs_AppName & " Outlook Sync Tool Update"
        Controls.AddRange({txtMessage, lblLink})
    End Sub

    Private Sub lblLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lblLink.LinkClicked
        Process.Start(CStr(lblLink.Tag))
    End Sub
End Class
