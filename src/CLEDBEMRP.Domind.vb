' Builds the independent-demand data for step 4 of a 12-step planning run by calling the numbered
' CreaDomind8_n data-layer methods on oCldEmrp in a fixed order. Step 1 clears the temporary data.
' Steps 2–16 gather demand, each gated by class-level option flags. Steps 17–18 prune the gathered
' rows, and the later steps adjust dates and codes and run checks. Each step receives the current
' company in strDittaCorrente, and any step returning False makes the whole method return False at
' once. Progress goes to a UI label through ThrowRemoteEvent and to the log through LogWrite.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLS__LOG

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

#Region " Esecuzione Domanda indipendente con creazione dati  "

    ''' <summary>
    ''' Returns True only when every step that ran succeeded and at least one demand remained after
    ''' pruning. When an exception is caught and not rethrown, control falls off the end of the
    ''' function, so Visual Basic returns the default False.
    ''' </summary>
    Public Overridable Function CreaDomind8() As Boolean

        ' Starts at 0 and is passed to the gathering steps and to pruning steps 17 and 18. If it
        ' is still 0 after step 18, the method reports that there is no demand and stops.
        Dim nNumDom As Integer = 0           'numero domande
        Dim n As Integer
        ' Shared result table for steps 25, 26 and 27. Each of those steps fills it through the
        ' data layer, loops over its rows, then clears and disposes it.
        Dim dttDom As New DataTable
        ' Receives messages from steps 15, 16, 23 and 24. It is reset to empty before each of
        ' those calls, so a message from an earlier step is never logged twice.
        Dim strErr As String = ""

        Try

            ' Every step sends the same translated text twice: to the UI label through the
            ' "AGGLABEL_:" event, and to the log prefixed with Now so entries carry a timestamp.
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365916078125672, "Passo 4 di 12: creazione domanda indipendente (1 di 27: cancellazione temporaneo)...")))
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365916172500068, " Passo 4 di 12: creazione domanda indipendente (1 di 27: cancellazione temporaneo)..."), False)
            '
            'CANCELLO I DATI TEMPORANEI
            '
            If oCldEmrp.CreaDomind8_1(strDittaCorrente) = False Then
                ' Step 1 runs unconditionally and before any gathering step. If clearing the
                ' temporary data fails, nothing is gathered.
                Return False
            End If

            ' nChkDomande(IMPCLI) and nChkDomande(IMPCLIAP) are tested separately, so both customer order
            ' steps can run in the same call.
            If nChkDomande(IMPCLI) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365916314686658, "Passo 4 di 12: creazione domanda indipendente (2 di 27: riporto impegni clienti)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365916412029785, " Passo 4 di 12: creazione domanda indipendente (2 di 27: riporto impegni clienti)..."), False)
                '
                'riporto impegni clienti (ordini chiusi e aperti)
                '
                If oCldEmrp.CreaDomind8_2(strDittaCorrente, bTCP, bIncludiArtNoInventario, lCommecain, lCommecafi, nchkPrenotfabb, bImpegniSel, strSQLWHERE, nchkPrenotDisp, nNumDom) = False Then
                    Return False
                End If
            End If

            ' Open-only orders use their own selection (bICASel, strSQLWHEREICA) instead of the
            ' bImpegniSel/strSQLWHERE pair used by step 2. This step also receives bDatOrdICAElab
            ' and strDatelab.
            If nChkDomande(IMPCLIAP) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365916547341419, "Passo 4 di 12: creazione domanda indipendente (3 di 27: riporto impegni clienti aperti)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365916682809302, " Passo 4 di 12: creazione domanda indipendente (3 di 27: riporto impegni clienti aperti)..."), False)
                '
                'riporto impegni clienti solo aperti
                '
                If oCldEmrp.CreaDomind8_3(strDittaCorrente, bTCP, bIncludiArtNoInventario, lCommecain, lCommecafi, nchkPrenotfabb, bICASel, strSQLWHEREICA, nchkPrenotDisp, bDatOrdICAElab, strDatelab, nNumDom) = False Then
                    Return False
                End If
            End If

            ' Production lists are limited to the code range lDacodlpro to lAcodlpro, together
            ' with the job-order range lCommecain to lCommecafi shared by most gathering steps.
            If nChkDomande(LISTPROD) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365916823120904, "Passo 4 di 12: creazione domanda indipendente (4 di 27: riporto liste di produzione)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365916943745132, " Passo 4 di 12: creazione domanda indipendente (4 di 27: riporto liste di produzione)..."), False)
                '
                'riporto liste di produzione
                '
                If oCldEmrp.CreaDomind8_4(strDittaCorrente, bTCP, bIncludiArtNoInventario, lCommecain, lCommecafi, lDacodlpro, lAcodlpro, nNumDom) = False Then
                    Return False
                End If
            End If

            ' One flag drives three consecutive steps, 5, 6 and 7, always in that order; a failure
            ' in any of them skips the rest. Step 7 takes only the company and
            ' nMagazInternoTransitoSL, and does not receive the demand counter.
            If nChkDomande(PMTASK) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365917233899525, "Passo 4 di 12: creazione domanda indipendente (5 di 27: riporto approvvig. interni Project M. fase 1 di 3)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365917358898725, " Passo 4 di 12: creazione domanda indipendente (5 di 27: riporto approvvig. interni Project M. 1)..."), False)
                '
                'Approvvig. interni Project Manager fase 1 di 3
                '
                If oCldEmrp.CreaDomind8_5(strDittaCorrente, bIncludiArtNoInventario, lCommecain, lCommecafi, nckSoloTaskRilasciati, bSoloTaskDiPrevConfermati, nNumDom) = False Then
                    Return False
                End If

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365917504679042, "Passo 4 di 12: creazione domanda indipendente (6 di 27: riporto approvvig. interni Project M. fase 2 di 3)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365917953269921, " Passo 4 di 12: creazione domanda indipendente (6 di 27: riporto approvvig. interni Project M. 2)..."), False)
                'Approvvig. interni Project Manager fase 2
                If oCldEmrp.CreaDomind8_6(strDittaCorrente, nMagazInternoTransitoSL, bIncludiArtNoInventario, strDatelab, lCommecain, lCommecafi, nckSoloTaskRilasciati, bSoloTaskDiPrevConfermati, nNumDom) = False Then
                    Return False
                End If

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365918166237308, "Passo 4 di 12: creazione domanda indipendente (7 di 27: riporto approvvig. interni Project M. fase 3 di 3)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365918308736396, " Passo 4 di 12: creazione domanda indipendente (7 di 27: riporto approvvig. interni Project M. 3)..."), False)
                'Approvvig. interni -> appr. I.C. (fase 3 di 3)
                If oCldEmrp.CreaDomind8_7(strDittaCorrente, nMagazInternoTransitoSL) = False Then
                    Return False
                End If
            End If

            If nChkDomande(PREVVEND) = 1 Then
            End If

            ' Job-order commitments pass nchkPrenotfabb and the job-order range, but no SQL filter
            ' string.
            If nChkDomande(IMPCOMM) = 1 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365918463266657, "Passo 4 di 12: creazione domanda indipendente (8 di 27: riporto impegni di commessa)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365918591859584, " Passo 4 di 12: creazione domanda indipendente (8 di 27: riporto impegni di commessa)..."), False)
                'riporto impegni di commessa
                If oCldEmrp.CreaDomind8_8(strDittaCorrente, nchkPrenotfabb, bIncludiArtNoInventario, lCommecain, lCommecafi, nNumDom) = False Then
                    Return False
                End If
            End If

            ' The parentheses matter because And binds tighter than Or. For example, with OLSLPF
            ' off and only PIANIFICATI on, this test is False; without the parentheses it would be
            ' True. The whole nChkOrdslpf array is passed on to step 9.
            If nChkConsidera(OLSLPF) = 1 And (nChkOrdslpf(CONFERMATI) = 1 Or nChkOrdslpf(PIANIFICATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365918728108712, "Passo 4 di 12: creazione domanda indipendente (9 di 27: riporto impegni di produzione)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365918840451743, " Passo 4 di 12: creazione domanda indipendente (9 di 27: riporto impegni di produzione)..."), False)
                'riporto impegni di produzione
                If oCldEmrp.CreaDomind8_9(strDittaCorrente, bTCP, lCommecain, lCommecafi, nchkPrenotDisp, bOPSel, strSQLWHEREIP, nChkOrdslpf, bFiltroCommessaSuFabSec, nNumDom) = False Then
                    Return False
                End If

                ' Step 10 reads no option flags and runs only inside this block, so it never runs
                ' unless step 9 has succeeded just before it.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365918979200855, "Passo 4 di 12: creazione domanda indipendente (10 di 27: riporto impegni di produzione, legami sulle fasi)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365919130762385, " Passo 4 di 12: creazione domanda indipendente (10 di 27: riporto impegni di produzione, legami sulle fasi)..."), False)
                'riporto impegni di produzione (legami sulle fasi)
                If oCldEmrp.CreaDomind8_10(strDittaCorrente) = False Then
                    Return False
                End If
            End If

            ' Same pattern as the production commitments: nChkConsidera(OTRASF) must be set, plus at
            ' least one nChkImptra flag.
            If nChkConsidera(OTRASF) = 1 And (nChkImptra(CONFERMATI) = 1 Or nChkImptra(PIANIFICATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365919303105032, "Passo 4 di 12: creazione domanda indipendente (11 di 27: riporto impegni di trasferimento - scarichi)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365919397635677, " Passo 4 di 12: creazione domanda indipendente (11 di 27: riporto impegni di trasferimento - scarichi)..."), False)
                'riporto impegni di trasferimento (scarichi)
                If oCldEmrp.CreaDomind8_11(strDittaCorrente, bTCP, lCommecain, lCommecafi, nchkPrenotDisp, bFiltroCommessaSuFabSec, nChkImptra, nNumDom) = False Then
                    Return False
                End If
            End If

            ' Same pattern: nChkConsidera(POLSLPF) must be set, plus at least one nChkPropslpf flag.
            ' Step 13 runs only together with step 12.
            If nChkConsidera(POLSLPF) = 1 And (nChkPropslpf(CONFERMATI) = 1 Or nChkPropslpf(GENERATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365919535447295, "Passo 4 di 12: creazione domanda indipendente (12 di 27: riporto proposte impegni di produzione) ...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365919649977812, " Passo 4 di 12: creazione domanda indipendente (12 di 27: riporto proposte impegni di produzione) ..."), False)
                'riporto proposte impegni di produzione
                If oCldEmrp.CreaDomind8_12(strDittaCorrente, bTCP, lCommecain, lCommecafi, nChkPropslpf, bFiltroCommessaSuFabSec, nNumDom) = False Then
                    Return False
                End If
                ' Like step 10, this phase-link step takes only the company and is reachable only
                ' right after step 12 succeeds.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365919840445343, "Passo 4 di 12: creazione domanda indipendente (13 di 27: riporto proposte impegni di produzione, legami sulle fasi)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365919937632221, " Passo 4 di 12: creazione domanda indipendente (13 di 27: riporto proposte impegni di produzione, legami sulle fasi)..."), False)
                'riporto proposte impegni di produzione (legami sulle fasi)
                If oCldEmrp.CreaDomind8_13(strDittaCorrente) = False Then
                    Return False
                End If
            End If

            ' Same pattern: nChkConsidera(PTRASF) must be set, plus at least one nChkProptra flag.
            If nChkConsidera(PTRASF) = 1 And (nChkProptra(CONFERMATI) = 1 Or nChkProptra(GENERATI) = 1) Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365920121068547, "Passo 4 di 12: creazione domanda indipendente (14 di 27: riporto proposte impegni di trasferimento - scarichi)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365920208099240, " Passo 4 di 12: creazione domanda indipendente (14 di 27: riporto proposte impegni di trasferimento - scarichi)..."), False)
                'riporto proposte impegni di trasferimento (scarichi)
                If oCldEmrp.CreaDomind8_14(strDittaCorrente, bTCP, lCommecain, lCommecafi, bFiltroCommessaSuFabSec, nChkProptra, nNumDom) = False Then
                    Return False
                End If
            End If

            ' Before step 15, this block builds a comma-separated list of enabled warehouses from
            ' the semicolon-separated string configured for the selected plant.
            If nChkDomande(FABBIMPL) = 1 Then
                'riporto fabbisogni impliciti
                'bIncludiArtNoInventario e bEscludiArtMaga sono variabili globali proprietà di questa class
                Dim strMagaz As String = ""
                ' Holds the pieces of the plant's warehouse string. It is only dimensioned inside
                ' the plant branch below.
                Dim strMagazAbilitati() As String
                Dim strMagazLam As String = ""
                ' A plant code of 0 skips the block and leaves strMagazLam empty. A code outside
                ' 1–5 matches no Case, so strMagaz stays empty and the list also comes out empty.
                If nCodStabilimento <> 0 Then
                    Select Case nCodStabilimento
                        Case 1
                            strMagaz = strMagAbilitatiStab1
                        Case 2
                            strMagaz = strMagAbilitatiStab2
                        Case 3
                            strMagaz = strMagAbilitatiStab3
                        Case 4
                            strMagaz = strMagAbilitatiStab4
                        Case 5
                            strMagaz = strMagAbilitatiStab5
                    End Select
                    ' ReDim guarantees one element when the configured string is blank. The loop
                    ' then sees a single empty entry and adds nothing.
                    ReDim strMagazAbilitati(0)
                    If Trim(strMagaz) <> "" Then
                        strMagazAbilitati = Split(strMagaz, ";")
                    Else
                        strMagazAbilitati(0) = ""
                    End If
                    ' Empty entries are skipped, so doubled or trailing semicolons leave no gaps.
                    ' For example, "1;3;;7;" yields "1,3,7," before the final comma is trimmed.
                    For n = LBound(strMagazAbilitati) To UBound(strMagazAbilitati)
                        If strMagazAbilitati(n) <> "" Then strMagazLam = strMagazLam & strMagazAbilitati(n) & ","
                    Next
                    ' The guard keeps Left from being called with length -1 on an empty list. When
                    ' the list is not empty, only the trailing comma is removed.
                    If strMagazLam <> "" Then strMagazLam = Left(strMagazLam, Len(strMagazLam) - 1)
                End If
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365920351223324, "Passo 4 di 12: creazione domanda indipendente (15 di 27: riporto fabbisogni impliciti)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365920430597816, " Passo 4 di 12: creazione domanda indipendente (15 di 27: riporto fabbisogni impliciti)..."), False)
                strErr = ""
                If oCldEmrp.CreaDomind8_15(strDittaCorrente, bTCP, bIncludiArtNoInventario, bEscludiArtmaga, boptTipofabimp, strMagazLam, nchkPrenotDisp, strDatelab, bNuovaGestROP, lCommessaPredef, nNumDom, strErr) = False Then
                    ' Messages are logged whether the step fails or succeeds, so a successful run
                    ' can still leave entries in the log. When the text starts with vbCrLf,
                    ' Right(strErr, Len - 1) drops only its first character before logging.
                    If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                    Return False
                Else
                    If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                End If
                ' Step 16 covers items with no movements and runs only when option 0 or option 2
                ' of boptTipofabimp is set. With only option 1 set, it is skipped.
                If boptTipofabimp(0) = True Or boptTipofabimp(2) = True Then
                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365992163107475, "Passo 4 di 12: creazione domanda indipendente (16 di 27: riporto fabbisogni impliciti per articoli non movimentati)...")))
                    Me.LogWrite(Now & Me.oApp.Tr(Me, 130365992279512980, " Passo 4 di 12: creazione domanda indipendente (16 di 27: riporto fabbisogni impliciti per articoli non movimentati)..."), False)
                    strErr = ""
                    If oCldEmrp.CreaDomind8_16(strDittaCorrente, bTCP, bIncludiArtNoInventario, bEscludiArtmaga, boptTipofabimp, strMagazLam, nchkPrenotDisp, strDatelab, bNuovaGestROP, lCommessaPredef, nNumDom, strErr) = False Then
                        If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                        Return False
                    Else
                        If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                    End If
                End If
            End If

            'gestione stato di avanzamento
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365992781853515, "Passo 4 di 12: creazione domanda indipendente (17 di 27: eliminazione fabbisogni dai magazzini da non considerare)...")))
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365992879196642, " Passo 4 di 12: creazione domanda indipendente (17 di 27: eliminazione fabbisogni dai magazzini da non considerare)..."), False)
            ' Steps 17 and 18 run on every call regardless of the option flags. Both receive
            ' nNumDom, which is tested right after them.
            If oCldEmrp.CreaDomind8_17(strDittaCorrente, nNumDom) = False Then
                Return False
            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365993009039561, "Passo 4 di 12: creazione domanda indipendente (18 di 27: eliminazione fabbisogni con q.tà zero)...")))
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365993103570206, " Passo 4 di 12: creazione domanda indipendente (18 di 27: eliminazione fabbisogni con q.tà zero)..."), False)
            'eliminazione fabbisogni con q.tà zero
            If oCldEmrp.CreaDomind8_18(strDittaCorrente, bNuovaGestROP, nNumDom) = False Then
                Return False
            End If
            '
            If nNumDom = 0 Then
                ' Reaching zero demand is treated as a stop, not as success. The message goes to
                ' both the UI and the log, this time without a timestamp, and every later step is
                ' skipped.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365993256381728, "Nessuna domanda indipendente da elaborare.")))
                Me.LogWrite(Me.oApp.Tr(Me, 130365993368724759, "Nessuna domanda indipendente da elaborare."), True)
                Return False
            End If

            ' Warehouse alignment runs only when bConsMagAss is set. It receives bNuovaGestROP,
            ' just as step 18 does.
            If bConsMagAss Then
                'Allineamento magazzini assimilati
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365993504817638, "Passo 4 di 12: creazione domanda indipendente (19 di 27: allineamento magazzini assimilati)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365993616848171, " Passo 4 di 12: creazione domanda indipendente (19 di 27: allineamento magazzini assimilati)..."), False)
                If oCldEmrp.CreaDomind8_19(strDittaCorrente, bNuovaGestROP) = False Then
                    Return False
                End If
            End If

            'gestione stato di avanzamento
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365993753097299, "Passo 4 di 12: creazione domanda indipendente (20 di 27: aggiornamento date consegna domande)...")))
            ' Step 20 always runs. It applies the period-start, period-end and delivery-date shift
            ' options, using strDatelab and strDatadisp as reference dates.
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365993906221319, " Passo 4 di 12: creazione domanda indipendente (20 di 27: aggiornamento date consegna domande)..."), False)

            'Gestione modifiche date di inizio periodo, data fine periodo, spostamento date consegna
            If oCldEmrp.CreaDomind8_20(strDittaCorrente, nckNonConsidDateDomInd, strDatelab, nckPosticipaDateAnte, nchkNonconsDatImp, strDatadisp) = False Then
                Return False
            End If

            'gestione stato di avanzamento
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365994053407877, "Passo 4 di 12: creazione domanda indipendente (21 di 27: aggiornamento codici distinta base)...")))
            ' Steps 21 and 22 always run, in this order. Step 22 also receives bModLEX.
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365994146376032, " Passo 4 di 12: creazione domanda indipendente (21 di 27: aggiornamento codici distinta base)..."), False)

            'aggiorna codici distinta base
            If oCldEmrp.CreaDomind8_21(strDittaCorrente) = False Then
                Return False
            End If

            'gestione stato di avanzamento
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365994330437354, "Passo 4 di 12: creazione domanda indipendente (22 di 27: allineamento articoli gestiti a commessa/fasi)...")))
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365994425436746, " Passo 4 di 12: creazione domanda indipendente (22 di 27: allineamento articoli gestiti a commessa/fasi)..."), False)

            'aggiorna attuale commessa/fase per articoli gestiti a commessa/fasi
            If oCldEmrp.CreaDomind8_22(strDittaCorrente, bModLEX) = False Then
                Return False
            End If

            'gestione stato di avanzamento
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365994575123288, "Passo 4 di 12: creazione domanda indipendente (23 di 27: controllo su articoli fittizi a commessa/fase)...")))
            Me.LogWrite(Now & Me.oApp.Tr(Me, 130365994681685106, " Passo 4 di 12: creazione domanda indipendente (23 di 27: controllo su articoli fittizi a commessa/fase)..."), False)

            'controllo su articoli fittizi sulla commessa/fase (direttamente in bei)
            strErr = ""
            ' On failure, a message starting with vbCrLf loses its first character before logging.
            ' On success, the message is logged exactly as returned.
            If oCldEmrp.CreaDomind8_23(strDittaCorrente, strErr) = False Then
                If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                Return False
            Else
                If strErr <> "" Then Me.LogWrite(strErr, True)
            End If

            ' The default job-order check needs both the option and a positive lCommessaPredef. A
            ' zero or negative default job order skips it even when the option is on.
            If bConsideraCommessaPredef And lCommessaPredef > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365994864340187, "Passo 4 di 12: creazione domanda indipendente (24 di 27: controllo su commessa/commessa predefinita)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365994960433322, " Passo 4 di 12: creazione domanda indipendente (24 di 27: controllo su commessa/commessa predefinita)..."), False)
                'gestione stato di avanzamento
                'controllo differenza tra commessa e commessa predefinita, se configurata (direttamente in bei)
                strErr = ""
                If oCldEmrp.CreaDomind8_24(strDittaCorrente, lCommessaPredef, strErr) = False Then
                    If strErr <> "" Then Me.LogWrite(CLN__STD.NTSCStr(IIf(strErr.IndexOf(vbCrLf) = 0, Right(strErr, Len(strErr) - 1), strErr)), True)
                    Return False
                Else
                    If strErr <> "" Then Me.LogWrite(strErr, True)
                End If
            End If

            ' Step 25 first loads the rows whose delivery dates must be moved earlier into dttDom,
            ' then updates each one separately.
            If bAnticipaDatConsSuICDiFpFence Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365995145275889, "Passo 4 di 12: creazione domanda indipendente (25 di 27: anticipo date di consegna I.C. di FpFence)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365995227775361, " Passo 4 di 12: creazione domanda indipendente (25 di 27: anticipo date di consegna I.C. di FpFence)..."), False)
                'Anticipo delle consegne sui fabbisogni I.C. di articoli fittizi FpFence
                '
                If oCldEmrp.CreaDomind8_25(strDittaCorrente, dttDom) = False Then Return False
                If dttDom.Rows.Count > 0 Then
                    Dim Row As DataRow
                    Dim nRow As Integer
                    'Ciclo sui fabbisogni I.C. di articoli fittizi FpFence da anticipare
                    For nRow = 0 To dttDom.Rows.Count - 1
                        Row = dttDom.Rows.Item(nRow)
                        ' The new date is tti_datcons moved by ar_fpfence days, negated so the
                        ' date moves back. For example, a fence of 3 gives an offset of -3 days,
                        ' applied through oCleComm.DateAddEx with interval "d". The result is
                        ' written to the row identified by tti_progr.
                        If oCldEmrp.CreaDomind8_25_1(strDittaCorrente, CLN__STD.NTSCStr(oCleComm.DateAddEx(strDittaCorrente, "d", CLN__STD.NTSCDec(Row("ar_fpfence")) * -1, NTSCDate(Row("tti_datcons")), 0, 0)), NTSCInt(Row("tti_progr"))) = False Then
                            Return False
                        End If
                        '
                        Row = Nothing
                        '
                    Next nRow
                End If
                ' Clearing and disposing here runs only when step 25 ran, because dttDom is
                ' refilled by steps 26 and 27.
                dttDom.Clear()
                dttDom.Dispose()
            End If
            'Raggruppamento articolo
            If bRaggArtico Then
                ' Grouping by item normalizes delivery dates in two passes. Step 26 handles
                ' ordinary items with phase 0, and step 27 handles phase items using tti_faseterz.
                ' Both passes write through CreaDomind8_26_1.
                Dim stNewDatcon As String
                Dim row As DataRow
                Dim nRow As Integer

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365995347774593, "Passo 4 di 12: creazione domanda indipendente (26 di 27: normalizzazione date di consegna per raggruppamenti)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365995429805318, " Passo 4 di 12: creazione domanda indipendente (26 di 27: normalizzazione date di consegna per raggruppamenti)..."), False)
                'Ciclo sulle domande indipendenti
                If oCldEmrp.CreaDomind8_26(strDittaCorrente, dttDom) = False Then Return False

                If dttDom.Rows.Count > 0 Then
                    For nRow = 0 To dttDom.Rows.Count - 1
                        row = dttDom.Rows.Item(nRow)
                        ' RaggDate computes the grouped date from bRaggShift, the delivery date, a
                        ' period and a day count, plus item, phase and warehouse. Warehouse-level
                        ' values (am_) win over item-level ones (ar_). For example, when
                        ' am_perragg is empty, ar_perragg is used. Each value falls back
                        ' separately, so period and days can come from different levels.
                        stNewDatcon = CLN__STD.NTSCStr(RaggDate(bRaggShift, _
                                                                CLN__STD.NTSCDate(row.Item("tti_datcons")), _
                                                                CLN__STD.NTSCStr(IIf(NTSCStr(row.Item("am_perragg")) = "", row.Item("ar_perragg"), row.Item("am_perragg"))), _
                                                                CLN__STD.NTSCInt(IIf(NTSCStr(row.Item("am_ggragg")) = "", row.Item("ar_ggragg"), row.Item("am_ggragg"))), _
                                                                False, _
                                                                CLN__STD.NTSCStr(row.Item("tti_codart")), _
                                                                0, _
                                                                CLN__STD.NTSCInt(row.Item("tti_codmaga")), _
                                                                -1))
                        ' Both raw period values are passed next to the computed date, and the row
                        ' is found by tti_progr. Any write failure returns False at once, leaving
                        ' the remaining rows unchanged.
                        If oCldEmrp.CreaDomind8_26_1(strDittaCorrente, CLN__STD.NTSCStr(row.Item("am_perragg")), CLN__STD.NTSCStr(row.Item("ar_perragg")), stNewDatcon, CLN__STD.NTSCInt(row.Item("tti_progr"))) = False Then Return False
                        row = Nothing
                    Next nRow
                End If

                ' The table is cleared here so step 27 starts from an empty dttDom.
                dttDom.Clear()
                dttDom.Dispose()


                ' Phase items go through the same RaggDate call as in step 26. The only difference
                ' is that the phase argument is the row's tti_faseterz instead of 0.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", Me.oApp.Tr(Me, 130365995579491860, "Passo 4 di 12: creazione domanda indipendente (27 di 27: normalizzazione date di consegna per raggruppamenti: articoli a fasi)...")))
                Me.LogWrite(Now & Me.oApp.Tr(Me, 130365995709803526, " Passo 4 di 12: creazione domanda indipendente (27 di 27: normalizzazione date di consegna per raggruppamenti: articoli a fasi)..."), False)
                'Ciclo sulle domande indipendenti articoli a fasi 
                If oCldEmrp.CreaDomind8_27(strDittaCorrente, dttDom) = False Then Return False

                If dttDom.Rows.Count > 0 Then
                    For nRow = 0 To dttDom.Rows.Count - 1
                        row = dttDom.Rows.Item(nRow)
                        stNewDatcon = CLN__STD.NTSCStr(RaggDate(bRaggShift, _
                                                                CLN__STD.NTSCDate(row.Item("tti_datcons")), _
                                                                CLN__STD.NTSCStr(IIf(NTSCStr(row.Item("am_perragg")) = "", row.Item("ar_perragg"), row.Item("am_perragg"))), _
                                                                CLN__STD.NTSCInt(IIf(NTSCStr(row.Item("am_ggragg")) = "", row.Item("ar_ggragg"), row.Item("am_ggragg"))), _
                                                                False, _
                                                                CLN__STD.NTSCStr(row.Item("tti_codart")), _
                                                                CLN__STD.NTSCInt(row.Item("tti_faseterz")), _
                                                                CLN__STD.NTSCInt(row.Item("tti_codmaga")), -1))
                        ' Step 27 reuses the step-26 writer, so both passes store the normalized
                        ' date the same way, keyed by tti_progr.
                        If oCldEmrp.CreaDomind8_26_1(strDittaCorrente, CLN__STD.NTSCStr(row.Item("am_perragg")), CLN__STD.NTSCStr(row.Item("ar_perragg")), stNewDatcon, CLN__STD.NTSCInt(row.Item("tti_progr"))) = False Then Return False
                        row = Nothing
                    Next nRow
                End If


                dttDom.Clear()
                dttDom.Dispose()
            End If

            ' This line is reached only when no step returned False and the demand count was
            ' non-zero.
            Return True

        Catch Err As Exception
            ' The exception message is always logged first. GestErrorCallThrow then decides
            ' whether the formatted error is rethrown as NTSException or only raised to the UI as
            ' a remote event.
            Me.LogWrite(Err.Message, True)
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", Me.oApp.InfoError, "", False))
            Else
                ' When the error is only raised as an event, the function leaves the Try without a
                ' Return and so gives the caller False.
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", Me.oApp.InfoError, "", False)))
            End If


        End Try
    End Function


#End Region


End Class
