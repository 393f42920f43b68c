' Records material requirements into the working tables of an MRP run. TrattaSl5_A handles a
' component under a produced order: it works out the job-order values and a latest order date. It
' then either inserts new ZZDispsca, temporary ORLIST (type "H") and optional ZZAssDisp rows, or,
' for a sized non-fractioned line that matches an existing grouped order, adds the quantities to
' that order's rows; the ORLIST progressive it used comes back in lRigaScrittaOL. TrattaSl5_B
' passes that progressive, with a work code, on to complete the rows written by TrattaSl5_A, so it
' has to follow it. TrattaSl5_C checks a component against the cached article tables, finds its
' lead time, grouping and low-level code, and writes a type "Y" ORLIST row plus a ZZFabSec row;
' the methods share the counter lContaOrList, the table ids lIIOrlist and lIIOrlisttc, the cached
' tables and the run flags, and each oCldEmrp call that returns False ends the method with False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLS__LOG
Imports SytaVan.CLE__STD
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLN__CFG
Imports SytaVan.CLDDBEMRP
Imports SytaVan.CLDDBTRDB
Imports SytaVan.CLEDBTRDB

Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB
	'cld interfaccia db

    'tabelle temporanee

    Public Overrides Function TrattaSl5_A(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal nMagImp As Integer, ByVal nUltmaga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByVal nARRRfence As Integer, ByVal dARFcorrlt As Decimal, ByVal strARGescomm As String, ByRef dtMaxOrd As Date, ByRef lRigaScrittaOL As Integer, ByRef lRigaScrittaDS As Integer, ByRef lConto As Integer, ByRef lTaskId As Integer, ByVal nFaseTerz As Integer, Optional ByVal bFrazionato As Boolean = False, Optional ByVal nIndiceTaglia As Integer = 0, Optional ByVal strDescrTaglia As String = " ", Optional ByRef bRaggruppaTaglie As Boolean = False) As Boolean
		Dim lCommecaDivers As Integer, lCommecaPiuArticolo As Integer
		Dim dttTskLavss As New DataTable
		Dim dttProgrDS As New DataTable
		Dim dttOrdRagg As New DataTable
		' Used only in the grouped-order branch, to find an existing ZZDispsca row for the order
		' and size.
		Dim dttZZDispsca As DataTable

		dttZZDispsca = New DataTable

		Try

			' A strARGescomm of "S" keeps lCommeca in both job-order values, "O" keeps it only in
			' lCommecaPiuArticolo, and any other value zeroes both; for example "O" with lCommeca
			' 120 gives lCommecaDivers 0 and lCommecaPiuArticolo 120.
			If strARGescomm = "S" Then
				lCommecaDivers = lCommeca
			Else
				lCommecaDivers = 0
			End If

			If strARGescomm = "S" Or strARGescomm = "O" Then
				lCommecaPiuArticolo = lCommeca
			Else
				lCommecaPiuArticolo = 0
			End If

			' Only on the first level with a task: the task type comes from TrattaMP5_SL5_1. Types
			' "B" and "C" clear lTaskId, which is ByRef, so the caller also sees 0. Any other
			' type, or no row at all, forces lCommecaPiuArticolo to lCommeca even when the article
			' flag had zeroed it.
			If (nLiv = 1) And (lTaskId <> 0) Then

				'leggo da TaskDativa il tipo task
				If Not oCldEmrp.TrattaMP5_SL5_1(strDittaCorrente, lCommeca, lTaskId, dttTskLavss) Then
					Return False
				End If
				If dttTskLavss.Rows.Count <> 0 Then
					If NTSCStr(dttTskLavss.Rows(0)("tsk_tipotask")) = "B" Or NTSCStr(dttTskLavss.Rows(0)("tsk_tipotask")) = "C" Then
						lTaskId = 0
					Else
						lCommecaPiuArticolo = lCommeca
					End If
				Else
					lCommecaPiuArticolo = lCommeca
				End If
				dttTskLavss.Clear()
				dttTskLavss.Dispose()
			End If


			'dtMaxOrd serve per trovare il minimo fra le scadenze dei componenti
			If bNonConsideraTempi Then
				dtMaxOrd = dtDataCons
			Else
				' Goes back from dtDataCons by the fence days plus Int(correction factor ×
				' primary-unit quantity), using a negative count in DateAddEx; for example fence
				' 5, factor 0.3 and quantity 12 give 5 + Int(3.6) = 8 days before delivery.
				dtMaxOrd = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", ((nARRRfence + Int(dARFcorrlt * dQuantump)) * -1), dtDataCons, 0, 0)
			End If
			' A positive nUltmaga replaces nCodmaga for every write below; 0 or a negative value
			' keeps the warehouse received.
			If nUltmaga > 0 Then
				nCodmaga = nUltmaga
			End If

			Dim drtTma() As DataRow
			' Reset before the lookup so that a warehouse nMagImp missing from dttTabMaga returns
			' an account of 0 to the caller.
			lConto = 0
			drtTma = dttTabMaga.Select("tb_codmaga = " & nMagImp)
			If drtTma.Length <> 0 Then
				lConto = NTSCInt(drtTma(0)("tb_magconto"))
			End If
			drtTma = Nothing

			' Below the first level the order references, progressives and task are written blank
			' or zero; only lTaskId is ByRef, so it is the only one of these the caller sees
			' cleared.
			If nLiv > 1 Then
				strTipork = " "
				nAnno = 0
				strSerie = " "
				lNumord = 0
				lRiga = 0
				lProgrOL = 0
				lProgrLP = 0
				lProgrPV = 0
				lTaskId = 0
			End If

			'calcolo l'eventuale riga su ORLIST da trovare da lettura su ZZDispsca 
			'cerco ordini raggruppati anche se non variano gli altri campi tranne quantita
			'problema: in FAB_SEC ne servono anche senza considerare l'ODL e il Cliente
			'oppure viene ereditata la commessa del padre

			Dim lProgrOLCerca As Integer = 0

			' Grouping onto an existing order is tried only for sized, non-fractioned lines. In
			' every other case lProgrOLCerca stays 0 and a new order is always created.
			If (nIndiceTaglia <> 0) And (bFrazionato = False) Then
				' Passes the keys of an "H" row in the temporary ORLIST under lIIOrlist: article,
				' phase, converted delivery date, warehouse, job order, units, task (first level
				' only), measures, and sub-job (blank when there is no job order), plus the flags
				' about measures and sub-job differences; the first row's ol_progr becomes the
				' order to group onto.
				If Not oCldEmrp.TrattaMP5_SL5_2(strDittaCorrente, lIIOrlist, "H", strCodpadre, nFaseTerz, ConvDataOrdlist(dtDataCons), nCodmaga, lCommecaPiuArticolo, strUnmis, strUMP, NTSCInt(IIf(nLiv = 1, lTaskId, 0)), dMisura1, dMisura2, dMisura3, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), bConsideraMisureNeiRaggrupp, bNonRaggSeSubCommDiv, dttOrdRagg) Then
					Return False
				End If
				If dttOrdRagg.Rows.Count <> 0 Then
					lProgrOLCerca = NTSCInt(dttOrdRagg.Rows(0).Item("ol_progr"))
				End If
				dttOrdRagg.Clear()
				dttOrdRagg.Dispose()
			End If

			'aggiorno ZZDispsca e ORLIST e scrivo anche ZZAssDisp sia su ordine raggruppato che non raggruppato
			If lProgrOLCerca = 0 Then

				' ByRef, so the caller learns whether grouping happened: False here, True in the
				' grouped branch.
				bRaggruppaTaglie = False
                ' The ZZDispsca row gets lContaOrList + 1, the progressive the ORLIST row below
                ' will take, because the counter is only increased after this call; swapping the
                ' two steps would leave the reference off by one. The row type is "I" on the first
                ' level and "K" below it.
                If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, lRiga, lContaOrList + 1, lProgrLP, lProgrPV, lLotto, lCommecaDivers, strUnmis, strUMP, dQuant, dQuantump, strSubc, lCodclie, lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 1, "I", "K")), "", "", dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFaseTerz, strDescrTaglia, nIndiceTaglia) Then
                    Return False
                End If

                ' TrattaSL5A_1 fills dttProgrDS with a "Progr" column; its first value is returned
                ' as lRigaScrittaDS, or 0 when no row comes back.
                If Not oCldEmrp.TrattaSL5A_1(strDittaCorrente, dttProgrDS) Then
                    Return False
                End If

                lRigaScrittaDS = 0
                If dttProgrDS.Rows.Count <> 0 Then
                    lRigaScrittaDS = NTSCInt(dttProgrDS.Rows(0).Item("Progr"))
                End If
                dttProgrDS.Clear()
                dttProgrDS.Dispose()

                '14/10/09 - A
                lContaOrList = lContaOrList + 1
                ' The increased shared counter becomes the progressive of the new type "H" row,
                ' with dtMaxOrd as its second date; the flag after the task is "N" for fractioned
                ' lines and "S" otherwise.
                If Not oCldEmrp.InsertTTOrlist(strDittaCorrente, lIIOrlist, lContaOrList, "H", lConto, strCodpadre, nCodmaga, 0, nMagImp, ConvDataOrdlist(dtDataCons), ConvDataOrdlist(dtMaxOrd), strUnmis, strUMP, dQuant, dQuantump, lCommecaPiuArticolo, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), lCodclie, lProgrFS, 0, dMisura1, dMisura2, dMisura3, nFaseTerz, NTSCInt(IIf(nLiv = 1, lTaskId, 0)), NTSCStr(IIf(bFrazionato, "N", "S")), "", " ", 0) Then
                    Return False
                End If

                'lo ricopio sempre nelle dimensioni della linea size
                If nIndiceTaglia <> 0 Then
                    ' Only sized lines get a size-table row, keyed by the same progressive and
                    ' carrying the primary-unit quantity.
                    If Not oCldEmrp.InsertTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, lContaOrList, dQuantump) Then
                        Return False
                    End If
                End If

                'scrivo ZZAssDisp 'vedere se ha senso farlo anche per articoli raggruppati e quindi quantita accumulata
                If bTrattaZZAssDisp Then
                    ' Written only when bTrattaZZAssDisp is set, and linked to the new ORLIST row
                    ' through lContaOrList; most other fields are passed as blanks, zeros and
                    ' #1/1/1900#.
                    If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, nCodmaga, lCommecaDivers, nFaseTerz, dQuantump, " ", 0, " ", 0, 0, 0, 0, 0, 0, #1/1/1900#, "H", 0, " ", 0, 0, 0, lContaOrList, dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                        Return False
                    End If
                End If

                ' The ORLIST progressive goes back to the caller, which later hands it to
                ' TrattaSl5_B.
                lRigaScrittaOL = lContaOrList

            Else

                'ordine raggruppato
                bRaggruppaTaglie = True
                ' Looks for an "I" or "K" ZZDispsca row already tied to the grouped order and size
                ' index; in this branch lContaOrList is never increased and every write points at
                ' lProgrOLCerca.
                If Not oCldEmrp.LeggiProgrZZDispsca(strDittaCorrente, "('I','K')", lProgrOLCerca, nIndiceTaglia, dttZZDispsca) Then
                    Return False
                End If
                If dttZZDispsca.Rows.Count = 0 Then
                    ' No existing row: a new one is inserted like in the other branch, but
                    ' referring to the grouped order rather than to a new progressive.
                    If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, strCodpadre, nCodmaga, dtDataCons, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrOLCerca, lProgrLP, lProgrPV, lLotto, lCommecaDivers, strUnmis, strUMP, dQuant, dQuantump, strSubc, lCodclie, lProgrFS, lProgrFS, NTSCStr(IIf(nLiv = 1, "I", "K")), "", "", dMisura1, dMisura2, dMisura3, NTSCStr(dtMaxOrd), lCommeca, 0, lConto, lTaskId, nFaseTerz, strDescrTaglia, nIndiceTaglia) Then
                        Return False
                    End If
                    If Not oCldEmrp.TrattaSL5A_1(strDittaCorrente, dttProgrDS) Then
                        Return False
                    End If
                    lRigaScrittaDS = 0
                    If dttProgrDS.Rows.Count <> 0 Then
                        lRigaScrittaDS = NTSCInt(dttProgrDS.Rows(0).Item("Progr"))
                    End If
                    dttProgrDS.Clear()
                    dttProgrDS.Dispose()
                Else
                    'aggiornamento della quantita se trovato progressivo
                    If Not oCldEmrp.AddQuantZZDispSca(strDittaCorrente, NTSCInt(dttZZDispsca.Rows(0).Item("ttd_progr")), dQuant, dQuantump) Then
                        Return False
                    End If
                    lRigaScrittaDS = NTSCInt(dttZZDispsca.Rows(0).Item("ttd_progr"))
                End If
                dttZZDispsca.Clear()
                dttZZDispsca.Dispose()

                ' The grouped order row also grows by both quantities. The size table is updated
                ' without a check on nIndiceTaglia, because this branch is reached only when that
                ' index is not 0.
                If Not oCldEmrp.AddQuantTTOrlist(strDittaCorrente, lIIOrlist, lProgrOLCerca, dQuant, dQuantump) Then
                    Return False
                End If

                'lo ricopio sempre nelle dimensioni della linea size
                If Not oCldEmrp.AddQuantTTOrlistTC(nIndiceTaglia, strDittaCorrente, lIIOrlisttc, lProgrOLCerca, dQuantump) Then
                    Return False
                End If

                'scrivo ZZAssDisp 'vedere se ha senso farlo anche per articoli raggruppati e quindi quantita accumulata
                If bTrattaZZAssDisp Then
                    If Not oCldEmrp.InsertZZAssDisp(strDittaCorrente, 0, strCodpadre, nCodmaga, lCommecaDivers, nFaseTerz, dQuantump, " ", 0, " ", 0, 0, 0, 0, 0, 0, #1/1/1900#, "H", 0, " ", 0, 0, 0, lProgrOLCerca, dtDataCons, 0, "N", "N", lCommecaPiuArticolo, 0, "N", strDescrTaglia, nIndiceTaglia) Then
                        Return False
                    End If
                End If

                ' The caller gets the grouped order's progressive instead of a new one.
                lRigaScrittaOL = lProgrOLCerca

            End If

			' Reached only when every data call above returned True.
			Return True

		Catch ex As Exception

			' GestErrorCallThrow chooses between rethrowing as NTSException and raising a remote
			' event; in the second case control leaves the Try without a Return, so the function
			' returns the Boolean default False.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If

		End Try


	End Function

	''' <summary>
	''' Hands lIIOrlist, the ORLIST progressive returned by TrattaSl5_A and lCodLavo to TrattaSL5B_1
	''' and returns its result; errors are handled as in TrattaSl5_A.
	''' </summary>
	Public Overrides Function TrattaSl5_B(ByVal lRigaScrittaOL As Integer, ByVal lCodLavo As Integer) As Boolean

		Try
			'completo le righe di ZZDispSca scritte dal sl5 a
			If Not oCldEmrp.TrattaSL5B_1(strDittaCorrente, lIIOrlist, lRigaScrittaOL, lCodLavo) Then
                Return False
            End If

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try


	End Function


	''' <summary>
	''' On each logged article-data failure dtMaxOrd is set to dtDataCons before False is returned;
	''' an article with ar_consmrp "N" also gets dtMaxOrd = dtDataCons but returns True with nothing
	''' written.
	''' </summary>
	Public Overrides Function TrattaSl5_C(ByVal strCodpadre As String, ByVal strCodRoot As String, ByVal nCodmaga As Integer, ByVal nUltmaga As Integer, ByVal nMagImp As Integer, ByVal dtDatVal As Date, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal lCommeca As Integer, ByVal lCodclie As Integer, ByVal lLotto As Integer, ByVal dtDataCons As Date, ByVal strUnmis As String, ByVal strUMP As String, ByVal dQuant As Decimal, ByVal dQuantump As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal lRigaPad As Integer, ByVal nLiv As Integer, ByVal lProgrFS As Integer, ByVal nCodMagaPad As Integer, ByVal nUltMagaPad As Integer, ByVal strProven As String, ByVal strGesvarRoot As String, ByVal strGesvarPadr As String, ByVal strTipoRoot As String, ByVal strTipoPadr As String, ByVal strInterrAlb As String, ByVal lRigaProgr As Integer, ByVal nMagRoot As Integer, ByVal lConto As Integer, ByRef dtMaxOrd As Date, ByVal lFase As Integer, ByVal lFaseIniz As Integer, ByVal lTaskId As Integer, ByVal nFaseTerz As Integer, ByVal strNote As String, ByVal strDescrTagliaRoot As String, ByVal strDescrTagliaPadr As String, ByVal nIndiceTagliaRoot As Integer, ByVal nIndiceTagliaPadr As Integer, ByVal strColoreRoot As String, ByVal strColorePadr As String, ByVal strVarianteTagliaPadre As String) As Boolean

        'dati da articolo
        Dim strPercRagg As String
        Dim dtDataInizio As Date
        Dim dTRaggr As Integer
        Dim drtArtArti() As DataRow, drtVariaLinea() As DataRow
        Dim dttLeadTimeFasi As DataTable
        dttLeadTimeFasi = New DataTable
        Dim nRrfencePadre As Integer
        Dim dFcorrltPadre As Decimal
        Dim lCommecaDivers As Integer, lCommecaPiuArticolo As Integer
        Dim strConsmrp As String
        Dim strGescomm As String
        Dim strGesfasi As String
        Dim nLiv_llc As Integer


        Try

            'se richiesto, l'articolo padre per un articolo configurabile viene impostato a seconda della variante taglia
            'quindi va preso questo subito in quanto è utilizzato sotto
            drtArtArti = dttArtArti.Select("ar_codart = " & CStrSQL(strCodpadre))
            If drtArtArti.Length = 0 Then
                LogWrite("Articolo non trovato '" & strCodpadre & "'!.", True)
                dtMaxOrd = dtDataCons
                Return False
            Else
                If NTSCStr(drtArtArti(0)("ar_tipoopz")) = "G" Then
                    If strColorePadr <> "" Then
                        If Not oCldEmrp.TrattaSL5C_1(strDittaCorrente, strCodpadre, strColorePadr, dttLeadTimeFasi, strVarianteTagliaPadre) Then
                            Return False
                        End If
                        If dttLeadTimeFasi.Rows.Count <> 0 Then
                            strCodpadre = NTSCStr(dttLeadTimeFasi.Rows(0)("ar_codart"))
                            drtVariaLinea = dttArtArti.Select("ar_codart = " & CStrSQL(strCodpadre))
                            If drtVariaLinea.Length = 0 Then
                                LogWrite(oApp.Tr(Me, 130366018054204512, "Articolo non trovato '|" & strCodpadre & "|'!."), True)
                                dtMaxOrd = dtDataCons
                                Return False
                            Else
                                drtVariaLinea = Nothing
                            End If
                        Else
                            LogWrite(oApp.Tr(Me, 130366019168892012, "Articolo non trovato '|" & strCodpadre & strColorePadr & strVarianteTagliaPadre & "|'! Articolo padre '|" & strCodRoot & "|'."), True)
                            dtMaxOrd = dtDataCons
                            Return False
                        End If
                        dttLeadTimeFasi.Clear()
                        dttLeadTimeFasi.Dispose()

                    Else
                        LogWrite(oApp.Tr(Me, 130366019168892012, "Articolo non trovato '|" & strCodpadre & strColorePadr & strVarianteTagliaPadre & "|'! Articolo padre '|" & strCodRoot & "|'."), True)
                        dtMaxOrd = dtDataCons
                        Return False
                    End If
                End If
            End If


            drtArtArti = Nothing

            'leggo da artico i dati che mi servono
            drtArtArti = dttArtArti.Select("ar_codart = " & CStrSQL(strCodpadre))
            If drtArtArti.Length = 0 Then
                LogWrite(oApp.Tr(Me, 130366019458267012, "Articolo non trovato '|" & strCodpadre & "|'!."), True)
                dtMaxOrd = dtDataCons
                Return False
            End If

            'carico le varianbili del padre
            nRrfencePadre = NTSCInt(drtArtArti(0)("ar_rrfence"))
            dFcorrltPadre = NTSCDec(drtArtArti(0)("ar_fcorrlt"))
            strGescomm = NTSCStr(drtArtArti(0)("ar_gescomm"))
            strConsmrp = NTSCStr(drtArtArti(0)("ar_consmrp"))
            strGesfasi = NTSCStr(drtArtArti(0)("ar_gesfasi"))
            strPercRagg = NTSCStr(drtArtArti(0)("ar_perragg"))
            dTRaggr = NTSCInt(drtArtArti(0)("ar_ggragg"))

            drtArtArti = Nothing

            'carico eventuali % gg raggruppamento da fase
            If Not bEscludiArtmaga Then
                ' Unless bEscludiArtmaga is set, a dttArtMaga row for this article, phase and
                ' warehouse nMagImp overrides the grouping percentage and days.
                drtArtArti = dttArtMaga.Select("am_codart = " & CStrSQL(strCodpadre) & " AND am_fase = " & nFaseTerz & " AND am_codmaga = " & nMagImp)
                If drtArtArti.Length <> 0 Then
                    strPercRagg = NTSCStr(drtArtArti(0)("am_perragg"))
                    dTRaggr = NTSCInt(drtArtArti(0)("am_ggragg"))
                End If
                drtArtArti = Nothing
            End If

            'se articolo gestito a fase, modifico rr e fcorrlt presenti su artico con i dati di artfasi.
            'NB come per divisione per articolo, questo vale solo sotto padre
            '(non viene trattata divisione in commessa su materie prime figlie del prodotto in commessa).
            If strGesfasi = "S" Then
                ' Only for phase-managed articles ("S"): the ARTFASI fence and factor replace the
                ' article ones. A missing phase row is logged and leaves the article out of the
                ' requirement.
                If Not oCldEmrp.LeggiLeadTimeFromArtfasi(strDittaCorrente, strCodpadre, nFaseTerz, dttLeadTimeFasi) Then
                    Return False
                End If
                If dttLeadTimeFasi.Rows.Count <> 0 Then
                    nRrfencePadre = NTSCInt(dttLeadTimeFasi.Rows(0)("af_rrfence"))
                    dFcorrltPadre = NTSCDec(dttLeadTimeFasi.Rows(0)("af_fcorrlt"))
                Else
                    LogWrite(oApp.Tr(Me, 130366019650767012, "Articolo '|" & strCodpadre & "|', fase |" & nFaseTerz & "| non trovato (marca il record in ARTFASI). Verrà escluso dal fabbisogno."), True)
                    dtMaxOrd = dtDataCons
                    Return False
                End If
                dttLeadTimeFasi.Clear()
                dttLeadTimeFasi.Dispose()
            End If

            ' Articles excluded from MRP end here successfully, with no rows written.
            If strConsmrp = "N" Then
                dtMaxOrd = dtDataCons
                Return True
            End If

            'cerco il lowlevelcode su artico o artfasi in funzione della gestione a fasi
            If Not oCldEmrp.TrattaSL5C_2(strDittaCorrente, strCodpadre, strGesfasi, nFaseTerz, dttLeadTimeFasi) Then
                Return False
            End If
            If dttLeadTimeFasi.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 130366019980767012, "Articolo '|" & strCodpadre & "|', fase |" & nFaseTerz & "|: LowLevelCode non determinato questo articolo; verrà escluso dal fabbisogno."), True)
                dtMaxOrd = dtDataCons
                Return False
            End If
            nLiv_llc = NTSCInt(dttLeadTimeFasi.Rows(0).Item("zln_llcode"))
            dttLeadTimeFasi.Clear()
            dttLeadTimeFasi.Dispose()


            ' A low-level code not above lLLCCorrente is logged and moved to 9999; with current
            ' level 3, a code of 2 or 3 becomes 9999 while 4 stays 4.
            If nLiv_llc <= lLLCCorrente Then
                LogWrite(oApp.Tr(Me, 130366020367172187, "Articolo '|" & strCodpadre & "|', fase |" & nFaseTerz & "|: LowLevelCode |" & nLiv_llc & "| dell'articolo, precedente a quello corrente |" & lLLCCorrente & "|; verrà assegnato il livello 9999."), True)
                nLiv_llc = 9999
            End If

            ' Same job-order rule as in TrattaSl5_A, using the article's ar_gescomm.
            If strGescomm = "S" Then
                lCommecaDivers = lCommeca
            Else
                lCommecaDivers = 0
            End If

            If strGescomm = "S" Or strGescomm = "O" Then
                lCommecaPiuArticolo = lCommeca
            Else
                lCommecaPiuArticolo = 0
            End If


            ' With bEreditaCommessaDaPadre the job order is kept whatever the article flag says.
            If bEreditaCommessaDaPadre Then
                lCommecaPiuArticolo = lCommeca
            End If

            If strGesfasi = "N" Then
                ' Cleared only after the phase-based lookups above have used it, so the rows
                ' written below carry phase 0 for articles with phase flag "N".
                nFaseTerz = 0
            End If

            'dtMaxOrd serve per trovare il minimo fra le scadenze dei componenti
            If bNonConsideraTempi Then
                dtMaxOrd = dtDataCons
            Else
                ' Same formula as in TrattaSl5_A, with the fence and factor resolved above; for
                ' example fence 2, factor 0.5 and quantity 7 give 2 + Int(3.5) = 5 days before
                ' delivery.
                dtMaxOrd = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", ((nRrfencePadre + Int(dFcorrltPadre * dQuantump)) * -1), dtDataCons, 0, 0)
            End If

            'lancio inserimenti in tabelle di lavoro
            lContaOrList = lContaOrList + 1
            ' The shared counter was increased first, so this type "Y" row takes the new
            ' progressive. It stores warehouse nMagImp, the parent row lRigaPad, task 0, flag "S"
            ' and the note. Its size description comes from the root (blank if empty), with the
            ' root size index.
            If Not oCldEmrp.InsertTTOrlist(strDittaCorrente, lIIOrlist, lContaOrList, "Y", lConto, strCodpadre, nMagImp, 0, 0, ConvDataOrdlist(dtDataCons), ConvDataOrdlist(dtMaxOrd), strUnmis, strUMP, dQuant, dQuantump, lCommecaPiuArticolo, NTSCStr(IIf(lCommecaPiuArticolo = 0, " ", strSubc)), lCodclie, 0, lRigaPad, dMisura1, dMisura2, dMisura3, nFaseTerz, 0, "S", strNote, NTSCStr(IIf(strDescrTagliaRoot = "", " ", strDescrTagliaRoot)), nIndiceTagliaRoot) Then
                Return False
            End If

            'lo ricopio sempre nelle dimensioni della linea size
            If nIndiceTagliaPadr <> 0 Then
                ' The size-table row uses the parent's size index, not the root's.
                If Not oCldEmrp.InsertTTOrlistTC(nIndiceTagliaPadr, strDittaCorrente, lIIOrlisttc, lContaOrList, dQuantump) Then
                    Return False
                End If
            End If

            'raggruppo date + giorni
            dtDataInizio = RaggDate(bRaggShift, dtDataCons, strPercRagg, dTRaggr, False, strCodpadre, nFaseTerz, nMagImp, -1)
            'lo scrivo con alfa = P e con raggruppamento
            If Not oCldEmrp.InsertZZFabSec(strDittaCorrente, strCodpadre, nCodmaga, dtDataInizio, "P", dtMaxOrd, strUnmis, strUMP, dQuant, dQuantump, lCommecaPiuArticolo, strSubc, dtDatVal, lCodclie, nMagImp, "SL", lProgrFS, 0, 0, dMisura1, dMisura2, dMisura3, nLiv_llc, lCommeca, strSubc, strCodpadre, strCodRoot, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV, nCodMagaPad, nUltmaga, nUltMagaPad, strProven, nLiv, strGesvarRoot, strGesvarPadr, strTipoRoot, strTipoPadr, strInterrAlb, lRigaProgr, lProgrFS, 0, dtMaxOrd, dtMaxOrd, 0, lContaOrList, nMagRoot, NTSCInt(IIf(nUltMagaPad < 1, nCodMagaPad, nUltMagaPad)), lFase, lTaskId, nFaseTerz, NTSCStr(IIf(strDescrTagliaPadr = "", " ", strDescrTagliaPadr)), nIndiceTagliaPadr, NTSCStr(IIf(strDescrTagliaPadr = "", " ", strDescrTagliaPadr)), nIndiceTagliaPadr, NTSCStr(IIf(strDescrTagliaRoot = "", " ", strDescrTagliaRoot)), nIndiceTagliaRoot) Then
                ' This ZZFabSec write uses type "P" and the start date grouped by RaggDate, with
                ' dtMaxOrd in three date fields. The new progressive links it to the "Y" row. As
                ' parent warehouse it passes nUltMagaPad, or nCodMagaPad when that is below 1.
                Return False
            End If

            'NUOVO GIUGNO '04!!!! inserisco l'articolo calcolato con il suo lowlevelcode della fase corrente in TTSTLOCS
            'il lowlevelcode della fase può essere diverso a quello calcolato su ARTICO, dovuto
            'da eventuale specializzazione per conto terzista
            'ATTENZIONE: questa tabella serve per il raggruppamento delle variabili dei parametri fase in artfasi

            If bFiltroArticoli Then
                ' Only with bFiltroArticoli: stores the article with its low-level code (9999 when
                ' it was moved) and phase under lIITTstlocs.
                If Not oCldEmrp.InsertTTStlocs(strDittaCorrente, lIITTstlocs, strCodpadre, nLiv_llc, nFaseTerz) Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception

            ' Same error handling as in TrattaSl5_A, returning False when the error is raised as a
            ' remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function


End Class
