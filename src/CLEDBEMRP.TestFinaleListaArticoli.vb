' Runs several steps of an MRP run: clearing work data, building the filtered list of articles to
' process, adding low-level codes (L.L.C.), and a final test that compares ZZASSDISP sums with
' stored quantities. Each function hands the data work to oCldEmrp, passing the company code
' strDittaCorrente and option fields kept on the instance, and returns False as soon as a data
' call reports failure, so the caller can stop the run. Progress goes both to the remote event
' channel with the "AGGLABEL_:" prefix and to the log. On an exception the error is rethrown as
' NTSException or raised as a remote event, depending on GestErrorCallThrow.
Imports NS__CALC.CLN__CALC
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports NS__CALC
Imports SytaVan.CLD__BASE
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__APP

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    'FILTRO ARTICOLI

    Public Overridable Function CancellaOrdlistX() As Boolean
        Try
            ' The data layer decides what is cleared from the company code and the bTCP flag; a
            ' False from it becomes the return value.
            If Not oCldEmrp.CancellaOrdlistX(strDittaCorrente, bTCP) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            ' When GestErrorCallThrow is False, the error only goes out as a remote event and
            ' control leaves the Try without a Return, so the function yields the Boolean default
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function EliminaRecordLLC() As Boolean
        Try
            ' Which records are removed depends on the filter flag, nckSoloArtFilt and the option
            ' flags, all passed through unchanged together with the instance ids lIITTstlocs and
            ' lIIOrlist.
            If Not oCldEmrp.EliminaRecordLLC(strDittaCorrente, bFiltroArticoli, nckSoloArtFilt, lIITTstlocs, lIIOrlist, boptTuttiCoinvolti, boptMagazCoinv, boptSoloCritici, boptSoloCriticiCoinvolti, boptSoloMagCoinv) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function AssegnaDisponibilitaTestFinale() As Boolean
        ' One table is reused for three queries: filled by _1, then by _3, then by _4, and cleared
        ' and disposed after each phase's loop.
        Dim dtArticoloFaseScal8 As New DataTable
        ' Refilled for each row by the per-row lookup and cleared at the end of the iteration, so
        ' one row's sum cannot leak into the next; only Rows(0).Somma1 is ever read.
        Dim dtSumAssDisp As New DataTable

        Dim i As Integer

        Try
            ' First phase: each row carries a key of article, warehouse, job, phase and size, with
            ' the stored total in "Somma" (labelled ZZDISPSCA in the messages).
            If Not oCldEmrp.AssegnaDisponibilitaTestFinale_1(strDittaCorrente, dtArticoloFaseScal8) Then
                Return False
            End If

            For i = 0 To dtArticoloFaseScal8.Rows.Count - 1
                With dtArticoloFaseScal8.Rows(i)
                    ' Looks up the ZZASSDISP total for the same key; a data failure aborts the
                    ' whole test with False.
                    If Not oCldEmrp.AssegnaDisponibilitaTestFinale_1_1(strDittaCorrente, NTSCStr(.Item("ttd_codart")), NTSCInt(.Item("ttd_codmaga")), NTSCInt(.Item("ttd_commeca")), NTSCInt(.Item("ttd_faseterz")), NTSCInt(.Item("ttd_tcindtagl")), _
                                                                             dtSumAssDisp) Then
                        Return False
                    End If

                    ' No rows back means nothing was assigned, so the row is reported only when
                    ' Somma, after ArrDbl with 3 decimals, is non-zero.
                    If dtSumAssDisp.Rows.Count = 0 Then
                        If ArrDbl(NTSCDec(.Item("Somma")), 3) <> 0 Then
                            LogWrite(oApp.Tr(Me, 130366113729855912, "TEST ZZASSDISP: differenze finali articolo  |" & _
                                                                     UCase(NTSCStr(.Item("ttd_codart"))) & "|, fase |" & _
                                                                     NTSCInt(.Item("ttd_faseterz")) & "|, taglia '|" & _
                                                                     UCase(NTSCStr(.Item("taglia"))) & "|', magazzino |" & _
                                                                     NTSCInt(.Item("ttd_codmaga")) & "|, commessa |" & _
                                                                     NTSCInt(.Item("ttd_commeca")) & "|: ZZDISPSCA=|" & _
                                                                     NTSCDec(.Item("Somma")) & "|, ZZASSDISP=0"), True)
                        End If
                    Else
                        ' Magnitudes are compared, so opposite signs pass: Somma -5 against Somma1
                        ' 5 gives 0 and is not logged, while 10 against 9.98 differs by 0.02,
                        ' exceeds 0.01 and is logged.
                        If Math.Abs(Math.Abs(ArrDbl(NTSCDec(.Item("Somma")), 3)) - Math.Abs(ArrDbl(NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")), 3))) > 0.01 Then
                            LogWrite(oApp.Tr(Me, 130366114535788254, "TEST ZZASSDISP: differenze finali articolo |" & _
                                                                     UCase(NTSCStr(.Item("ttd_codart"))) & "|, fase |" & _
                                                                     NTSCInt(.Item("ttd_faseterz")) & "|, taglia '|" & _
                                                                     UCase(NTSCStr(.Item("taglia"))) & "|', magazzino |" & _
                                                                     NTSCInt(.Item("ttd_codmaga")) & "|, commessa |" & _
                                                                     NTSCInt(.Item("ttd_commeca")) & "|: ZZDISPSCA=|" & _
                                                                     NTSCDec(.Item("Somma")) & "|, ZZASSDISP=|" & _
                                                                     NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")) & "|"), True)
                        End If
                    End If
                End With

                ' Emptying the table here is what makes the Rows.Count = 0 test meaningful for the
                ' next key.
                dtSumAssDisp.Clear()
                dtSumAssDisp.Dispose()
            Next

            ' Releases the phase-1 rows before the same variable is refilled by the fabbisogni
            ' queries.
            dtArticoloFaseScal8.Clear()
            dtArticoloFaseScal8.Dispose()

            'FASE 3 : fabbisogni !!!!

            If Not oCldEmrp.AssegnaDisponibilitaTestFinale_2(strDittaCorrente) Then
                Return False
            End If

            ' Returns order-proposal rows keyed by ol_tipork and ol_progr, selected using
            ' lPrimoRk.
            If Not oCldEmrp.AssegnaDisponibilitaTestFinale_3(strDittaCorrente, lPrimoRk, dtArticoloFaseScal8) Then
                Return False
            End If

            For i = 0 To dtArticoloFaseScal8.Rows.Count - 1
                With dtArticoloFaseScal8.Rows(i)
                    ' Fetches the ZZASSDISP total booked against this single proposal.
                    If Not oCldEmrp.AssegnaDisponibilitaTestFinale_3_1(strDittaCorrente, NTSCStr(.Item("ol_tipork")), NTSCInt(.Item("ol_progr")), _
                                                                       dtSumAssDisp) Then
                        Return False
                    End If

                    If dtSumAssDisp.Rows.Count = 0 Then
                        ' Here ol_quant is tested without ArrDbl, so any non-zero quantity with no
                        ' assignment is reported.
                        If NTSCDec(.Item("ol_quant")) <> 0 Then
                            LogWrite(oApp.Tr(Me, 130366115330939415, "TEST ZZASSDISP: differenze finali (fabbisogni) proposte d'ordine |" & _
                                                                           UCase(NTSCStr(.Item("ol_tipork"))) & "|/|" & _
                                                                           NTSCInt(.Item("ol_progr")) & "|, articolo |" & _
                                                                           UCase(NTSCStr(.Item("ol_codart"))) & "|: ORDLIST=|" & _
                                                                           NTSCDec(.Item("ol_quant")) & "|, ZZASSDISP=0"), True)
                        End If
                    Else
                        ' Unlike phase 1 the comparison is signed: ol_quant 5 against Somma1 -5
                        ' differs by 10 and is logged.
                        If Math.Abs(ArrDbl(NTSCDec(.Item("ol_quant")), 3) - ArrDbl(NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")), 3)) > 0.01 Then
                            LogWrite(oApp.Tr(Me, 130366115915154426, "TEST ZZASSDISP: differenze finali (fabbisogni) proposte d'ordine |" & _
                                                                           UCase(NTSCStr(.Item("ol_tipork"))) & "|/|" & _
                                                                           NTSCInt(.Item("ol_progr")) & "|, articolo |" & _
                                                                           UCase(NTSCStr(.Item("ol_codart"))) & "|: ORDLIST=|" & _
                                                                           NTSCDec(.Item("ol_quant")) & "|, ZZASSDISP=|" & _
                                                                           NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")) & "|"), True)
                        End If
                    End If
                End With

                ' Same per-row reset as in phase 1, needed because the next proposal's lookup
                ' reuses this table.
                dtSumAssDisp.Clear()
                dtSumAssDisp.Dispose()
            Next

            dtArticoloFaseScal8.Clear()
            dtArticoloFaseScal8.Dispose()

            'FASE 4 : disponibilità !!!!

            If Not oCldEmrp.AssegnaDisponibilitaTestFinale_4(strDittaCorrente, lPrimoRk, dtArticoloFaseScal8) Then
                Return False
            End If

            For i = 0 To dtArticoloFaseScal8.Rows.Count - 1
                With dtArticoloFaseScal8.Rows(i)
                    If Not oCldEmrp.AssegnaDisponibilitaTestFinale_4_1(strDittaCorrente, NTSCStr(.Item("ol_tipork")), NTSCInt(.Item("ol_progr")), _
                                                                       dtSumAssDisp) Then
                        Return False
                    End If

                    If dtSumAssDisp.Rows.Count = 0 Then
                        ' An unassigned proposal with any non-zero quantity is reported, again
                        ' without rounding.
                        If NTSCDec(.Item("ol_quant")) <> 0 Then
                            LogWrite(oApp.Tr(Me, 130366116581087664, "TEST ZZASSDISP: differenze finali (disponibilità) proposte d'ordine |" & _
                                                                           UCase(NTSCStr(.Item("ol_tipork"))) & "|/|" & _
                                                                           NTSCInt(.Item("ol_progr")) & "|, articolo |" & _
                                                                           UCase(NTSCStr(.Item("ol_codart"))) & "|: ORDLIST=|" & _
                                                                           NTSCDec(.Item("ol_quant")) & "|, ZZASSDISP=0"), True)
                        End If
                    Else
                        ' Same signed 0.01 tolerance as the fabbisogni phase.
                        If Math.Abs(ArrDbl(NTSCDec(.Item("ol_quant")), 3) - ArrDbl(NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")), 3)) > 0.01 Then
                            LogWrite(oApp.Tr(Me, 130366117132334136, "TEST ZZASSDISP: differenze finali (disponibilità) proposte d'ordine |" & _
                                                                           UCase(NTSCStr(.Item("ol_tipork"))) & "|/|" & _
                                                                           NTSCInt(.Item("ol_progr")) & "|, articolo |" & _
                                                                           UCase(NTSCStr(.Item("ol_codart"))) & "|: ORDLIST=|" & _
                                                                           NTSCDec(.Item("ol_quant")) & "|, ZZASSDISP=|" & _
                                                                           NTSCDec(dtSumAssDisp.Rows(0).Item("Somma1")) & "|"), True)
                        End If
                    End If
                End With

                dtSumAssDisp.Clear()
                dtSumAssDisp.Dispose()
            Next

            dtArticoloFaseScal8.Clear()
            dtArticoloFaseScal8.Dispose()

            ' Reached only when every data call succeeded; differences that were found are only
            ' logged and never turn the result into False.
            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function CreaListaArticoli() As Boolean
        Try
            ' Without the article filter nothing is built and the function returns True.
            If bFiltroArticoli Then

                ' Called for TTSTLOCS with lIITTstlocs before any list step, and every following
                ' CreaListaArticoli_ call receives the same id.
                oCldEmrp.ResetTblInstId("TTSTLOCS", False, lIITTstlocs)

                ' With boptFILTAlcuni the sources are picked by the nckFiltcosa flags; both may
                ' run, one after the other. If neither flag is 1, no source step runs but the _4
                ' step below still does.
                If boptFILTAlcuni Then
                    If nckFiltcosa(FILTIC) = 1 Then
                        ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366117679518134, "Passo 6 di 12: creazione lista articoli da trattare (impegni cliente)...")))
                        LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366117821860973, " Passo 6 di 12: creazione lista articoli da trattare (impegni cliente)..."), False)

                        ' Customer-commitment source, restricted by the prepared ODBC WHERE text
                        ' strSQLWHEREFiltICODBC and the bImpegniFilt flag.
                        If Not oCldEmrp.CreaListaArticoli_1(strDittaCorrente, lIITTstlocs, bIncludiArtNoInventario, bImpegniFilt, _
                                                            strSQLWHEREFiltICODBC) Then
                            Return False
                        End If
                    End If

                    If nckFiltcosa(FILTLP) = 1 Then
                        ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366118095296723, "Passo 6 di 12: creazione lista articoli da trattare (liste di produzione)...")))
                        LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366118200452300, " Passo 6 di 12: creazione lista articoli da trattare (liste di produzione)..."), False)

                        ' Production-list source, bounded by the lFiltDaLista and lFiltALista
                        ' range.
                        If Not oCldEmrp.CreaListaArticoli_2(strDittaCorrente, lIITTstlocs, bIncludiArtNoInventario, lFiltDaLista, _
                                                            lFiltALista) Then
                            Return False
                        End If
                    End If
                Else
                    ' Without boptFILTAlcuni the list comes from size-and-colour articles only,
                    ' chosen by year, season and the variant code and value.
                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366118330138970, "Passo 6 di 12: creazione lista articoli da trattare (articoli a Taglie e Colori)...")))
                    LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366118422169631, " Passo 6 di 12: creazione lista articoli da trattare (articoli a Taglie e Colori)..."), False)

                    If Not oCldEmrp.CreaListaArticoli_3(strDittaCorrente, lIITTstlocs, nAnnoTCO, nCodStag, strCodvar1, strValvar1) Then
                        Return False
                    End If
                End If


                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366118552325048, "Passo 6 di 12: creazione lista articoli da trattare (sistemazione articoli non a fasi)...")))
                LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366118636074512, " Passo 6 di 12: creazione lista articoli da trattare (sistemazione articoli non a fasi)..."), False)

                ' Runs after whichever source step ran, on the same list id.
                If Not oCldEmrp.CreaListaArticoli_4(strDittaCorrente, lIITTstlocs) Then
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function CreaListaArticoliAddLLC() As Boolean
        Try
            ' Set by the data call below; zero is read as an empty filter result.
            Dim lArticoliDaTrattare As Integer

            ' Without the article filter no L.L.C. are added and True is returned.
            If bFiltroArticoli Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366118773104885, "Passo 7  di 12: determinazione L.L.C. distinte (aggiunta L.L.C. filtro articoli)...")))
                LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366118863260558, " Passo 7  di 12: determinazione L.L.C. distinte (aggiunta L.L.C. filtro articoli)..."), False)

                If Not oCldEmrp.CreaListaArticoliAddLLC_1(strDittaCorrente, lIITTstlocs, lArticoliDaTrattare) Then
                    Return False
                End If

                ' An empty list is shown to the user and logged, then returns False so the caller
                ' can stop instead of running later steps on nothing.
                If lArticoliDaTrattare = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366118980603557, "Nessun articolo da trattare, in base al filtro impostato su Imp. cliente e/o liste di prod. e/o articoli a Taglie e Colori.")))
                    LogWrite(oApp.Tr(Me, 130366700110734900, "Nessun articolo da trattare, in base al filtro impostato su Imp. cliente e/o liste di prod. e/o articoli a Taglie e Colori."), True)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function CreaLLCDaFasLiv8(ByVal bDaArtico As Boolean) As Boolean
        Try
            'FASE 7 : aggiunta L.L.C. (determinazione L.L.C. distinte) DA PROCEDURA VECCHIA
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366700477451303, "Passo 7  di 12: determinazione L.L.C. distinte (rilevazione da fascia di livello)...")))
            LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366700611044198, " Passo 7  di 12: determinazione L.L.C. distinte (rilevazione da fascia di livello)..."), False)

            ' bDaArtico comes from the caller and bModLEX from the instance; both are passed
            ' through unchanged.
            If Not oCldEmrp.CreaLLCDaFasLiv8_1(strDittaCorrente, bDaArtico, bModLEX) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogWrite(ex.Message, True)

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

    Public Overridable Function AggiornaLivello(ByVal bArtico As Boolean, ByVal bFiltroArticolo As Boolean, ByVal bSoloLLC As Boolean, ByRef bRicorsione As Boolean) As Boolean
        Try
            ' Receives the parameter bFiltroArticolo, not the field bFiltroArticoli, and passes
            ' bRicorsione ByRef so the callee can set it for the caller.
            If Not MRPCreaLLCArticoli(True, 0, 1, 2, bFiltroArticolo, bSoloLLC, bRicorsione) Then
                Return False
            End If

            ' AggiornaLLC runs only when MRPCreaLLCArticoli left bRicorsione False; otherwise the
            ' function returns True without updating, and the caller sees bRicorsione set.
            If Not bRicorsione Then
                If Not oCldEmrp.AggiornaLLC(strDittaCorrente, bArtico) Then
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            ' Unlike the other functions, this handler writes nothing to the log before passing
            ' the error on.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

End Class
