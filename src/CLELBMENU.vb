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

    ''' <summary>An empty table of alerts: one row per message, with its company (codditt) and text (strMsg).</summary>
    Public Overridable Function CreaDynasetAlert() As DataTable
        Dim dtt As New DataTable
        dtt.Columns.Add("codditt", GetType(String))
        dtt.Columns.Add("strMsg", GetType(String))
        Return dtt
    End Function

    ''' <summary>Stores the alert rows of a program in ALERT (company, program, type, message).</summary>
    Public Overridable Function Verifica_Genera_Alert(ByVal eTipo As CLN__STD.TipoAlert, ByVal strDitta As String, ByVal strProgramma As String,
                                                      ByVal nPar1 As Integer, ByVal nPar2 As Integer, ByVal dttAlerts As DataTable) As Boolean
        For Each dtr As DataRow In dttAlerts.Rows
            ocldBase.EseguiComando("INSERT INTO ALERT (codditt, alr_programma, alr_tipo, alr_messaggio) VALUES (@ditta, @prog, @tipo, @msg)",
                                   "@ditta", NTSCStr(dtr!codditt), "@prog", strProgramma, "@tipo", CInt(eTipo), "@msg", NTSCStr(dtr!strMsg))
        Next
        Return True
    End Function
End Class
