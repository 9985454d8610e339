''' <summary>
''' Event arguments that carry one error message, which the constructor stores in a public field.
''' </summary>
Public Class AOOutlookErrArgs
    Inherits System.EventArgs
    Public message As String

    Public Sub New(ByVal msg As String)
        message = msg
    End Sub
End Class
