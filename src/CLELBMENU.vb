''' <summary>
''' The common services handed to the entity as oCleLbmenu: day arithmetic, unit conversion,
''' commercial conditions and alerts. It reads the company database through its own data object.
''' </summary>
Public Class CLELBMENU
    Public oApp As CLE__APP
    Public ocldBase As CLD__BASE

    Public Overridable Function Init(ByVal App As CLE__APP) As Boolean
        oApp = App
        ocldBase = New CLD__BASE
        Return ocldBase.Init(App)
    End Function

    ''' <summary>A date moved by a number of intervals ("d": calendar days).</summary>
    Public Overridable Function DateAddEx(ByVal strDitta As String, ByVal strInterval As String, ByVal dNumero As Double,
                                          ByVal dtData As Date, Optional ByVal nPar1 As Integer = 0, Optional ByVal nPar2 As Integer = 0) As Date
        Return DateAdd(strInterval, dNumero, dtData)
    End Function
End Class
