' Flags existing orders and proposals that could be cancelled for articles whose planned quantity
' exceeds what their reorder policy needs, recording each as a "CO" suggestion through
' InsertZZSuggaz. SegnalaAnnullamenti first loads the candidate article rows and works out an
' excess quantity per row. It then walks that article's delivery dates, and for each date its
' orders. Each order's quantity is taken off the excess until nothing is left. Every database read
' and write goes through oCldEmrp, and any failed call stops the whole run with False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Imports SytaVan.CLDDBEMRP
Imports SytaVan.CLSDocumentoMemTrasf
Imports SytaVan.CLE__CNT
Imports SytaVan.NTSStatusBar
Imports SytaVan.CLDDatiPropostaTrasferimento

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    '------------------------------------------------------------------------------------
    Public Overridable Function SegnalaAnnullamenti() As Boolean

        ' Three tables are filled by oCldEmrp in turn: candidate articles with their policy data,
        ' the delivery dates of one article, and the orders or proposals due on one date.
        Dim dttSuggMRP As New DataTable, dttCons As New DataTable, dttOrd As New DataTable

        Dim nI As Integer
        Dim nRowCnt As Integer, nSuggCount As Integer
        Dim strDescrRiga As String
        Dim nRow As Integer
        Dim nOrd As Integer
        ' These are Decimal despite the dbl prefix, and every quantity derived from them is
        ' rounded to three decimals with ArrDbl.
        Dim dblSugQuant As Decimal
        Dim dblQtaMinOrd As Decimal
        Dim dblMinOrd As Decimal

        Try
            ' Reports progress on the status label and in the log before any data is read.
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366051429942134, "Passo 10 di 12: suggerimenti azione (annullamenti)...")))
            LogWrite(System.DateTime.Now & oApp.Tr(Me, 130366051524160281, " Passo 10 di 12: suggerimenti azione (annullamenti)..."), False)

            'se filtro articoli, non devo considerare le merci in transito
            If Not oCldEmrp.SegnalaAnnullamenti_1(strDittaCorrente, strDatMinAnnul, bFiltroArticoli, lIITTstlocs, dttSuggMRP) Then Return False
            ' With no candidate rows there is nothing to signal, which counts as success.
            If dttSuggMRP.Rows.Count = 0 Then Return True
            nRowCnt = dttSuggMRP.Rows.Count : nSuggCount = 0
            For nI = 0 To dttSuggMRP.Rows.Count - 1

                Dim r As DataRow = dttSuggMRP.Rows(nI)

                nSuggCount += 1

                ' Resetting here keeps one article's excess from carrying into the next row when
                ' its policy sets no quantity.
                dblSugQuant = 0
                'domanda minima di ordinazione (se considerata)
                dblMinOrd = 0

                ' The raw minimum order quantity is kept for every policy and passed unchanged as
                ' the last argument of each suggestion written for this row.
                dblQtaMinOrd = NTSCDec(r("minord"))
                ' The excess quantity depends on the policy code. G takes the whole quantity. F
                ' and O take it only when it is above minord. M subtracts scomin once the quantity
                ' is above minord plus scomin. N subtracts scomax once it is above scomax. For
                ' example, under M with quant 50, minord 10 and scomin 15, 50 is above 25, so the
                ' excess is 35.
                Select Case NTSCStr(r("polriord"))
                    Case "G" 'Minimo/massimo giacenza
                        dblMinOrd = 0
                        dblSugQuant = ArrDbl(NTSCDec(r("quant")), 3)
                    Case "F", "O" 'Fabbisogno (in in ogni caso, anche se il fabbisogno è minore della domanda minima)
                        'o Periodo d'ordine (con ultimo periodo d'ordine sempre considerato).
                        dblMinOrd = NTSCDec(r("minord"))
                        If NTSCDec(r("quant")) > NTSCDec(r("minord")) Then dblSugQuant = ArrDbl(NTSCDec(r("quant")), 3)
                    Case "M" 'Minimo giacenza.
                        dblMinOrd = NTSCDec(r("minord")) + NTSCDec(r("scomin"))
                        If NTSCDec(r("quant")) > (NTSCDec(r("minord")) + NTSCDec(r("scomin"))) Then
                            dblSugQuant = ArrDbl(NTSCDec(r("quant")) - NTSCDec(r("scomin")), 3)
                        End If
                    Case "N" 'Non pianificato.
                        dblMinOrd = NTSCDec(r("scomax"))
                        If NTSCDec(r("quant")) > NTSCDec(r("scomax")) Then
                            dblSugQuant = ArrDbl(NTSCDec(r("quant")) - NTSCDec(r("scomax")), 3)
                        End If
                End Select

                ' An excess of zero or less skips the article, as does any policy code other than
                ' G, F, O, M or N.
                If dblSugQuant > 0 Then

                    'key violation? concatenare più record nella stessa causale
                    If Not oCldEmrp.SegnalaAnnullamenti_1_1(strDittaCorrente, NTSCStr(r("ttd_codart")), NTSCInt(r("ttd_faseterz")), NTSCInt(r("ttd_tcindtagl")), NTSCInt(r("ttd_codmaga")),
                                                            NTSCInt(r("ttd_commeca")), dttCons) Then Return False

                    ' Delivery dates are walked one by one and stop as soon as the excess is used
                    ' up.
                    If dttCons.Rows.Count <> 0 Then

                        nRow = 0
                        ' The loop stops on the first date earlier than strDatMinAnnul rather than
                        ' skipping it, so every later row is ignored as well.
                        Do While nRow <> dttCons.Rows.Count And dblSugQuant > 0

                            'non considerare date passate
                            If NTSCDate(dttCons.Rows(nRow)("ttd_datcons")) < CDate(strDatMinAnnul) Then Exit Do

                            'bug #118902
                            If NTSCDec(dttCons.Rows(nRow)("quant")) >= 0 Then

                                ' Dates whose quantity is negative are passed over. For the
                                ' others, the orders and proposals of the same article, phase,
                                ' size index, warehouse and commessa are loaded for that exact
                                ' delivery date.
                                If Not oCldEmrp.SegnalaAnnullamenti_1_1_1(strDittaCorrente, nckSugType(1), NTSCStr(r("ttd_codart")), NTSCInt(r("ttd_faseterz")), NTSCInt(r("ttd_tcindtagl")),
                                                                          NTSCInt(r("ttd_codmaga")), NTSCInt(r("ttd_commeca")), NTSCDate(dttCons.Rows(nRow)("ttd_datcons")), dttOrd) Then Return False

                                ' Orders are used in the order they were returned, each reducing
                                ' the remaining excess.
                                nOrd = 0
                                ' An order that fits entirely within the remaining excess is
                                ' suggested for full cancellation and subtracted. The first one
                                ' that is larger gets a partial suggestion. For example, an excess
                                ' of 35 against orders of 20 and 30 gives a full cancellation of
                                ' 20, then a partial one of 15.
                                Do While nOrd <> dttOrd.Rows.Count And dblSugQuant > 0

                                    'se ci sono documenti che compensano tutto, interrompi sia documenti che loop range date
                                    If ArrDbl(NTSCDec(dttOrd.Rows(nOrd)("ttd_quant")), 3) <= dblSugQuant Then

                                        'se la domanda minima è minore dell'annullamento da segnalare, considera intero annullamento e compensa con documenti
                                        dblSugQuant = ArrDbl(dblSugQuant - NTSCDec(dttOrd.Rows(nOrd)("ttd_quant")), 3)

                                        ' The description is rebuilt for every order, so a type
                                        ' not matched below leaves it empty instead of repeating
                                        ' the previous one.
                                        strDescrRiga = ""

                                        ' Confirmed orders (B, C, D) are described by year,
                                        ' number, series and row, where a series of a single space
                                        ' is left out. Proposals (E, F, G) are described by
                                        ' ttd_progrol only.
                                        Select Case NTSCStr(dttOrd.Rows(nOrd)("ttd_tipo"))
                                            Case "B" 'Ordine a fornitore
                                                strDescrRiga = oApp.Tr(Me, 130366052527591359, _
                                                                       "Ordine a fornitore (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "C" 'Ordine di produzione
                                                strDescrRiga = oApp.Tr(Me, 130366053373523445, _
                                                                       "Ordine di produzione (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "D" 'Impegno di trasferimento
                                                strDescrRiga = oApp.Tr(Me, 130366053952425990, _
                                                                       "Impegno di trasferimento (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "E" 'Proposta ordine a fornitore
                                                strDescrRiga = oApp.Tr(Me, 130366054396798146, "Proposta ordine a fornitore n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                            Case "F" 'Proposta ordine di produzione
                                                strDescrRiga = oApp.Tr(Me, 130366054877263821, "Proposta ordine di produzione n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                            Case "G" 'Proposta impegno di trasferimento
                                                strDescrRiga = oApp.Tr(Me, 130366055114449803, "Proposta impegno di trasferimento n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                        End Select

                                        ' For a full cancellation, both quantity arguments are the
                                        ' order's own quantity, and the date recorded is the
                                        ' delivery date being scanned.
                                        If Not oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(r("ttd_codart")), NTSCStr(dttOrd.Rows(nOrd)("ttd_ump")), NTSCDec(dttOrd.Rows(nOrd)("ttd_quant")), NTSCDec(dttOrd.Rows(nOrd)("ttd_quant")),
                                                                       NTSCDate(dttCons.Rows(nRow)("ttd_datcons")), NTSCDate(""), NTSCInt(dttOrd.Rows(nOrd)("ttd_codmaga")),
                                                                       NTSCInt(dttOrd.Rows(nOrd)("ttd_commeca")), NTSCStr(dttOrd.Rows(nOrd)("ttd_subcommeca")), "CO", strDescrRiga, NTSCStr(dttOrd.Rows(nOrd)("ttd_tipork")), NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")),
                                                                       NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")), NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")), NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")), NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")),
                                                                       NTSCStr(dttOrd.Rows(nOrd)("ttd_tctaglia")), NTSCInt(dttOrd.Rows(nOrd)("ttd_tcindtagl")), NTSCInt(dttOrd.Rows(nOrd)("ttd_faseterz")), dblQtaMinOrd) Then Return False

                                        'key violation? concatenare più record nella stessa causale
                                    Else

                                        ' Same description rules as the full-cancellation branch,
                                        ' applied to the order that only partly fits.
                                        strDescrRiga = ""

                                        Select Case NTSCStr(dttOrd.Rows(nOrd)("ttd_tipo"))
                                            Case "B" 'Ordine a fornitore
                                                strDescrRiga = oApp.Tr(Me, 130366055349760797, _
                                                                       "Ordine a fornitore (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "C" 'Ordine di produzione
                                                strDescrRiga = oApp.Tr(Me, 130366055711789730, _
                                                                       "Ordine di produzione (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "D" 'Impegno di trasferimento
                                                strDescrRiga = oApp.Tr(Me, 130366056548659374, _
                                                                       "Impegno di trasferimento (anno |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")) & "|) n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")) & _
                                                                       NTSCStr(IIf(NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")) = " ", "", "\" & NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")))) & "| riga |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")) & "|")

                                            Case "E" 'Proposta ordine a fornitore
                                                strDescrRiga = oApp.Tr(Me, 130366057097093364, "Proposta ordine a fornitore n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                            Case "F" 'Proposta ordine di produzione
                                                strDescrRiga = oApp.Tr(Me, 130366057303654542, "Proposta ordine di produzione n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                            Case "G" 'Proposta impegno di trasferimento
                                                strDescrRiga = oApp.Tr(Me, 130366057543340508, "Proposta impegno di trasferimento n. |" & NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")) & "|")

                                        End Select

                                        ' For a partial cancellation, the order's quantity is
                                        ' recorded alongside the remaining excess, which is the
                                        ' amount actually suggested for cancellation.
                                        If Not oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(r("ttd_codart")), NTSCStr(dttOrd.Rows(nOrd)("ttd_ump")), NTSCDec(dttOrd.Rows(nOrd)("ttd_quant")), dblSugQuant,
                                                                       NTSCDate(dttCons.Rows(nRow)("ttd_datcons")), NTSCDate(""), NTSCInt(dttOrd.Rows(nOrd)("ttd_codmaga")),
                                                                       NTSCInt(dttOrd.Rows(nOrd)("ttd_commeca")), NTSCStr(dttOrd.Rows(nOrd)("ttd_subcommeca")), "CO", strDescrRiga, NTSCStr(dttOrd.Rows(nOrd)("ttd_tipork")), NTSCInt(dttOrd.Rows(nOrd)("ttd_anno")),
                                                                       NTSCStr(dttOrd.Rows(nOrd)("ttd_serie")), NTSCInt(dttOrd.Rows(nOrd)("ttd_numord")), NTSCInt(dttOrd.Rows(nOrd)("ttd_riga")), NTSCInt(dttOrd.Rows(nOrd)("ttd_progrol")),
                                                                       NTSCStr(dttOrd.Rows(nOrd)("ttd_tctaglia")), NTSCInt(dttOrd.Rows(nOrd)("ttd_tcindtagl")), NTSCInt(dttOrd.Rows(nOrd)("ttd_faseterz")), dblQtaMinOrd) Then Return False

                                        ' Zeroing the excess ends both the order loop and the date
                                        ' loop, because each checks for a positive excess.
                                        dblSugQuant = 0

                                    End If

                                    nOrd += 1

                                Loop

                                ' Clear leaves the order table without rows before it is passed
                                ' again for the next delivery date.
                                dttOrd.Clear()
                                dttOrd.Dispose()

                            End If

                            nRow += 1

                        Loop

                    End If

                    ' The dates table is emptied once per article before the same table is passed
                    ' again for the next candidate row.
                    dttCons.Clear()
                    dttCons.Dispose()

                End If

            Next nI

            dttSuggMRP.Clear()
            dttSuggMRP.Dispose()

            ' Reached only when every read and insert succeeded for all candidate rows.
            Return True

        Catch ex As Exception

            ' The message is logged first. GestErrorCallThrow then decides whether the error is
            ' raised to the caller or sent as a remote event. In the second case the function ends
            ' without a Return, so it yields False.
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function
    '------------------------------------------------------------------------------------

End Class
