''' <summary>
''' The progress window of a sync or a download: a step text, a progress text and bar, and a Cancel
''' button that asks the running download to stop.
''' </summary>
Public Class msgForm
    Inherits Form

    Friend WithEvents Text2 As New Label With {.Left = 12, .Top = 12, .Width = 300, .Height = 20}
    Friend WithEvents txtProg As New Label With {.Left = 12, .Top = 36, .Width = 300, .Height = 20}
    Friend WithEvents pbProg As New ProgressBar With {.Left = 12, .Top = 60, .Width = 300, .Height = 20}
    Friend WithEvents cmdCancel As New Button With {.Left = 237, .Top = 90, .Width = 75, .Text = "Cancel"}

    Public Sub New()
        ClientSize = New Drawing.Size(324, 124)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange({Text2, txtProg, pbProg, cmdCancel})
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        gb_CancelPressed = True
    End Sub
End Class
