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

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    ''' <summary>
    ''' A date moved to the first day of its grouping period: G blocks of nGgRagg days, S week
    ''' (Monday), M month, A year, D/Q tenths/halves of the month, B/T/R/U blocks of 2/3/4/6 months;
    ''' no period, or another code, leaves it as it is.
    ''' </summary>
    Public Overridable Function RaggDate(ByVal bRaggShift As Boolean, ByVal dtIn As Date, ByVal strPerRagg As String, ByVal nGgRagg As Integer,
                                         ByVal bEsclFestivi As Boolean, ByVal strCodart As String, ByVal nFase As Integer,
                                         ByVal nMagaz As Integer, ByVal nCarscar As Integer) As Date
        Select Case Trim(strPerRagg)
            Case "G"
                If nGgRagg > 1 Then Return dtIn.AddDays(-(CInt((dtIn - #1/1/1900#).TotalDays) Mod nGgRagg))
            Case "S"
                Return dtIn.AddDays(-((CInt(dtIn.DayOfWeek) + 6) Mod 7))
            Case "M"
                Return New Date(dtIn.Year, dtIn.Month, 1)
            Case "A"
                Return New Date(dtIn.Year, 1, 1)
            Case "D"
                Return New Date(dtIn.Year, dtIn.Month, Math.Min((dtIn.Day - 1) \ 10, 2) * 10 + 1)
            Case "Q"
                Return New Date(dtIn.Year, dtIn.Month, IIf(dtIn.Day <= 15, 1, 16))
            Case "B", "T", "R", "U"
                Dim nMesi As Integer = CInt(Choose(" BTRU".IndexOf(Trim(strPerRagg)), 2, 3, 4, 6))
                Return New Date(dtIn.Year, ((dtIn.Month - 1) \ nMesi) * nMesi + 1, 1)
        End Select
        Return dtIn
    End Function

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
