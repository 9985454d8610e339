' Stand-in for the maker's error-report library and its report server (not rebuilt here): it takes
' the report the tool would send and writes it to standard error instead.
Public Class frmSendMessage
    Private _serverAddress As String = ""

    ''' <summary>Where the report would be sent.</summary>
    Public WriteOnly Property SetBRINOMEXServerAddress As String
        Set(ByVal value As String)
            _serverAddress = value
        End Set
    End Property

    ''' <summary>Writes the error report, with the address it is meant for, to standard error.</summary>
    Public Sub SendErrorsToBRINOMEX(ByVal userName As String, ByVal userEmail As String, ByVal source As String, ByVal product As String, ByVal ex As Exception)
        Console.Error.WriteLine("Error report for " & _serverAddress)
        Console.Error.WriteLine("Product: " & product & "  User: " & userName & " " & userEmail)
        Console.Error.WriteLine("Source: " & source)
        Console.Error.WriteLine(ex.ToString())
    End Sub
End Class
