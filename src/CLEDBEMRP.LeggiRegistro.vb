' Loads the options for the MRP run into the class's fields, from the settings store through
' oCldEmrp.GetSettingBus and from two company tables through LeggiTabellaSemplice. Some fields are
' fixed constants rather than settings, and some option pairs are checked against each other. A
' conflicting pair turns one of its options off and adds a translated explanation to strMsgReg.
' The method ends by deriving module flags from the company's module bitmasks. Because it only
' writes shared fields, later processing must run after it to see the options it sets.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DATET
Imports System.Data.SqlClient
Imports SytaVan.CLE__STD

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB



    ''' <summary>
    ''' Returns True once every option is loaded. On an exception, GestErrorCallThrow decides the
    ''' path: either an NTSException is thrown, or the error is raised through ThrowRemoteEvent and
    ''' the function ends without a Return, so it gives the Boolean default False.
    ''' </summary>
    Public Overridable Function LeggiRegistro() As Boolean
        ' One DataSet is reused for both table reads, and its Tables collection is cleared after
        ' each read.
        Dim TbTem As New DataSet()
        Try
            ' Carica le opzioni
            ' BSDBEMRP\OPZIONI
            bUsaMotoreNet = True ' Usa Motore NET dbemrp
            ' bLowLevelCode is fixed to True here, so the default built for MagazInternoTransito
            ' further down is always "1".
            bLowLevelCode = True
            bCompat70 = False
            bIncludiArtNoInventario = False 'HD 32245
            ' Each GetSettingBus call passes the same default twice, and the numeric result is
            ' converted with NTSCInt.
            nMaxLiv = NTSCInt(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "MaxLiv", "50", " ", "50"))
            nMesiAggAntPost = NTSCInt(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "MesiAggAntPost", "1", " ", "1"))
            nMesiAggAnnul = NTSCInt(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "MesiAggAnnul", "3", " ", "3"))
            ' The default "-1" makes CBool return True, so TrattaZZAssDisp is on unless the
            ' setting says otherwise. The checks below may still turn it off.
            bTrattaZZAssDisp = CBool(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "TrattaZZAssDisp", "-1", " ", "-1"))

            bCompattaPOP = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "CompattaPOP", "0", " ", "0"))
            ' The check must come after both settings are read. If both are True, TrattaZZAssDisp
            ' is forced False and the CompattaPOP value is kept.
            If bCompattaPOP And bTrattaZZAssDisp Then
                ' A line break goes in only when strMsgReg already holds text, so several conflict
                ' messages stack one per line with no blank line at the top.
                If Len(strMsgReg) > 0 Then
                    strMsgReg = strMsgReg & vbCrLf & oApp.Tr(Me, 130365900886504149, "L'opzione di registro \Bsdbemrp\Opzioni\CompattaPOP a -1 è incompatibile con l'opzione \Bsdbemrp\Opzioni\TrattaZZAssDisp a -1 (che rappresenta il valore di default). L'elaborazione avverrà senza assegnazione delle disponibilità (TrattaZZAssDisp = 0).")
                Else
                    strMsgReg = strMsgReg & oApp.Tr(Me, 130365901069627977, "L'opzione di registro \Bsdbemrp\Opzioni\CompattaPOP a -1 è incompatibile con l'opzione \Bsdbemrp\Opzioni\TrattaZZAssDisp a -1 (che rappresenta il valore di default). L'elaborazione avverrà senza assegnazione delle disponibilità (TrattaZZAssDisp = 0).")
                End If
                bTrattaZZAssDisp = False
            End If

            ' Legge la data di ultima chiusura progressivi
            oCldEmrp.LeggiTabellaSemplice(strDittaCorrente, "TABANAZ", TbTem)
            ' If TABANAZ returns no rows, dtUlap keeps whatever value it had before this call. If
            ' no table comes back at all, Tables(0) throws and control goes to the Catch block.
            If Not TbTem.Tables(0).Rows.Count = 0 Then
                dtUlap = NTSCDate(TbTem.Tables(0).Rows(0).Item("tb_dtulap"))
            End If
            ' The DataSet is emptied so that the TABPEAC read below fills Tables(0) again rather
            ' than adding a second table.
            TbTem.Tables.Clear()


            'listino mat.car. abbinato alle valorizzazioni di bolle
            oCldEmrp.LeggiTabellaSemplice(strDittaCorrente, "TABPEAC", TbTem)
            If Not TbTem.Tables(0).Rows.Count = 0 Then
                ' nListcstd must be loaded before the Select below, because the "1" case copies
                ' it.
                nListcstd = NTSCInt(TbTem.Tables(0).Rows(0).Item("tb_listcstd"))
            End If
            TbTem.Tables.Clear()

            'A seconda delle impostazioni si deve usare un diverso tipo di listino abbinando gli listini 
            '(di prezzi) alle valorizzazioni delle bolle per ottenere il cst della materia.
            strTipovalveboll = oCldEmrp.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Tipo_list_costi_mat_carichi", " ", " ", " ")

            ' A single space is the setting's default and the first case. For example, value "4"
            ' sets both list fields to -1. A value that matches no case, such as "5", leaves
            ' nListpersccomp and nListinoPOF unchanged.
            Select Case strTipovalveboll
                Case " "
                    nListpersccomp = -2 ' Listino dei costi del magazzino
                    ' Only in the default case does nListinoPOF come from its own setting, with
                    ' default -2. Every other case copies it from nListpersccomp.
                    nListinoPOF = NTSCInt(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "Listino_Default_POF", "-2", " ", "-2"))
                Case "1"
                    nListpersccomp = nListcstd 'Standard
                    nListinoPOF = nListpersccomp
                Case "2"
                    nListpersccomp = 0 'listino descrittivo
                    nListinoPOF = nListpersccomp
                Case "3"
                    nListpersccomp = -2 'Listino dei costi del magazzino
                    nListinoPOF = nListpersccomp
                Case "4"
                    nListpersccomp = -1 'Ultimo acquisto
                    nListinoPOF = nListpersccomp
            End Select

            bNoTempiSuTerzisti = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "OPZIONI", ".", "NoTempiSuTerzisti", "0", " ", "0"))
            bFabsecPerData = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "FabSecOrdinatiPerData", "0", " ", "0"))
            ' IIf returns Object, so ToString turns the chosen default into a string. With
            ' bLowLevelCode True, the default is "1".
            nMagazInternoTransitoSL = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito", IIf(bLowLevelCode, "1", "0").ToString, " ", IIf(bLowLevelCode, "1", "0").ToString))
            bSC_RaggruppaOP = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "SC_RaggruppaOP", "0", " ", "0"))
            ' nSC_GGRagg is read only when grouping is on. Otherwise it keeps its previous value.
            If bSC_RaggruppaOP Then nSC_GGRagg = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "SC_GGRagg", "0", " ", "0"))
            bUsaFiltroCommessa = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "UsaFiltroCommessa", "-1", " ", "-1"))
            bUsaFiltroPadre = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "UsaFiltroPadre", "-1", " ", "-1"))

            bEscludiArtmaga = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "EscludiArtmaga", "0", " ", "0"))

            bConsideraMisureNeiRaggrupp = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "ConsideraMisureNeiRaggrupp", "0", " ", "0"))

            bNonRaggSeSubCommDiv = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NonRaggSeSubCommDiv", "0", " ", "0"))
            ' ConsideraMisureNeiRaggrupp is the one dropped. For example, both set to -1 leaves
            ' bNonRaggSeSubCommDiv True and bConsideraMisureNeiRaggrupp False, and adds the
            ' message.
            If bNonRaggSeSubCommDiv And bConsideraMisureNeiRaggrupp Then
                If Len(strMsgReg) > 0 Then
                    strMsgReg = strMsgReg & vbCrLf & oApp.Tr(Me, 130365901417750749, "Impossibile abilitare contemporaneamente l'opzione di registro \Bsdbemrp\Opzioni\ConsideraMisureNeiRaggrupp e \Bsdbemrp\Opzioni\NonRaggSeSubCommDiv: è stata disabilitata automaticamente l'opzione \Bsdbemrp\Opzioni\ConsideraMisureNeiRaggrupp.")
                Else
                    strMsgReg = strMsgReg & oApp.Tr(Me, 130365901784310903, "Impossibile abilitare contemporaneamente l'opzione di registro \Bsdbemrp\Opzioni\ConsideraMisureNeiRaggrupp e \Bsdbemrp\Opzioni\NonRaggSeSubCommDiv: è stata disabilitata automaticamente l'opzione \Bsdbemrp\Opzioni\ConsideraMisureNeiRaggrupp.")
                End If
                bConsideraMisureNeiRaggrupp = False
            End If

            ' Per ora è da impostazione registro
            bCumulaRRfence = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "CumulaRRfence", "0", " ", "0"))

            bRiportaFasiFantasmi = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "RiportaFasiFantasmi", "0", " ", "0"))

            'POD56951
            bUsaMagTransitoSuMagInterni = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "UsaMagTransitoSuMagInterni", "0", " ", "0"))

            'Commessa predefinita(da db o da interfacciaIn) per FORNITURA e FORNITURA/LAVORAZIONE
            lCommessaPredef = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "CommessaPredefinita", "0", " ", "0"))
            bDatOrdICAElab = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "DatOrdICAElab", "0", " ", "0"))

            bConsideraCommessaPredef = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "ConsideraCommessaPredef", "0", " ", "0"))
            bRaggShift = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "RaggruppaShift", "0", " ", "0"))
            bMagazInternoTransitoStock = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransitoStock", "0", " ", "0"))
            ' This option is read from the general OPZIONI section, not from Bsdbemrp.
            bGestionePrezzi = CBool(oCldEmrp.GetSettingBus("OPZIONI", ".", ".", "AbilitaPrezzoUM", "0", " ", "0")) 'hd 26444 ripresa la gestione dei prezzi per le UM

            'Opzione per considerare la qta pf netta della materia prima nei fittizi anche senza l'imballo
            bConsideraQuantUMPNeiFittizi = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "ConsideraQuantUMPNeiFittizi", "0", " ", "0"))
            'UNITA' di MIS di CARICO
            bUsaUMCarico = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "UsaUMCarico", "0", " ", "0"))
            bUsaUMCaricoSuMP = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "UsaUMCaricoSuMP", "0", " ", "0"))

            bSoloTaskDiPrevConfermati = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "SoloTaskDiPrevConfermati", "0", " ", "0"))

            bRiportaNoteDb = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "RiportaNoteDaDb", "0", " ", "0"))

            bNuovaGestROP = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NuovaGestROP", "0", " ", "0"))


            ' This check runs after the CompattaPOP one. If both conflicts happen,
            ' bTrattaZZAssDisp is set False twice and strMsgReg gets two messages separated by a
            ' line break.
            If bNuovaGestROP And bTrattaZZAssDisp Then
                If Len(strMsgReg) > 0 Then
                    strMsgReg = strMsgReg & vbCrLf & oApp.Tr(Me, 130365902523524922, "L'opzione di registro \Bsdbemrp\Opzioni\NuovaGestROP a -1 è incompatibile con l'opzione \Bsdbemrp\Opzioni\TrattaZZAssDisp a -1 (che rappresenta il valore di default). L'elaborazione avverrà senza assegnazione delle disponibilità (TrattaZZAssDisp = 0).")
                Else
                    strMsgReg = strMsgReg & oApp.Tr(Me, 130365902756492181, "L'opzione di registro \Bsdbemrp\Opzioni\NuovaGestROP a -1 è incompatibile con l'opzione \Bsdbemrp\Opzioni\TrattaZZAssDisp a -1 (che rappresenta il valore di default). L'elaborazione avverrà senza assegnazione delle disponibilità (TrattaZZAssDisp = 0).")
                End If
                bTrattaZZAssDisp = False
                ' Il calcolo dei risultati del MRP è incompatibile con il calcolo delle disponibilità.
                ' Se l'opzione è attiva automaticamente le disponibilità non verranno più calcolate.
            End If

            bNonConsidDataOrdiniROP = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Non_Cons_Data_Ordini_ROP", "0", " ", "0"))
            bEreditaCommessaDaPadre = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "EreditaCommessaDaPadre", "0", " ", "0"))
            nNonUsareDataVal = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NonUsareDataVal", "0", " ", "0")) ' BR 13075
            bGeneraSuggerimenti = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Genera_Suggerimenti_Senza_Stampa", "0", " ", "0"))
            bNoDataMinimaAnnullamenti = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "No_DataMinimaAnnullamenti", "0", " ", "0"))
            bNoDataMinimaPosticipi = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "No_DataMinimaPosticipi", "0", " ", "0"))

            ' The five store lists for each plant are kept as raw strings, and nothing here parses
            ' them.
            strMagAbilitatiStab1 = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Magazzini_Abilitati_Stabilimento1", "", " ", "")
            strMagAbilitatiStab2 = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Magazzini_Abilitati_Stabilimento2", "", " ", "")
            strMagAbilitatiStab3 = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Magazzini_Abilitati_Stabilimento3", "", " ", "")
            strMagAbilitatiStab4 = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Magazzini_Abilitati_Stabilimento4", "", " ", "")
            strMagAbilitatiStab5 = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Magazzini_Abilitati_Stabilimento5", "", " ", "")

            ' The transit store numbers for each plant default to 0 and are read whatever the
            ' value of nCodStabilimento.
            nMagIntTransitoStab1 = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito_Stabilimento1", "0", " ", "0"))
            nMagIntTransitoStab2 = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito_Stabilimento2", "0", " ", "0"))
            nMagIntTransitoStab3 = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito_Stabilimento3", "0", " ", "0"))
            nMagIntTransitoStab4 = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito_Stabilimento4", "0", " ", "0"))
            nMagIntTransitoStab5 = NTSCInt(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "MagazInternoTransito_Stabilimento5", "0", " ", "0"))

            ' The plant code comes from the OPZIONIUT section, unlike the plant options above,
            ' which come from Opzioni.
            nCodStabilimento = NTSCInt(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONIUT", ".", "CodStabilimentoPianificazione", "0", " ", "0"))

            bNonPreassegnareArticoliCommOrdImp = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NonPreassegnareArticoliCommOrdImp", "0", " ", "0"))

            bAnticipaDatconsSuICDiFpFence = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "AnticipaDatconsSuICDiFpFence", "0", " ", "0"))

            bNoPolitichePuntoRiordPerArtCommessaReale = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NoPolitichePuntoRiordPerArtCommessaReale", "0", " ", "0"))

            bFiltroCommessaSuFabSec = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Filtra_Commessa_FabSec", "0", " ", "0"))

            bRiportaUMeMisureSuFasiInferiori = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "RiportaUMeMisureSuFasiInferiori", "0", " ", "0"))

            bGestAlert = CBool(oCldEmrp.GetSettingBus("BSDBEMRP", "OPZIONI", ".", "Abilita_Alert", "0", " ", "0"))
            ' If no folder is configured, the PDF folder defaults to oApp.AscDir.
            strCartellaPDF = oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "Cartella_per_PDF", oApp.AscDir, " ", oApp.AscDir).ToString

            bNewFiltriOrdImp = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "New_Filtri_ORD_IMP", "-1", " ", "-1"))

            bNonRaggSLLottoMax = CBool(oCldEmrp.GetSettingBus("Bsdbemrp", "Opzioni", ".", "NonRagg_SL_LottoMax", "0", " ", "0"))

            ' bLEX is True if either bit 32768 or bit 2097152 is set in the company's extended
            ' module mask. For example, a mask of 2097152 alone sets bLEX True.
            bLEX = ((ModuliExtDittaDitt(strDittaCorrente) And 32768) <> 0) Or ((ModuliExtDittaDitt(strDittaCorrente) And 2097152) <> 0)
            If bCompat70 Then bLEX = False

            bTCO = ((ModuliExtDittaDitt(strDittaCorrente) And 4) <> 0)
            ' bTCP tests bit 2097152, the same bit that also sets bLEX, so bTCP True means bLEX
            ' True unless bCompat70 clears bLEX above.
            bTCP = ((ModuliExtDittaDitt(strDittaCorrente) And 2097152) <> 0)

            ' Unlike the flags above, bPI is tested against the base module mask from
            ' ModuliDittaDitt, not the extended one.
            bPI = ((ModuliDittaDitt(strDittaCorrente) And 8192) <> 0)
            ' bSoloMrpCommerciale is reset to False first, so a value left from an earlier call
            ' cannot carry over when bPI is True.
            bSoloMrpCommerciale = False
            If bPI Then
                ' bModLEX is only ever set to True here, never back to False. If bPI or bLEX is
                ' False, it keeps its earlier value.
                If bLEX Then bModLEX = True ' In Bstbcost
            Else 'Se non è installato il PI: niente rilevazione costi e produzione. Solo MRP commerciale
                ' Without bPI set, the run is marked commercial-only.
                bSoloMrpCommerciale = True
            End If
            Return True
        Catch ex As Exception
            ' When GestErrorCallThrow returns True, the error formatted by GestError is thrown to
            ' the caller as an NTSException.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ' Otherwise the error is raised as a remote event. Execution then leaves the Try
            ' block, and the function returns False.
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

End Class
