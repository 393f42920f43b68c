' Turns an MRP requirement for a purchased material into supplier order proposals. The method
' reads the article's planning settings and, when phases apply, the phase-specific fence and lead
' factor. It then either splits the quantity among the article's supplier category rows by
' percentage or handles it whole. For each share it writes a discharge row (ZZDispSca), a proposal
' row (TTOrlist), a size row when a size index is given, and optionally a coverage row
' (ZZAssDisp). The class-level counter lContaOrList rises by one per new proposal, and every table
' access goes through oCldEmrp, whose False result ends the method with False.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Imports SytaVan.CLN__STD
Imports System.Runtime.InteropServices
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLDP__MENU
Imports SytaVan.CLVP__APP

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB


    ''' <summary>
    ''' Returns True when the requirement was written out, or when the article is excluded from MRP;
    ''' returns False when the article is missing or a database call fails. The ByRef dtMaxOrd gives
    ''' back the latest order date computed, which after a split is the last supplier's date. The
    ''' ByRef lTaskId may be cleared to 0 for some task types.
    ''' </summary>
    Public Overrides Function TrattaMp5(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, _
                                        ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, _
                                        ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, _
                                        ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, _
                                        ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, _
                                        ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                        ByVal strSubc As String, ByVal lRigaIn As Integer, _
                                        ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByRef dtMaxOrd As Date, ByRef lTaskId As Integer, ByVal nFase As Integer, Optional ByVal bFrazionato As Boolean = False, Optional ByVal nIndiceTaglia As Integer = 0, Optional ByVal strDescrTaglia As String = " ", Optional ByVal strColore As String = "") As Boolean
        ' Fixed number of days subtracted from the delivery date; it comes from the article and is
        ' replaced by the phase value when one exists.
        Dim nFence As Integer
        ' Lead-time factor; it is multiplied by the quantity and truncated to whole days.
        Dim dDurappr As Decimal
        ' Supplier account of the proposal; the article's supplier, overridden by each supplier
        ' category row during a split.
        Dim lConto As Integer
        Dim dt As New DataTable
        Dim dtFasi As New DataTable
        Dim nRigaCatFor As Integer
        ' Quantity of the current share in the primary unit; with dQuantInUm it holds the same
        ' share in the order unit.
        Dim dQuantumpInUp As Decimal
        ' Remainders still to be assigned during a split, in the primary and order units; the row
        ' that completes 100% takes them whole.
        Dim dTotQuantumpInUp As Decimal
        Dim dQuantInUm As Decimal
        Dim dTotQuantInUm As Decimal
        Dim dtTask As New DataTable
        Dim dtCatFor As New DataTable
        Dim dtOrdMP As New DataTable
        Dim dtZZDispsca As New DataTable
        ' Percentage of the current supplier row; dTotPercRip accumulates it, rounded to 2
        ' decimals, and stops the loop at 100.
        Dim dPercRip As Decimal
        Dim dTotPercRip As Decimal
        ' Commessa written on the proposal and the coverage row; nCommeca is the one written on
        ' the discharge row.
        Dim lCommecaPiuArticolo As Integer
        Dim nMinOrd As Decimal
        Dim strConsmrp As String
        Dim strGescomm As String
        Dim strGesfasi As String
        Dim strRipriord As String
        ' Progressive of an existing proposal to add quantity to; 0 means a new proposal is
        ' created.
        Dim nProgrOLMP As Integer
        Dim strUdmProdUnmis As String
        Dim strUmprod As String
        Dim strUm2 As String
        Dim strUPart As String
        Dim nCommeca As Integer

        Try
            
            'lettura articolo
            If Not oCldEmrp.TrattaMP5_1(strDittaCorrente, strCodpadre, dt) Then
                Return False
            End If
            ' A missing article still returns the delivery date through dtMaxOrd, so the caller
            ' has a usable date alongside the False result.
            If dt.Rows.Count = 0 Then
                dt.Clear()
                dt.Dispose()

                LogWrite(oApp.Tr(Me, 130366016516387642, "Articolo non trovato '|" & strCodpadre & "|'!."))

                dtMaxOrd = dtDataCons

                Return False
            End If

            nFence = NTSCInt(dt.Rows(0).Item("ar_rrfence"))
            dDurappr = NTSCDec(dt.Rows(0).Item("ar_fcorrlt"))
            strGescomm = NTSCStr(dt.Rows(0).Item("ar_gescomm"))
            strConsmrp = NTSCStr(dt.Rows(0).Item("ar_consmrp"))
            ' IIf evaluates both columns, but only the primary supplier is taken when positive;
            ' otherwise the secondary one is used, and lConto is 0 when neither is set.
            lConto = NTSCInt(IIf(NTSCInt(dt.Rows(0).Item("ar_forn")) > 0, dt.Rows(0).Item("ar_forn"), dt.Rows(0).Item("ar_forn2")))
            strGesfasi = NTSCStr(dt.Rows(0).Item("ar_gesfasi"))
            strRipriord = NTSCStr(dt.Rows(0).Item("ar_ripriord"))
            nMinOrd = NTSCDec(dt.Rows(0).Item("ar_minord"))
            strUdmProdUnmis = NTSCStr(dt.Rows(0).Item("ar_umdapra"))
            strUm2 = NTSCStr(dt.Rows(0).Item("ar_unmis2"))
            strUPart = NTSCStr(dt.Rows(0).Item("ar_confez2"))
            strUmprod = NTSCStr(dt.Rows(0).Item("ar_um4"))
            ' Size-specific minimum order applies only when the article has a size code and
            ' art_sm01 is filled; the column name comes from the index, e.g. index 3 reads
            ' art_mo03, and a zero there keeps ar_minord.
            If Not NTSCInt(dt.Rows(0).Item("ar_codtagl")) = 0 And Not NTSCStr(dt.Rows(0).Item("art_sm01")) = "" Then
                If Not NTSCInt(dt.Rows(0).Item("art_mo" & Format(nIndiceTaglia, "00"))) = 0 Then
                    nMinOrd = NTSCDec(dt.Rows(0).Item("art_mo" & Format(nIndiceTaglia, "00")))
                End If
            End If

            dt.Clear()
            dt.Dispose()

            ' Phase values replace the article's fence and lead factor only when timing is
            ' considered and the article is managed by phases; if no phase row exists, the article
            ' values stay.
            If Not bNonConsideraTempi And strGesfasi = "S" Then
                'lettura articolo x fase
                If Not oCldEmrp.TrattaMP5_2(strDittaCorrente, strCodpadre, nFase, dtFasi) Then
                    Return False
                End If

                If dtFasi.Rows.Count <> 0 Then
                    nFence = NTSCInt(dtFasi.Rows(0).Item("af_rrfence"))
                    dDurappr = NTSCDec(dtFasi.Rows(0).Item("af_fcorrlt"))
                End If

                dtFasi.Clear()
                dtFasi.Dispose()
            End If

            ' Articles excluded from MRP produce no proposal at all, and the order date is the
            ' delivery date itself.
            If strConsmrp = "N" Then
                dtMaxOrd = dtDataCons

                Return True

            ElseIf strGescomm = "S" Then
                nCommeca = lCommeca
            Else
                nCommeca = 0
            End If

            ' lCommecaPiuArticolo follows the commessa for "S" and "O", while nCommeca is kept
            ' only for "S".
            If strGescomm = "S" Or strGescomm = "O" Then
                lCommecaPiuArticolo = lCommeca
            Else
                lCommecaPiuArticolo = 0
            End If

            ' At level 0 with a task, the task read here decides whether the proposal keeps the
            ' task and the commessa.
            If nLiv = 0 And Not lTaskId = 0 Then
                'lettura conto lavoro da utilizzare
                'NB qui bisogna rileggere il conto lavoro dalla lista (ID e CODICE), xchè deve essere uguale al conto lavoro della distinta in entrata
                'sulla lista, perchè occorre mettere lo stesso 
                If Not oCldEmrp.TrattaMP5_SL5_1(strDittaCorrente, lCommeca, lTaskId, dtTask) Then
                    Return False
                End If

                If dtTask.Rows.Count <> 0 Then
                    ' Task types B and C drop the task, and the caller sees lTaskId as 0; any
                    ' other type, or a task not found, forces the commessa onto the proposal even
                    ' when the article setting would leave it at 0.
                    If NTSCStr(dtTask.Rows(0).Item("tsk_tipotask")) = "B" Or NTSCStr(dtTask.Rows(0).Item("tsk_tipotask")) = "C" Then
                        lTaskId = 0
                    Else
                        lCommecaPiuArticolo = lCommeca
                    End If
                Else
                    lCommecaPiuArticolo = lCommeca
                End If

                dtTask.Clear()
                dtTask.Dispose()
            End If

            ' When load units are used, the order unit is rebuilt from the primary unit and dQuant
            ' is recomputed from dQuantump in that unit.
            If (bSoloMrpCommerciale And bUsaUMCarico) Or bUsaUMCaricoSuMP Then
                strUnmis = strUMP
                ' "S" picks the second unit, "C" the package unit and "Q" the production unit; any
                ' other flag, or a blank unit, keeps strUMP.
                Select Case strUdmProdUnmis
                    Case "S"
                        If Not Trim(strUm2) = "" Then strUnmis = strUm2
                    Case "C"
                        If Not Trim(strUPart) = "" Then strUnmis = strUPart
                    Case "Q"
                        If Not Trim(strUmprod) = "" Then strUnmis = strUmprod
                End Select
                strErroreConvQuantUM = ""
                ' A conversion failure is only reported to the client as an event; processing goes
                ' on with dQuant as the call left it.
                If Not oCleComm.ConvQuantUM(strDittaCorrente, strCodpadre, strUMP, dQuantump, dMisura1, dMisura2, dMisura3, strUnmis, dQuant, strErroreConvQuantUM) Then
                    If Not strErroreConvQuantUM = "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                    End If
                End If
            End If

            'INTEGRITA: articolo con riapprovvigionamento
            'quello che va trattato qui è il DISPONIBILE di listino E GIA' TRATTATO
            If strRipriord = "S" And dQuantump > nMinOrd Then
                ' The remainders start at the full quantity and shrink as each share is assigned.
                dQuantumpInUp = dQuantump
                dQuantInUm = dQuant
                dTotQuantumpInUp = dQuantump
                dTotQuantInUm = dQuant
                dTotPercRip = 0

                If Not oCldEmrp.TrattaMP5_3(strDittaCorrente, strCodpadre, dtCatFor) Then
                    Return False
                End If

                If dtCatFor.Rows.Count = 0 Then
                    ' With no supplier category rows, control jumps to the whole-quantity branch
                    ' below, using the article's supplier.
                    GoTo AGGIORNAMENTO    'Se non esiste l'articolo nella caratgoria fornitore esce per l'aggiornamento degli ordini lanciati
                End If

                'calcolo aggiornamento dq dm
                nRigaCatFor = 0
                ' Runs until every supplier row is used or until the running total is 100.
                Do While Not nRigaCatFor = dtCatFor.Rows.Count And dTotPercRip < 100

                    ' Each percentage is rounded to 2 decimals before it is added, so the 100
                    ' check works on rounded values.
                    dPercRip = ArrDbl(NTSCDec(dtCatFor.Rows(nRigaCatFor).Item("caf_percrip")), 2)

                    ' Overshoot is trimmed, e.g. rows of 60 and 50: the second becomes 40, the
                    ' total becomes 100 and the loop ends after it.
                    If ArrDbl(dTotPercRip + dPercRip, 2) > 100 Then
                        LogWrite(oApp.Tr(Me, 130366016742795341, "Ripartizione approvigionamenti materiali su più fornitori per l'articolo |" & UCase(strCodpadre) & "|: è stato ripartito OLTRE il 100%"))
                        dPercRip = ArrDbl(100 - dTotPercRip, 2)
                        dTotPercRip = 100
                    Else
                        dTotPercRip = ArrDbl(dTotPercRip + dPercRip, 2)
                    End If

                    ' The proposal for this share goes to the supplier of this row.
                    lConto = NTSCInt(dtCatFor.Rows(nRigaCatFor).Item("caf_conto"))

                    nRigaCatFor = nRigaCatFor + 1

                    ' If the last row leaves the total short, that row absorbs the missing part,
                    ' e.g. 30 and 50 make the second share 70, and the loop ends at 100.
                    If nRigaCatFor = dtCatFor.Rows.Count And dTotPercRip < 100 Then
                        LogWrite(oApp.Tr(Me, 130366017389517012, "Ripartizione approvvigionamenti materiali su più fornitori " & _
                                                "per l'articolo |" & UCase(strCodpadre) & "|: non è stato ripartito il 100%, la " & _
                                                "proposta d'ordine a fornitore viene emessa sul fornitore |" & lConto & "|"))
                        dPercRip = ArrDbl(dPercRip + (100 - dTotPercRip), 2)
                        dTotPercRip = 100
                    End If

                    ' The row that reaches 100 takes the remainder, not its percentage, so
                    ' rounding earlier shares to 3 decimals loses nothing. For example, 10 split
                    ' 33.33/33.33/33.34 gives 3.333, 3.333, then 3.334.
                    If dTotPercRip >= 100 Then
                        dQuantumpInUp = dTotQuantumpInUp
                        dQuantInUm = dTotQuantInUm
                    Else
                        'calcolo quantità in unità principale
                        dQuantumpInUp = ArrDbl((dQuantump * dPercRip) / 100, 3)
                        strErroreConvQuantUM = ""
                        ' The share is converted into the order unit with the same measures as the
                        ' whole requirement.
                        If Not oCleComm.ConvQuantUM(strDittaCorrente, strCodpadre, strUMP, dQuantumpInUp, dMisura1, dMisura2, dMisura3, strUnmis, dQuantInUm, strErroreConvQuantUM) Then
                            If Not strErroreConvQuantUM = "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                            End If
                        End If

                        ' The remainder is reduced and converted again, so the order-unit quantity
                        ' of the final row matches what is really left rather than a converted
                        ' percentage.
                        dTotQuantumpInUp = ArrDbl(dTotQuantumpInUp - dQuantumpInUp, 3)
                        strErroreConvQuantUM = ""
                        If Not oCleComm.ConvQuantUM(strDittaCorrente, strCodpadre, strUMP, dTotQuantumpInUp, dMisura1, dMisura2, dMisura3, strUnmis, dTotQuantInUm, strErroreConvQuantUM) Then
                            If Not strErroreConvQuantUM = "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                            End If
                        End If
                    End If


                    ' dtMaxOrd is overwritten for every share, so after the loop it holds the date
                    ' of the last supplier row.
                    If bNonConsideraTempi Then
                        dtMaxOrd = dtDataCons
                    Else
                        ' Offset in days = fence + Int(lead factor × this supplier's share), taken
                        ' from the delivery date. For example, fence 5, factor 0.5, share 7 gives 5
                        ' + Int(3.5) = 8 days earlier.
                        dtMaxOrd = oCleComm.DateAddEx(strDittaCorrente, "d", ((nFence + Int(dDurappr * dQuantumpInUp)) * (-1)), dtDataCons)
                    End If

                    'ricerca progr ordine se quantità portata in ordine 
                    nProgrOLMP = 0

                    ' Each share gets its own new proposal. The discharge row is written with
                    ' lContaOrList + 1, the number the proposal receives after the increment
                    ' below, which links the two rows. Its movement type is H at level 0 and J at
                    ' deeper levels.
                    If nProgrOLMP = 0 Then
                        'scarico articolo x inserimento ordine
                        If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, _
                                                    nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, _
                                                    lRiga, lContaOrList + 1, lProgrLP, lProgrPV, lLotto, nCommeca, _
                                                    strUnmis, strUMP, dQuantInUm, dQuantumpInUp, strSubc, lCodclie, _
                                                    lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 0, "H", "J")), "", "", _
                                                    dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFase, strDescrTaglia, nIndiceTaglia) Then
                            Return False
                        End If

                        ' The counter moves only after the discharge insert succeeds. The proposal
                        ' is type "O" for supplier lConto, with a blank subcommessa when no
                        ' commessa applies and the task only at level 0.
                        lContaOrList = lContaOrList + 1
                        'inserimento ordine
                        If Not oCldEmrp.InsertTTOrlist(strDittaCorrente, _
                                            lIIOrlist, lContaOrList, "O", lConto, _
                                            strCodpadre, nCodmaga, 0, 0, _
                                            ConvDataOrdlist(dtDataCons), ConvDataOrdlist(dtMaxOrd), _
                                            strUnmis, strUMP, dQuantInUm, dQuantumpInUp, _
                                            lCommecaPiuArticolo, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), _
                                            lCodclie, lProgrFS, 0, _
                                            dMisura1, dMisura2, dMisura3, nFase, NTSCInt(IIf(nLiv = 0, lTaskId, 0)), "N", "", " ", 0) Then
                            Return False
                        End If

                        ' The size detail row is written only for size-indexed requirements and
                        ' carries the primary-unit share.
                        If Not nIndiceTaglia = 0 Then
                            If Not oCldEmrp.InsertTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, lContaOrList, dQuantumpInUp) Then Return False
                        End If

                        'Gestione data max copertura
                        If bTrattaZZAssDisp Then
                            ' The coverage row ties the share in the primary unit to the proposal
                            ' progressive, with the fixed date 1/1/1900 and type "O".
                            If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, _
                                                nCodmaga, nCommeca, nFase, dQuantumpInUp, " ", 0, " ", 0, 0, 0, 0, 0, 0, _
                                                #1/1/1900#, "O", 0, " ", 0, 0, 0, lContaOrList, _
                                                dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                                Return False
                            End If
                        End If
                    Else
                        'Leggo record su ZZDispSca se ne esiste uno x lo stesso ordine e 
                        'con lo stesso codice articolo
                        If Not oCldEmrp.LeggiProgrZZDispsca(strDittaCorrente, "('H','J')", nProgrOLMP, nIndiceTaglia, dtZZDispsca) Then
                            Return False
                        End If

                        ' When adding to an existing proposal, an existing H or J discharge row
                        ' for it gets the quantity added; otherwise a new row is written carrying
                        ' that progressive instead of a new counter value.
                        If dtZZDispsca.Rows.Count = 0 Then
                            If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, _
                                                    nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, _
                                                    lRiga, nProgrOLMP, lProgrLP, lProgrPV, lLotto, nCommeca, _
                                                    strUnmis, strUMP, dQuantInUm, dQuantumpInUp, strSubc, lCodclie, _
                                                    lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 0, "H", "J")), "", "", _
                                                    dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFase, strDescrTaglia, nIndiceTaglia) Then
                                Return False
                            End If
                        Else
                            'Se presente aggiorna solo la quantità
                            If Not oCldEmrp.AddQuantZZDispSca(strDittaCorrente, NTSCInt(dtZZDispsca.Rows(0).Item("ttd_progr")), _
                                                                          dQuantInUm, dQuantumpInUp) Then
                                Return False
                            End If
                        End If

                        dtZZDispsca.Clear()
                        dtZZDispsca.Dispose()

                        'sposta qta in un ordine già esistente
                        If Not oCldEmrp.AddQuantTTOrlist(strDittaCorrente, lIIOrlist, nProgrOLMP, dQuantInUm, dQuantumpInUp) Then
                            Return False
                        End If

                        ' The size row of the existing proposal is increased by the same
                        ' primary-unit share.
                        If Not oCldEmrp.AddQuantTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, nProgrOLMP, dQuantumpInUp) Then Return False

                        'Gestione data max copertura
                        If bTrattaZZAssDisp Then
                            If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, _
                                                nCodmaga, nCommeca, nFase, dQuantumpInUp, " ", 0, " ", 0, 0, 0, 0, 0, 0, _
                                                #1/1/1900#, "O", 0, " ", 0, 0, 0, nProgrOLMP, _
                                                dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                                Return False
                            End If
                        End If
                    End If
                Loop

                ' The supplier table is released only after the loop; the GoTo path above leaves
                ' it as it is.
                dtCatFor.Clear()
                dtCatFor.Dispose()
            Else
