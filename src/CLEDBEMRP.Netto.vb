' Runs step 8 of a 12-step MRP calculation: it nets requirements against stock, one low-level code
' at a time, and passes each remaining shortfall to TrattaMp5 or Trattadb, writing transfer lines
' to the order list on the way. Five phases run in a fixed order: the temporaries are cleared,
' excluded requirements are removed when an article filter is active, the duplication the label
' calls F.P. -> F.S. is run, each copied row gets its phase warehouse and effective date, and then
' every low-level code is netted. Within a level, rows are grouped, stock is read, a default-job
' share may be borrowed, the reorder policy gives a quantity, and a transfer, an order split into
' lots, or both follow. The data layer oCldEmrp owns the temporary tables, while dttTabMaga,
' dttArtArti, lContaOrList and many option flags are class state. A False from any call ends the
' step at once with False.
Imports SytaVan.CLN__STD

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Returns True only when netting completes and lContaOrList is not 0 at the end. Returns False
    ''' when any called method returns False, when an article of phase 4 is missing from dttArtArti,
    ''' or when no order-list line was counted; the last two cases also write a message to the log.
    ''' An exception is logged and then either rethrown as NTSException or reported through a remote
    ''' event, depending on GestErrorCallThrow.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8() As Boolean
        ' Quantity and packages the reorder policy returns for the group at nMagApp; the variables
        ' ending in 2 hold the result of the second policy call at the transfer source warehouse.
        Dim dQtaOrdine As Decimal
        Dim dColliOrdine As Decimal
        Dim dQtaOrdine2 As Decimal
        Dim dColliOrdine2 As Decimal
        ' Maximum lot returned by ApplicaPolRiordLLC8; a value above 0 makes the order loop split
        ' the quantity into lots no larger than this, while 0 leaves the quantity in one piece.
        Dim dLottoMassimo As Decimal
        Dim dQtaNonAss As Decimal
        Dim dQtaNonAss2 As Decimal
        ' dEsistenza is the stock LeggiEsistenza8 reads for a group and dEsistenza2 the stock
        ' available under the default job; both are overwritten when the source warehouse is read
        ' for a transfer.
        Dim dEsistenza As Decimal
        Dim dEsistenza2 As Decimal
        Dim dDataApp As Date
        ' Index into dttTTOrdOrig2 kept one row ahead of jj, so the grouping loop can compare the
        ' current row with the next one without touching dttTTOrdOrig.
        Dim nRec2 As Integer
        Dim nContoMag As Integer
        Dim bRec As Boolean
        Dim bUltimoLotto As Boolean
        Dim bSpezzato As Boolean
        Dim bCreaTTRigaNuova As Boolean
        Dim bRaggrArt As Boolean
        Dim bGeneraOrdini As Boolean
        ' Packages and quantity of the row just handled in the grouping loop; once the loop ends
        ' they are replaced by the total of the whole group.
        Dim dColliDispSca As Decimal
        Dim dColliDaOrd As Decimal
        Dim dColliResidua As Decimal
        Dim dColliLotto As Decimal
        Dim dQtaPredef As Decimal
        Dim dQtaDaOrd As Decimal
        Dim dQtaDispSca As Decimal
        Dim dQtaResidua As Decimal
        Dim dQtaLotto As Decimal
        ' Running totals of the rows already merged into the current group, excluding the row
        ' handled last.
        Dim dColliRaggr As Decimal
        Dim dQtaRaggr As Decimal
        Dim dDataEff As Date
        Dim dDataCons As Date
        Dim dDataInizio As Date
        Dim dttTTOrdOrig As New DataTable
        Dim dttTTOrdOrig2 As New DataTable
        Dim dttTemp As New DataTable
        Dim dttProgrZZ As New DataTable
        Dim rowTabMaga() As DataRow = Nothing
        Dim rowArtArti() As DataRow = Nothing
        ' Loop counters; jj is also advanced inside the grouping loop, which makes the outer For
        ' skip rows that were merged.
        Dim kk As Integer
        Dim jj As Integer
        Dim nRecElab As Integer
        Dim nLL As Integer
        Dim nTotRecord As Integer
        Dim nTotLLC As Integer
        ' Progressive of an existing order-list line to which a transfer quantity is added, 0 when
        ' a new line has to be written; nProgrOL is the progressive finally used for the transfer.
        Dim nProgrOLComm As Integer
        Dim nProgrOL As Integer
        Dim nCommOrdine As Integer
        Dim nCommOrdine2 As Integer
        ' Warehouse handed to TrattaMp5 for the order: nMagApp by default, or nMagazFasiApp when
        ' the transfer source itself needs an order.
        Dim nMagRif As Integer
        Dim nFaseLiv As Integer
        Dim nLLCProcessato As Integer
        Dim nTcRefTagl As Integer
        Dim nMagazInternoTransito As Integer
        Dim nMagazFasi As Integer
        Dim nMagazFasi2 As Integer
        ' nMagApp is the parent warehouse of a row and nMagazFasiApp a second warehouse the demand
        ' is transferred from, 0 when there is none; the variants ending in 2 describe the next
        ' row during grouping.
        Dim nMagApp As Integer
        Dim nMagApp2 As Integer
        Dim nMagazFasiApp As Integer
        Dim nMagazFasiApp2 As Integer
        Dim strCodArt As String
        Dim strTcTaglia As String
        Dim strTipoOpz As String = ""
        Dim strTipoForn As String = ""
        Dim strFlagVarPrinc As String = ""
        Dim strFlagVarTCP As String = ""
        Dim strUnMisPrinc As String = ""
        Dim nFornPrinc As Integer = 0
        Dim nFornSec As Integer = 0
        Dim nRrFence As Integer = 0
        Dim dFCorrLT As Decimal = 0
        Dim nMagazzProd As Integer = 0
        Dim nMagStockSafSL As Integer = 0
        Dim strFlagGestFasiPrinc As String = ""
        Dim nRifUltFase As Integer = 0
        Dim strCodartTCPrimario As String = ""
        Dim nCodTaglPrinc As Integer = 0
        Dim dttLLC As New DataTable
        Dim strCodvarPadre As String = ""
        Dim strCodvarPadreF As String = ""
        Dim dttArtFasi As New DataTable
        Dim strSqlAddict As String

        Try
            ' Each phase raises an AGGLABEL_ event to update the progress label and writes the
            ' same text, prefixed with the current time, to the log.
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365997213700151, "Passo 8 di 12: nettificazione fabbisogni (1 di 5: cancellazione temporanei)...")))
            Me.LogWrite(Date.Now & oApp.Tr(Me, 130365997293855888, " Passo 8 di 12: nettificazione fabbisogni (1 di 5: cancellazione temporanei)..."))
            ' Phase 1 works on the temporaries identified by lIIzzatt, lIIzzass, lIIOrlist and
            ' lIIOrlisttc; a False result ends the step before any other table is touched.
            If oCldEmrp.CreaNetFabSecLowLevelCode8_1(strDittaCorrente, lIIzzatt, lIIzzass, lIIOrlist, lIIOrlisttc) = False Then
                Return False
            End If

            ' Phase 2 runs only when the article filter is active; without it no requirement is
            ' removed at this point.
            If bFiltroArticoli Then   'True => È dato dall'esistenza di una tabella TTStLoCs popolata coi codici da coinvolgere nel calcolo
                'Gestione dell'esclusione
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365997409636397, "Passo 8 di 12: nettificazione fabbisogni (2 di 5: eliminazione fabbisogni da non coinvolgere)...")))
                Me.LogWrite(Date.Now & oApp.Tr(Me, 130365997546198023, " Passo 8 di 12: nettificazione fabbisogni (2 di 5 eliminazione fabbisogni da non coinvolgere)..."))
                If oCldEmrp.CreaNetFabSecLowLevelCode8_2(strDittaCorrente, lIITTstlocs) = False Then
                    Return False
                End If
            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365997732759329, "Passo 8 di 12: nettificazione fabbisogni (3 di 5: duplicazione F.P. -> F.S.)...")))
            Me.LogWrite(Date.Now & oApp.Tr(Me, 130365997859477268, " Passo 8 di 12: nettificazione fabbisogni (3 di 5 duplicazione F.P. -> F.S.)..."))
            ' Phase 3 runs the duplication named in the label, then CreaNetFabSecLowLevelCode8_4
            ' loads into dttTTOrdOrig the rows that phase 4 completes one by one.
            If oCldEmrp.CreaNetFabSecLowLevelCode8_3(strDittaCorrente) = False Then
                Return False
            End If
            If oCldEmrp.CreaNetFabSecLowLevelCode8_4(strDittaCorrente, dttTTOrdOrig) = False Then
                Return False
            End If

            ' nTotRecord starts as the row count of phase 4 and is later handed to ContaZZFabSec
            ' for every level; nRecElab only tracks progress.
            nTotRecord = dttTTOrdOrig.Rows.Count

            nRecElab = 0

            ' With no rows loaded, phase 4 is skipped together with its progress label.
            If dttTTOrdOrig.Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365997993538910, "Passo 8 di 12: nettificazione fabbisogni (4 di 5: integrazione fabbisogni)...")))
                Me.LogWrite(Date.Now & oApp.Tr(Me, 130365998110100664, " Passo 8 di 12: nettificazione fabbisogni (4 di 5: integrazione fabbisogni)..."))
                For kk = 0 To dttTTOrdOrig.Rows.Count - 1
                    With dttTTOrdOrig.Rows(kk)
                        nRecElab = kk + 1
                        nMagazFasi = 0
                        bCreaTTRigaNuova = False
                        bRaggrArt = False

                        ' The class tb_flclavo of the row's warehouse drives the transit warehouse
                        ' chosen below: F or X always selects one, a blank selects one only when
                        ' bUsaMagTransitoSuMagInterni is set. A warehouse not found in dttTabMaga
                        ' leaves both flags False, so the row keeps its own ttn_codmaga.
                        rowTabMaga = dttTabMaga.Select("tb_codmaga = " & NTSCInt(.Item("ttn_codmaga")))
                        If rowTabMaga.Length <> 0 Then
                            If NTSCStr(rowTabMaga(0).Item("tb_flclavo")) = "F" Or NTSCStr(rowTabMaga(0).Item("tb_flclavo")) = "X" Then bCreaTTRigaNuova = True
                            If NTSCStr(rowTabMaga(0).Item("tb_flclavo")) = " " Then bRaggrArt = True
                        End If
                        rowTabMaga = Nothing

                        ' A missing article is logged and ends the whole step with False, not just
                        ' this row. When found, every article value below is assigned again, so
                        ' nothing carries over from the previous row; strTipoForn and
                        ' strFlagVarTCP simply copy the option and variant values.
                        rowArtArti = dttArtArti.Select("ar_codart = " & CStrSQL(.Item("ttn_codart")))
                        If rowArtArti.Length <> 0 Then
                            strTipoOpz = NTSCStr(rowArtArti(0).Item("ar_tipoopz"))
                            strTipoForn = strTipoOpz
                            strUnMisPrinc = NTSCStr(rowArtArti(0).Item("ar_unmis"))
                            nFornPrinc = NTSCInt(rowArtArti(0).Item("ar_forn"))
                            nFornSec = NTSCInt(rowArtArti(0).Item("ar_forn2"))
                            strFlagVarPrinc = NTSCStr(rowArtArti(0).Item("ar_gesvar"))
                            strFlagVarTCP = strFlagVarPrinc
                            nRrFence = NTSCInt(rowArtArti(0).Item("ar_rrfence"))
                            dFCorrLT = NTSCDec(rowArtArti(0).Item("ar_fcorrlt"))
                            nMagazzProd = NTSCInt(rowArtArti(0).Item("ar_magprod"))
                            strFlagGestFasiPrinc = NTSCStr(rowArtArti(0).Item("ar_gesfasi"))
                            nRifUltFase = NTSCInt(rowArtArti(0).Item("ar_ultfase"))
                            strCodartTCPrimario = NTSCStr(rowArtArti(0).Item("ar_coddb"))
                            nMagStockSafSL = NTSCInt(rowArtArti(0).Item("ar_magstock"))
                            nCodTaglPrinc = NTSCInt(rowArtArti(0).Item("ar_codtagl"))
                        Else
                            Me.LogWrite(oApp.Tr(Me, 130365998315724348, "Articolo |" & NTSCStr(.Item("ttn_codart")) & "| inesistente!"), True)
                            Return False
                        End If
                        rowArtArti = Nothing

                        If strFlagGestFasiPrinc = "S" Then  'articoli a fasi
                            ' For an article with ar_gesfasi S, the phase record of ttn_faseterz
                            ' replaces ar_rrfence and ar_fcorrlt; when no phase row comes back the
                            ' article values stay. With bNonConsideraTempi set the lookup is
                            ' skipped, because the fence is forced to 0 a few lines later anyway.
                            If bNonConsideraTempi = False Then
                                If oCldEmrp.LeggiLeadTimeFromArtfasi(strDittaCorrente, NTSCStr(.Item("ttn_codart")), NTSCInt(.Item("ttn_faseterz")), dttTemp) = False Then
                                    Return False
                                End If

                                If dttTemp.Rows.Count <> 0 Then
                                    nRrFence = NTSCInt(dttTemp.Rows(0).Item("af_rrfence"))
                                    dFCorrLT = NTSCDec(dttTemp.Rows(0).Item("af_fcorrlt"))
                                End If
                                dttTemp.Clear()
                                dttTemp.Dispose()
                            End If
                        End If

                        ' For a phase-managed article on a positive phase other than its last one
                        ' ar_ultfase, with a non-empty ar_coddb, the production warehouse comes
                        ' from the phase found in the bill of materials. dd_magtran wins over
                        ' dd_magcent, so magtran 4 and magcent 12 give 4, while magtran 0 and
                        ' magcent 12 give 12. When the phase is missing, or both values are 0, a
                        ' message is logged and ar_magprod stays.
                        If strFlagGestFasiPrinc = "S" And NTSCInt(.Item("ttn_faseterz")) <> nRifUltFase And NTSCInt(.Item("ttn_faseterz")) > 0 And strCodartTCPrimario <> "" Then
                            If oCldEmrp.LeggiMagcentFromCicli(strDittaCorrente, strCodartTCPrimario, NTSCInt(.Item("ttn_faseterz")), dttTemp, bNoFiltroDataVal, NTSCDate(.Item("ttn_datord")), bUsaFiltroCommessa, NTSCInt(.Item("ttn_commecaord"))) = False Then
                                Return False
                            End If
                            If dttTemp.Rows.Count = 0 Then
                                Me.LogWrite(oApp.Tr(Me, 130365998525723004, "Determinazione magazzino di produzione per le domande indipendenti: per l'articolo |" & UCase(NTSCStr(.Item("ttn_codart"))) & "|, fase |" & NTSCStr(.Item("ttn_faseterz")) & "| non è stata rilevata la fase di lavorazione in distinta base, per rilevare il magazzino di prod. associato al centro di lavoro. Verrà utilizzato il magazzino di prod. dell'anagrafica articolo."), True)
                            Else
                                If NTSCInt(dttTemp.Rows(0).Item("dd_magtran")) = 0 And NTSCInt(dttTemp.Rows(0).Item("dd_magcent")) = 0 Then
                                    Me.LogWrite(oApp.Tr(Me, 130365999015563619, "Determinazione magazzino di produzione per le domande indipendenti: per l'articolo |" & UCase(NTSCStr(.Item("ttn_codart"))) & "|, fase |" & NTSCStr(.Item("ttn_faseterz")) & "| è stato rilevato il cod. magazzino centro uguale a zero sulla fase di lavorazione in distinta base. Verrà utilizzato il magazzino di prod. dell'anagrafica articolo."), True)
                                Else
                                    If NTSCInt(dttTemp.Rows(0).Item("dd_magtran")) > 0 Then
                                        nMagazzProd = NTSCInt(dttTemp.Rows(0).Item("dd_magtran"))
                                    Else
                                        nMagazzProd = NTSCInt(dttTemp.Rows(0).Item("dd_magcent"))
                                    End If
                                End If
                            End If

                            dttTemp.Clear()
                            dttTemp.Dispose()
                        End If

                        ' Phase warehouse: ar_magprod, possibly replaced above, when not 0;
                        ' otherwise the warehouse whose tb_magconto equals ar_forn, or, only when
                        ' ar_forn is not positive, the one matching ar_forn2. A positive ar_forn
                        ' with no matching warehouse leaves nMagazFasi at 0 without trying
                        ' ar_forn2. Each value found passes through ConvMagToMagAss with
                        ' bConsMagAss.
                        If nMagazzProd <> 0 Then
                            nMagazFasi = nMagazzProd
                            nMagazFasi = oCldTrdb.ConvMagToMagAss(strDittaCorrente, nMagazFasi, bConsMagAss)
                        Else
                            If nFornPrinc > 0 Then
                                rowTabMaga = dttTabMaga.Select("tb_magconto = " & nFornPrinc)
                                If rowTabMaga.Length <> 0 Then
                                    nMagazFasi = NTSCInt(rowTabMaga(0).Item("tb_codmaga"))
                                    nMagazFasi = oCldTrdb.ConvMagToMagAss(strDittaCorrente, nMagazFasi, bConsMagAss)
                                End If
                                rowTabMaga = Nothing
                            Else
                                If nFornSec > 0 Then
                                    rowTabMaga = dttTabMaga.Select("tb_magconto = " & nFornSec)
                                    If rowTabMaga.Length <> 0 Then
                                        nMagazFasi = NTSCInt(rowTabMaga(0).Item("tb_codmaga"))
                                        nMagazFasi = oCldTrdb.ConvMagToMagAss(strDittaCorrente, nMagazFasi, bConsMagAss)
                                    End If
                                    rowTabMaga = Nothing
                                End If
                            End If
                        End If

                        ' Lead time in days is the fence plus the integer part of quantity times
                        ' the factor. Example: fence 5, ttn_quant 40 and ar_fcorrlt 0.12 give 5 +
                        ' Int(4.8) = 9. With bNonConsideraTempi the fence is 0, so the date is not
                        ' moved.
                        If bNonConsideraTempi Then
                            nRrFence = 0
                        Else
                            nRrFence = nRrFence + NTSCInt(Int(NTSCDec(.Item("ttn_quant")) * dFCorrLT))
                        End If
                        ' The effective date counts back by the lead time, passing DateAddEx a
                        ' negative day count, from the delivery date ttn_datcons, or from
                        ' strDatelab when nchkNonconsdatord is not 0. A fence of 0 takes the base
                        ' date unchanged.
                        If nchkNonconsdatord = 0 Then
                            If nRrFence = 0 Then
                                dDataEff = NTSCDate(.Item("ttn_datcons"))
                            Else
                                dDataEff = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", nRrFence * -1, NTSCDate(.Item("ttn_datcons")), 0, 0)
                            End If
                        Else
                            If nRrFence = 0 Then
                                dDataEff = NTSCDate(strDatelab)
                            Else
                                dDataEff = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", nRrFence * -1, NTSCDate(strDatelab), 0, 0)
                            End If
                        End If

                        ' A transit warehouse is used for F or X warehouses, and for blank-class
                        ' warehouses when bUsaMagTransitoSuMagInterni is set: the article's
                        ' ar_magstock when bMagazInternoTransitoStock is set and it is positive,
                        ' otherwise nMagazInternoTransitoSL. Any other row keeps its own
                        ' warehouse.
                        If bCreaTTRigaNuova Or (bUsaMagTransitoSuMagInterni And bRaggrArt) Then
                            If bMagazInternoTransitoStock And nMagStockSafSL > 0 Then
                                nMagazInternoTransito = nMagStockSafSL
                            Else
                                nMagazInternoTransito = nMagazInternoTransitoSL
                            End If
                        Else
                            nMagazInternoTransito = NTSCInt(.Item("ttn_codmaga"))
                        End If

                        ' CreaNetFabSecLowLevelCode8_4_1 completes the row identified by
                        ' ttn_progr. The warehouse passed is ttn_codmaga when ttn_fascialiv is
                        ' 9999 or no phase warehouse was found, otherwise nMagazFasi; for example
                        ' ttn_codmaga 2, nMagazFasi 6 and fascialiv 3 pass 6.
                        If oCldEmrp.CreaNetFabSecLowLevelCode8_4_1(strDittaCorrente, NTSCInt(IIf(NTSCInt(.Item("ttn_fascialiv")) = 9999, .Item("ttn_codmaga"), IIf(nMagazFasi = 0, .Item("ttn_codmaga"), nMagazFasi))), strTipoOpz, strTipoForn, strFlagVarPrinc, strFlagVarTCP, strUnMisPrinc, nMagazInternoTransito, dDataEff, NTSCInt(.Item("ttn_progr"))) = False Then
                            Return False
                        End If
                    End With
                Next
            End If

            ' The table is emptied here because phase 5 loads each level's rows into the same
            ' variable.
            dttTTOrdOrig.Clear()
            dttTTOrdOrig.Dispose()

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365999454779558, "Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale)...")))
            Me.LogWrite(Date.Now & oApp.Tr(Me, 130365999597122397, " Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale)..."))
            ' lContaOrList numbers the order-list lines written from this point on; its value
            ' after the last level decides whether the step ends by reporting that nothing was
            ' needed.
            lContaOrList = 0

            ' dttLLC receives one row per low-level code zln_llcode, processed in the order
            ' returned. Code 9999 behaves differently below: a ttn_ultmaga of -1 is kept, the
            ' parent filter is ignored when grouping, and orders always go through TrattaMp5.
            If oCldEmrp.CreaNetFabSecLowLevelCode8_5(strDittaCorrente, dttLLC) = False Then
                Return False
            End If
            nTotLLC = dttLLC.Rows.Count
            nLL = 0

            For kk = 0 To dttLLC.Rows.Count - 1
                With dttLLC.Rows(kk)
                    nLL = nLL + 1
                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365999737433999, "Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo princ., preparazione 1 livello |" & nLL & "|)...")))
                    Me.LogWrite(Date.Now & oApp.Tr(Me, 130365999987901146, " Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo princ., preparazione 1 livello |" & nLL & "|)..."))

                    ' lLLCCorrente keeps the current level in class state while the level is being
                    ' netted.
                    nLLCProcessato = NTSCInt(.Item("zln_llcode"))
                    lLLCCorrente = nLLCProcessato

                    ' With the article filter, exclusions are applied again for each level through
                    ' EliminaFabbDaEscludere2, which also receives the level counter nLL and
                    ' bTrattaZZAssDisp.
                    If bFiltroArticoli Then   'True => È dato dall'esistenza di una tabella TTStLoCs popolata coi codici da coinvolgere nel calcolo
                        'Gestione dell'esclusione
                        If oCldEmrp.EliminaFabbDaEscludere2(strDittaCorrente, nLLCProcessato, nLL, lIITTstlocs, bTrattaZZAssDisp) = False Then
                            Return False
                        End If
                    End If

                    ' nchkDomande(FABBIMPL) = 1 removes this level's implicit requirements
                    ' before they are netted.
                    If nchkDomande(FABBIMPL) = 1 Then
                        If oCldEmrp.EliminaFabbisogniImpliciti(strDittaCorrente, nLLCProcessato, bNuovaGestROP) = False Then
                            Return False
                        End If
                    End If

                    ' The ord./imp. requirements of the level are handled either before netting
                    ' through CreaNetFabSecOrdImp or, when bNonPreassegnareArticoliCommOrdImp is
                    ' set, after both netting passes through CreaNetFabSecOrdImp2; exactly one of
                    ' the two runs for each level.
                    If bNonPreassegnareArticoliCommOrdImp = False Then
                        ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366000297117917, "Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 1 livello |" & nLL & "|, fabbisogni ord./imp.)...")))
                        Me.LogWrite(Date.Now & oApp.Tr(Me, 130366000500241617, " Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 1 livello |" & nLL & "|, fabbisogni ord./imp.)..."))
                        If Not CreaNetFabSecOrdImp(nLLCProcessato, nLL, nTotLLC) Then
                            Return False
                        End If
                    End If

                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366000700240337, "Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 2 livello |" & nLL & "|)...")))
                    Me.LogWrite(Date.Now & oApp.Tr(Me, 130366002434756737, " Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 2 livello |" & nLL & "|)..."))
                    ' ContaZZFabSec gets the level code and nTotRecord, the total set in phase 4;
                    ' a False result ends the step.
                    If oCldEmrp.ContaZZFabSec(strDittaCorrente, nLLCProcessato, nTotRecord) = False Then
                        Return False
                    End If

                    strSqlAddict = ""
                    ' With bNuovaGestROP the main pass takes only rows with ttn_totgg 0, leaving
                    ' rows with ttn_totgg 1 to the ROP pass that follows; without it the extra
                    ' filter is empty and every row of the level comes here.
                    If bNuovaGestROP Then strSqlAddict = " AND ttn_totgg = 0"
                    If oCldEmrp.CreaNetFabSecLowLevelCode8_5_1(strDittaCorrente, nLLCProcessato, strSqlAddict, dttTTOrdOrig) = False Then
                        Return False
                    End If

                    nRecElab = 0
                    nTcRefTagl = 0
                    strTcTaglia = " "
                    ' dttTTOrdOrig2 is a copy used only to read the row after jj. nRec2 starts at
                    ' 1 and stays at jj + 1 through the increments in the grouping loop and at the
                    ' end of each iteration, stopping at the row count.
                    If dttTTOrdOrig.Rows.Count > 0 Then
                        dttTTOrdOrig2 = dttTTOrdOrig.Copy
                        nRec2 = 1
                    End If

                    For jj = 0 To dttTTOrdOrig.Rows.Count - 1
                        nRecElab = nRecElab + 1
                        strCodArt = NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codart"))
                        nTcRefTagl = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtagl"))
                        strTcTaglia = NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tctaglia"))
                        ' With bTCP, the ar_codvar1 of the parents ttn_codpadre and ttn_codpadref
                        ' is looked up for Trattadb; each stays blank when the parent is not in
                        ' dttArtArti. Without bTCP both keep the empty values set at the start.
                        If bTCP Then
                            strCodvarPadre = ""
                            strCodvarPadreF = ""
                            rowArtArti = dttArtArti.Select("ar_codart = " & CStrSQL(dttTTOrdOrig.Rows(jj).Item("ttn_codpadre")))
                            If rowArtArti.Length <> 0 Then strCodvarPadre = NTSCStr(rowArtArti(0).Item("ar_codvar1"))
                            rowArtArti = Nothing
                            rowArtArti = dttArtArti.Select("ar_codart = " & CStrSQL(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")))
                            If rowArtArti.Length <> 0 Then strCodvarPadreF = NTSCStr(rowArtArti(0).Item("ar_codvar1"))
                            rowArtArti = Nothing
                        End If

                        ' nMagazFasi is ttn_ultmaga, where -1 becomes 0 on every level below 9999
                        ' but is kept on level 9999.
                        nMagazFasi = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_ultmaga"))
                        If nLLCProcessato < 9999 And nMagazFasi = -1 Then nMagazFasi = 0
                        ' nMagApp is ttn_UltMagaPadr when at least 1, else ttn_CodMagaPadr.
                        ' nMagazFasiApp is the row's ttn_codmaga only when a phase warehouse is
                        ' set and it differs from nMagApp. Example: UltMagaPadr 0, CodMagaPadr 3,
                        ' ultmaga 7 and codmaga 5 give nMagApp 3 and nMagazFasiApp 5; with codmaga
                        ' 3 it would be 0.
                        nMagApp = NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")) < 1, dttTTOrdOrig.Rows(jj).Item("ttn_CodMagaPadr"), dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")))
                        If nMagazFasi = 0 Then
                            nMagazFasiApp = 0
                        Else
                            nMagazFasiApp = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codmaga"))
                        End If
                        If nMagApp = nMagazFasiApp Then nMagazFasiApp = 0
                        ' Only articles with ar_gescomm S net by job here; the job nCommOrdine2
                        ' used for transfers later also accepts O.
                        If NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "S" Then
                            nCommOrdine = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord"))
                        Else
                            nCommOrdine = 0
                        End If

                        ' And binds tighter than Or, so each checkbox test pairs with its own row
                        ' kind, and the whole set then also requires level 0. For a level-0 row
                        ' whose netting checkbox is 0, stock is taken as zero: index IMPCLI covers
                        ' tipork "R", IMPCLIAP covers "V", IMPCOMM covers "#", LISTPROD covers a
                        ' ttn_progrlp row, PMTASK covers a ttn_taskid row, and FABBIMPL covers a
                        ' row with no document reference at all. Every other group reads its stock
                        ' and the default-job stock through LeggiEsistenza8. Stock is read once,
                        ' using the first row of the group.
                        If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And (nchkNetfabpri(IMPCLI) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "R" Or nchkNetfabpri(IMPCLIAP) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "V" Or nchkNetfabpri(IMPCOMM) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "#" Or nchkNetfabpri(LISTPROD) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) <> 0 Or nchkNetfabpri(PMTASK) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) <> 0 Or
                           nchkNetfabpri(FABBIMPL) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0) Then
                            dEsistenza = 0
                            dEsistenza2 = 0
                        Else
                            ' ar_ggant is passed only when nckGestAnt is 1. The period and days
                            ' for grouping come from am_perragg and am_ggragg, falling back to
                            ' ar_perragg and ar_ggragg when the am_ value is an empty string; the
                            ' same choice is repeated for every later call that takes them.
                            If Not LeggiEsistenza8(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), nCommOrdine, NTSCInt(IIf(nckGestAnt = 1, dttTTOrdOrig.Rows(jj).Item("ar_ggant"), 0)), dEsistenza2, nTcRefTagl, dEsistenza, NTSCStr(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_perragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_perragg"), dttTTOrdOrig.Rows(jj).Item("am_perragg"))), NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_ggragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_ggragg"), dttTTOrdOrig.Rows(jj).Item("am_ggragg")))) Then
                                Return False
                            End If
                        End If

                        ' The merged totals are reset before the Do loop, which always handles at
                        ' least the row at jj.
                        dColliRaggr = 0
                        dQtaRaggr = 0

                        Do
                            ' bRec marks a level-0 row with no document reference, with
                            ' ttn_numord, ttn_progrlp, ttn_progrpv, ttn_progrol and ttn_taskid all
                            ' 0. Such a row adds no demand below, so for it only stock and the
                            ' reorder policy can produce an order.
                            If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0 Then
                                bRec = True
                            Else
                                bRec = False
                            End If
                            If bTrattaZZAssDisp Then
                                If bRec = False Then 'Gestione per alimentare le disponibilità dei componenti per le regole di assorbimento per aggancio
                                    ' With bTrattaZZAssDisp, each referenced row is recorded for
                                    ' assignment. Rows whose stock the checkboxes set to zero go
                                    ' straight into ZZAssDisp; the others pass through
                                    ' AssegnaDisponibilita, which returns the unassigned part in
                                    ' dQtaNonAss. Rows below level 0 pass kind Y and zero document
                                    ' references, carrying ttn_progrol in its own argument. bRec
                                    ' is always False here, so the S/N argument is N.
                                    If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And (nchkNetfabpri(IMPCLI) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "R" Or nchkNetfabpri(IMPCLIAP) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "V" Or nchkNetfabpri(IMPCOMM) = 0 And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")) = "#" Or nchkNetfabpri(LISTPROD) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) <> 0 Or nchkNetfabpri(PMTASK) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) <> 0 Or
                                       nchkNetfabpri(FABBIMPL) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0) Then
                                        If oCldEmrp.InsertZZAssDisp(strDittaCorrente, NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("INSTID"), 0)), strCodArt, nMagApp, nCommOrdine, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")),
                                                                    NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_tipork"), "Y")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_anno"), 0)), NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_serie"), " ")),
                                                                    NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_numord"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_riga"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrlp"), 0)),
                                                                    NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrpv"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) > 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)),
                                                                    NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, 0, 0, #12/30/1899#, NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_taskid"), 0)), "N", "N",
                                                                    NTSCInt(IIf(nCommOrdine > 0, 0, dttTTOrdOrig.Rows(jj).Item("ttn_commecaord"))), 3, NTSCStr(IIf(bRec, "S", "N")), strTcTaglia, nTcRefTagl) = False Then
                                            Return False
                                        End If
                                    Else
                                        If AssegnaDisponibilita(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), nCommOrdine, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), ArrDbl(NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")), 3),
                                                                NTSCInt(IIf(nckGestAnt = 1, dttTTOrdOrig.Rows(jj).Item("ar_ggant"), 0)), NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_tipork"), "Y")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_anno"), 0)),
                                                                NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_serie"), " ")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_numord"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_riga"), 0)),
                                                                NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrlp"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrpv"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)),
                                                                NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) > 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_taskid"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("INSTID"), 0)),
                                                                NTSCStr(IIf(bRec, "S", "N")), dQtaNonAss, nTcRefTagl, strTcTaglia, True, NTSCStr(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_perragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_perragg"), dttTTOrdOrig.Rows(jj).Item("am_perragg"))), NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_ggragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_ggragg"), dttTTOrdOrig.Rows(jj).Item("am_ggragg")))) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                            End If

                            ' Recomputed because jj may have moved to a merged row; after the loop
                            ' ends, nMagazFasi belongs to the last row of the group and is what
                            ' Trattadb receives.
                            nMagazFasi = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_ultmaga"))
                            If nLLCProcessato < 9999 And nMagazFasi = -1 Then nMagazFasi = 0

                            ' A bare row writes nothing and adds 0 to the group demand. A
                            ' referenced row is written to ZZDispSca as a negative movement of its
                            ' quantity at nMagApp, flagged S on level 0 and T below, and its
                            ' quantity and packages become the values merged into the group.
                            If bRec Then
                                dQtaDispSca = 0
                                dColliDispSca = 0
                            Else
                                If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_anno")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_serie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_riga")),
                                                            NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")), 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")),
                                                            NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")) * -1, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")) * -1, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeca")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")),
                                                            NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, "S", "T")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_descr1")), "", 0, 0, 0, "", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), 0, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                    Return False
                                End If
                                dQtaDispSca = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant"))
                                dColliDispSca = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_colli"))
                            End If

                            ' Merging stops when grouping is off, with bRaggArtico False, or when
                            ' jj is the last row, which is when nRec2 equals the row count.
                            If bRaggArtico = False Then Exit Do
                            If nRec2 = dttTTOrdOrig2.Rows.Count Then Exit Do

                            ' The next row's warehouses are derived by the same rules used for
                            ' nMagApp and nMagazFasiApp, so the transfer warehouses can be
                            ' compared.
                            nMagApp2 = NTSCInt(IIf(NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_UltMagaPadr")) < 1, dttTTOrdOrig2.Rows(nRec2).Item("ttn_CodMagaPadr"), dttTTOrdOrig2.Rows(nRec2).Item("ttn_UltMagaPadr")))
                            nMagazFasi2 = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_ultmaga"))
                            If nLLCProcessato < 9999 And nMagazFasi2 = -1 Then nMagazFasi2 = 0
                            If nMagazFasi2 = 0 Then
                                nMagazFasiApp2 = 0
                            Else
                                nMagazFasiApp2 = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_codmaga"))
                            End If
                            If nMagApp2 = nMagazFasiApp2 Then nMagazFasiApp2 = 0

                            ' The next row joins only if it matches on article, phase, delivery
                            ' date, ttn_magnorm, transfer warehouse, ttn_unmis, ttn_ump and
                            ' ttn_magroot; on the job unless the current article has ar_gescomm N;
                            ' on the three measures only with bConsideraMisureNeiRaggrupp; on
                            ' ttn_codpadref only with bUsaFiltroPadre and below level 9999; and on
                            ' ttn_taskid only for level-0 rows. Each bracketed Or lets an option
                            ' waive only its own test.
                            If Not (NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codart")) = NTSCStr(dttTTOrdOrig2.Rows(nRec2).Item("ttn_codart")) And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_faseterz")) And
                                    NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")) = NTSCDate(dttTTOrdOrig2.Rows(nRec2).Item("ttn_datcons")) And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_magnorm")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_magnorm")) And nMagazFasiApp = nMagazFasiApp2 And
                                    (NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_commecaord")) And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) <> "N" Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "N") And
                                    NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")) = NTSCStr(dttTTOrdOrig2.Rows(nRec2).Item("ttn_unmis")) And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")) = NTSCStr(dttTTOrdOrig2.Rows(nRec2).Item("ttn_ump")) And
                                    (NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")) = NTSCDec(dttTTOrdOrig2.Rows(nRec2).Item("ttn_misura1")) And NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")) = NTSCDec(dttTTOrdOrig2.Rows(nRec2).Item("ttn_misura2")) And NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")) = NTSCDec(dttTTOrdOrig2.Rows(nRec2).Item("ttn_misura3")) And bConsideraMisureNeiRaggrupp Or bConsideraMisureNeiRaggrupp = False) And
                                    (NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")) = NTSCStr(dttTTOrdOrig2.Rows(nRec2).Item("ttn_codpadref")) And bUsaFiltroPadre Or bUsaFiltroPadre = False Or nLLCProcessato = 9999) And
                                    NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_magroot")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_magroot")) And
                                    (NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_taskid")) And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 Or NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) <> 0)) Then
                                Exit Do
                            End If

                            ' With bNonRaggSeSubCommDiv, job-managed rows also need the same
                            ' ttn_commecaord and ttn_subcommeord; when the option is off or
                            ' ar_gescomm is N this test always passes.
                            If Not (NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")) = NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_commecaord")) And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeord")) = NTSCStr(dttTTOrdOrig2.Rows(nRec2).Item("ttn_subcommeord")) And NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) <> "N" And bNonRaggSeSubCommDiv Or
                                    bNonRaggSeSubCommDiv = False Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "N") Then
                                Exit Do
                            End If

                            ' With bNonRaggSLLottoMax, articles on levels 1 to 9998 whose
                            ' LottoMassimo at nMagApp is positive are never merged. And and
                            ' AndAlso share one precedence and run left to right, so LottoMassimo
                            ' is called only when the first three conditions hold.
                            If bNonRaggSLLottoMax And nLLCProcessato > 0 And nLLCProcessato < 9999 AndAlso oCldEmrp.LottoMassimo(bEscludiArtmaga, strDittaCorrente, strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp) > 0 Then
                                Exit Do
                            End If

                            ' Rows of a different ttn_tcindtagl stay apart, because nTcRefTagl and
                            ' strTcTaglia are read only from the group's first row and are passed
                            ' to every later call for the group.
                            If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtagl")) <> NTSCInt(dttTTOrdOrig2.Rows(nRec2).Item("ttn_tcindtagl")) Then
                                Exit Do
                            End If

                            ' These accumulators hold the rows already merged. dColliRaggr sums
                            ' packages and dQtaRaggr sums quantities, and the row just processed
                            ' is added only after the loop. Example: three mergeable rows of 10,
                            ' 20 and 5 leave dQtaRaggr = 30 and dQtaDispSca = 5, which gives a
                            ' group total of 35 below.
                            dColliRaggr = dColliRaggr + dColliDispSca
                            ' Advancing jj inside the Do makes the outer For skip the merged row;
                            ' nRec2 moves with it, so it stays one row ahead.
                            dQtaRaggr = dQtaRaggr + dQtaDispSca
                            jj = jj + 1
                            If nRec2 <> dttTTOrdOrig2.Rows.Count Then nRec2 = nRec2 + 1
                            nRecElab = nRecElab + 1
                        Loop
                        dColliDispSca = dColliRaggr + dColliDispSca
                        dQtaDispSca = dQtaRaggr + dQtaDispSca

                        ' When stock falls short of the group demand and the default job has
                        ' stock, the gap is borrowed from that job up to its stock. Example:
                        ' demand 50, dEsistenza 20 and dEsistenza2 10 give dQtaPredef = min(30,
                        ' 10) = 10. Two ZZDispSca rows then move it out of lCommessaPredef (U,
                        ' negative) and into nCommOrdine (L, positive), both with progressive
                        ' -999999999.
                        If bConsideraCommessaPredef Then
                            If dEsistenza < dQtaDispSca And dEsistenza2 > 0 Then
                                dQtaPredef = ArrDbl(dQtaDispSca - dEsistenza, 3)
                                If dQtaPredef > dEsistenza2 Then dQtaPredef = dEsistenza2
                                If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, -999999999, 0, 0, 0, lCommessaPredef, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaPredef * -1, dQtaPredef * -1, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "U", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                    Return False
                                End If
                                If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, -999999999, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaPredef, dQtaPredef, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "L", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                    Return False
                                End If
                                ' With bTrattaZZAssDisp the same borrowing is mirrored in
                                ' ZZAssDisp: one entry of kind X for lCommessaPredef and one for
                                ' nCommOrdine, each carrying -999999999 in a different argument
                                ' position.
                                If bTrattaZZAssDisp Then
                                    If oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodArt, nMagApp, lCommessaPredef, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dQtaPredef, "X", 0, " ", 0, 0, 0, 0, -999999999, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, 0, 0, #12/30/1899#, 0, "N", "N", lCommessaPredef, 3, "N", strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    If oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodArt, nMagApp, nCommOrdine, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dQtaPredef, " ", 0, " ", 0, 0, 0, 0, 0, 0, #12/30/1899#, "X", 0, " ", 0, 0, -999999999, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), 0, "N", "N", nCommOrdine, 0, "N", strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                End If
                                ' Stock is raised by the whole of dEsistenza2, not by dQtaPredef,
                                ' before the reorder policy runs; in the example 20 + 10 = 30.
                                dEsistenza = ArrDbl(dEsistenza + dEsistenza2, 3)
                            End If
                        End If

                        ' ApplicaPolRiordLLC8 receives the stock and group demand at nMagApp and
                        ' returns the quantity and packages to order and the maximum lot; a
                        ' quantity of 0 skips the whole order block for this group.
                        If ApplicaPolRiordLLC8(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp, dEsistenza, dQtaDispSca, dColliDispSca, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), dQtaOrdine, dColliOrdine, dLottoMassimo, nTcRefTagl, nCommOrdine) = False Then
                            Return False
                        End If

                        If dQtaOrdine <> 0 Then
                            dQtaDaOrd = dQtaOrdine
                            dColliDaOrd = dColliOrdine
                            nMagRif = nMagApp
                            bGeneraOrdini = True
                            ' When the row has a distinct source warehouse nMagazFasiApp, the
                            ' quantity needed at nMagApp becomes a transfer from it, and only what
                            ' the source itself lacks is ordered there. Stock is read again at the
                            ' source, overwriting dEsistenza and dEsistenza2 for the second policy
                            ' call.
                            If nMagazFasiApp > 0 And nMagazFasiApp <> nMagApp Then
                                If Not LeggiEsistenza8(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), nCommOrdine, NTSCInt(IIf(nckGestAnt = 1, dttTTOrdOrig.Rows(jj).Item("ar_ggant"), 0)), dEsistenza2, nTcRefTagl, dEsistenza, NTSCStr(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_perragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_perragg"), dttTTOrdOrig.Rows(jj).Item("am_perragg"))), NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_ggragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_ggragg"), dttTTOrdOrig.Rows(jj).Item("am_ggragg")))) Then
                                    Return False
                                End If
                                ' nContoMag is the tb_magconto of the destination nMagApp, 0 when
                                ' that warehouse is missing from dttTabMaga; it is written on the
                                ' transfer rows and on the order-list line.
                                nContoMag = 0
                                rowTabMaga = dttTabMaga.Select("tb_codmaga = " & nMagApp)
                                If rowTabMaga.Length <> 0 Then nContoMag = NTSCInt(rowTabMaga(0).Item("tb_magconto"))
                                rowTabMaga = Nothing
                                If NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "S" Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "O" Then
                                    nCommOrdine2 = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord"))
                                Else
                                    nCommOrdine2 = 0
                                End If

                                ' With a taglia reference, CreaNetFabSecLowLevelCode8_5_1_1 is
                                ' queried with article, phase, date, both warehouses, job, units,
                                ' measures, subjob and the two grouping options; the ol_progr of
                                ' its first row, if any, is reused so the quantity is added to
                                ' that line. Without a taglia reference a new line is always
                                ' written.
                                nProgrOLComm = 0
                                If nTcRefTagl <> 0 Then
                                    If oCldEmrp.CreaNetFabSecLowLevelCode8_5_1_1(strDittaCorrente, lIIOrlist, strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), ConvDataOrdlist(NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons"))), nMagazFasiApp, nMagApp, nCommOrdine2, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(IIf(nCommOrdine2 = 0, " ", dttTTOrdOrig.Rows(jj).Item("ttn_subcommeca"))), bConsideraMisureNeiRaggrupp, bNonRaggSeSubCommDiv, dttTemp) = False Then
                                        Return False
                                    End If
                                    If dttTemp.Rows.Count <> 0 Then nProgrOLComm = NTSCInt(dttTemp.Rows(0).Item("ol_progr"))
                                    dttTemp.Clear()
                                    dttTemp.Dispose()
                                End If
                                ' A new transfer writes a negative U row at the source and a
                                ' positive L row at nMagApp, both numbered lContaOrList + 1, which
                                ' becomes the progressive of the TTOrlist line of type X from
                                ' nMagazFasiApp to nMagApp written next. Example: lContaOrList 4
                                ' gives rows and line numbered 5.
                                If nProgrOLComm = 0 Then
                                    If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, lContaOrList + 1, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine * -1, dQtaOrdine * -1, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "U", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, lContaOrList + 1, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine, dQtaOrdine, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "L", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    lContaOrList = lContaOrList + 1
                                    If oCldEmrp.InsertTTOrlist(strDittaCorrente, lIIOrlist, lContaOrList, "X", nContoMag, strCodArt, nMagazFasiApp, nMagApp, 0, ConvDataOrdlist(NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons"))), ConvDataOrdlist(NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datord"))), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dColliOrdine, dQtaOrdine, nCommOrdine2, NTSCStr(IIf(nCommOrdine2 = 0, " ", dttTTOrdOrig.Rows(jj).Item("ttn_subcommeca"))), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), 0, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), 0, "S", "", " ", 0) = False Then
                                        Return False
                                    End If
                                    ' The TC line for the taglia is written only when nTcRefTagl
                                    ' is not 0, under the same progressive as the order-list line.
                                    If nTcRefTagl <> 0 Then
                                        If oCldEmrp.InsertTTOrlistTC(nTcRefTagl, strDittaCorrente, lIIOrlisttc, lContaOrList, dQtaOrdine) = False Then
                                            Return False
                                        End If
                                    End If
                                    nProgrOL = lContaOrList
                                Else
                                    ' A reused transfer adds dQtaOrdine to the existing U row, as
                                    ' a negative amount, and to the L row of progressive
                                    ' nProgrOLComm for this taglia, inserting either row when it
                                    ' is missing; the TTOrlist line and its TC line then get the
                                    ' same quantity.
                                    If oCldEmrp.LeggiProgrZZDispsca(strDittaCorrente, "('U')", nProgrOLComm, nTcRefTagl, dttProgrZZ) = False Then
                                        Return False
                                    End If
                                    If dttProgrZZ.Rows.Count = 0 Then
                                        If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, nProgrOLComm, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine * -1, dQtaOrdine * -1, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "U", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                            Return False
                                        End If
                                    Else
                                        If oCldEmrp.AddQuantZZDispSca(strDittaCorrente, NTSCInt(dttProgrZZ.Rows(0).Item("ttd_progr")), dQtaOrdine * -1, dQtaOrdine * -1) = False Then
                                            Return False
                                        End If
                                    End If
                                    dttProgrZZ.Clear()
                                    dttProgrZZ.Dispose()
                                    If oCldEmrp.LeggiProgrZZDispsca(strDittaCorrente, "('L')", nProgrOLComm, nTcRefTagl, dttProgrZZ) = False Then
                                        Return False
                                    End If
                                    If dttProgrZZ.Rows.Count = 0 Then
                                        If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, nProgrOLComm, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine, dQtaOrdine, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "L", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                            Return False
                                        End If
                                    Else
                                        If oCldEmrp.AddQuantZZDispSca(strDittaCorrente, NTSCInt(dttProgrZZ.Rows(0).Item("ttd_progr")), dQtaOrdine, dQtaOrdine) = False Then
                                            Return False
                                        End If
                                    End If
                                    dttProgrZZ.Clear()
                                    dttProgrZZ.Dispose()
                                    If oCldEmrp.AddQuantTTOrlist(strDittaCorrente, lIIOrlist, nProgrOLComm, dQtaOrdine, dQtaOrdine) = False Then
                                        Return False
                                    End If
                                    If oCldEmrp.AddQuantTTOrlistTC(nTcRefTagl, strDittaCorrente, lIIOrlisttc, nProgrOLComm, dQtaOrdine) = False Then
                                        Return False
                                    End If
                                    nProgrOL = nProgrOLComm
                                End If

                                ' With bTrattaZZAssDisp the transfer is recorded as an X entry at
                                ' nMagApp under progressive nProgrOL, and availability for the
                                ' same quantity is assigned at the source warehouse; the
                                ' unassigned part is returned in dQtaNonAss2.
                                If bTrattaZZAssDisp Then
                                    If oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodArt, nMagApp, nCommOrdine, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dQtaOrdine, " ", 0, " ", 0, 0, 0, 0, 0, 0, #12/30/1899#, "X", 0, " ", 0, 0, 0, nProgrOL, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), 0, "N", "N", nCommOrdine2, 0, "N", strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    If AssegnaDisponibilita(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), nCommOrdine, nCommOrdine2, dQtaOrdine, NTSCInt(IIf(nckGestAnt = 1, dttTTOrdOrig.Rows(jj).Item("ar_ggant"), 0)), "X", 0, " ", 0, 0, 0, 0, 0, nProgrOL, 0, 0, "N", dQtaNonAss2, nTcRefTagl, strTcTaglia, False, NTSCStr(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_perragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_perragg"), dttTTOrdOrig.Rows(jj).Item("am_perragg"))), NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_ggragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_ggragg"), dttTTOrdOrig.Rows(jj).Item("am_ggragg")))) = False Then
                                        Return False
                                    End If
                                End If

                                ' A second default-job borrowing runs at the source warehouse
                                ' against the transfer quantity dQtaOrdine and the stock just read
                                ' there, with the same arithmetic and rows as the first one.
                                If bConsideraCommessaPredef Then
                                    If dEsistenza < dQtaOrdine And dEsistenza2 > 0 Then
                                        dQtaPredef = ArrDbl(dQtaOrdine - dEsistenza, 3)
                                        If dQtaPredef > dEsistenza2 Then dQtaPredef = dEsistenza2
                                        If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, -999999999, 0, 0, 0, lCommessaPredef, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaPredef * -1, dQtaPredef * -1, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "U", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                            Return False
                                        End If
                                        If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, -999999999, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaPredef, dQtaPredef, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "L", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                            Return False
                                        End If
                                        If bTrattaZZAssDisp Then
                                            If oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodArt, nMagazFasiApp, lCommessaPredef, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dQtaPredef, "X", 0, " ", 0, 0, 0, 0, -999999999, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, 0, 0, #12/30/1899#, 0, "N", "N", lCommessaPredef, 3, "N", strTcTaglia, nTcRefTagl) = False Then
                                                Return False
                                            End If
                                            If oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodArt, nMagazFasiApp, nCommOrdine, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dQtaPredef, " ", 0, " ", 0, 0, 0, 0, 0, 0, #12/30/1899#, "X", 0, " ", 0, 0, -999999999, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), 0, "N", "N", nCommOrdine, 0, "N", strTcTaglia, nTcRefTagl) = False Then
                                                Return False
                                            End If
                                        End If
                                        dEsistenza = ArrDbl(dEsistenza + dEsistenza2, 3)
                                    End If
                                End If

                                ' The second policy call uses the source warehouse and the
                                ' transfer quantity as demand. A result of 0 cancels order
                                ' generation; otherwise dQtaOrdine2 is ordered for nMagazFasiApp
                                ' and dQtaOrdine is reset to 0.
                                If ApplicaPolRiordLLC8(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagazFasiApp, dEsistenza, dQtaOrdine, dColliOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), dQtaOrdine2, dColliOrdine2, dLottoMassimo, nTcRefTagl, nCommOrdine) = False Then
                                    Return False
                                End If
                                If dQtaOrdine2 = 0 Then
                                    bGeneraOrdini = False
                                Else
                                    dQtaDaOrd = dQtaOrdine2
                                    dColliDaOrd = dColliOrdine2
                                    nMagRif = nMagazFasiApp
                                    dQtaOrdine = 0
                                    dColliOrdine = 0
                                End If
                            End If

                            ' The order is split into lots when dLottoMassimo is positive and the
                            ' quantity exceeds it. Example: 250 with a maximum of 100 gives lots
                            ' of 100, 100 and 50, and bSpezzato stays True for all three; with
                            ' dLottoMassimo 0 the loop runs once with the full quantity.
                            If bGeneraOrdini Then
                                bUltimoLotto = True
                                dQtaLotto = dQtaDaOrd
                                dColliLotto = dColliDaOrd
                                dQtaResidua = dQtaDaOrd
                                dColliResidua = dColliDaOrd
                                bSpezzato = False
                                If dLottoMassimo > 0 Then
                                    If dQtaResidua > dLottoMassimo Then bSpezzato = True
                                End If
                                Do
                                    If dLottoMassimo > 0 Then
                                        If dQtaResidua > dLottoMassimo Then
                                            dQtaLotto = dLottoMassimo
                                            strErroreConvQuantUM = ""
                                            ' ConvQuantUM recomputes the packages of the lot and
                                            ' of the remainder from the quantity; a conversion
                                            ' failure is only shown through a remote event and the
                                            ' split goes on.
                                            If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaLotto, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), dColliLotto, strErroreConvQuantUM, 3, ".", ".", -1, ".", -1, ".", ".") Then
                                                If strErroreConvQuantUM <> "" Then
                                                    ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                                                End If
                                            End If
                                            dQtaResidua = ArrDbl(dQtaResidua - dQtaLotto, 3)
                                            strErroreConvQuantUM = ""
                                            If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaResidua, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), dColliResidua, strErroreConvQuantUM, 3, ".", ".", -1, ".", -1, ".", ".") Then
                                                If strErroreConvQuantUM <> "" Then
                                                    ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                                                End If
                                            End If
                                            ' bUltimoLotto False repeats the loop; the pass where
                                            ' the remainder no longer exceeds the maximum takes it
                                            ' whole and ends the loop.
                                            bUltimoLotto = False
                                        Else
                                            dQtaLotto = dQtaResidua
                                            dColliLotto = dColliResidua
                                            bUltimoLotto = True
                                        End If
                                    End If

                                    ' Level 9999, rows with ttn_interralb S, and every row when
                                    ' bSoloMrpCommerciale is set go to TrattaMp5 with warehouse
                                    ' nMagRif and blank document references below level 0; its
                                    ' result is not checked. Every other row goes to Trattadb one
                                    ' level deeper, ttn_liv + 1, and a False from it ends the
                                    ' step.
                                    If nLLCProcessato = 9999 Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_interralb")) = "S" Or bSoloMrpCommerciale Then
                                        TrattaMp5(strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")), nMagRif,
                                                  NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_tipork"), " ")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_anno"), 0)), NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_serie"), " ")),
                                                  NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_numord"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_riga"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)),
                                                  NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrlp"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrpv"), 0)),
                                                  NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dColliLotto, dQtaLotto,
                                                  NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeord")), 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")),
                                                  dDataApp, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), bSpezzato, nTcRefTagl, strTcTaglia, "")
                                    Else
                                        nFaseLiv = nFasLiv
                                        ' Trattadb receives the row's own warehouses and
                                        ' nMagazFasi, not nMagRif, the delivery date ttn_datcons
                                        ' and order date ttn_datord, and ttn_fase2 on level 0 or
                                        ' ttn_progrfb below it.
                                        If Not Trattadb(strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_magroot")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codmaga")), nMagazFasi, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_CodMagaPadr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")),
                                                        NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")),
                                                        dColliLotto, dQtaLotto, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) + 1, nMaxLiv, nFaseLiv, 2, -1,
                                                        NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tiporoot")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipopadr")), True, 5, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_anno")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_serie")),
                                                        NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_riga")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeord")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_proven")),
                                                        NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_rigaprogr")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_fase2"), dttTTOrdOrig.Rows(jj).Item("ttn_progrfb"))), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_fase1")), #12/30/1899#,
                                                        NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_gesvarroot")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_gesvarpadr")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_interralb")), 0, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_ordmax")), False, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), bSpezzato,
                                                        NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gesfasi")) = "S", NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gesfasi")) = "S", dttTTOrdOrig.Rows(jj).Item("ttn_faseterz"), 0)),
                                                        NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tctagliapf")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tctagliap")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtaglpf")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtaglp")), strCodvarPadreF, strCodvarPadre) Then
                                            Return False
                                        End If
                                    End If
                                Loop While Not bUltimoLotto
                            End If
                        End If

                        ' AssegnaDisponibilitaFabbNonAss runs once per group, after any orders,
                        ' with the phase and grouping values of the last merged row; its result is
                        ' not checked.
                        If bTrattaZZAssDisp Then
                            AssegnaDisponibilitaFabbNonAss(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), NTSCInt(IIf(nckGestAnt = 1, dttTTOrdOrig.Rows(jj).Item("ar_ggant"), 0)), nTcRefTagl, strTcTaglia, NTSCStr(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_perragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_perragg"), dttTTOrdOrig.Rows(jj).Item("am_perragg"))), NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("am_ggragg")) = "", dttTTOrdOrig.Rows(jj).Item("ar_ggragg"), dttTTOrdOrig.Rows(jj).Item("am_ggragg"))))
                        End If
                        ' Keeps nRec2 one ahead of jj for the next iteration of the For.
                        If nRec2 <> dttTTOrdOrig2.Rows.Count Then nRec2 = nRec2 + 1
                    Next

                    ' dttTTOrdOrig2 is filled only when rows were loaded, so it is cleared only in
                    ' that case.
                    If dttTTOrdOrig.Rows.Count > 0 Then
                        dttTTOrdOrig2.Clear()
                        dttTTOrdOrig2.Dispose()
                    End If

                    dttTTOrdOrig.Clear()
                    dttTTOrdOrig.Dispose()

                    ' This is the ROP pass for ttn_totgg = 1 rows. Rows are taken one by one, with
                    ' no grouping, no taglia (nTcRefTagl is 0, so no TC lines) and no default-job
                    ' borrowing. Only rows without any document reference read stock through
                    ' LeggiEsistenza8ROP, go through the reorder policy, and get a transfer or an
                    ' order when the policy gives a quantity other than 0.
                    If bNuovaGestROP Then
                        ' The ROP pass reloads the level's rows with ttn_totgg 1 into the same
                        ' table emptied just above.
                        strSqlAddict = " AND ttn_totgg = 1"
                        If oCldEmrp.CreaNetFabSecLowLevelCode8_5_1(strDittaCorrente, nLLCProcessato, strSqlAddict, dttTTOrdOrig) = False Then
                            Return False
                        End If
                        For jj = 0 To dttTTOrdOrig.Rows.Count - 1
                            nRecElab = nRecElab + 1
                            strCodArt = NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codart"))
                            nTcRefTagl = 0
                            strTcTaglia = " "
                            nMagazFasi = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_ultmaga"))
                            If nLLCProcessato < 9999 And nMagazFasi = -1 Then nMagazFasi = 0
                            nMagApp = NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")) < 1, dttTTOrdOrig.Rows(jj).Item("ttn_CodMagaPadr"), dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")))
                            If nMagazFasi = 0 Then
                                nMagazFasiApp = 0
                            Else
                                nMagazFasiApp = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codmaga"))
                            End If
                            If nMagApp = nMagazFasiApp Then nMagazFasiApp = 0
                            If NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "S" Then
                                nCommOrdine = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord"))
                            Else
                                nCommOrdine = 0
                            End If
                            If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0 Then
                                ' Stock is read only for bare rows; a referenced row keeps
                                ' whatever dEsistenza held before, but it never reaches the
                                ' reorder policy.
                                dEsistenza = oCldEmrp.LeggiEsistenza8ROP(strDittaCorrente, strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp, nCommOrdine)
                            End If
                            If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0 Then
                                bRec = True
                            Else
                                bRec = False
                            End If

                            nMagazFasi = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_ultmaga"))
                            If nLLCProcessato < 9999 And nMagazFasi = -1 Then nMagazFasi = 0

                            ' As in the main pass, a referenced row writes a negative ZZDispSca
                            ' movement and adds its quantity, while a bare row writes nothing.
                            If bRec Then
                                dQtaDispSca = 0
                                dColliDispSca = 0
                            Else
                                If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_anno")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_serie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_riga")),
                                                            NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")), 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")),
                                                            NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")) * -1, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant")) * -1, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeca")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")),
                                                            NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, "S", "T")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_descr1")), "", 0, 0, 0, "", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), 0, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                    Return False
                                End If
                                dQtaDispSca = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant"))
                                dColliDispSca = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_colli"))
                            End If

                            ' A referenced row skips the policy and takes its own quantity, yet
                            ' the next check still stops it from ordering. A bare row calls the
                            ' policy with a demand of 0, so any quantity it returns comes from the
                            ' stock figure and the article's policy, not from the row.
                            If Not (NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0) Then
                                dQtaOrdine = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_quant"))
                                dColliOrdine = NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_colli"))
                            Else
                                If ApplicaPolRiordLLC8(strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), nMagApp, dEsistenza, dQtaDispSca, dColliDispSca, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), dQtaOrdine, dColliOrdine, dLottoMassimo, nTcRefTagl, nCommOrdine) = False Then
                                    Return False
                                End If
                            End If

                            If NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrol")) = 0 And NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")) = 0 And dQtaOrdine <> 0 Then
                                dQtaDaOrd = dQtaOrdine
                                dColliDaOrd = dColliOrdine
                                nMagRif = nMagApp
                                ' The ROP transfer searches no existing line, writes no TC line
                                ' and no ZZAssDisp entry, and gives the source warehouse no order
                                ' of its own.
                                If nMagazFasiApp > 0 And nMagazFasiApp <> nMagApp Then
                                    nContoMag = 0
                                    rowTabMaga = dttTabMaga.Select("tb_codmaga = " & nMagApp)
                                    If rowTabMaga.Length <> 0 Then nContoMag = NTSCInt(rowTabMaga(0).Item("tb_magconto"))
                                    rowTabMaga = Nothing
                                    If NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "S" Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gescomm")) = "O" Then
                                        nCommOrdine2 = NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord"))
                                    Else
                                        nCommOrdine2 = 0
                                    End If
                                    If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagazFasiApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, lContaOrList + 1, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine * -1, dQtaOrdine * -1, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "U", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    If oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodArt, nMagApp, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons")), " ", 0, " ", 0, 0, lContaOrList + 1, 0, 0, 0, nCommOrdine, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaOrdine, dQtaOrdine, " ", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), "L", "", "", 0, 0, 0, "", 0, 0, nContoMag, 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), strTcTaglia, nTcRefTagl) = False Then
                                        Return False
                                    End If
                                    lContaOrList = lContaOrList + 1
                                    If oCldEmrp.InsertTTOrlist(strDittaCorrente, lIIOrlist, lContaOrList, "X", nContoMag, strCodArt, nMagazFasiApp, nMagApp, 0, ConvDataOrdlist(NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datcons"))), ConvDataOrdlist(NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_datord"))), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dColliOrdine, dQtaOrdine, nCommOrdine2, NTSCStr(IIf(nCommOrdine2 = 0, " ", dttTTOrdOrig.Rows(jj).Item("ttn_subcommeca"))), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")), 0, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), 0, "S", "", " ", 0) = False Then
                                        Return False
                                    End If
                                Else
                                    ' Lots are split exactly as in the main pass, using the
                                    ' maximum lot returned by this row's policy call.
                                    bUltimoLotto = True
                                    dQtaLotto = dQtaDaOrd
                                    dColliLotto = dColliDaOrd
                                    dQtaResidua = dQtaDaOrd
                                    dColliResidua = dColliDaOrd
                                    bSpezzato = False
                                    If dLottoMassimo > 0 Then
                                        If dQtaResidua > dLottoMassimo Then bSpezzato = True
                                    End If
                                    Do
                                        If dLottoMassimo > 0 Then
                                            If dQtaResidua > dLottoMassimo Then
                                                dQtaLotto = dLottoMassimo
                                                strErroreConvQuantUM = ""
                                                If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaLotto, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), dColliLotto, strErroreConvQuantUM, 3, ".", ".", -1, ".", -1, ".", ".") Then
                                                    If strErroreConvQuantUM <> "" Then
                                                        ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                                                    End If
                                                End If
                                                dQtaResidua = ArrDbl(dQtaResidua - dQtaLotto, 3)
                                                strErroreConvQuantUM = ""
                                                If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dQtaResidua, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), dColliResidua, strErroreConvQuantUM, 3, ".", ".", -1, ".", -1, ".", ".") Then
                                                    If strErroreConvQuantUM <> "" Then
                                                        ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                                                    End If
                                                End If
                                                bUltimoLotto = False
                                            Else
                                                dQtaLotto = dQtaResidua
                                                dColliLotto = dColliResidua
                                                bUltimoLotto = True
                                            End If
                                        End If

                                        ' Dates run forward from dtDataElab. Example: ar_rrfence
                                        ' 3, ar_fcorrlt 0.05 and a lot of 100 give a delivery 3 +
                                        ' Int(5) = 8 days after it; with bNonConsideraTempi both
                                        ' dates are dtDataElab.
                                        If bNonConsideraTempi Then
                                            dDataInizio = dtDataElab
                                            dDataCons = dtDataElab
                                        Else
                                            dDataInizio = dtDataElab
                                            dDataCons = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", NTSCInt(dttTTOrdOrig.Rows(jj).Item("ar_rrfence")) + Int(NTSCDec(dttTTOrdOrig.Rows(jj).Item("ar_fcorrlt")) * dQtaLotto), dDataInizio, 0, 0)
                                        End If

                                        If nLLCProcessato = 9999 Or NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_interralb")) = "S" Or bSoloMrpCommerciale Then
                                            TrattaMp5(strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")), nMagRif,
                                                      NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_tipork"), " ")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_anno"), 0)), NTSCStr(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_serie"), " ")),
                                                      NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_numord"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_riga"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrol"), 0)),
                                                      NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrlp"), 0)), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_progrpv"), 0)),
                                                      NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), 0, dDataCons, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")), dColliLotto, dQtaLotto,
                                                      NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeord")), 0, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progr")),
                                                      dDataInizio, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), bSpezzato, nTcRefTagl, strTcTaglia, "")
                                        Else
                                            nFaseLiv = nFasLiv
                                            ' On the Trattadb path, a phase-managed article with
                                            ' times considered takes af_rrfence and af_fcorrlt
                                            ' from the phase returned by TrattaMP5_2 instead,
                                            ' keeping the article-based date when no phase row
                                            ' comes back.
                                            If NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gesfasi")) = "S" Then
                                                If Not bNonConsideraTempi Then
                                                    If oCldEmrp.TrattaMP5_2(strDittaCorrente, strCodArt, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_faseterz")), dttArtFasi) = False Then
                                                        Return False
                                                    End If
                                                    If dttArtFasi.Rows.Count <> 0 Then
                                                        dDataCons = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", NTSCInt(dttArtFasi.Rows(0).Item("af_rrfence")) + Int(NTSCDec(dttArtFasi.Rows(0).Item("af_fcorrlt")) * dQtaLotto), dDataInizio, 0, 0)
                                                    End If
                                                End If
                                            End If
                                            If Not Trattadb(strCodArt, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_codpadref")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_magroot")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codmaga")), nMagazFasi, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_CodMagaPadr")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_UltMagaPadr")),
                                                            dDataInizio, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_commecaord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_codclie")), 0, dDataCons, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_unmis")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_ump")),
                                                            dColliLotto, dQtaLotto, NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura1")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura2")), NTSCDec(dttTTOrdOrig.Rows(jj).Item("ttn_misura3")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) + 1, nMaxLiv, nFaseLiv, 2, -1,
                                                            NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tiporoot")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipopadr")), True, 5, NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tipork")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_anno")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_serie")),
                                                            NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_numord")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_riga")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrlp")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_progrpv")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_subcommeord")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_proven")),
                                                            NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_rigaprogr")), NTSCInt(IIf(NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_liv")) = 0, dttTTOrdOrig.Rows(jj).Item("ttn_fase2"), dttTTOrdOrig.Rows(jj).Item("ttn_progrfb"))), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_fase1")), #12/30/1899#,
                                                            NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_gesvarroot")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_gesvarpadr")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_interralb")), 0, 0, NTSCDate(dttTTOrdOrig.Rows(jj).Item("ttn_ordmax")), False, NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_taskid")), bSpezzato,
                                                            NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gesfasi")) = "S", NTSCInt(IIf(NTSCStr(dttTTOrdOrig.Rows(jj).Item("ar_gesfasi")) = "S", dttTTOrdOrig.Rows(jj).Item("ttn_faseterz"), 0)),
                                                            NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tctagliapf")), NTSCStr(dttTTOrdOrig.Rows(jj).Item("ttn_tctagliap")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtaglpf")), NTSCInt(dttTTOrdOrig.Rows(jj).Item("ttn_tcindtaglp")), strCodvarPadreF, strCodvarPadre) Then
                                                Return False
                                            End If
                                        End If
                                    Loop While Not bUltimoLotto
                                End If
                            End If
                        Next
                        dttTTOrdOrig.Clear()
                        dttTTOrdOrig.Dispose()
                    End If

                    ' With bNonPreassegnareArticoliCommOrdImp, the ord./imp. requirements of the
                    ' level are handled only after both netting passes.
                    If bNonPreassegnareArticoliCommOrdImp Then
                        ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366003087044765, "Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 2 livello |" & nLL & "|, fabbisogni ord./imp.)...")))
                        Me.LogWrite(Date.Now & oApp.Tr(Me, 130366003186795427, " Passo 8 di 12: nettificazione fabbisogni (5 di 5: ciclo principale, preparazione 2 livello |" & nLL & "|, fabbisogni ord./imp.)..."))
                        If Not CreaNetFabSecOrdImp2() Then
                            Return False
                        End If
                    End If
                End With
            Next

            ' All levels are done; the table of low-level codes is released.
            dttLLC.Clear()
            dttLLC.Dispose()

            ' When no order-list line was counted, the step reports that stock already covers
            ' every requirement and returns False, so the calculation stops without an error being
            ' raised.
            If lContaOrList = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366003442895089, "Tutti i fabbisogni sono già soddisfatti dalle disponibilità.")))
                Me.LogWrite(oApp.Tr(Me, 130366003543114798, "Tutti i fabbisogni sono già soddisfatti dalle disponibilità." & vbCrLf & vbCrLf & "Elaborazione MRP terminata."), True)
                Return False
            End If

            Return True

        Catch er As Exception
            ' The message is always logged first; then GestErrorCallThrow decides between
            ' rethrowing as NTSException and a remote event followed by a False return.
            Me.LogWrite(er.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

End Class
