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

    ''' <summary>
    ''' Whether the price of an order line is per its own unit (strUnmis) rather than per the stock
    ''' unit: only with price management by unit (option AbilitaPrezzoUM, bGestionePrezzi), for a
    ''' supplier order or an internal production order, when the article takes its purchase price in
    ''' its second package (ar_umpdapra "C": ar_confez2) or second unit ("S": ar_unmis2) and the line
    ''' is in that unit.
    ''' </summary>
    Public Overridable Function GestioneUMPrezzo(ByVal bGestionePrezzi As Boolean, ByVal strProgramma As String, ByVal strTipork As String,
                                                 ByVal bInterna As Boolean, ByVal strCodart As String, ByVal strUnmis As String,
                                                 ByVal strDitta As String) As Boolean
        If Not bGestionePrezzi Then Return False
        If strCodart = "D" Or strCodart = "M" Then Return False
        If Not (strTipork = "O" Or (strTipork = "H" And bInterna)) Then Return False
        Dim dtt As DataTable = ocldBase.ApriTabella("SELECT ar_umpdapra, ar_confez2, ar_unmis2 FROM ARTICO WHERE codditt = @ditta AND ar_codart = @codart",
                                                    "@ditta", strDitta, "@codart", strCodart)
        If dtt.Rows.Count = 0 Then Return False
        Select Case NTSCStr(dtt.Rows(0)!ar_umpdapra)
            Case "C"
                Return strUnmis = NTSCStr(dtt.Rows(0)!ar_confez2)
            Case "S"
                Return strUnmis = NTSCStr(dtt.Rows(0)!ar_unmis2)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Fills the conditions asked for. Price (bCalcolaPrezzo): the LISTINI row of the price list, article
    ''' and currency valid on dtDatdoc for the quantity, in the line's unit when bPrezziPerUnmis (else the
    ''' stock unit); a row of the supplier, unit, phase or work code goes before a general one (0 / '').
    ''' No row gives price 0. Discounts (bCalcolaSconti): the SCONTI row of article or article class and
    ''' supplier or supplier class valid on the date, the most specific first; a net price takes none.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali(ByVal oCond As SOLNONEXCondCommerciali) As Boolean
        Dim dtt As DataTable
        With oCond.Input
            If oCond.bCalcolaPrezzo Then
                dtt = ocldBase.ApriTabella("SELECT lc_prezzo, lc_prznet FROM LISTINI WHERE codditt = @ditta AND lc_listino = @listino " &
                                           "AND lc_codart = @codart AND COALESCE(lc_codvalu, 0) = @valu AND COALESCE(lc_conto, 0) IN (0, @conto) " &
                                           "AND COALESCE(lc_unmis, '') IN ('', @unmis) AND COALESCE(lc_fase, 0) IN (0, @fase) " &
                                           "AND COALESCE(lc_codlavo, 0) IN (0, @codlavo) AND COALESCE(lc_datini, '') <= @data " &
                                           "AND (COALESCE(lc_datfin, '') = '' OR lc_datfin >= @data) AND COALESCE(lc_daquant, 0) <= @quant " &
                                           "ORDER BY COALESCE(lc_conto, 0) DESC, COALESCE(lc_unmis, '') DESC, COALESCE(lc_fase, 0) DESC, " &
                                           "COALESCE(lc_codlavo, 0) DESC, lc_datini DESC, lc_daquant DESC LIMIT 1",
                                           "@ditta", .strDitta, "@listino", .nListino, "@codart", .strCodart, "@valu", .nCodvalu,
                                           "@conto", .lConto, "@unmis", IIf(.bPrezziPerUnmis, .strUnmis, .strUmp), "@fase", .nFase,
                                           "@codlavo", .nCodlavo, "@data", .dtDatdoc, "@quant", IIf(.bPrezziPerUnmis, .dColli, .dQuant))
                oCond.OutputPrezzo = New SOLNONEXCondCommerciali.DatiPrezzo
                If dtt.Rows.Count > 0 Then
                    oCond.OutputPrezzo.dPrezzo = NTSCDec(dtt.Rows(0)!lc_prezzo)
                    oCond.OutputPrezzo.dPrelist = NTSCDec(dtt.Rows(0)!lc_prezzo)
                    If NTSCStr(dtt.Rows(0)!lc_prznet) <> "" Then oCond.OutputPrezzo.strPrzNet = NTSCStr(dtt.Rows(0)!lc_prznet)
                End If
            End If
            If oCond.bCalcolaSconti Then
                oCond.OutputSconti = New SOLNONEXCondCommerciali.DatiSconti
                If .strPrzNet = "S" Then Return True
                dtt = ocldBase.ApriTabella("SELECT so_sconto1, so_sconto2, so_sconto3, so_sconto4, so_sconto5, so_sconto6 FROM SCONTI " &
                                           "WHERE codditt = @ditta AND COALESCE(so_codart, '') IN ('', @codart) AND COALESCE(so_clscar, 0) IN (0, @clscar) " &
                                           "AND COALESCE(so_conto, 0) IN (0, @conto) AND COALESCE(so_clscan, 0) IN (0, @clscan) " &
                                           "AND COALESCE(so_listino, 0) IN (0, @listino) AND COALESCE(so_datini, '') <= @data " &
                                           "AND (COALESCE(so_datfin, '') = '' OR so_datfin >= @data) AND COALESCE(so_daquant, 0) <= @quant " &
                                           "ORDER BY COALESCE(so_codart, '') = '', COALESCE(so_clscar, 0) = 0, COALESCE(so_conto, 0) = 0, " &
                                           "COALESCE(so_clscan, 0) = 0, COALESCE(so_listino, 0) = 0, so_datini DESC, so_daquant DESC LIMIT 1",
                                           "@ditta", .strDitta, "@codart", .strCodart, "@clscar", .nClscar, "@conto", .lConto,
                                           "@clscan", .nClscan, "@listino", .nListino, "@data", .dtDatdoc, "@quant", .dQuant)
                If dtt.Rows.Count > 0 Then
                    With dtt.Rows(0)
                        oCond.OutputSconti.dSconto1 = NTSCDec(!so_sconto1)
                        oCond.OutputSconti.dSconto2 = NTSCDec(!so_sconto2)
                        oCond.OutputSconti.dSconto3 = NTSCDec(!so_sconto3)
                        oCond.OutputSconti.dSconto4 = NTSCDec(!so_sconto4)
                        oCond.OutputSconti.dSconto5 = NTSCDec(!so_sconto5)
                        oCond.OutputSconti.dSconto6 = NTSCDec(!so_sconto6)
                    End With
                End If
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' A quantity of article strCodart in unit strUMP converted to unit strUnmis. Each unit of the article has
    ''' its factor, the quantity of the article's unit (ar_unmis) it holds: 1 for ar_unmis, ar_conver for
    ''' ar_unmis2, ar_qtacon2 for ar_confez2, ar_conv4 for ar_um4; a unit with no factor takes the product of the
    ''' measures given. The result is rounded to nDecimali. False with the text in strErr when the article, a
    ''' unit or its factor is missing. The other optional parameters are passed by the callers and not used here.
    ''' </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUMP As String, ByVal dQuantump As Decimal,
                                            ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strUnmis As String,
                                            ByRef dQuant As Decimal, ByRef strErr As String, Optional ByVal nDecimali As Integer = 3,
                                            Optional ByVal strPar1 As String = ".", Optional ByVal strPar2 As String = ".", Optional ByVal dPar1 As Decimal = -1,
                                            Optional ByVal strPar3 As String = ".", Optional ByVal dPar2 As Decimal = -1, Optional ByVal strPar4 As String = ".",
                                            Optional ByVal strPar5 As String = ".") As Boolean
        If strUnmis = strUMP Then
            dQuant = dQuantump
            Return True
        End If
        Dim dtt As DataTable = ocldBase.ApriTabella("SELECT ar_unmis, ar_unmis2, ar_conver, ar_confez2, ar_qtacon2, ar_um4, ar_conv4 FROM ARTICO " &
                                                    "WHERE codditt = @ditta AND ar_codart = @codart", "@ditta", strDitta, "@codart", strCodart)
        If dtt.Rows.Count = 0 Then
            strErr = "Conversione quantità: articolo '" & strCodart & "' inesistente."
            Return False
        End If
        Dim dDa As Decimal = FattoreUM(dtt.Rows(0), strUMP, dMisura1, dMisura2, dMisura3)
        Dim dA As Decimal = FattoreUM(dtt.Rows(0), strUnmis, dMisura1, dMisura2, dMisura3)
        If dDa = 0 Or dA = 0 Then
            strErr = "Conversione quantità: articolo '" & strCodart & "', manca il fattore di conversione da '" & strUMP & "' a '" & strUnmis & "'."
            Return False
        End If
        dQuant = ArrDbl(dQuantump * dDa / dA, nDecimali)
        Return True
    End Function

    ''' <summary>The quantity of the article's unit in one strUM (0 when the article has no such unit or factor).</summary>
    Protected Function FattoreUM(ByVal dr As DataRow, ByVal strUM As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal,
                                 ByVal dMisura3 As Decimal) As Decimal
        Dim dFattore As Decimal
        If strUM = NTSCStr(dr!ar_unmis) Then Return 1
        If strUM = NTSCStr(dr!ar_unmis2) Then
            dFattore = NTSCDec(dr!ar_conver)
        ElseIf strUM = NTSCStr(dr!ar_confez2) Then
            dFattore = NTSCDec(dr!ar_qtacon2)
        ElseIf strUM = NTSCStr(dr!ar_um4) Then
            dFattore = NTSCDec(dr!ar_conv4)
        Else
            Return 0
        End If
        If dFattore = 0 And dMisura1 <> 0 Then
            dFattore = dMisura1
            If dMisura2 <> 0 Then dFattore *= dMisura2
            If dMisura3 <> 0 Then dFattore *= dMisura3
        End If
        Return dFattore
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
