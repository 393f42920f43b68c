Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Metadata.W3cXsd2001
Imports SytaVan.CLN__STD

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Builds the time-phased availability in 19 sub-steps, each run by the data layer. A sub-step
    ''' returning False ends the method at once with False. Later sub-steps do not run, and earlier
    ''' ones are not undone here.
    ''' </summary>
    Public Overridable Function CreaDispSca8() As Boolean

        Dim dstDisp As New DataTable
        Dim i As Integer
        Dim row As DataRow
        Dim rowDisp As DataRow
        Dim strChiave As String

        Try
            ''PASSO 3/19:CANCELLAZIONE TEMPORANEI-------------------------------------------------------
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365909549573705, "Passo 3 di 12: creazione disponibilità scadenziata (1 di 19: cancellazione temporanei)...")))
            ' The label and log entry are written before each sub-step, so after a failure the
            ' last entry names the sub-step that was running. Sub-step 1 always runs, before any
            ' availability is added.
            Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365909675041652, " Passo 3 di 12: creazione disponibilità scadenziata (1 di 19: cancellazione temporanei)..."), False)
            'CREA MESSAGGIO ANTE ESECUZIONE PASSO
            If Not oCldEmrp.CreaDispSca8_1(strDittaCorrente) Then Return False
            'INTRODUCE DISPONIBILITA DI PARTENZA (CON CONSIDERA='S','M',1)
            'INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELL'ESISTENZA DA STATISTICO AL PER. RIFERIMENTO DISP.
            If nchkConsidera(ESSL) = 1 Or nchkConsidera(ESPF) = 1 Or nchkConsidera(ESMP) = 1 Then
                ' Sub-steps 2 to 4 share the same test on indexes ESSL, ESPF and ESMP, so the three of them
                ' run together or not at all.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365909813634515, "Passo 3 di 12: creazione disponibilità scadenziata (2 di 19: riporto esistenza attuale)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365909964102302, " Passo 3 di 12: creazione disponibilità scadenziata (2 di 19: riporto esistenza attuale)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_2(strDittaCorrente, bTCP, strDatelab, nchkPrenotDisp, nchkConsidera) Then Return False
            End If
            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELL'ESISTENZA DA STATISTICO AL PER. RIFERIMENTO DISP.-ART. A COMM.
            If nchkConsidera(ESSL) = 1 Or nchkConsidera(ESPF) = 1 Or nchkConsidera(ESMP) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365910115507583, "Passo 3 di 12: creazione disponibilità scadenziata (3 di 19: riporto esistenza attuale, articoli a commessa)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365910257381675, " Passo 3 di 12: creazione disponibilità scadenziata (3 di 19: riporto esistenza attuale, articoli a commessa)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_3(strDittaCorrente, bTCP, strDatelab, nchkPrenotDisp, nchkConsidera) Then Return False
            End If
            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELL'ESISTENZA DA STATISTICO AL PER. RIFERIMENTO DISP.-ART A FASI
            'Se nella elaborazione è selezionata la riduzione delle case MRP per le disponibilità prenotate allora
            'in caso di inizializzazione da statistico al per. disponibilità tutta la disp.da statistico non viene riportata se pre-nota
            If nchkConsidera(ESSL) = 1 Or nchkConsidera(ESPF) = 1 Or nchkConsidera(ESMP) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365910398318273, "Passo 3 di 12: creazione disponibilità scadenziata (4 di 19: riporto esistenza attuale, articoli a fase)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365910523942469, " Passo 3 di 12: creazione disponibilità scadenziata (4 di 19: riporto esistenza attuale, articoli a fase)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_4(strDittaCorrente, bTCP, strDatelab, nchkPrenotDisp, nchkConsidera) Then Return False
            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DEGLI ORDINI ODP E ODL NEGLI STATI A QUELLI SELEZIONATI IN ELAB.
            If nchkConsidera(OLSLPF) = 1 And (nchkOrdslpf(CONFERMATI) = 1 Or nchkOrdslpf(PIANIFICATI) = 1) Then
                ' VB And/Or do not short-circuit, so nchkOrdslpf is indexed even when
                ' nchkConsidera(OLSLPF) is 0. The same holds for the state arrays in sub-steps 6, 8, 9,
                ' 10 and 11, so each of them must exist whatever its flag is.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365910662847830, "Passo 3 di 12: creazione disponibilità scadenziata (5 di 19: riporto ordini di produzione)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365910795659480, " Passo 3 di 12: creazione disponibilità scadenziata (5 di 19: riporto ordini di produzione)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_5(strDittaCorrente, bTCP, nchkPrenotDisp, nchkOrdslpf, bOPSel, strSQLWHEREOP) Then Return False

            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DEGLI ORDINI ORDINI MP NEGLI STATI A QUELLI SELEZIONAT. 
            If nchkConsidera(OFMP) = 1 And (nchkOrdmp(CONFERMATI) = 1 Or nchkOrdmp(PIANIFICATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365910950970986, "Passo 3 di 12: creazione disponibilità scadenziata (6 di 19: riporto ordini a fornitore)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365911081907648, " Passo 3 di 12: creazione disponibilità scadenziata (6 di 19: riporto ordini a fornitore)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_6(strDittaCorrente, bTCP, nchkPrenotDisp, nchkOrdmp) Then Return False
            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SU ORDINI MP TOTALMENTE APERTI (no evasi e no parzialmente evasi)
            If nchkConsidera(OFMPAP) = 1 Then
                ' Sub-step 7 depends on index OFMPAP alone and has no state array, unlike sub-steps 5
                ' and 6.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365911230656696, "Passo 3 di 12: creazione disponibilità scadenziata (7 di 19: riporto ordini a fornitore aperti)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365911617997967, " Passo 3 di 12: creazione disponibilità scadenziata (7 di 19: riporto ordini a fornitore aperti)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_7(strDittaCorrente, bTCP, nchkPrenotDisp) Then Return False
            End If
            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DEGLI IMPEGNI DI TRASFERIMENTO
            If nchkConsidera(OTRASF) = 1 And (nchkImptra(CONFERMATI) = 1 Or nchkImptra(PIANIFICATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365911800028052, "Passo 3 di 12: creazione disponibilità scadenziata (8 di 19: riporto impegni di trasferimento - carichi)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365911940027156, " Passo 3 di 12: creazione disponibilità scadenziata (8 di 19: riporto impegni di trasferimento - carichi)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_8(strDittaCorrente, bTCP, nchkImptra) Then Return False
            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELLE PROP.ORDINE PRODUZIONE
            If nchkConsidera(POLSLPF) = 1 And (nchkPropslpf(CONFERMATI) = 1 Or nchkPropslpf(GENERATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365912085182477, "Passo 3 di 12: creazione disponibilità scadenziata (9 di 19: riporto proposte ordini di produzione)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365912190338054, " Passo 3 di 12: creazione disponibilità scadenziata (9 di 19: riporto proposte ordini di produzione)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_9(strDittaCorrente, bTCP, nchkPropslpf) Then Return False
            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELLE PROP.ORDINI MP NEGLI STATI A QUELLI SELEZIONAT. 
            If nchkConsidera(POFMP) = 1 And (nchkPropmp(CONFERMATI) = 1 Or nchkPropmp(GENERATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365912328930917, "Passo 3 di 12: creazione disponibilità scadenziata (10 di 19: riporto proposte ordini a fornitore)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365912425961546, " Passo 3 di 12: creazione disponibilità scadenziata (10 di 19: riporto proposte ordini a fornitore)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_10(strDittaCorrente, bTCP, nchkPropmp) Then Return False
            End If

            ''INTRODUCE DISPONIBILITA CALCOLATE SULLA BASE DELLE PROP.IMP.TRASF.
            If nchkConsidera(PTRASF) = 1 And (nchkProptra(CONFERMATI) = 1 Or nchkProptra(GENERATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365912532210866, "Passo 3 di 12: creazione disponibilità scadenziata (11 di 19: riporto proposte impegni di trasferimento - carichi)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365912634866459, " Passo 3 di 12: creazione disponibilità scadenziata (11 di 19: riporto proposte impegni di trasferimento - carichi)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_11(strDittaCorrente, bTCP, nchkProptra) Then Return False
            End If

            ''ALLINEAMENTO MAGAZZINI ASSIMILATI
            If bConsMagAss Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365912802677885, "Passo 3 di 12: creazione disponibilità scadenziata (12 di 19: allineamento magazzini assimilati)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365912983301729, " Passo 3 di 12: creazione disponibilità scadenziata (12 di 19: allineamento magazzini assimilati)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_12(strDittaCorrente) Then Return False
            End If

            ' Sub-steps 13, 14, 17 and 19 run on every call, whatever options are set.
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365913112675901, "Passo 3 di 12: creazione disponibilità scadenziata (13 di 19: allineamento articoli gestiti a commessa/fasi)...")))
            Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365913259862459, " Passo 3 di 12: creazione disponibilità scadenziata (13 di 19: allineamento articoli gestiti a commessa/fasi)..."), False)
            'CREA MESSAGGIO ANTE ESECUZIONE PASSO
            If Not oCldEmrp.CreaDispSca8_13(strDittaCorrente, bModLEX) Then Return False

            ''RETTIFICA DATE DI CONSEGNA PER ORDINI
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365913410642744, "Passo 3 di 12: creazione disponibilità scadenziata (14 di 19: rettifica date di consegna)...")))
            ' Delivery dates are corrected before sub-steps 15 and 16, which build their grouping
            ' keys from ttd_datcons.
            Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365913550641848, " Passo 3 di 12: creazione disponibilità scadenziata (14 di 19: rettifica date di consegna)..."), False)
            'CREA MESSAGGIO ANTE ESECUZIONE PASSO
            If Not oCldEmrp.CreaDispSca8_14(strDittaCorrente, strDatadisp, strDatelab, bNonConsidDataOrdiniROP, nchkNonconsdatord, nchkNonconsDatImp) Then Return False

            ''se prevista l'elaborazione dei raggruppamenti
            If bRaggArtico Then

                ' The grouping keys of sub-steps 15 and 16 are computed only when bRaggArtico is
                ' set.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365913746734343, "Passo 3 di 12: creazione disponibilità scadenziata (15 di 19: normalizzazione date di consegna per raggruppamenti)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365913912045785, " Passo 3 di 12: creazione disponibilità scadenziata (15 di 19: normalizzazione date di consegna per raggruppamenti)..."), False)
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                If Not oCldEmrp.CreaDispSca8_15(strDittaCorrente, dstDisp) Then Return False
                If dstDisp.Rows.Count > 0 Then
                    For i = 0 To dstDisp.Rows.Count - 1
                        row = dstDisp.Rows(i)
                        ' Period and days fall back from the am_ columns to the ar_ columns
                        ' separately. For example, with am_perragg set and am_ggragg empty, the
                        ' period comes from am_perragg and the days from ar_ggragg: 7 if ar_ggragg
                        ' is 7. The phase argument is 0 here, while sub-step 16 passes
                        ' ttd_faseterz.
                        strChiave = NTSCStr(RaggDate(bRaggShift, NTSCDate(row("ttd_datcons")), _
                                             NTSCStr(IIf(NTSCStr(row("am_perragg")) = "", row("ar_perragg"), row("am_perragg"))), _
                                             NTSCInt(IIf(NTSCStr(row("am_ggragg")) = "", row("ar_ggragg"), row("am_ggragg"))), False, NTSCStr(row("ttd_codart")), _
                                             0, NTSCInt(row("ttd_codmaga")), 1))

                        ' Both raw period columns are passed along with the key, and the row is
                        ' identified by ttd_progr. A False result stops the loop partway, so the
                        ' rows before it have already been handled.
                        If Not oCldEmrp.CreaDispSca8_15_1(strDittaCorrente, NTSCStr(row("am_perragg")), _
                                                          NTSCStr(row("ar_perragg")), strChiave, NTSCInt(row("ttd_progr"))) Then Return False

                    Next
                End If
                ' The table is emptied before it is handed to sub-step 16, so that step starts
                ' without the rows of sub-step 15.
                dstDisp.Clear()
                dstDisp.Dispose()

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365914378292801, "Passo 3 di 12: creazione disponibilità scadenziata (16 di 19: normalizzazione date di consegna per raggruppamenti: articoli a fasi)...")))
                'CREA MESSAGGIO ANTE ESECUZIONE PASSO
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365914535791793, " Passo 3 di 12: creazione disponibilità scadenziata (16 di 19: normalizzazione date di consegna per raggruppamenti: articoli a fasi)..."), False)
                If Not oCldEmrp.CreaDispSca8_16(strDittaCorrente, dstDisp) Then Return False
                If dstDisp.Rows.Count > 0 Then
                    For i = 0 To dstDisp.Rows.Count - 1
                        rowDisp = dstDisp.Rows(i)
                        strChiave = NTSCStr(RaggDate(bRaggShift, NTSCDate(rowDisp("ttd_datcons")), _
                                             NTSCStr(IIf(NTSCStr(rowDisp("am_perragg")) = "", rowDisp("ar_perragg"), rowDisp("am_perragg"))), _
                                             NTSCInt(IIf(NTSCStr(rowDisp("am_ggragg")) = "", rowDisp("ar_ggragg"), rowDisp("am_ggragg"))), False, _
                                             NTSCStr(rowDisp("ttd_codart")), NTSCInt(rowDisp("ttd_faseterz")), _
                                             NTSCInt(rowDisp("ttd_codmaga")), 1))

                        ' Sub-step 16 reuses the update of sub-step 15. The keys differ only
                        ' through the phase passed to RaggDate.
                        If Not oCldEmrp.CreaDispSca8_15_1(strDittaCorrente, NTSCStr(rowDisp("am_perragg")), _
                                                          NTSCStr(rowDisp("ar_perragg")), strChiave, NTSCInt(rowDisp("ttd_progr"))) Then Return False

                    Next
                End If
                dstDisp.Clear()
                dstDisp.Dispose()

            End If

            ' Excluded warehouses are removed only after the alignment and grouping sub-steps, so
            ' those sub-steps still see the rows of these warehouses.
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365914798133864, "Passo 3 di 12: creazione disponibilità scadenziata (17 di 19: eliminazione disponibilità dai magazzini da non considerare in MRP)...")))
            Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365914965945290, " Passo 3 di 12: creazione disponibilità scadenziata (17 di 19: eliminazione disponibilità dai magazzini da non considerare in MRP)..."), False)
            'CREA MESSAGGIO DI ELIMINAZIONE DELLE DISPONIBILITA AI MAGAZZINI DA NON CONSIDERARE IN MRP
            If Not oCldEmrp.CreaDispSca8_17(strDittaCorrente) Then Return False

            ' Sub-step 18 runs only when bTrattaZZAssDisp is set. Sub-step 19 follows in every
            ' case.
            If bTrattaZZAssDisp Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365915160162797, "Passo 3 di 12: creazione disponibilità scadenziata (18 di 19: creazione record per assegnazione disponibilità)...")))
                Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365915355317798, " Passo 3 di 12: creazione disponibilità scadenziata (18 di 19: creazione record per assegnazione disponibilità)..."), False)
                If Not oCldEmrp.CreaDispSca8_18(strDittaCorrente) Then Return False
            End If


            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365915505004340, "Passo 3 di 12: creazione disponibilità scadenziata (19 di 19: rettifica finale)...")))
            Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365915709534281, " Passo 3 di 12: creazione disponibilità scadenziata (19 di 19: rettifica finale)..."), False)
            If Not oCldEmrp.CreaDispSca8_19(strDittaCorrente) Then Return False

            Return True

        Catch ex As Exception
            ' The message is logged before any rethrow, so it is recorded in both branches below.
            LogWrite(ex.Message, True)
            ' When GestErrorCallThrow is True, the error is rethrown as NTSException. Otherwise it
            ' is raised as an event and the function ends without a Return, giving False, the
            ' Boolean default, just as a failed sub-step does.
            If GestErrorCallThrow() Then
                Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

End Class
