Imports System.IO

''' <summary>
''' The entity base: the company and application context, the data object named by strNomeDal,
''' the remote event, the run log, and the options that the bill-of-materials explosion reads.
''' </summary>
Public Class CLEDBTRDB
    Public strDittaCorrente As String = ""
    Public oApp As CLE__APP
    Public oScript As INT__SCRIPT
    Public strTabella As String = ""
    ''' <summary>The data module created by Init: "BD" + name gives the class "CLD" + name.</summary>
    Public strNomeDal As String = "BD__BASE"
    Public ocldBase As CLD__BASE
    Public oCldTrdb As CLDDBTRDB
    Public oCleComm As Object
    Public CustomClass As Object = Nothing

    Public dtDataElab As Date
    Public bNonConsideraTempi As Boolean
    Public bConsMagAss As Boolean
    Public bIgnoraIntAlb As Boolean
    Public bNoFiltroDataVal As Boolean
    Public bEscludiFornitoDaTerz As Boolean
    Public bModLEX As Boolean
    Public bRiportaFasiFantasmi As Boolean
    Public bUsaFiltroPadre As Boolean
    Public bUsaFiltroCommessa As Boolean
    Public nNonUsareDataVal As Integer
    Public bRiportaUMeMisureSuFasiInferiori As Boolean
    Public bConsideraQuantUMPNeiFittizi As Boolean

    Public Event RemoteEvent(ByVal sender As Object, ByVal e As NTSEventArgs)

    Public Sub New()
    End Sub

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object,
                                     ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String,
                                     ByVal strRemotePort As String) As Boolean
        oApp = App
        oScript = oScriptEngine
        oCleComm = oCleLbmenu
        Me.strTabella = strTabella
        strDittaCorrente = App.Ditta
        Dim tp As Type = GetType(CLEDBTRDB).Assembly.GetType("SytaVan.CLD" & strNomeDal.Substring(2), True, True)
        ocldBase = CType(Activator.CreateInstance(tp), CLD__BASE)
        If TypeOf ocldBase Is CLDDBTRDB Then
            oCldTrdb = CType(ocldBase, CLDDBTRDB)
        Else
            oCldTrdb = New CLDDBTRDB
            oCldTrdb.Init(App)
        End If
        Return True
    End Function

    ''' <summary>Months of the grouping periods M, B, T, R, U and A.</summary>
    Private Shared ReadOnly aMesiRagg() As Integer = {1, 2, 3, 4, 6, 12}

    ''' <summary>
    ''' A date moved onto its grouping period (strPerRagg): G blocks of nGgRagg days counted from Monday
    ''' 1/1/1900, S weeks from Monday, D thirds (1-10, 11-20, 21-end) and Q halves (1-15, 16-end) of
    ''' the month, M months, B, T, R and U blocks of 2, 3, 4 and 6 months, A years. The demand side
    ''' (nCarscar -1) and, without bRaggShift, the supply side (1) get the first day of the period; with
    ''' bRaggShift the supply side gets the last day. No code, an unknown code or G with nGgRagg up to 1
    ''' leaves the date as it is. There is no company calendar, so bEsclFestivi moves nothing.
    ''' </summary>
    Public Overridable Function RaggDate(ByVal bRaggShift As Boolean, ByVal dtIn As Date, ByVal strPerRagg As String, ByVal nGgRagg As Integer,
                                         ByVal bEsclFestivi As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer,
                                         ByVal nCarscar As Integer) As Date
        Dim dtInizio As Date
        Dim dtFine As Date
        Dim nMesi As Integer
        Dim nGiorni As Integer
        Dim nUltima As Integer
        Select Case strPerRagg
            Case "G"
                If nGgRagg <= 1 Then Return dtIn
                nGiorni = CInt(Math.Floor((dtIn.Date - #1/1/1900#).TotalDays / nGgRagg)) * nGgRagg
                dtInizio = #1/1/1900#.AddDays(nGiorni)
                dtFine = dtInizio.AddDays(nGgRagg - 1)
            Case "S"
                dtInizio = dtIn.Date.AddDays(-((CInt(dtIn.DayOfWeek) + 6) Mod 7))
                dtFine = dtInizio.AddDays(6)
            Case "D", "Q"
                ' The last part of the month (21 for D, 16 for Q) runs to the month's last day.
                nGiorni = IIf(strPerRagg = "D", 10, 15)
                nUltima = IIf(strPerRagg = "D", 2, 1)
                dtInizio = New Date(dtIn.Year, dtIn.Month, Math.Min((dtIn.Day - 1) \ nGiorni, nUltima) * nGiorni + 1)
                dtFine = dtInizio.AddDays(nGiorni - 1)
                If dtInizio.Day = nUltima * nGiorni + 1 Then dtFine = New Date(dtIn.Year, dtIn.Month, Date.DaysInMonth(dtIn.Year, dtIn.Month))
            Case "M", "B", "T", "R", "U", "A"
                nMesi = aMesiRagg("MBTRUA".IndexOf(strPerRagg))
                dtInizio = New Date(dtIn.Year, ((dtIn.Month - 1) \ nMesi) * nMesi + 1, 1)
                dtFine = dtInizio.AddMonths(nMesi).AddDays(-1)
            Case Else
                Return dtIn
        End Select
        If nCarscar = 1 And bRaggShift Then Return dtFine
        Return dtInizio
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    ''' <summary>The run log, BSDBEMRP.log in AscDir.</summary>
    Public ReadOnly Property FileLog() As String
        Get
            Return Path.Combine(oApp.AscDir, "BSDBEMRP.log")
        End Get
    End Property

    Public Overridable Function LogStart(ByVal strTitolo As String) As Boolean
        LogWrite("==== " & Date.Now & " " & strTitolo & " ====", False)
        Return True
    End Function

    Public Overridable Sub LogWrite(ByVal strTesto As String, Optional ByVal bErrore As Boolean = False)
        If oApp Is Nothing Then Exit Sub
        File.AppendAllText(FileLog, IIf(bErrore, "*** ", "").ToString & strTesto & Environment.NewLine)
    End Sub
End Class
