''' <summary>
''' The entity base: the company and application context, the data object named by strNomeDal,
''' the remote event, the run log, and the options that the bill-of-materials explosion reads.
''' </summary>
Public Class CLEDBTRDB
    Public strDittaCorrente As String = ""
    Public oApp As CLE__APP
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
        oCleComm = oCleLbmenu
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

#Region "Callbacks of the bill-of-materials explosion"
    ' The entity overrides them; here they only let the explosion go on.

    Public Overridable Function TrattaMp1(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal dtDatVal As DateTime, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strRifTiprk As String, ByVal nRifAnno As Integer, ByVal strRifSerie As String, ByVal lRifNumord As Integer, ByVal lRifRiga As Integer, ByVal lRifProgrLP As Integer, ByVal lRifProgrPV As Integer, ByVal strSubc As String) As Boolean
        Return True
    End Function

    Public Overridable Function TrattaMp5(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal lRigaIn As Integer, ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByRef dtMaxOrd As Date, ByRef lTaskId As Integer, ByVal nFase As Integer, Optional ByVal bFrazionato As Boolean = False, Optional ByVal nIndiceTaglia As Integer = 0, Optional ByVal strDescrTaglia As String = " ", Optional ByVal strColore As String = "") As Boolean
        Return True
    End Function

    Public Overridable Function TrattaSl5_A(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal nMagImp As Integer, ByVal nUltmaga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByVal nARRRfence As Integer, ByVal dARFcorrlt As Decimal, ByVal strARGescomm As String, ByRef dtMaxOrd As Date, ByRef lRigaScrittaOL As Integer, ByRef lRigaScrittaDS As Integer, ByRef lConto As Integer, ByRef lTaskId As Integer, ByVal nFaseTerz As Integer, Optional ByVal bFrazionato As Boolean = False, Optional ByVal nIndiceTaglia As Integer = 0, Optional ByVal strDescrTaglia As String = " ", Optional ByRef bRaggruppaTaglie As Boolean = False) As Boolean
        Return True
    End Function

    Public Overridable Function TrattaSl5_B(ByVal lRigaScrittaOL As Integer, ByVal lCodLavo As Integer) As Boolean
        Return True
    End Function

    Public Overridable Function TrattaSl5_C(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal nUltmaga As Integer, ByVal nMagImp As Integer, ByVal dtDatVal As Date, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal lRigaPad As Integer, ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByVal nCodMagaPad As Integer, ByVal nUltMagaPad As Integer, ByVal strProven As String, ByVal strGesvarRoot As String, ByVal strGesvarPadr As String, ByVal strTipoRoot As String, ByVal strTipoPadr As String, ByVal strInterrAlb As String, ByVal lRigaProgr As Integer, ByVal nMagRoot As Integer, ByVal lConto As Integer, ByRef dtMaxOrd As Date, ByVal lFase As Integer, ByVal lFaseIniz As Integer, ByVal lTaskId As Integer, ByVal nFaseTerz As Integer, ByVal strNote As String, ByVal strDescrTagliaRoot As String, ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaRoot As Integer, ByVal nIndiceTagliaPadr As Integer, ByVal strColoreRoot As String, ByVal strColorePadr As String, ByVal strVarianteTagliaPadre As String) As Boolean
        Return True
    End Function

    Public Overridable Function TrattaSl5_D(ByVal lRigaScrittaOL As Integer, ByVal lRigaScrittaDS As Integer) As Boolean
        Return True
    End Function

    Public Overridable Function TrattaFase5(ByVal dtrCicli As DataRow, ByVal lProgrCorr As Integer, ByVal dQuantump As Decimal, ByVal lProgrSucc As Integer, ByVal lFaseSucc As Integer, ByVal dtMinima As Date, ByVal dtMassima As Date, ByVal lRRFence As Integer, ByVal dFCorrLT As Decimal, ByRef lCodLavo As Integer, ByVal bSuccTMP As Boolean, ByVal nAnnoSucc As Integer, ByVal strSerieSucc As String, ByVal lNumordSucc As Integer, ByVal lNumrigaSucc As Integer, ByVal lProgrOlSucc As Integer, ByRef bTrattata As Boolean, ByVal bPadreFantasma As Boolean, ByVal bRaggruppaTaglie As Boolean) As Boolean
        Return True
    End Function
