''' <summary>A remote event: its type ("AGGLABEL_:" for a progress label, "" for a message) and its text.</summary>
Public Class NTSEventArgs
    Inherits EventArgs
    Public TipoEvento As String
    Public Message As String

    Public Sub New(ByVal strTipo As String, ByVal strTesto As String)
        TipoEvento = strTipo
        Message = strTesto
    End Sub
End Class

''' <summary>The same event under its second name.</summary>
Public Class SOLNONEXEventArgs
    Inherits NTSEventArgs

    Public Sub New(ByVal strTipo As String, ByVal strTesto As String)
        MyBase.New(strTipo, strTesto)
    End Sub
End Class
