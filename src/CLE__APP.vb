''' <summary>
''' The application context: folders, start parameters, the company database and the message texts.
''' </summary>
Public Class CLE__APP
    Public AscDir As String = ""
    Public ServerDir As String = ""
    Public NetDir As String = ""
    Public Batch As Boolean
    Public AvvioProgrammaParametri As String = ""
    Public FormatQta As String = "#,##0.000"
    Public InfoError As Object = Nothing
    ''' <summary>The SQLite file of the company database.</summary>
    Public strDatabase As String = ""
    Public Ditta As String = ""

    ''' <summary>The text of a message, with the | markers around its values removed.</summary>
    Public Function Tr(ByVal oSender As Object, ByVal lId As Long, ByVal strTesto As String) As String
        If strTesto Is Nothing Then Return ""
        Return strTesto.Replace("|", "")
    End Function
End Class