#End Region

#Region "Trattadb: the bill-of-materials explosion"
    ''' <summary>The production proposal of one explosion in mode 5, as the phase and component calls need it.</summary>
    Protected Class OrdineDb
        Public strCodRoot As String
        Public nMagRoot As Integer
        Public nCodmaga As Integer
        Public nMagImp As Integer
        Public dtDatVal As Date
        Public strTipork As String
        Public nAnno As Integer
        Public strSerie As String
        Public lNumord As Integer
        Public lRiga As Integer
        Public lProgrLP As Integer
        Public lProgrPV As Integer
        Public lCommeca As Integer
        Public lCodclie As Integer
        Public lLotto As Integer
        Public strSubc As String
        Public strProven As String
        Public strGesvarRoot As String
        Public strGesvarPadr As String
        Public strTipoRoot As String
        Public strTipoPadr As String
        Public lProgrFS As Integer
        Public dtDataCons As Date
        Public dQuantump As Decimal
        Public nRRfence As Integer
        Public dFcorrlt As Decimal
        Public lFaseIniz As Integer
        Public dtMaxOrd As Date
        Public lRigaScrittaOL As Integer
        Public lRigaScrittaDS As Integer
        Public lConto As Integer
        Public lTaskId As Integer
        Public bRaggruppaTaglie As Boolean
        Public strDescrTagliaRoot As String
        Public strDescrTagliaPadr As String
        Public nIndiceTagliaRoot As Integer
        Public nIndiceTagliaPadr As Integer
        Public strColoreRoot As String
        Public strColorePadr As String
    End Class

    ''' <summary>
    ''' The bill-of-materials explosion of one quantity of strCodart (positions as the callers pass them).
    ''' nModo 1 (primary requirements of a phantom article): each component valid on dtDatVal becomes a
    ''' primary requirement through TrattaMp1 with the quantity times its coefficient, on dtDataCons; phantom
    ''' components are exploded in their turn. nModo 5 (planning): an article without a bill of materials
    ''' (ar_coddb blank), or where the tree is interrupted (strInterrAlb "S" unless bIgnoraIntAlb), goes to
    ''' TrattaMp5; a manufactured one gets its production proposal (TrattaSl5_A), one phase per routing row
    ''' (TrattaFase5), the subcontract code (TrattaSl5_B), one commitment and secondary requirement per
    ''' component (TrattaSl5_C; phantom components are exploded into the same proposal within nMaxLiv and the
    ''' level band nFasLiv, a value of 0 or less meaning no band) and the closing call TrattaSl5_D.
    ''' nStrategia, nPar24, bPrimaChiamata, dtInizio, nPar45, nPar46 and dtOrdMax are passed by the callers
    ''' and not used by this explosion.
    ''' </summary>
    Public Overridable Function Trattadb(ByVal strCodart As String, ByVal strCodRoot As String, ByVal nMagRoot As Integer, ByVal nCodmaga As Integer,
                                         ByVal nUltmaga As Integer, ByVal nCodMagaPad As Integer, ByVal nUltMagaPad As Integer, ByVal dtDatVal As Date,
                                         ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date,
                                         ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal,
                                         ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal nLiv As Integer,
                                         ByVal nMaxLiv As Integer, ByRef nFasLiv As Integer, ByVal nStrategia As Integer, ByVal nPar24 As Integer,
                                         ByVal strTipoRoot As String, ByVal strTipoPadr As String, ByVal bPrimaChiamata As Boolean, ByVal nModo As Integer,
                                         ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer,
                                         ByVal lRiga As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal strSubc As String,
                                         ByVal strProven As String, ByVal lRigaProgr As Integer, ByVal lProgrFS As Integer, ByVal lFase As Integer,
                                         Optional ByVal dtInizio As Date = #12/30/1899#, Optional ByVal strGesvarRoot As String = " ",
                                         Optional ByVal strGesvarPadr As String = " ", Optional ByVal strInterrAlb As String = "N",
                                         Optional ByVal nPar45 As Integer = 0, Optional ByVal nPar46 As Integer = 0,
                                         Optional ByVal dtOrdMax As Date = #1/1/2099#, Optional ByVal bPadreFantasma As Boolean = False,
                                         Optional ByVal lTaskId As Integer = 0, Optional ByVal bFrazionato As Boolean = False,
                                         Optional ByVal bGesfasi As Boolean = False, Optional ByVal nFaseTerz As Integer = 0,
                                         Optional ByVal strDescrTagliaRoot As String = "", Optional ByVal strDescrTagliaPadr As String = "",
                                         Optional ByVal nIndiceTagliaRoot As Integer = 0, Optional ByVal nIndiceTagliaPadr As Integer = 0,
                                         Optional ByVal strColoreRoot As String = "", Optional ByVal strColorePadr As String = "") As Boolean
        Dim dttArt As DataTable = Nothing
        Dim dttDb As DataTable = Nothing
        Dim dttCicli As DataTable = Nothing
        Dim drArt As DataRow
        Dim strCoddb As String
        Dim strUnmisC As String = "", strUMPC As String = ""
        Dim dColliC, dQuantumpC, dBase As Decimal
        Dim nMagC As Integer
        Try
            If Not oCldTrdb.LeggiArticolo(strDittaCorrente, strCodart, nFaseTerz, dttArt) Then Return False
            If dttArt.Rows.Count = 0 Then
                LogWrite("Distinta base: articolo '" & strCodart & "' non trovato.", True)
                Return False
            End If
            drArt = dttArt.Rows(0)
            strCoddb = NTSCStr(drArt!ar_coddb).Trim

            If nModo = 1 Then
                ' A phantom without components, or where the tree is interrupted, is a primary requirement itself.
                If strCoddb = "" Or (strInterrAlb = "S" And Not bIgnoraIntAlb) Then
                    Return TrattaMp1(strCodart, strCodRoot, nCodmaga, dtDatVal, lCommeca, lCodclie, lLotto, dtDataCons, strUnmis,
                                     NTSCStr(IIf(strUMP = "", drArt!ar_unmis, strUMP)), dQuant, dQuantump, dMisura1, dMisura2, dMisura3,
                                     strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV, strSubc)
                End If
                If Not LeggiDistintaDb(strCoddb, dtDatVal, lCommeca, strCodRoot, dttDb) Then Return False
                dBase = BaseFittizio(dQuant, dQuantump)
                For Each dr As DataRow In dttDb.Rows
                    QuantitaComponente(dr, dBase, strUnmisC, strUMPC, dColliC, dQuantumpC)
                    nMagC = NTSCInt(IIf(NTSCInt(dr!db_magimp) > 0, dr!db_magimp, nCodmaga))
                    If Fantasma(dr) And nLiv < nMaxLiv And NellaFascia(dr, nFasLiv) Then
                        If Not Trattadb(NTSCStr(dr!db_codart), strCodRoot, nMagRoot, nMagC, 0, nCodmaga, 0, dtDatVal, lCommeca, lCodclie, lLotto,
                                        dtDataCons, strUnmisC, strUMPC, dColliC, dQuantumpC, NTSCDec(dr!db_misura1), NTSCDec(dr!db_misura2),
                                        NTSCDec(dr!db_misura3), nLiv + 1, nMaxLiv, nFasLiv, nStrategia, nPar24, strTipoRoot, NTSCStr(drArt!ar_tipoopz),
                                        False, nModo, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV, strSubc, strProven, lRigaProgr,
                                        lProgrFS, NTSCInt(dr!db_fase), dtInizio, strGesvarRoot, NTSCStr(drArt!ar_gesvar), Interrotto(dr), 0, 0,
                                        dtOrdMax, True, lTaskId, bFrazionato, False, NTSCInt(dr!db_fasecomp), strDescrTagliaRoot, strDescrTagliaPadr,
                                        nIndiceTagliaRoot, nIndiceTagliaPadr, strColoreRoot, strColorePadr) Then Return False
                    ElseIf Not TrattaMp1(NTSCStr(dr!db_codart), strCodRoot, nMagC, dtDatVal, lCommeca, lCodclie, lLotto, dtDataCons, strUnmisC,
                                         strUMPC, dColliC, dQuantumpC, NTSCDec(dr!db_misura1), NTSCDec(dr!db_misura2), NTSCDec(dr!db_misura3),
                                         strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV, strSubc) Then
                        Return False
                    End If
                Next
                Return True
            End If

            ' Mode 5: a purchased article, or one whose tree is interrupted here.
            If strCoddb = "" Or (strInterrAlb = "S" And Not bIgnoraIntAlb) Then
                Dim dtMaxOrdMp As Date
                Return TrattaMp5(strCodart, strCodRoot, nCodmaga, strTipork, nAnno, strSerie, lNumord, lRiga, 0, lProgrLP, lProgrPV, lCommeca,
                                 lCodclie, lLotto, dtDataCons, strUnmis, strUMP, dQuant, dQuantump, dMisura1, dMisura2, dMisura3, strSubc, 0,
                                 nLiv - 1, lProgrFS, dtMaxOrdMp, lTaskId, nFaseTerz, bFrazionato, nIndiceTagliaPadr, strDescrTagliaPadr, strColorePadr)
            End If

            Dim o As New OrdineDb With {.strCodRoot = strCodRoot, .nMagRoot = nMagRoot, .nCodmaga = nCodmaga, .dtDatVal = dtDatVal,
                .strTipork = strTipork, .nAnno = nAnno, .strSerie = strSerie, .lNumord = lNumord, .lRiga = lRiga, .lProgrLP = lProgrLP,
                .lProgrPV = lProgrPV, .lCommeca = lCommeca, .lCodclie = lCodclie, .lLotto = lLotto, .strSubc = strSubc, .strProven = strProven,
                .strGesvarRoot = strGesvarRoot, .strGesvarPadr = NTSCStr(drArt!ar_gesvar), .strTipoRoot = strTipoRoot,
                .strTipoPadr = NTSCStr(drArt!ar_tipoopz), .lProgrFS = lProgrFS, .dtDataCons = dtDataCons, .dQuantump = dQuantump,
                .lTaskId = lTaskId, .strDescrTagliaRoot = strDescrTagliaRoot, .strDescrTagliaPadr = strDescrTagliaPadr,
                .nIndiceTagliaRoot = nIndiceTagliaRoot, .nIndiceTagliaPadr = nIndiceTagliaPadr, .strColoreRoot = strColoreRoot,
                .strColorePadr = strColorePadr}
            ' The components are committed in the production warehouse.
            o.nMagImp = NTSCInt(IIf(nUltmaga > 0, nUltmaga, nCodmaga))
            o.nRRfence = NTSCInt(drArt!ar_rrfence)
            o.dFcorrlt = NTSCDec(drArt!ar_fcorrlt)
            If bGesfasi And Not IsDBNull(drArt!af_rrfence) Then
                o.nRRfence = NTSCInt(drArt!af_rrfence)
                o.dFcorrlt = NTSCDec(drArt!af_fcorrlt)
            End If

            If Not TrattaSl5_A(strCodart, strCodRoot, nCodmaga, o.nMagImp, nUltmaga, strTipork, nAnno, strSerie, lNumord, lRiga, 0, lProgrLP,
                               lProgrPV, lCommeca, lCodclie, lLotto, dtDataCons, strUnmis, strUMP, dQuant, dQuantump, dMisura1, dMisura2,
                               dMisura3, strSubc, nLiv, lProgrFS, o.nRRfence, o.dFcorrlt, NTSCStr(drArt!ar_gescomm), o.dtMaxOrd,
                               o.lRigaScrittaOL, o.lRigaScrittaDS, o.lConto, o.lTaskId, nFaseTerz, bFrazionato, nIndiceTagliaPadr,
                               strDescrTagliaPadr, o.bRaggruppaTaglie) Then Return False

            ' The routing; an article managed by phases takes only its own phase.
            If Not LeggiCicliDb(strCoddb, dtDatVal, lCommeca, dttCicli) Then Return False
            Dim aFasi() As DataRow = dttCicli.Select(IIf(bGesfasi, "dd_fase = " & nFaseTerz, "").ToString, "dd_fase")
            If dttCicli.Rows.Count > 0 Then o.lFaseIniz = NTSCInt(dttCicli.Rows(0)!dd_fase)
            ' The last phase goes on into the phase lFase of the parent: a proposal of this run below the first level,
            ' the parent's document otherwise.
            Dim lCodLavo As Integer
            If Not TrattaFasiDb(aFasi, o, o.dQuantump, lRigaProgr, lFase, nLiv > 1, False, lCodLavo) Then Return False

            If Not TrattaSl5_B(o.lRigaScrittaOL, lCodLavo) Then Return False

            If Not EsplodiComponentiDb(strCoddb, o, dQuant, dQuantump, nLiv, nMaxLiv, nFasLiv, bGesfasi, nFaseTerz, False) Then Return False

            ' An article managed by phases takes in itself at the phase before, with the unit and measures of the
            ' proposal when bRiportaUMeMisureSuFasiInferiori.
            If bGesfasi Then
                Dim aPrec() As DataRow = dttCicli.Select("dd_fase < " & nFaseTerz, "dd_fase DESC")
                If aPrec.Length > 0 Then
                    Dim dtMaxOrdC As Date
                    If bRiportaUMeMisureSuFasiInferiori Then
                        strUnmisC = strUnmis : dColliC = dQuant
                    Else
                        strUnmisC = strUMP : dColliC = dQuantump
                        dMisura1 = 0 : dMisura2 = 0 : dMisura3 = 0
                    End If
                    If Not TrattaSl5_C(strCodart, strCodRoot, o.nMagImp, 0, o.nMagImp, dtDatVal, strTipork, nAnno, strSerie, lNumord, lRiga, 0,
                                       lProgrLP, lProgrPV, lCommeca, lCodclie, lLotto, o.dtMaxOrd, strUnmisC, strUMP, dColliC, dQuantump,
                                       dMisura1, dMisura2, dMisura3, strSubc, o.lRigaScrittaOL, nLiv, lProgrFS, nCodmaga, o.nMagImp, strProven,
                                       strGesvarRoot, o.strGesvarPadr, strTipoRoot, o.strTipoPadr, "N", o.lRigaScrittaOL, nMagRoot, o.lConto,
                                       dtMaxOrdC, nFaseTerz, o.lFaseIniz, o.lTaskId, NTSCInt(aPrec(0)!dd_fase), "", strDescrTagliaRoot,
                                       strDescrTagliaPadr, nIndiceTagliaRoot, nIndiceTagliaPadr, strColoreRoot, strColorePadr, "") Then Return False
                End If
            End If

            Return TrattaSl5_D(o.lRigaScrittaOL, o.lRigaScrittaDS)

        Catch ex As Exception
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The components of bill of materials strCoddb for a quantity of its parent (dColli in the parent's unit,
    ''' dQuantump in its planning unit) into proposal o: one TrattaSl5_C each; a phantom component is exploded
    ''' into the same proposal at the next level, with its phases when bRiportaFasiFantasmi. With bFasi only
    ''' the rows of phase nFase (rows without a phase go with the first phase). A component managed by phases
    ''' is taken at phase db_fasecomp, at its last phase (ar_ultfase) when that is 0.
    ''' </summary>
    Protected Overridable Function EsplodiComponentiDb(ByVal strCoddb As String, ByVal o As OrdineDb, ByVal dColli As Decimal, ByVal dQuantump As Decimal,
                                                       ByVal nLiv As Integer, ByVal nMaxLiv As Integer, ByVal nFasLiv As Integer, ByVal bFasi As Boolean,
                                                       ByVal nFase As Integer, ByVal bFantasma As Boolean) As Boolean
        Dim dttDb As DataTable = Nothing
        Dim dttCicli As DataTable = Nothing
        Dim strUnmisC As String = "", strUMPC As String = ""
        Dim dColliC, dQuantumpC As Decimal
        Dim nMagC As Integer
        Dim dtMaxOrdC As Date
        Dim lCodLavo As Integer

        If Not LeggiDistintaDb(strCoddb, o.dtDatVal, o.lCommeca, o.strCodRoot, dttDb) Then Return False
        For Each dr As DataRow In dttDb.Rows
            If bFasi AndAlso Not (NTSCInt(dr!db_fase) = nFase Or (NTSCInt(dr!db_fase) = 0 And nFase = o.lFaseIniz)) Then Continue For
            QuantitaComponente(dr, NTSCDec(IIf(bFantasma, BaseFittizio(dColli, dQuantump), dQuantump)), strUnmisC, strUMPC, dColliC, dQuantumpC)
            If Fantasma(dr) And NTSCStr(dr!ar_coddb).Trim <> "" And nLiv < nMaxLiv And NellaFascia(dr, nFasLiv) And Interrotto(dr) = "N" Then
                If bRiportaFasiFantasmi Then
                    If Not LeggiCicliDb(NTSCStr(dr!ar_coddb).Trim, o.dtDatVal, o.lCommeca, dttCicli) Then Return False
                    If Not TrattaFasiDb(dttCicli.Select("", "dd_fase"), o, dQuantumpC, o.lRigaScrittaOL, NTSCInt(dr!db_fase), True, True, lCodLavo) Then Return False
                End If
                If Not EsplodiComponentiDb(NTSCStr(dr!ar_coddb).Trim, o, dColliC, dQuantumpC, nLiv + 1, nMaxLiv, nFasLiv, False, 0, True) Then Return False
                Continue For
            End If
            nMagC = NTSCInt(IIf(NTSCInt(dr!db_magimp) > 0, dr!db_magimp, o.nMagImp))
            If Not TrattaSl5_C(NTSCStr(dr!db_codart), o.strCodRoot, nMagC, 0, nMagC, o.dtDatVal, o.strTipork, o.nAnno, o.strSerie, o.lNumord,
                               o.lRiga, 0, o.lProgrLP, o.lProgrPV, o.lCommeca, o.lCodclie, o.lLotto, o.dtMaxOrd, strUnmisC, strUMPC, dColliC,
                               dQuantumpC, NTSCDec(dr!db_misura1), NTSCDec(dr!db_misura2), NTSCDec(dr!db_misura3), o.strSubc, o.lRigaScrittaOL,
                               nLiv, o.lProgrFS, o.nCodmaga, nMagC, o.strProven, o.strGesvarRoot, o.strGesvarPadr, o.strTipoRoot, o.strTipoPadr,
                               Interrotto(dr), o.lRigaScrittaOL, o.nMagRoot, o.lConto, dtMaxOrdC, NTSCInt(dr!db_fase), o.lFaseIniz, o.lTaskId,
                               NTSCInt(IIf(NTSCInt(dr!db_fasecomp) = 0 And NTSCStr(dr!ar_gesfasi) = "S", dr!ar_ultfase, dr!db_fasecomp)),
                               NTSCStr(dr!db_note), o.strDescrTagliaRoot, o.strDescrTagliaPadr, o.nIndiceTagliaRoot,
                               o.nIndiceTagliaPadr, o.strColoreRoot, o.strColorePadr, "") Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' One TrattaFase5 per routing row of proposal o for quantity dQuantump (a phantom's own quantity for its
    ''' phases), in phase order: each phase goes on into the next one of the proposal, the last one into phase
    ''' lFaseSucc of lProgrSucc (a proposal of this run when bSuccTMP, the document of the proposal otherwise).
    ''' lCodLavo: the subcontract code of the last phase that gave one.
    ''' </summary>
    Protected Overridable Function TrattaFasiDb(ByVal aFasi() As DataRow, ByVal o As OrdineDb, ByVal dQuantump As Decimal, ByVal lProgrSucc As Integer,
                                                ByVal lFaseSucc As Integer, ByVal bSuccTMP As Boolean, ByVal bPadreFantasma As Boolean, ByRef lCodLavo As Integer) As Boolean
        Dim lLavo As Integer
        Dim bTrattata As Boolean
        For i As Integer = 0 To aFasi.Length - 1
            If i < aFasi.Length - 1 Then
                If Not TrattaFase5(aFasi(i), o.lRigaScrittaOL, dQuantump, o.lRigaScrittaOL, NTSCInt(aFasi(i + 1)!dd_fase), o.dtMaxOrd, o.dtDataCons,
                                   o.nRRfence, o.dFcorrlt, lLavo, True, 0, " ", 0, 0, 0, bTrattata, bPadreFantasma, o.bRaggruppaTaglie) Then Return False
            ElseIf Not TrattaFase5(aFasi(i), o.lRigaScrittaOL, dQuantump, lProgrSucc, lFaseSucc, o.dtMaxOrd, o.dtDataCons, o.nRRfence,
                                   o.dFcorrlt, lLavo, bSuccTMP, o.nAnno, o.strSerie, o.lNumord, o.lRiga, 0, bTrattata, bPadreFantasma,
                                   o.bRaggruppaTaglie) Then
                Return False
            End If
            If lLavo <> 0 Then lCodLavo = lLavo
        Next
        Return True
    End Function

    ''' <summary>The quantity a phantom passes to its components: its planning-unit quantity with bConsideraQuantUMPNeiFittizi or without a quantity in its own unit, that quantity otherwise.</summary>
    Protected Function BaseFittizio(ByVal dColli As Decimal, ByVal dQuantump As Decimal) As Decimal
        If bConsideraQuantUMPNeiFittizi Or dColli = 0 Then Return dQuantump
        Return dColli
    End Function

    ''' <summary>
    ''' A component row's units and quantities for a parent quantity dBase: the coefficient is in the row's unit
    ''' (the component's unit when blank), converted to the component's planning unit through ConvQuantUM.
    ''' </summary>
    Protected Sub QuantitaComponente(ByVal dr As DataRow, ByVal dBase As Decimal, ByRef strUnmis As String, ByRef strUMP As String,
                                     ByRef dColli As Decimal, ByRef dQuantump As Decimal)
        Dim strErr As String = ""
        strUMP = NTSCStr(dr!ar_unmis)
        strUnmis = NTSCStr(dr!db_unmis)
        If strUnmis.Trim = "" Then strUnmis = strUMP
        dColli = ArrDbl(dBase * NTSCDec(dr!db_coeff), 3)
        dQuantump = dColli
        If strUnmis <> strUMP Then
            If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, NTSCStr(dr!db_codart), strUnmis, dColli, NTSCDec(dr!db_misura1),
                                                          NTSCDec(dr!db_misura2), NTSCDec(dr!db_misura3), strUMP, dQuantump, strErr) Then
                If strErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strErr))
            End If
        End If
    End Sub

    Protected Function Fantasma(ByVal dr As DataRow) As Boolean
        Return NTSCStr(dr!ar_tipoart) = "F" Or NTSCStr(dr!db_fantasma) = "S"
    End Function

    Protected Function NellaFascia(ByVal dr As DataRow, ByVal nFasLiv As Integer) As Boolean
        Return nFasLiv <= 0 Or NTSCInt(dr!ar_fascialiv) <= nFasLiv
    End Function

    ''' <summary>"S" when the tree stops at this row's component (db_interr, unless bIgnoraIntAlb).</summary>
    Protected Function Interrotto(ByVal dr As DataRow) As String
        If NTSCStr(dr!db_interr) = "S" And Not bIgnoraIntAlb Then Return "S"
        Return "N"
    End Function

    ''' <summary>Validity dates filter the bill of materials and the routing unless bNoFiltroDataVal or nNonUsareDataVal.</summary>
    Protected Function FiltroDataVal() As Boolean
        Return Not bNoFiltroDataVal And nNonUsareDataVal = 0
    End Function

    Protected Function LeggiDistintaDb(ByVal strCoddb As String, ByVal dtDatVal As Date, ByVal lCommeca As Integer, ByVal strCodRoot As String,
                                       ByRef dttDb As DataTable) As Boolean
        Return oCldTrdb.LeggiDistinta(strDittaCorrente, strCoddb, FiltroDataVal(), dtDatVal, bUsaFiltroCommessa, lCommeca, bUsaFiltroPadre,
                                      strCodRoot, bEscludiFornitoDaTerz, dttDb)
    End Function

    Protected Function LeggiCicliDb(ByVal strCoddb As String, ByVal dtDatVal As Date, ByVal lCommeca As Integer, ByRef dttCicli As DataTable) As Boolean
        Return oCldTrdb.LeggiCicli(strDittaCorrente, strCoddb, FiltroDataVal(), dtDatVal, bUsaFiltroCommessa, lCommeca, dttCicli)
    End Function
#End Region
End Class
