' Flags stock shortfalls that earlier orders could cover and proposes bringing those orders
' forward. It walks rows from oCldEmrp.SegnalaAnticipi_1, keeping a running covered quantity for
' each run of consecutive rows with the same article, phase, size index, warehouse and job. When
' that total drops below zero, or below the minimum stock under policy "M" or "N", it computes a
' quantity to bring forward. It then takes it from later orders found up to a date window and
' writes one "AO" suggestion per order used via InsertZZSuggaz. The shared tables tb_tts and
' tb_ord are refilled by each oCldEmrp call and cleared after each use, and any failed call stops
' the method with False.
Imports System.Math

Imports SytaVan.CLN__STD


Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

  '********************************************************************************
  '* Nome:            SegnalaAnticipi                                              *
  '* Descrizione:     Effettua la simulazione di segnalazione anticipi             *
  '* Ritorno:         True = OK - False = errore                                   *
  '* Note:                                                                         *
  '********************************************************************************
  Public Overridable Function SegnalaAnticipi() As Boolean
    ' Holds the rows to process; read once and walked in the order they are returned.
    Dim tb_art As New DataTable
    ' Refilled by SegnalaAnticipi_1_2 for each row that needs quantity brought forward; holds the
    ' candidate orders that can cover it.
    Dim tb_ord As New DataTable
    ' Reused by every lookup of quantities already brought forward; it is cleared after each read
    ' so the next query starts empty.
    Dim tb_tts As New DataTable
    Dim i As Integer, j As Integer, nNumRecord As Integer, nNumRecord1 As Integer, nTtdProgrOl As Integer, nNumRecord2 As Integer
    Dim sFasiInCorso As String
    Dim sRifTts As String = ""
    Dim nFaseTerz As Integer
    Dim nRigaDoc As Integer
    Dim nCodMag As Integer
    Dim nCommEca As Integer
    Dim sSubCommEca As String
    Dim nCurFaseTerz As Integer
    Dim nCurCodMag As Integer
    Dim nCurCommEca As Integer
    Dim sCurCodArt As String
    Dim dCurQtaFasO As Decimal
    Dim dSommaQtaTts As Decimal
    Dim dQtaAntic As Decimal
    Dim dGiacGGAntic As Decimal
    Dim dScortaOver As Decimal
    Dim dSommaQtaOrd As Decimal
    Dim nTcIndTagl As Integer
    Dim dtToday As Date
    Dim sTtd_Tipo As String
    Dim dQtaAnticLoc As Decimal
    Dim dMinOrd As Decimal
    Dim dDataSugg As Date

    Try
    ' Progress message for step 10 of 12, sent both to the client label and to the log.
    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366021829975325, "Passo 10 di 12: suggerimenti azione (anticipi)...")))
    LogWrite(Date.Now() & oApp.Tr(Me, 130366021927630950, " Passo 10 di 12: suggerimenti azione (anticipi)..."), False)

    Dim dtDatAntic As Date

    'Elaboro solo articoli di timone di tipo test
    nNumRecord = 0
    ' Counts processed rows; incremented once per row.
    nNumRecord1 = 0
    ' These hold the key of the previous row, so the next row can tell whether it continues the
    ' same group; nTcIndTagl starts at its default of 0.
    sCurCodArt = ""
    nCurFaseTerz = 0
    nCurCodMag = 0
    nCurCommEca = 0
    dQtaAntic = 0
    dSommaQtaTts = 0
      'Fase 1: Cerco le quantità ordinate in base alle date di avanzamento, 
      'per ogni articolo nelle fasi interessate
      If oCldEmrp.SegnalaAnticipi_1(strDittaCorrente, dtMinAntPost, bFiltroArticoli, lIITTstlocs, tb_art) = False Then Return False

      'Se tabella timone vuota...
      If tb_art.Rows.Count = 0 Then
        ' With no rows there is nothing to flag, so this counts as success.
        Return True
      End If

      nNumRecord = tb_art.Rows.Count
      'Ciclo articoli/fasi/taglie/magazzino/commessa
      For i = 0 To tb_art.Rows.Count - 1
        With tb_art.Rows(i)

          nNumRecord1 = nNumRecord1 + 1

          ' A row continues the group only when all five key fields match the previous row; any
          ' difference restarts the total from this row's quantity.
          If sCurCodArt = NTSCStr(.Item("ttd_codart")) And nCurFaseTerz = NTSCInt(.Item("ttd_faseterz")) _
            And nTcIndTagl = NTSCInt(.Item("ttd_tcindtagl")) And nCurCodMag = NTSCInt(.Item("ttd_codmaga")) _
            And nCurCommEca = NTSCInt(.Item("ttd_commeca")) Then
            'Sommo le quantità ordinate a quanto già ordinato
            'e tolgo quanto già anticipato tramite TTS
            dSommaQtaTts = dSommaQtaTts + NTSCDec(.Item("quant"))
            'Cerco le quantità anticipate per taglia/magazzino/commessa
            'cerco solo le quantita anticipate relative alla taglia e fase
            'indicata nella tabella timone
            If oCldEmrp.SegnalaAnticipi_1_1(strDittaCorrente, NTSCStr(.Item("ttd_codart")), NTSCInt(.Item("ttd_faseterz")), NTSCInt(.Item("ttd_tcindtagl")), NTSCInt(.Item("ttd_codmaga")), NTSCInt(.Item("ttd_commeca")), NTSCDate(.Item("datcons")), tb_tts) = False Then Return False

            ' With no rows, nothing has been brought forward yet; otherwise the first row's
            ' TotAntic holds the sum.
            If tb_tts.Rows.Count = 0 Then
              dQtaAnticLoc = 0
            Else
              dQtaAnticLoc = NTSCDec(tb_tts.Rows(0).Item("TotAntic"))
            End If

            tb_tts.Clear()
            tb_tts.Dispose()

            ' Quantity already brought forward for this key and delivery date is taken off the
            ' covered total. This lookup happens only for continuing rows, not for the first row
            ' of a group.
            dSommaQtaTts = dSommaQtaTts - dQtaAnticLoc
          Else
            dSommaQtaTts = NTSCDec(.Item("quant"))
          End If

          'Se qtà negativa o minore di scorta secondo la politica definita a livello di
          'magazzino/taglia/articolo calcolo la quantità da anticipare
          If dSommaQtaTts < 0 Or (dSommaQtaTts < NTSCDec(.Item("scomin")) And _
            (NTSCStr(.Item("polriord")) = "M" Or NTSCStr(.Item("polriord")) = "N")) Then

            ' Rows whose converted delivery date is before dtMinAntPost are skipped; their total
            ' still carries into the next row of the group.
            If ConvDataValutazDisponib(NTSCDate(.Item("datcons"))) >= dtMinAntPost Then
              'dQtaAntic= quantità da anticipare
              dQtaAntic = 0
              dMinOrd = NTSCDec(.Item("minord"))
              ' Policy "M" fills up to the minimum stock, "N" to the maximum, and any other policy
              ' only cancels the negative balance. Example with total 20: scomin 50 gives 30, and
              ' scomax 100 gives 80. Another policy with total -15 gives 15.
              Select Case NTSCStr(.Item("polriord"))
                Case "M"
                  dQtaAntic = ArrDbl(NTSCDec(.Item("scomin")) - dSommaQtaTts, 3)
                Case "N"
                  dQtaAntic = ArrDbl(NTSCDec(.Item("scomax")) - dSommaQtaTts, 3)
                Case Else
                  dQtaAntic = ArrDbl(dSommaQtaTts * -1, 3)
              End Select

              ' With policy "N" and a maximum not above the total, the result is zero or negative
              ' and no search is made.
              If dQtaAntic > 0 Then
                'Faccio una ricerca di GGAntic giorni in avanti a partire dalla data
                'di consegna (incrementale fino a trovare ordini a cui imputare l'anticipo)
                'Cerco solo quelli di timone.
                dtDatAntic = DateAdd("d", .Item("GGant"), .Item("datcons"))
                ' The search window end is the delivery date plus GGant days, passed through
                ' RaggDateEx; a failure aborts the whole run.
                If RaggDateEx(dtDatAntic, False, NTSCStr(.Item("ttd_codart")), NTSCInt(.Item("ttd_faseterz")), NTSCInt(.Item("ttd_codmaga")), 1, dtDatAntic) = False Then Return False

                'Devo cercare gli ordini in timone che non contribuiscono al calcolo
                'dell'ordinato alla data di consegna ma che possono essere anticipati
                If oCldEmrp.SegnalaAnticipi_1_2(strDittaCorrente, NTSCStr(.Item("ttd_codart")), NTSCInt(.Item("ttd_faseterz")), _
                NTSCInt(.Item("ttd_tcindtagl")), NTSCInt(.Item("ttd_codmaga")), NTSCInt(.Item("ttd_commeca")), _
                NTSCDate(.Item("datcons")), dtDatAntic, tb_ord) = False Then Return False

                j = 0

                ' Candidate orders are used in table order until the needed quantity is covered or
                ' the rows run out.
                Do While j <> tb_ord.Rows.Count And dQtaAntic > 0

                  ' Order types "$", "B", "C" and "D" are matched in tts by document type, year,
                  ' series, number and line. "E", "F" and "G" are matched by the progressive
                  ' number alone.
                  Select Case NTSCStr(tb_ord.Rows(j).Item("ttd_tipo"))
                    Case "$", "B", "C", "D"
                      'Cerco il numero d'ordine/riga da anticipare al Test originario
                      'nella tabella tts
                      sRifTts = " AND tts_tipork = " & CStrSQL(tb_ord.Rows(j).Item("ttd_tipork")) & _
                        " AND tts_anno = " & NTSCInt(tb_ord.Rows(j).Item("ttd_anno")) & " AND tts_serie = " & CStrSQL(tb_ord.Rows(j).Item("ttd_serie")) & _
                        " AND tts_numord = " & NTSCInt(tb_ord.Rows(j).Item("ttd_numord")) & " AND tts_riga = " & NTSCInt(tb_ord.Rows(j).Item("ttd_riga"))

                    Case "E", "F", "G"
                      'Ricerco nella tabella tts con il progressivo dell'ordine da anticipare
                      sRifTts = " AND tts_progrol = " & NTSCInt(tb_ord.Rows(j).Item("ttd_progrol"))

                  End Select

                  ' Reads how much of this order has already been brought forward, so the same
                  ' quantity is not offered twice.
                  If oCldEmrp.SegnalaAnticipi_1_2_1(strDittaCorrente, sRifTts, tb_tts) = False Then Return False

                  If tb_tts.Rows.Count = 0 Then
                    dQtaAnticLoc = 0
                  Else
                    dQtaAnticLoc = NTSCDec(tb_tts.Rows(0).Item("TotAntic"))
                  End If

                  tb_tts.Clear()
                  tb_tts.Dispose()

                  'Ora processo la riga, parto con l'anticipo massimo se possibile
                  If ArrDbl(NTSCDec(tb_ord.Rows(j).Item("ttd_quant")) - dQtaAnticLoc, 3) > dQtaAntic Then
                    'Uso solo la qtà ancora da anticipare
                    dCurQtaFasO = dQtaAntic
                    ' Example: order 40, already brought forward 10, need 25. The free 30 exceeds
                    ' 25, so 25 is used and nothing remains to cover.
                    dQtaAntic = 0
                  Else
                    'Uso tutta la Q.tà dell'ordine
                    dCurQtaFasO = ArrDbl(NTSCDec(tb_ord.Rows(j).Item("ttd_quant")) - dQtaAnticLoc, 3)
                    ' Example: order 40, already brought forward 10, need 50. The free 30 is used
                    ' and 50 - 40 + 10 = 20 remains for the next order.
                    dQtaAntic = ArrDbl(dQtaAntic - NTSCDec(tb_ord.Rows(j).Item("ttd_quant")) + dQtaAnticLoc, 3)
                  End If
                  'Incremento la qtà coperta dell'articolo.
                  dSommaQtaTts = dSommaQtaTts + dCurQtaFasO

                  ' An order already fully brought forward yields zero and gets no suggestion, but
                  ' the loop moves on to the next one.
                  If dCurQtaFasO <> 0 Then
                    'Creo l'anticipo

                    Dim sHintRiga As String = ""

                    'Cerco ordine anticipato (di tipo ordine) nella tabella tts
                    sTtd_Tipo = NTSCStr(tb_ord.Rows(j).Item("ttd_tipo"))

                    ' Each text shows year, number and line; the series is added after a backslash
                    ' unless it is a single space.
                    If sTtd_Tipo = "$" Then
                      sHintRiga = oApp.Tr(Me, 130366022403877902, "Ordine a fornitore aperto (anno |" & NTSCInt(tb_ord.Rows(j).Item("ttd_anno")) & _
                      "|) n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_numord")) & NTSCStr(IIf(NTSCStr(tb_ord.Rows(j).Item("ttd_serie")) = " ", "", "\" & NTSCStr(tb_ord.Rows(j).Item("ttd_serie")))) & _
                      "| riga |" & NTSCInt(tb_ord.Rows(j).Item("ttd_riga")) & "|")
                    ElseIf sTtd_Tipo = "B" Then
                      sHintRiga = oApp.Tr(Me, 130366039052990097, "Ordine a fornitore (anno |" & NTSCInt(tb_ord.Rows(j).Item("ttd_anno")) & _
                      "|) n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_numord")) & NTSCStr(IIf(NTSCStr(tb_ord.Rows(j).Item("ttd_serie")) = " ", "", "\" & NTSCStr(tb_ord.Rows(j).Item("ttd_serie")))) & _
                      "| riga |" & NTSCInt(tb_ord.Rows(j).Item("ttd_riga")) & "|")

                    ElseIf sTtd_Tipo = "C" Then
                      sHintRiga = oApp.Tr(Me, 130366040297044635, "Ordine di produzione (anno |" & NTSCInt(tb_ord.Rows(j).Item("ttd_anno")) & _
                      "|) n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_numord")) & NTSCStr(IIf(NTSCStr(tb_ord.Rows(j).Item("ttd_serie")) = " ", "", "\" & NTSCStr(tb_ord.Rows(j).Item("ttd_serie")))) & _
                      "| riga |" & NTSCInt(tb_ord.Rows(j).Item("ttd_riga")) & "|")

                    ElseIf sTtd_Tipo = "D" Then
                      sHintRiga = oApp.Tr(Me, 130366040780635290, "Impegno di trasferimento (anno |" & NTSCInt(tb_ord.Rows(j).Item("ttd_anno")) & _
                      "|) n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_numord")) & NTSCStr(IIf(NTSCStr(tb_ord.Rows(j).Item("ttd_serie")) = " ", "", "\" & NTSCStr(tb_ord.Rows(j).Item("ttd_serie")))) & _
                      "| riga |" & NTSCInt(tb_ord.Rows(j).Item("ttd_riga")) & "|")

                    ElseIf sTtd_Tipo = "E" Then
                      ' Proposal types have no document number, so their text shows the
                      ' progressive number instead.
                      sHintRiga = oApp.Tr(Me, 130366041250476033, "Proposta ordine a fornitore n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_progrol")) & "|")

                    ElseIf sTtd_Tipo = "F" Then
                      sHintRiga = oApp.Tr(Me, 130366041498443196, "Proposta ordine di produzione n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_progrol")) & "|")

                    ElseIf sTtd_Tipo = "G" Then
                      sHintRiga = oApp.Tr(Me, 130366041723754254, "Proposta impegno di trasferimento n. |" & NTSCInt(tb_ord.Rows(j).Item("ttd_progrol")) & "|")
                    End If

                    'La data suggerita non può precedere la data di elaborazione
                    If NTSCDate(.Item("datcons")) < dtDataElab Then
                      ' Delivery dates in the past are moved to dtDataElab.
                      dDataSugg = dtDataElab
                    Else
                      dDataSugg = NTSCDate(.Item("datcons"))
                    End If

                    ' The suggestion records the order's full quantity together with the part to
                    ' bring forward, the order's own delivery date, the suggested date and the
                    ' row's minimum order. A failed insert aborts the run.
                    If oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(.Item("ttd_codart")), _
                                  NTSCStr(tb_ord.Rows(j).Item("ttd_ump")), NTSCDec(tb_ord.Rows(j).Item("ttd_quant")), _
                                  dCurQtaFasO, NTSCDate(tb_ord.Rows(j).Item("ttd_datcons")), dDataSugg, _
                                  NTSCInt(tb_ord.Rows(j).Item("ttd_codmaga")), _
                                  NTSCInt(tb_ord.Rows(j).Item("ttd_commeca")), NTSCStr(tb_ord.Rows(j).Item("ttd_subcommeca")), _
                                  "AO", sHintRiga, NTSCStr(tb_ord.Rows(j).Item("ttd_tipork")), NTSCInt(tb_ord.Rows(j).Item("ttd_anno")), _
                                  NTSCStr(tb_ord.Rows(j).Item("ttd_serie")), NTSCInt(tb_ord.Rows(j).Item("ttd_numord")), _
                                  NTSCInt(tb_ord.Rows(j).Item("ttd_riga")), NTSCInt(tb_ord.Rows(j).Item("ttd_progrol")), _
                                  NTSCStr(tb_ord.Rows(j).Item("ttd_tctaglia")), NTSCInt(tb_ord.Rows(j).Item("ttd_tcindtagl")), _
                                  NTSCInt(tb_ord.Rows(j).Item("ttd_faseterz")), dMinOrd) = False Then
                      Return False
                    End If
                  End If

                  j += 1
                Loop

                ' The candidate table is emptied before the next row refills it.
                tb_ord.Clear()
                tb_ord.Dispose()

              End If

              'Se ci sono ancora anticipi
              If dQtaAntic > 0 Then
                ' Quantity still uncovered after all candidates is only logged, with the window
                ' end, as a warning; no suggestion is written for it.
                LogWrite(oApp.Tr(Me, 130366041998283747, "Segnalazione anticipi: articolo '|" & NTSCStr(.Item("ttd_codart")) & "|', fase |" & NTSCInt(.Item("ttd_faseterz")) & _
                "|, taglia '|" & UCase(NTSCStr(.Item("taglia"))) & _
                "|', magazzino |" & NTSCInt(.Item("ttd_codmaga")) & _
                "|, commessa |" & NTSCInt(.Item("ttd_commeca")) & "|: non trovati ordini da anticipare al |" & _
                NTSCDate(.Item("datcons")) & "| nel periodo successivo fino al |" & dtDatAntic & _
                "| per |" & Format(dQtaAntic, oApp.FormatQta) & "| quantità."), True)
              End If
            End If
          End If

          ' The current key is saved after processing so the next row compares against it,
          ' including rows that were skipped.
          sCurCodArt = NTSCStr(.Item("ttd_codart"))
          nCurFaseTerz = NTSCInt(.Item("ttd_faseterz"))
          nCurCodMag = NTSCInt(.Item("ttd_codmaga"))
          nCurCommEca = NTSCInt(.Item("ttd_commeca"))
          nTcIndTagl = NTSCInt(.Item("ttd_tcindtagl"))
        End With
      Next
      tb_art.Clear()
      tb_art.Dispose()

      ' Reached only when every lookup and insert succeeded.
      Return True

    Catch ex As Exception
      ' The error is always logged. It is then either rethrown wrapped in NTSException or sent as
      ' a remote event, and Exit Function returns the Boolean default False.
      LogWrite(ex.Message, True)
      If GestErrorCallThrow() = True Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Exit Function
      End If
    End Try

  End Function

End Class