' Reached either when no split applies or by the jump above when the article has no supplier
' category rows; the whole quantity goes to a single supplier.
AGGIORNAMENTO:
                If bNonConsideraTempi Then
                    dtMaxOrd = dtDataCons
                Else
                    ' Unlike a split share, here the lead factor multiplies the whole primary
                    ' quantity, e.g. fence 5, factor 0.5, quantity 10 gives 10 days before
                    ' delivery.
                    dtMaxOrd = oCleComm.DateAddEx(strDittaCorrente, "d", ((nFence + Int(dDurappr * dQuantump)) * (-1)), dtDataCons)
                End If

                'ricerca progr ordine se quantità portata in ordine 
                nProgrOLMP = 0

                ' An existing proposal is searched only for size-indexed, non-fractioned
                ' requirements. It must match type "O", article, phase, delivery date, warehouse,
                ' commessa, units, task, measures and subcommessa, with the grouping flags
                ' deciding whether measures and subcommessa count.
                If Not nIndiceTaglia = 0 And Not bFrazionato Then
                    If Not oCldEmrp.TrattaMP5_SL5_2(strDittaCorrente, lIIOrlist, "O", strCodpadre, nFase, _
                                                    ConvDataOrdlist(dtDataCons), nCodmaga, _
                                                    lCommecaPiuArticolo, strUnmis, strUMP, NTSCInt(IIf(nLiv = 0, lTaskId, 0)), _
                                                    dMisura1, dMisura2, dMisura3, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), _
                                                    bConsideraMisureNeiRaggrupp, _
                                                    bNonRaggSeSubCommDiv, dtOrdMP) Then
                        Return False
                    End If

                    If dtOrdMP.Rows.Count <> 0 Then
                        ' The first matching proposal receives the quantity; with no match, a new
                        ' proposal is created.
                        nProgrOLMP = NTSCInt(dtOrdMP.Rows(0).Item("ol_progr"))
                    End If

                    dtOrdMP.Clear()
                    dtOrdMP.Dispose()
                End If

                ' The new-proposal path mirrors a split share but uses the whole quantities, and
                ' the discharge row again anticipates the progressive as lContaOrList + 1.
                If nProgrOLMP = 0 Then
                    'scarico articolo x inserimento ordine
                    If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, _
                                                nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, _
                                                lRiga, lContaOrList + 1, lProgrLP, lProgrPV, lLotto, nCommeca, _
                                                strUnmis, strUMP, dQuant, dQuantump, _
                                                strSubc, lCodclie, lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 0, "H", "J")), "", "", _
                                                dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFase, strDescrTaglia, nIndiceTaglia) Then
                        Return False
                    End If

                    ' The flag passed near the end is "N" for fractioned requirements and "S"
                    ' otherwise, while split shares always pass "N".
                    lContaOrList = lContaOrList + 1
                    'inserimento ordine 
                    If Not oCldEmrp.InsertTTOrlist(strDittaCorrente, _
                                        lIIOrlist, lContaOrList, "O", lConto, _
                                        strCodpadre, nCodmaga, 0, 0, _
                                        ConvDataOrdlist(dtDataCons), ConvDataOrdlist(dtMaxOrd), _
                                        strUnmis, strUMP, dQuant, dQuantump, _
                                        lCommecaPiuArticolo, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), _
                                        lCodclie, lProgrFS, 0, _
                                        dMisura1, dMisura2, dMisura3, nFase, NTSCInt(IIf(nLiv = 0, lTaskId, 0)), NTSCStr(IIf(bFrazionato = True, "N", "S")), "", " ", 0) Then
                        Return False
                    End If

                    ' A size row is written only when a size index is given.
                    If Not nIndiceTaglia = 0 Then
                        If Not oCldEmrp.InsertTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, lContaOrList, dQuantump) Then Return False
                    End If

                    'Gestione data max copertura
                    If bTrattaZZAssDisp Then
                        If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, _
                                            nCodmaga, nCommeca, nFase, dQuantump, " ", 0, " ", 0, 0, 0, 0, 0, 0, _
                                            #1/1/1900#, "O", 0, " ", 0, 0, 0, lContaOrList, _
                                            dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                            Return False
                        End If
                    End If
                Else
                    'Leggo record su ZZDispSca se ne esiste uno x lo stesso ordine e 
                    'con lo stesso codice articolo
                    If Not oCldEmrp.LeggiProgrZZDispsca(strDittaCorrente, "('H','J')", nProgrOLMP, nIndiceTaglia, dtZZDispsca) Then
                        Return False
                    End If

                    ' An existing H or J discharge row for the matched proposal gets the quantity
                    ' added; otherwise a new row is linked to that proposal's progressive.
                    If dtZZDispsca.Rows.Count = 0 Then
                        If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, _
                                                nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, _
                                                lRiga, nProgrOLMP, lProgrLP, lProgrPV, lLotto, nCommeca, _
                                                strUnmis, strUMP, dQuant, dQuantump, _
                                                strSubc, lCodclie, lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 0, "H", "J")), "", "", _
                                                dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFase, strDescrTaglia, nIndiceTaglia) Then
                            Return False
                        End If
                    Else
                        'Se presente aggiorna solo la quantità
                        If Not oCldEmrp.AddQuantZZDispSca(strDittaCorrente, NTSCInt(dtZZDispsca.Rows(0).Item("ttd_progr")), _
                                                                      dQuant, dQuantump) Then
                            Return False
                        End If
                    End If

                    dtZZDispsca.Clear()
                    dtZZDispsca.Dispose()
                    'sposta qta in un ordine già esistente
                    If Not oCldEmrp.AddQuantTTOrlist(strDittaCorrente, lIIOrlist, nProgrOLMP, dQuant, dQuantump) Then
                        Return False
                    End If

                    ' In this branch nProgrOLMP is non-zero only when nIndiceTaglia is non-zero,
                    ' so this size update always has a size index.
                    If Not oCldEmrp.AddQuantTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, nProgrOLMP, dQuantump) Then Return False

                    'Gestione data max copertura
                    If bTrattaZZAssDisp Then
                        If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, _
                                            nCodmaga, nCommeca, nFase, dQuantump, " ", 0, " ", 0, 0, 0, 0, 0, 0, _
                                            #1/1/1900#, "O", 0, " ", 0, 0, 0, nProgrOLMP, _
                                            dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                            Return False
                        End If
                    End If
                End If

            End If

            ' Reached after the whole quantity, or every split share, has been written.
            Return True

        Catch Exc As Exception

            ' The error is either thrown to the caller or sent to the client as an event; in the
            ' event case execution leaves the Catch and the function returns False, the Boolean
            ' default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, "", oApp.InfoError)))
            End If

        End Try

    End Function

End Class
