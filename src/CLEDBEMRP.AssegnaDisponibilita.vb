' Assigns the available stock of an article, phase and warehouse to a requirement and returns
' False as soon as any data-layer call fails. Unless bSaltaLoop is set, it first works through the
' availability rows loaded by oCldEmrp. For each row it computes a valuation date and offers the
' row's quantity to the order-linked customer (priority 1) and then unlinked (priority 2) through
' AssegnaDisponibilitaCollega. It then updates or deletes the temporary availability row. The
' requirement's own quantity then goes through the same date logic and the same two assignment
' calls, and any positive dQuant is also written to the ZZ temporary table. dQuantNonAss receives
' dQuant at the end.
Imports SytaVan.CLN__STD

Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB
	'
	'
	'
	Public Overridable Function AssegnaDisponibilita(ByVal strCodart As String, _
												   ByVal nFase As Integer, _
												   ByVal nCodmaga As Integer, _
												   ByVal dtDataCons As System.DateTime, _
												   ByVal lCommeca As Integer, _
												   ByVal lCommecaOrd As Integer, _
												   ByVal dQuant As Decimal, _
												   ByVal nGGant As Integer, _
												   ByVal strFATipork As String, _
												   ByVal nFAAnno As Integer, _
												   ByVal strFASerie As String, _
												   ByVal lFANumord As Integer, _
												   ByVal lFARiga As Integer, _
												   ByVal lFAListProd As Integer, _
												   ByVal lFAPrevVend As Integer, _
												   ByVal lFAProgrOL As Integer, _
												   ByVal lFAProgrOLTMP As Integer, _
												   ByVal lFATaskid As Integer, _
												   ByVal lFaCommessaTask As Integer, _
												   ByVal strFAImpl As String, _
												   ByRef dQuantNonAss As Decimal, _
												   ByVal nIndiceTaglia As Integer, _
												   ByVal strDescrTaglia As String, _
												   ByVal bSaltaLoop As Boolean, _
												   ByVal strPerRagg As String, _
												   ByVal nGgRagg As Integer _
												   ) As Boolean
		'
		Dim cTabDisp As New DataTable
		' The Ori variables keep each row's figures as read, and the working copies are passed to
		' the assignment calls. Comparing the two later decides whether the temporary row must be
		' rewritten.
		Dim nSpQTaDispCmcordCliOri As Integer
		Dim dSpQTaDispCmcordQtaOri As Decimal						'Quantita ordinata originaria
		Dim nSpQTaDispCmcordCli As Integer
		Dim dSpQTaDispCmcordQta As Decimal							'Quantita ordinata copiata
		Dim dtDateValutCalc As System.DateTime
        '
        Dim ti As Integer
        Dim tn As Integer
        Dim oRiga As DataRow
		Try
			'
			Dim cParSt As New ArrayList(New Object() {strCodart, nFase, nCodmaga, dtDataCons, lCommeca, lCommecaOrd, dQuant, nGGant, strFATipork, nFAAnno, strFASerie, lFANumord, lFARiga, lFAListProd, lFAPrevVend, lFAProgrOL, lFAProgrOLTMP, lFATaskid, lFaCommessaTask, strFAImpl, dQuantNonAss, nIndiceTaglia, strDescrTaglia, bSaltaLoop, strPerRagg, nGgRagg})
            '
            Dim cRetSt As Object = Nothing

            ' A custom override may take over the whole method. Index 20 of cParSt is the
            ' dQuantNonAss slot, so the ByRef output is copied back from it before the custom
            ' result is returned.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), cParSt, cRetSt) = True Then
				' NTSCDec converts whatever the custom code left in the list, so the caller still
				' gets a Decimal.
				dQuantNonAss = NTSCDec(cParSt.Item(20))
				Return CType(cRetSt, Boolean)
			End If

			' When bSaltaLoop is True, the loop over existing availability rows is skipped and
			' only the requirement passed in is processed.
			If bSaltaLoop = False Then
                ' Fills cTabDisp with availability rows filtered by company, article, phase, size
                ' index, warehouse and lCommeca. Each row is then handled independently.
                If oCldEmrp.AssegnaDisponibilita_1(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, lCommeca, cTabDisp) = False Then Return False
                For ti = 0 To cTabDisp.Rows.Count - 1
                    oRiga = cTabDisp.Rows(ti)
                    '
					nSpQTaDispCmcordCliOri = NTSCInt(oRiga.Item("tta_commecaord"))
					' A row that already carries a commessa loses its order link, so it cannot
					' take the priority 1 branch below.
					If NTSCInt((oRiga.Item("tta_commeca"))) > 0 Then nSpQTaDispCmcordCliOri = 0
					'
					'-----------------------------------------------------------
					'		CALCOLA DATA PER DISPONIBILITA POST PER ESTRA COMM
					'-----------------------------------------------------------
					'         GIORNI DI ANTICIPO/POSTICIPO SIA SU ARTICOLO CHE SU FASE
					'-----------------------------------------------------------
                    dtDateValutCalc = dtDataElab

                    ' With article grouping active, the base date is replaced by the grouped date
                    ' computed from strPerRagg and nGgRagg instead of dtDataElab.
                    If bRaggArtico = True Then dtDateValutCalc = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, nCodmaga, 1)

                    ' The row's delivery date and the base date are combined by
                    ' ConvDataValutazDisponib to give the date at which availability is valued.
                    dtDateValutCalc = ConvDataValutazDisponib(NTSCDate(oRiga.Item("tta_fadatcons")), dtDateValutCalc)

					' The anticipation days are applied only when the date is not before
					' dtMinAntPost. Example: nGGant 5 on the 10th gives the 15th, which RaggDateEx
					' then snaps to the grouping using the row's own warehouse, not nCodmaga.
					If nGGant > 0 And dtDateValutCalc >= dtMinAntPost Then
						dtDateValutCalc = DateAdd("d", nGGant, dtDateValutCalc)
						If RaggDateEx(dtDateValutCalc, False, strCodart, nFase, NTSCInt(oRiga.Item("tta_codmaga")), 1, dtDateValutCalc) = False Then Return False
					End If
                    '
                    '----------------------------------------------------
                    'ASSEGNA DISPONIBILITA AL CLIENTE DI PRIORITA' 1
                    '----------------------------------------------------
                    dSpQTaDispCmcordQtaOri = NTSCDec(oRiga.Item("tta_quant"))
                    dSpQTaDispCmcordQta = dSpQTaDispCmcordQtaOri
					' Priority 1 runs only for rows linked to a customer order and without a
					' commessa, and the True flag selects the linked assignment.
					If nSpQTaDispCmcordCliOri > 0 And NTSCInt((oRiga.Item("tta_commeca"))) = 0 Then
						If oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, True, strCodart, nFase, NTSCInt(oRiga.Item("tta_codmaga")), NTSCDate(oRiga.Item("tta_fadatcons")), NTSCInt(oRiga.Item("tta_commeca")), _
																														 NTSCInt(oRiga.Item("tta_commecaord")), _
																														 dSpQTaDispCmcordQta, NTSCStr(oRiga.Item("tta_fatipork")), NTSCInt(oRiga.Item("tta_faanno")), NTSCStr(oRiga.Item("tta_faserie")), NTSCInt(oRiga.Item("tta_fanumord")), NTSCInt(oRiga.Item("tta_fariga")), _
																														 NTSCInt(oRiga.Item("tta_faprogrlp")), _
																														 NTSCInt(oRiga.Item("tta_faprogrpv")), _
																														 NTSCInt(oRiga.Item("tta_faprogrol")), _
																														 NTSCInt(oRiga.Item("tta_fatprogrol")), _
																														 NTSCInt(oRiga.Item("tta_fataskid")), NTSCInt(oRiga.Item("INSTID")), _
																														 NTSCStr(oRiga.Item("tta_faimpl")), dtDateValutCalc, _
																														 nIndiceTaglia, strDescrTaglia) = False Then Return False
					End If
                    '
                    '----------------------------------------------------
                    'ASSEGNA DISPONIBILITA AL CLIENTE DI PRIORITA' 2
                    '----------------------------------------------------
                    If dSpQTaDispCmcordQta > 0 Then
						' Whatever quantity is still positive after priority 1 is offered with the
						' False flag, which selects the unlinked assignment.
						If oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, False, strCodart, nFase, NTSCInt(oRiga.Item("tta_codmaga")), NTSCDate(oRiga.Item("tta_fadatcons")), NTSCInt(oRiga.Item("tta_commeca")), _
																														 NTSCInt(oRiga.Item("tta_commecaord")), _
																														 dSpQTaDispCmcordQta, NTSCStr(oRiga.Item("tta_fatipork")), NTSCInt(oRiga.Item("tta_faanno")), NTSCStr(oRiga.Item("tta_faserie")), NTSCInt(oRiga.Item("tta_fanumord")), NTSCInt(oRiga.Item("tta_fariga")), _
																														 NTSCInt(oRiga.Item("tta_faprogrlp")), _
																														 NTSCInt(oRiga.Item("tta_faprogrpv")), _
																														 NTSCInt(oRiga.Item("tta_faprogrol")), _
																														 NTSCInt(oRiga.Item("tta_fatprogrol")), _
																														 NTSCInt(oRiga.Item("tta_fataskid")), NTSCInt(oRiga.Item("INSTID")), _
																														 NTSCStr(oRiga.Item("tta_faimpl")), dtDateValutCalc, _
																														 nIndiceTaglia, strDescrTaglia) = False Then Return False
					End If
                    '
                    '-------------------------------------------------
                    'allineamento temptadisp con i dati disponibilita
                    '-------------------------------------------------
                    If dSpQTaDispCmcordQta <= 0 Then
						' When nothing is left, the temporary row identified by tta_progr is
						' handled by AssegnaDisponibilita_1_1 instead of being updated.
						If oCldEmrp.AssegnaDisponibilita_1_1(strDittaCorrente, NTSCInt(oRiga.Item("tta_progr"))) = False Then Return False
					Else
						' Both quantities are rounded to 3 decimals before comparing, so 10.0004
						' against 10 counts as unchanged and no update is issued.
						If ArrDbl(dSpQTaDispCmcordQta, 3) <> ArrDbl(dSpQTaDispCmcordQtaOri, 3) Then
							' Stores the reduced remaining quantity on the same tta_progr row.
							If oCldEmrp.AssegnaDisponibilita_1_2(strDittaCorrente, NTSCInt(oRiga.Item("tta_progr")), dSpQTaDispCmcordQta) = False Then Return False
						End If
					End If
                    '
                    oRiga = Nothing
                Next
				' The table is emptied and disposed after the loop and is not used again in this
				' call.
				cTabDisp.Clear()
                cTabDisp.Dispose()
                '
            End If
            '
			If lCommeca > 0 Then lCommecaOrd = 0
            '
            dtDateValutCalc = dtDataElab
            ' The requirement's own valuation date follows the same grouping rule as each row in
            ' the loop, but starts from dtDataCons.
            If bRaggArtico = True Then dtDateValutCalc = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, nCodmaga, 1)
            ' Uses the requirement's delivery date rather than a row's tta_fadatcons.
            dtDateValutCalc = ConvDataValutazDisponib(dtDataCons, dtDateValutCalc)

            ' Here RaggDateEx uses nCodmaga, because no row warehouse applies to the requirement
            ' itself.
            If nGGant > 0 And dtDateValutCalc >= dtMinAntPost Then
				dtDateValutCalc = DateAdd("d", nGGant, dtDateValutCalc)
				If RaggDateEx(dtDateValutCalc, False, strCodart, nFase, nCodmaga, 1, dtDateValutCalc) = False Then Return False
			End If
            '
            '---------------------------------------------
            'elemento senza commessa CLIENTE = ordine cliente
            '---------------------------------------------
            If lCommecaOrd > 0 And lCommeca = 0 Then
				' A requirement tied to a customer order but without a commessa is first offered
				' as linked. lCommecaOrd was cleared just above whenever lCommeca is set, so this
				' branch only runs without a commessa.
				If oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, _
														 True, strCodart, nFase, nCodmaga, dtDataCons, _
														 lCommeca, _
														 lCommecaOrd, _
														 dQuant, strFATipork, nFAAnno, strFASerie, lFANumord, lFARiga, _
														 lFAListProd, _
														 lFAPrevVend, _
														 lFAProgrOL, _
														 lFAProgrOLTMP, _
														 lFATaskid, lFaCommessaTask, _
														 strFAImpl, dtDateValutCalc, nIndiceTaglia, strDescrTaglia) = False Then Return False
			End If
            '
            '----------------------------------------------------
            'ASSEGNA DISPONIBILITA NON COLLEGATA
            '----------------------------------------------------
            If dQuant > 0 Then
				' Any positive dQuant is then assigned unlinked, with the same date and
				' identifiers as the linked call.
				If oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, _
														 False, strCodart, nFase, nCodmaga, dtDataCons, _
														 lCommeca, _
														 lCommecaOrd, _
														 dQuant, strFATipork, nFAAnno, strFASerie, lFANumord, lFARiga, _
														 lFAListProd, _
														 lFAPrevVend, _
														 lFAProgrOL, _
														 lFAProgrOLTMP, _
														 lFATaskid, lFaCommessaTask, _
														 strFAImpl, dtDateValutCalc, nIndiceTaglia, strDescrTaglia) = False Then Return False
			End If
            '
            '------------------------------------------
            'sezione x temporanei
            '------------------------------------------
            If dQuant > 0 Then
				' A still-positive quantity is recorded in the ZZ temporary table with the
				' order-link, task and size data of the requirement. The remaining arguments are
				' passed as fixed values.
				If oCldEmrp.InsertZZAssDisp(strDittaCorrente, lFaCommessaTask, strCodart, nCodmaga, _
										  lCommeca, nFase, dQuant, _
										  strFATipork, nFAAnno, strFASerie, lFANumord, lFARiga, _
										  lFAListProd, lFAPrevVend, lFAProgrOL, lFAProgrOLTMP, _
										  dtDataCons, " ", 0, " ", 0, 0, 0, 0, #1/1/1900#, _
										  lFATaskid, "N", "N", lCommecaOrd, 3, strFAImpl, strDescrTaglia, nIndiceTaglia) = False Then Return False
			End If
            '
			dQuantNonAss = dQuant
            '
            Return True
        Catch ex As Exception
            ' Depending on the error setting, the error text from GestError is either thrown as an
            ' NTSException or raised as a remote event.
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ' In the event branch execution continues after the Try block instead of
                ' propagating the exception.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
        ' Reached only after a reported error. Nothing converted to Boolean is False, so the
        ' caller sees a failure.
        Return Nothing
    End Function
End Class
