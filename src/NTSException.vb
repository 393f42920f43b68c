Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strTesto As String)
        MyBase.New(strTesto)
    End Sub
End Class

''' <summary>The same exception under its second name.</summary>
Public Class SOLNONEXException
    Inherits NTSException

    Public Sub New(ByVal strTesto As String)
        MyBase.New(strTesto)
    End Sub
End Class
