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
End Class
