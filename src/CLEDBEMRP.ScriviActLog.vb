Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQLSTRING
Imports SytaVan.CLN_SQL
Imports SytaVan.CLDSTD
Imports SytaVan.CLNSERV


Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB

	'CLASSI PARALLELE PER EMRP


	''' <summary>
	''' Overridable, so a derived class can log extra options. Every public option field, including
	''' the arrays, must be filled before this is called.
	''' </summary>
	Public Overridable Function ScriviActLog() As Boolean
		' The whole option report is built into this one string and sent to the data layer in a
		' single call, so the log holds either the full report or nothing.
		Dim strTesto As String
		' Starts empty. If building the text throws, the write call is never reached, so no
		' partial report is logged.
		strTesto = ""
		' The guarded block covers both building the text and writing it. Indexing an option array
		' with a constant beyond its bounds throws here and goes to the Catch block. So does a
		' failing oApp.Tr call. In both cases no record is written.
		Try
			' Every value is wrapped in "|" so that an empty or blank-padded string still shows in
			' the record. Booleans print as True/False and the check fields as their integer
			' values. The values are joined into the text before oApp.Tr is called, so the text
			' passed to it differs on every run while the numeric id stays fixed.
			strTesto = vbCrLf & oApp.Tr(Me, 130365905189757858, _
			" TAB 'GENERALE'.........................................................................: " & _
			vbCrLf & " - Data di elaborazione.................................................................: |" & Me.strDatelab & "|" & _
			vbCrLf & " - Data minima anticipi/posticipi.......................................................: |" & Me.strDatMinAntPost & "|" & _
			vbCrLf & " - Data minima annullamenti.............................................................: |" & Me.strDatMinAnnul & "|" & _
			vbCrLf & " - Elabora fino alla fascia di livello .................................................: |" & Me.nFasLiv & "|" & _
			vbCrLf & " - Lavora sui magazzini assimilati......................................................: |" & Me.nchkConsMagAss & "|" & _
			vbCrLf & " - Gestisci gli anticipi sugli articoli.................................................: |" & Me.nckGestAnt & "|" & _
			vbCrLf & " - Non calcolare il livello minimo distinte.............................................: |" & Me.nckNoMakeLLC & "|" & _
			vbCrLf & " - Calcola il livello minimo distinte da anagrafica articoli............................: |" & Me.boptLLCDaArtico & "|" & _
			vbCrLf & " - Calcola il livello minimo distinte da fasce di livello...............................: |" & Me.boptLLCDaDistbas & "|" & _
			vbCrLf & " - Considera le righe d'ordine e le proposte d'ordine scadute disponibili il............: |" & Me.strDatadisp & "|" & _
			vbCrLf & " - Elimina proposte d'ordine precedentemente generate...................................: |" & Me.nchkEliminaOrdlist & "|" & _
			vbCrLf & " - Elimina proposte d'ordine a fornitore................................................: |" & Me.nckDelPropOF & "|" & _
			vbCrLf & " - Elimina proposte d'ordine di produzione..............................................: |" & Me.nckDelPropOP & "|" & _
			vbCrLf & " - Elimina proposte d'impegni di trasferimento..........................................: |" & Me.nckDelPropIT & "|" & _
			vbCrLf & " - Genera proposte d'ordine.............................................................: |" & Me.nchkGeneraOrdlist & "|" & _
			vbCrLf & " - Raggruppa per data proposte d'ordine a fornitore.....................................: |" & Me.nckRaggOF & "|" & _
			vbCrLf & " - Raggruppa per data proposte d'ordine di produzione...................................: |" & Me.nckRaggOP & "|" & _
			vbCrLf & " - Attiva le modalità di raggruppamento degli articoli..................................: |" & Me.nckRaggArtico & "|" & _
			vbCrLf & " - Utilizza la data di elaborazione per gli ordini non fattibili........................: |" & Me.nckConvDatord & "|" & _
			vbCrLf & " - Stampa le domande indipendenti.......................................................: |" & Me.nchkStampa(DOMANDEIND) & "|" & _
			vbCrLf & " - Stampa la disponibilità scadenziata..................................................: |" & Me.nchkStampa(DISP) & "|" & _
			vbCrLf & " - Stampa i suggerimenti d'azione.......................................................: |" & Me.nchkStampa(SUGGERAZIONE) & "|" & _
			vbCrLf & " - Stampa gli anticipi..................................................................: |" & Me.nckSugType(0) & "|" & _
			vbCrLf & " - Stampa i posticipi...................................................................: |" & Me.nckSugType(1) & "|" & _
			vbCrLf & " - Stampa gli annullamenti..............................................................: |" & Me.nckSugType(2) & "|" & _
			vbCrLf & " - Stampa il piano di elaborazione......................................................: |" & Me.nchkStampa(PIAMRP) & "|" & _
			vbCrLf & " - Stampa il piano di elaborazione solo degli articoli filtrati.........................: |" & Me.nckSoloArtFilt & "|" & _
			vbCrLf & " - Stampa le proposte d'ordine..........................................................: |" & Me.nchkStampa(PROPORDINE) & "|" & _
			vbCrLf & " - Stampa le proposte d'ordine per tipo,articolo,magazzino..............................: |" & Me.nckOLArMag & "|" & _
			vbCrLf & " - Stampa le proposte d'ordine per tipo,fornitore,magazzino.............................: |" & Me.nckOLForn & "|" & _
			vbCrLf & " - Stampa le proposte di assegnazione...................................................: |" & Me.nchkStampa(ASSDISP) & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione tutti gli articoli..............................: |" & Me.boptTutti & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione tutti gli articoli coinvolti ...................: |" & Me.boptTuttiCoinvolti & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione tutti gli articoli/magazzini coinvolti..........: |" & Me.boptMagazCoinv & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione i soli articoli critici.........................: |" & Me.boptSoloCritici & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione i soli articoli critici coinvolti...............: |" & Me.boptSoloCriticiCoinvolti & "|" & _
			vbCrLf & " - Visualizza nel piano di elaborazione i soli articoli critici/magazzini coinvolti.....: |" & Me.boptSoloMagCoinv & "|" & _
			vbCrLf & " TAB 'DOMANDE INDIPENDENTI'.............................................................: " & _
			vbCrLf & " - Considera impegni cliente............................................................: |" & Me.nchkDomande(IMPCLI) & "|" & _
			vbCrLf & " - Nettifica impegni cliente............................................................: |" & Me.nchkNetfabpri(IMPCLI) & "|" & _
			vbCrLf & " - Filtro impegni cliente...............................................................: |" & Me.strSQLWHERE & "|" & _
			vbCrLf & " - Considera impegni cliente aperti.....................................................: |" & Me.nchkDomande(IMPCLIAP) & "|" & _
			vbCrLf & " - Nettifica impegni cliente aperti.....................................................: |" & Me.nchkNetfabpri(IMPCLIAP) & "|" & _
			vbCrLf & " - Filtro impegni cliente aperti........................................................: |" & Me.strSQLWHEREICA & "|" & _
			vbCrLf & " - Considera liste di produzione........................................................: |" & Me.nchkDomande(LISTPROD) & "|" & _
			vbCrLf & " - Nettifica liste di produzione........................................................: |" & Me.nchkNetfabpri(LISTPROD) & "|" & _
			vbCrLf & " - Da codice lista di produzione........................................................: |" & Me.lDacodlpro & "|" & _
			vbCrLf & " - A codice lista di produzione.........................................................: |" & Me.lAcodlpro & "|" & _
			vbCrLf & " - Considera fabbisogni impliciti.......................................................: |" & Me.nchkDomande(FABBIMPL) & "|" & _
			vbCrLf & " - Nettifica fabbisogni impliciti.......................................................: |" & Me.nchkNetfabpri(FABBIMPL) & "|" & _
			vbCrLf & " - Considera fabbisogni impliciti solo per articoli a punto di riordino.................: |" & Me.boptTipofabimp(0) & "|" & _
			vbCrLf & " - Considera fabbisogni impliciti solo per articoli a fabbisogno........................: |" & Me.boptTipofabimp(1) & "|" & _
			vbCrLf & " - Considera fabbisogni impliciti per tutti gli articoli................................: |" & Me.boptTipofabimp(2) & "|" & _
			vbCrLf & " - Considera impegni di produzione......................................................: |" & Me.ncheck3 & "|" & _
			vbCrLf & " - Considera proposte di impegni di produzione..........................................: |" & Me.ncheck4 & "|" & _
			vbCrLf & " - Considera impegni di trasferimento (scarichi)........................................: |" & Me.ncheck5 & "|" & _
			vbCrLf & " - Considera proposte di impegni di trasferimento (scarichi)............................: |" & Me.ncheck6 & "|" & _
			vbCrLf & " - Considera impegni di commessa........................................................: |" & Me.nchkDomande(IMPCOMM) & "|" & _
			vbCrLf & " - Nettifica impegni di commessa........................................................: |" & Me.nchkNetfabpri(IMPCOMM) & "|" & _
			vbCrLf & " - Considera approvvigionamenti interni da Project Management...........................: |" & Me.nchkDomande(PMTASK) & "|" & _
			vbCrLf & " - Nettifica approvvigionamenti interni da Project Management...........................: |" & Me.nchkNetfabpri(PMTASK) & "|" & _
			vbCrLf & " - Considera approvvigionamenti interni da Project Management solo di task rilasciati...: |" & Me.nckSoloTaskRilasciati & "|" & _
			vbCrLf & " - Considera da commessa................................................................: |" & Me.lCommecain & "|" & _
			vbCrLf & " - Considera a commessa.................................................................: |" & Me.lCommecafi & "|" & _
			vbCrLf & " - Considera il prenotato nel fabbisogno................................................: |" & Me.nchkPrenotfabb & "|" & _
			vbCrLf & " - Non considerare le date di consegna nelle domande....................................: |" & Me.nckNonConsidDateDomInd & "|" & _
			vbCrLf & " - Posticipa le date di consegna delle domande anteriori alla data di elaborazione......: |" & Me.nckPosticipaDateAnte & "|" & _
			vbCrLf & " TAB 'DISPONIBILITA''...................................................................: " & _
			vbCrLf & " - Non considerare i tempi indicati sugli articoli......................................: |" & Me.nchkNonApplicaRRFence & "|" & _
			vbCrLf & " - Non considerare le date di consegna sugli ordini.....................................: |" & Me.nchkNonconsdatord & "|" & _
			vbCrLf & " - Non considerare le date di consegna sugli impegni....................................: |" & Me.nchkNonconsDatImp & "|" & _
			vbCrLf & " - Valuta la disponibilità ignorando le date (sugli SL).................................: |" & Me.nckValDisp & "|" & _
			vbCrLf & " - Considera il prenotato come disponibile..............................................: |" & Me.nchkPrenotDisp & "|" & _
			vbCrLf & " - Considera esistenza prodotti finiti..................................................: |" & Me.nchkConsidera(ESPF) & "|" & _
			vbCrLf & " - Considera esistenza semilavorati.....................................................: |" & Me.nchkConsidera(ESSL) & "|" & _
			vbCrLf & " - Considera esistenza materie prime....................................................: |" & Me.nchkConsidera(ESMP) & "|" & _
			vbCrLf & " - Considera ordini a fornitore.........................................................: |" & Me.nchkConsidera(OFMP) & "|" & _
			vbCrLf & " - Considera ordini a fornitore confermati..............................................: |" & Me.nchkOrdmp(CONFERMATI) & "|" & _
			vbCrLf & " - Considera ordini a fornitore non confermati..........................................: |" & Me.nchkOrdmp(PIANIFICATI) & "|" & _
			vbCrLf & " - Considera ordini a fornitore aperti..................................................: |" & Me.nchkConsidera(OFMPAP) & "|" & _
			vbCrLf & " - Considera proposte d'ordine a fornitore..............................................: |" & Me.nchkConsidera(POFMP) & "|" & _
			vbCrLf & " - Considera proposte d'ordine a fornitore confermate...................................: |" & Me.nchkPropmp(CONFERMATI) & "|" & _
			vbCrLf & " - Considera proposte d'ordine a fornitore generate.....................................: |" & Me.nchkPropmp(GENERATI) & "|" & _
			vbCrLf & " - Considera impegni di trasferimento (carichi).........................................: |" & Me.nchkConsidera(OTRASF) & "|" & _
			vbCrLf & " - Considera impegni di trasferimento (carichi) confermati..............................: |" & Me.nchkImptra(CONFERMATI) & "|" & _
			vbCrLf & " - Considera impegni di trasferimento (carichi) non confermati..........................: |" & Me.nchkImptra(PIANIFICATI) & "|" & _
			vbCrLf & " - Considera proposte impegni di trasferimento (carichi)................................: |" & Me.nchkConsidera(PTRASF) & "|" & _
			vbCrLf & " - Considera proposte impegni di trasferimento (carichi) confermate.....................: |" & Me.nchkProptra(CONFERMATI) & "|" & _
			vbCrLf & " - Considera proposte impegni di trasferimento (carichi) generate.......................: |" & Me.nchkProptra(GENERATI) & "|" & _
			vbCrLf & " - Considera ordini di produzione.......................................................: |" & Me.nchkConsidera(OLSLPF) & "|" & _
			vbCrLf & " - Filtro ordini di produzione..........................................................: |" & Me.strSQLWHEREOP & "|" & _
			vbCrLf & " - Considera ordini di produzione confermati............................................: |" & Me.nchkOrdslpf(CONFERMATI) & "|" & _
			vbCrLf & " - Considera ordini di produzione non confermati........................................: |" & Me.nchkOrdslpf(PIANIFICATI) & "|" & _
			vbCrLf & " - Considera proposte d'ordine di produzione............................................: |" & Me.nchkConsidera(POLSLPF) & "|" & _
			vbCrLf & " - Considera proposte d'ordine di produzione confermate.................................: |" & Me.nchkPropslpf(CONFERMATI) & "|" & _
			vbCrLf & " - Considera proposte d'ordine di produzione generate...................................: |" & Me.nchkPropslpf(GENERATI) & "|" & _
			vbCrLf & " TAB 'ALTRI FILTRI'.....................................................................: " & _
			vbCrLf & " - Considera tutti gli articoli delle domande indipendenti..............................: |" & Me.boptFILTTutti & "|" & _
			vbCrLf & " - Considera solo gli articoli..........................................................: |" & Me.boptFILTAlcuni & "|" & _
			vbCrLf & " - Considera solo gli articoli degli impegni cliente....................................: |" & Me.nckFiltcosa(FILTIC) & "|" & _
			vbCrLf & " - Filtro impegni cliente...............................................................: |" & Me.strSQLWHEREFiltIC & "|" & _
			vbCrLf & " - Considera solo gli articoli delle liste di produzione................................: |" & Me.nckFiltcosa(FILTLP) & "|" & _
			vbCrLf & " - Da codice lista di produzione........................................................: |" & Me.lFiltDaLista & "|" & _
			vbCrLf & " - A codice lista di produzione.........................................................: |" & Me.lFiltALista & "|" & _
			vbCrLf & " - Considera solo gli articoli a taglie e colori........................................: |" & Me.boptFiltTCP & "|" & _
			vbCrLf & " - Anno articolo........................................................................: |" & Me.nAnnoTCO & "|" & _
			vbCrLf & " - Stagione articolo....................................................................: |" & Me.nCodStag & "|" & _
			vbCrLf & " - Codice variante 1 articolo...........................................................: |" & Me.strCodvar1 & "|" & _
			vbCrLf & " - Valore variante 1 articolo...........................................................: |" & Me.strValvar1 & "|" & _
			vbCrLf)
			' oCldEmrp must already be assigned. If it is Nothing, the call throws and control goes
			' to the Catch block. The full option text travels as one record.
			Call oCldEmrp.ScriviActLog(strDittaCorrente, "BSDBEMRP", "BSDBEMRP", "", "", "M", "E", strTesto, False)
			' True is set only after the record is written. On the event path of the Catch block
			' the function ends without assigning a result, so it returns the Boolean default
			' False.
			ScriviActLog = True
		Catch ex As Exception
			' The message is written locally first, so it is kept whichever of the two branches
			' below handles the error.
			LogWrite(ex.Message, True)
			' GestErrorCallThrow selects between rethrowing to the caller and raising a remote
			' event. Only the rethrow branch stops the caller's flow; the event branch lets
			' execution continue with a False result.
			If GestErrorCallThrow() Then
				' CLN__STD.GestError is called with the same arguments in both branches, so the
				' two paths carry the same error description.
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				' The first argument is empty here, while progress updates elsewhere in this class
				' pass "AGGLABEL_:". The error description built by GestError goes in the second
				' argument.
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function

End Class
