' Generates "PO" (postpone) action suggestions for the MRP run. Through the oCldEmrp data layer it
' reads one row per key (article, phase, size index, warehouse, job order) and date, and reads the
' cumulative availability on each date. Where there is surplus stock, it walks that date's orders
' and looks for a later date to move each one to. Each order that can be moved gets a suggestion
' row and a follow-up data-layer call. Any data call that returns False stops the whole pass with
' False.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__SQL
Imports SytaVan.CLDDBEMRP
Imports SytaVan.CLEDBTRDB
Imports SytaVan.CLE__APP

Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB

	'Introdotta classe di oggetti "CLD"

	Public Overridable Function SegnalaPosticipi() As Boolean
		Dim dQtaPost, dMinOrd, dDisp, dQtaOrd, dSomma, dQtaProgr As Decimal
		Dim dtNuovaData As Date
		Dim dttArt As New DataTable
		Dim dttSomma As New DataTable
		Dim dttOrd As New DataTable
		Dim dttFabb As New DataTable
		Dim i, nRigaSucc, j, nCommeca, nContaRighe, nRighe, nMaga, nFase, nIndTagl As Integer
		Dim strCodart, strDescr As String
		Dim k As Integer
		Dim dtrT As DataRow
		Try
			' Progress is shown both as a remote label event and in the log before any work
			' starts.
			ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366046022476742, "Passo 10 di 12: suggerimenti azione (posticipi)...")))
			LogWrite(CStr(DateTime.Now) & oApp.Tr(Me, 130366046162319597, " Passo 10 di 12: suggerimenti azione (posticipi)..."), False)

			' This preparatory data step must succeed before the key/date rows are read.
			If Not oCldEmrp.SegnalaPosticipi_0(strDittaCorrente) Then Return False

			nRighe = 0
			nContaRighe = 0
			strCodart = ""
			nFase = 0
			nIndTagl = 0
			nMaga = 0
			nCommeca = 0
			dQtaPost = 0
			dDisp = 0

			If Not oCldEmrp.SegnalaPosticipi_1(strDittaCorrente, dtMinAntPost, bFiltroArticoli, lIITTstlocs, dttArt) Then Return False

			' An empty set means there is nothing to postpone, which counts as success rather than
			' failure.
			If dttArt.Rows.Count = 0 Then Return True

			nRighe = dttArt.Rows.Count
			For i = 0 To dttArt.Rows.Count - 1
				dtrT = dttArt.Rows(i)
				' The key is taken from the next row. On the last row it is blanked, so the check
				' below passes only when the next row holds the same key: the last date of a key
				' has no later date to move an order to.
				nRigaSucc = i + 1
				If nRigaSucc <> nRighe Then
					strCodart = NTSCStr(dttArt.Rows(nRigaSucc)!ttd_codart)
					nFase = NTSCInt(dttArt.Rows(nRigaSucc)!ttd_faseterz)
					nIndTagl = NTSCInt(dttArt.Rows(nRigaSucc)!ttd_tcindtagl)
					nMaga = NTSCInt(dttArt.Rows(nRigaSucc)!ttd_codmaga)
					nCommeca = NTSCInt(dttArt.Rows(nRigaSucc)!ttd_commeca)
				Else
					strCodart = ""
					nFase = 0
					nIndTagl = 0
					nMaga = 0
					nCommeca = 0
				End If
				nContaRighe += 1

				dSomma = 0
				' The single "Somma" row gives the availability for this key on this row's date;
				' with no row it stays 0 and nothing is postponed.
				If Not oCldEmrp.SegnalaPosticipi_1_1(strDittaCorrente, NTSCStr(dtrT!ttd_codart), NTSCInt(dtrT!ttd_faseterz), NTSCInt(dtrT!ttd_tcindtagl), NTSCInt(dtrT!ttd_codmaga), NTSCDate(dtrT!datcons), NTSCInt(dtrT!ttd_commeca), dttSomma) Then Return False
				If dttSomma.Rows.Count <> 0 Then dSomma = ArrDbl(NTSCDec(dttSomma.Rows(0)!Somma), 3)
				dttSomma.Clear()
				dttSomma.Dispose()
				dDisp = dSomma

				' Only rows whose key matches the following row get past this check.
				If strCodart = NTSCStr(dtrT!ttd_codart) And nFase = NTSCInt(dtrT!ttd_faseterz) And nIndTagl = NTSCInt(dtrT!ttd_tcindtagl) And nMaga = NTSCInt(dtrT!ttd_codmaga) And nCommeca = NTSCInt(dtrT!ttd_commeca) Then
					' Policies "M" and "N" keep the minimum stock scomin untouched, so they need
					' availability above it; every other policy needs only positive availability.
					If (dDisp > 0 And (NTSCStr(dtrT!polriord) <> "M" And NTSCStr(dtrT!polriord) <> "N")) Or (dDisp > NTSCDec(dtrT!scomin) And (NTSCStr(dtrT!polriord) = "M" Or NTSCStr(dtrT!polriord) = "N")) Then
						' Dates earlier than dtMinAntPost are never offered for postponement.
						If NTSCDate(dtrT!datcons) >= dtMinAntPost Then
							dQtaPost = 0
							dMinOrd = NTSCDec(dtrT!minord)
							Select Case NTSCStr(dtrT!polriord)
								Case "M", "N"
									' Example: availability 50 with scomin 10 under policy "M"
									' gives 40 to postpone; under any other policy it would be 50.
									dQtaPost = ArrDbl(dDisp - NTSCDec(dtrT!scomin), 3)
								Case Else
									dQtaPost = ArrDbl(dDisp, 3)
							End Select

							If dQtaPost > 0 Then
								' The target date is the delivery date plus GGpost days, and
								' RaggDateEx may then shift it.
								dtNuovaData = DateAdd("d", CDbl(NTSCDec(dtrT!GGpost)), dtrT!datcons)
								If Not RaggDateEx(dtNuovaData, False, NTSCStr(dtrT!ttd_codart), NTSCInt(dtrT!ttd_faseterz), NTSCInt(dtrT!ttd_codmaga), 1, dtNuovaData) Then Return False

								If Not oCldEmrp.SegnalaPosticipi_1_2(strDittaCorrente, NTSCStr(dtrT!ttd_codart), NTSCInt(dtrT!ttd_faseterz), NTSCInt(dtrT!ttd_tcindtagl), NTSCInt(dtrT!ttd_codmaga), NTSCDate(dtrT!datcons), NTSCInt(dtrT!ttd_commeca), dQtaPost, dttOrd) Then Return False

								j = 0
								' Orders are consumed in the order the data layer returns them,
								' and the loop stops as soon as the remaining quantity reaches 0.
								Do While j <> dttOrd.Rows.Count And dQtaPost > 0
									dQtaOrd = ArrDbl(NTSCDec(dttOrd.Rows(j)!ttd_quant), 3)
									' An order is never split: with 40 left, an order of 30 is
									' handled and leaves 10, and a following order of 15 is then
									' skipped.
									If dQtaPost >= dQtaOrd Then
										dQtaProgr = 0
										If Not oCldEmrp.SegnalaPosticipi_1_2_1(strDittaCorrente, NTSCStr(dtrT!ttd_codart), NTSCInt(dtrT!ttd_faseterz), NTSCInt(dtrT!ttd_tcindtagl), NTSCInt(dtrT!ttd_codmaga), NTSCDate(dtrT!datcons), NTSCInt(dtrT!ttd_commeca), dttFabb) Then Return False

										k = 0
										Do While k <> dttFabb.Rows.Count
											' dQtaProgr is a running total of requirement
											' quantities, accumulated in dttFabb row order.
											dQtaProgr = dQtaProgr + NTSCDec(dttFabb.Rows(k)!quant)
											If NTSCDate(dttFabb.Rows(k)!datcons) >= dtNuovaData Then
												' From the target date onward, the first requirement
												' date at which the running total (less scomin for
												' "M"/"N") is still below the order quantity becomes
												' the order's new date.
												If ArrDbl(NTSCDec(IIf(NTSCStr(dtrT!polriord) = "N" Or NTSCStr(dtrT!polriord) = "M", dQtaProgr - NTSCDec(dtrT!scomin), dQtaProgr)), 3) < dQtaOrd Then
													dQtaPost = ArrDbl(dQtaPost - dQtaOrd, 3)
													dDisp = ArrDbl(dDisp - dQtaOrd, 3)

													strDescr = ""
													Select Case NTSCStr(dttOrd.Rows(j)!ttd_tipo)
														Case "B"
															strDescr = oApp.Tr(Me, 130366046564035776, "Ordine a fornitore (anno |" & NTSCInt(dttOrd.Rows(j)!ttd_anno) & "|) n. |" & NTSCInt(dttOrd.Rows(j)!ttd_numord) & NTSCStr(IIf(NTSCStr(dttOrd.Rows(j)!ttd_serie) = " ", "", "\" & NTSCStr(dttOrd.Rows(j)!ttd_serie))) & "| riga |" & NTSCInt(dttOrd.Rows(j)!ttd_riga) & "|")
														Case "C"
															strDescr = oApp.Tr(Me, 130366046984033088, "Ordine di produzione (anno |" & NTSCInt(dttOrd.Rows(j)!ttd_anno) & "|) n. |" & NTSCInt(dttOrd.Rows(j)!ttd_numord) & NTSCStr(IIf(NTSCStr(dttOrd.Rows(j)!ttd_serie) = " ", "", "\" & NTSCStr(dttOrd.Rows(j)!ttd_serie))) & "| riga |" & NTSCInt(dttOrd.Rows(j)!ttd_riga) & "|")
														Case "D"
															strDescr = oApp.Tr(Me, 130366047486686121, "Impegno di trasferimento (anno |" & NTSCInt(dttOrd.Rows(j)!ttd_anno) & "|) n. |" & NTSCInt(dttOrd.Rows(j)!ttd_numord) & NTSCStr(IIf(NTSCStr(dttOrd.Rows(j)!ttd_serie) = " ", "", "\" & NTSCStr(dttOrd.Rows(j)!ttd_serie))) & "| riga |" & NTSCInt(dttOrd.Rows(j)!ttd_riga) & "|")
														Case "E"
															strDescr = oApp.Tr(Me, 130366047966995547, "Proposta ordine a fornitore n. |" & NTSCInt(dttOrd.Rows(j)!ttd_progrol) & "|")
														Case "F"
															strDescr = oApp.Tr(Me, 130366048208400252, "Proposta ordine di produzione n. |" & NTSCInt(dttOrd.Rows(j)!ttd_progrol) & "|")
														Case "G"
															strDescr = oApp.Tr(Me, 130366048574335410, "Proposta impegno di trasferimento n. |" & NTSCInt(dttOrd.Rows(j)!ttd_progrol) & "|")
													End Select

													' Both quantities are the full order quantity; the
													' old date is the order's delivery date and the new
													' date is the chosen requirement date.
													If Not oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(dtrT!ttd_codart), NTSCStr(dttOrd.Rows(j)!ttd_ump), NTSCDec(dttOrd.Rows(j)!ttd_quant), NTSCDec(dttOrd.Rows(j)!ttd_quant), NTSCDate(dttOrd.Rows(j)!ttd_datcons), NTSCDate(dttFabb.Rows(k)!datcons), NTSCInt(dttOrd.Rows(j)!ttd_codmaga), NTSCInt(dttOrd.Rows(j)!ttd_commeca), NTSCStr(dttOrd.Rows(j)!ttd_subcommeca), "PO", strDescr, NTSCStr(dttOrd.Rows(j)!ttd_tipork), NTSCInt(dttOrd.Rows(j)!ttd_anno), NTSCStr(dttOrd.Rows(j)!ttd_serie), NTSCInt(dttOrd.Rows(j)!ttd_numord), NTSCInt(dttOrd.Rows(j)!ttd_riga), NTSCInt(dttOrd.Rows(j)!ttd_progrol), NTSCStr(dttOrd.Rows(j)!ttd_tctaglia), NTSCInt(dttOrd.Rows(j)!ttd_tcindtagl), NTSCInt(dttOrd.Rows(j)!ttd_faseterz), dMinOrd) Then Return False

													If Not oCldEmrp.SegnalaPosticipi_1_2_2(strDittaCorrente, NTSCDate(dttFabb.Rows(k)!datcons), NTSCInt(dttOrd.Rows(j)!ttd_progr)) Then Return False

													' At most one suggestion is written per order.
													Exit Do
												End If
											ElseIf dQtaProgr < dQtaOrd Then
												Exit Do
											End If
											k += 1
										Loop
										' The requirement list is reloaded for each order that
										' fits, because quantities may have changed after the
										' previous suggestion.
										dttFabb.Clear()
										dttFabb.Dispose()
									End If
									j += 1
								Loop
								dttOrd.Clear()
								dttOrd.Dispose()
							End If
						End If
					End If
				End If
				dtrT = Nothing
			Next
			dttArt.Clear()
			dttArt.Dispose()

			Return True
		Catch ex As Exception
			' After logging, GestErrorCallThrow decides whether to rethrow or raise a remote
			' event. In the remote-event case the function ends without a Return and so yields
			' False.
			LogWrite(ex.Message, True)
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function

End Class
