' Turns the working rows of a proposed-order table into finished purchase and production order
' proposals, in eight steps that are each announced to the caller through ThrowRemoteEvent and
' LogWrite. CreaOrdListLLC8 first loads the working rows through oCldEmrp. It then enriches each
' row with article, supplier, offset-account, price, discount, total and description data, and
' writes the row back. When bRaggArtico is set, rows sharing a grouping key are compacted onto the
' first row of each group: supplier orders always, and production orders only when bCompattaPOP is
' also set. The production pass also moves the linked Y rows onto the surviving order. Steps 5 to
' 8 then fix the proposals, assign their progressives, save them and store the availability
' references. Every step shares the class-level work-table handles (lIIOrlist, lIIzzatt, lIIzzass,
' lIIOrlisttc) and the counters lOrdlistDel and lContaOrList, so the steps must run in this order.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD
Imports System.Runtime.InteropServices

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Returns True only when every step succeeds; any step returning False stops the run at once
    ''' with False. strStato is written into every enriched row and passed again to the save step.
    ''' lPrimoRk is the caller's ByRef argument and is threaded through steps 6, 7 and 8. If an
    ''' exception is caught and not rethrown, the function ends without a Return and so yields
    ''' False.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8(ByVal strStato As String, ByRef lPrimoRk As Integer) As Boolean
        '---------------------------------------------------------------------------------------------------------
        ' Processo generazione proposte d'ordine (LLC8)
        ' Creazione degli ordini fornitori
        '--------------------------------------------------------------------------------------------------------
        Dim i As Integer
        ' The per-row working values below are declared once outside the loop and carry over
        ' between iterations, so the loop resets them explicitly for each row.
        Dim strDescriz As String
        Dim strDesint As String
        Dim strGesfasi As String
        Dim dtDatprinc As Date
        Dim nCodcontro As Integer
        Dim strNote As String
        Dim strUnmis As String
        Dim lCodvalu As Integer
        Dim nListino As Integer
        Dim bInterna As Boolean
        Dim bMagPropri As Boolean
        Dim bGestPeso As Boolean
        Dim dPrezzo As Decimal
        Dim dPrelist As Decimal
        Dim dTotale As Decimal
        Dim dPrezzoe As Decimal
        Dim dPerqta As Decimal
        Dim dColli As Decimal
        Dim dMisura1 As Decimal
        Dim dMisura2 As Decimal
        Dim dMisura3 As Decimal
        Dim lCodpromo As Integer
        Dim dSconto1 As Decimal
        Dim dSconto2 As Decimal
        Dim dSconto3 As Decimal
        Dim dSconto4 As Decimal
        Dim dSconto5 As Decimal
        Dim dSconto6 As Decimal
        Dim nCodclfo As Integer
        Dim nCodscor As Integer
        Dim nCodaliva As Integer
        Dim nClascon As Integer
        Dim nCodling As Integer
        Dim nNumeCR As Integer
        Dim nNumRighe As Integer
        Dim strPrznet As String
        Dim strPrzNetUm As String
        Dim strFamprod As String
        Dim strSubCommDiv As String
        Dim dTotalee As Decimal
        Dim dCambio As Decimal
        ' Reused for three different row sets: the working rows, then the supplier-order groups,
        ' then the production-order groups. Each pass refills it through its own oCldEmrp call.
        Dim oTabOrdlist As System.Data.DataTable = New System.Data.DataTable
        ' Receives the Y rows linked to a surviving production order during production compaction.
        Dim oQtaDisY As System.Data.DataTable = New System.Data.DataTable
        ' Scratch table shared by the lead-time, offset-account, language-description and
        ' group-member lookups; each use clears it afterwards.
        Dim oTabTemp As System.Data.DataTable = New System.Data.DataTable
        Dim oPeriodi As System.Data.DataTable = New System.Data.DataTable
        Dim Dtrow() As DataRow = Nothing
        Dim strConcov As String
        Dim nContropartita As Integer
        Dim oCondCommReturn As SOLNONEXCondCommerciali
        Dim nRrfence As Integer
        Dim dFcorrlt As Decimal
        Dim nContaLoop As Integer
        Dim ActRowInpOrig As DataRow
        Dim nClasses As Integer
        Dim nClassesY As Integer
        ' Progressive number of the surviving row of the group being compacted; it is also passed
        ' as the parent reference when Y rows are moved.
        Dim lLastOrd As Integer = 0
        Dim nNumRigheY As Integer
        Dim j As Integer
        Dim nRkProd1 As Integer

        Try

            ' Reset before any compaction so that the counter passed to the merge calls starts
            ' from zero on each run.
            lOrdlistDel = 0

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366057784588964, "Passo 11 di 12: creazione proposte d'ordine (1 di 8: apertura temporaneo)...")))

            LogWrite(Now & oApp.Tr(Me, 130366057966775298, " Passo 11 di 12: creazione proposte d'ordine (1 di 8: apertura temporaneo)..."), False)

            ' Fills oTabOrdlist with the working rows of lIIOrlist, already joined with article
            ' (ar_), supplier (an_) and order-list (ol_) columns, which the loop below reads by
            ' name.
            If oCldEmrp.CreaOrdListLLC8_1(strDittaCorrente, _
                                          lIIOrlist, _
                                          oTabOrdlist) = False Then
                Return False
            End If

            ' The step 2 label is only shown when there are rows, but steps 5 to 8 still run on an
            ' empty table.
            If oTabOrdlist.Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366058106305655, "Passo 11 di 12: creazione proposte d'ordine (2 di 8: integrazione dati ordine)...")))

                LogWrite(Now & oApp.Tr(Me, 130366074660887205, " Passo 11 di 12: creazione proposte d'ordine (2 di 8: integrazione dati ordine)..."), False)
            End If

            nClasses = 0

            For i = 0 To oTabOrdlist.Rows.Count - 1

                ActRowInpOrig = oTabOrdlist.Rows(i)

                nClasses += 1

                ' An empty ar_codart means the join found no article for ol_codart; the whole run
                ' stops rather than producing a proposal without article data.
                If CLN__STD.NTSCStr(ActRowInpOrig("ar_codart")) = "" Then
                    LogWrite(oApp.Tr(Me, 130366074840886053, "Articolo '|" & CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) & "|' non più esistente! Elaborazione interrotta."), True)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129634909405751979, "Articolo '|" & CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) & "|' non più esistente! Elaborazione interrotta.")))
                    oTabOrdlist.Clear()
                    oTabOrdlist.Dispose()
                    Return False
                End If

                strDescriz = CLN__STD.NTSCStr(ActRowInpOrig("ar_descr"))
                strDesint = CLN__STD.NTSCStr(ActRowInpOrig("ar_desint"))
                strNote = CLN__STD.NTSCStr(ActRowInpOrig("ar_note"))
                nCodaliva = CLN__STD.NTSCInt(ActRowInpOrig("ar_codiva"))

                ' The offset-account code depends on the row type: O and H use ar_controa, Y uses
                ' ar_contros and every other type uses ar_controp. The same split picks the label
                ' in the warnings further down.
                If CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "O" Or CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" Then
                    nCodcontro = CLN__STD.NTSCInt(ActRowInpOrig("ar_controa"))
                ElseIf CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "Y" Then
                    nCodcontro = CLN__STD.NTSCInt(ActRowInpOrig("ar_contros"))
                Else
                    nCodcontro = CLN__STD.NTSCInt(ActRowInpOrig("ar_controp"))
                End If

                ' A zero ar_perqta is replaced by 1 because dPerqta divides every total below; for
                ' example, a perqta of 0 gives totals computed per single unit instead of a
                ' division by zero.
                If CLN__STD.NTSCDec(ActRowInpOrig("ar_perqta")) = 0 Then
                    dPerqta = 1
                Else
                    dPerqta = CLN__STD.NTSCDec(ActRowInpOrig("ar_perqta"))
                End If

                ' Only an ar_pesoca of exactly 1 clears bGestPeso; later this blanks the article
                ' notes for that row.
                If CLN__STD.NTSCDec(ActRowInpOrig("ar_pesoca")) = 1 Then
                    bGestPeso = False
                Else
                    bGestPeso = True
                End If
                strFamprod = CLN__STD.NTSCStr(ActRowInpOrig("ar_famprod"))
                nClascon = CLN__STD.NTSCInt(ActRowInpOrig("ar_clascon"))
                nRRFence = CLN__STD.NTSCInt(ActRowInpOrig("ar_rrfence"))
                dFcorrlt = CLN__STD.NTSCDec(ActRowInpOrig("ar_fcorrlt"))
                nNumeCR = CLN__STD.NTSCInt(ActRowInpOrig("ar_numecr"))
                strGesfasi = CLN__STD.NTSCStr(ActRowInpOrig("ar_gesfasi"))

                ' For H rows of phase-managed articles (ar_gesfasi = "S") when bCumulaRRfence is
                ' off, the fence and lead-time factor are taken from the phase record for ol_fase
                ' when one exists; otherwise the article values read above stay.
                If bCumulaRRfence = False And CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" And strGesfasi = "S" Then
                    If oCldEmrp.LeggiLeadTimeFromArtfasi(strDittaCorrente, _
                                                         CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")), _
                                                         CLN__STD.NTSCInt(ActRowInpOrig("ol_fase")), _
                                                         oTabTemp) = False Then
                        Return False
                    End If
                    If oTabTemp.Rows.Count <> 0 Then
                        nRRFence = CLN__STD.NTSCInt(oTabTemp.Rows(0).Item("af_rrfence"))
                        dFcorrlt = CLN__STD.NTSCDec(oTabTemp.Rows(0).Item("af_fcorrlt"))
                    End If
                    oTabTemp.Clear()
                    oTabTemp.Dispose()
                End If


                ' Price, discount, currency and partner values are zeroed for each row so that a
                ' row without a supplier or without discounts does not inherit the previous row's
                ' values.
                dPrezzo = 0
                dPrelist = 0
                dPrezzoe = 0
                lCodpromo = 0
                dTotale = 0
                dTotalee = 0
                dSconto1 = 0
                dSconto2 = 0
                dSconto3 = 0
                dSconto4 = 0
                dSconto5 = 0
                dSconto6 = 0
                strPrznet = "N"
                nCodclfo = 0
                lCodvalu = 0
                dCambio = 0
                nListino = 0
                nCodscor = 0
                nCodling = 0
                nContropartita = 0

                bInterna = False

                'inizio 21-06-2013 (utilizzo data scadenza dell'ordine cliente a sua volta utilizzato per l'ordine di vendita, come data dell'emessa...)
                'aggiunto il prossimo IF totale, lasciando nell'ELSE l'istruzione sempre eseguita originariamente
                If bCumulaRRfence = False And CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" Then
                    ' The document date is worked back from the delivery date by nRRFence plus the
                    ' whole part of dFcorrlt times quantity. Example: fence 2, factor 0.5 and
                    ' quantity 7 give Int(3.5) = 3, so 2 + 3 = 5, passed as -5 with interval "d"
                    ' from ol_datcons. All other rows keep ol_datord.
                    dtDatprinc = CType(oCleComm, CLELBMENU).DateAddEx(strDittaCorrente, "d", (nRRFence + Int(dFcorrlt * CLN__STD.NTSCDec(ActRowInpOrig("ol_quant")))) * -1, CLN__STD.NTSCDate(ActRowInpOrig("ol_datcons")), 0, 0)
                Else
                    'fine 21-06-2013 
                    dtDatprinc = CLN__STD.NTSCDate(ActRowInpOrig("ol_datord"))
                End If


                ' Supplier data is used only when ol_conto is positive and the joined an_conto is
                ' not null; otherwise nCodclfo stays 0. That zero later selects the default list
                ' for O rows and skips the discount lookup.
                If CLN__STD.NTSCInt(ActRowInpOrig("ol_conto")) > 0 Then
                    If ActRowInpOrig("an_conto").Equals(DBNull.Value) = False Then
                        nCodclfo = CLN__STD.NTSCInt(ActRowInpOrig("ol_conto"))
                        lCodvalu = CLN__STD.NTSCInt(ActRowInpOrig("an_valuta"))
                        ' A positive an_codese on the supplier overrides the article's VAT code
                        ' read earlier.
                        If CLN__STD.NTSCInt(ActRowInpOrig("an_codese")) > 0 Then nCodaliva = CLN__STD.NTSCInt(ActRowInpOrig("an_codese"))
                        nListino = CLN__STD.NTSCInt(ActRowInpOrig("an_listino"))
                        nCodscor = CLN__STD.NTSCInt(ActRowInpOrig("an_clascon"))
                        nCodling = CLN__STD.NTSCInt(ActRowInpOrig("an_codling"))
                    Else
                        nCodclfo = 0
                    End If
                End If

                ' For H rows the commitment warehouse in dttTabMaga decides bInterna. tb_flclavo
                ' "F" or "X" sets it, and a blank flag sets bMagPropri instead. A warehouse that
                ' is not found leaves both False.
                If (CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H") Then
                    bInterna = False
                    bMagPropri = False
                    Dtrow = dttTabMaga.Select("tb_codmaga = " & CLN__STD.NTSCInt(ActRowInpOrig("ol_magimp")))
                    If Dtrow.Length <> 0 Then
                        If CLN__STD.NTSCStr(Dtrow(0).Item("tb_flclavo")) = "F" Or CLN__STD.NTSCStr(Dtrow(0).Item("tb_flclavo")) = "X" Then
                            bInterna = True
                        End If
                        If CLN__STD.NTSCStr(Dtrow(0).Item("tb_flclavo")) = " " Then
                            bMagPropri = True
                        End If
                    End If
                    Dtrow = Nothing
                    ' When bInterna is False, a supplier currency cannot be carried on the H
                    ' order. The row is logged and continues with lCodvalu = 0, so no currency
                    ' conversion or currency total is made for it.
                    If bInterna = False And lCodvalu <> 0 Then
                        LogWrite(oApp.Tr(Me, 130366075279945743, "Ordine di produzione interno per articolo '|" & CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) & "|' (fornitore: |" & nCodclfo & "|; magazzino impegni: |" & CLN__STD.NTSCInt(ActRowInpOrig("ol_magimp")) & "|): nel fornitore è indicato un codice valuta che non è possibile utilizzare negli ordini di produzione interni, verrà emesso un ordine senza valuta."), True)
                        lCodvalu = 0
                    End If
                End If

                ' A positive offset-account code is looked up in TABCOVE to get tb_concova. A code
                ' that is not found, or a code of zero (the Else branch), only logs a warning and
                ' leaves nContropartita at 0; neither stops the run.
                If nCodcontro > 0 Then
                    oCldEmrp.ValCodiceDb(CLN__STD.NTSCStr(nCodcontro), strDittaCorrente, "TABCOVE", "N", "", oTabTemp, "", "", "")
                    If oTabTemp.Rows.Count > 0 Then
                        nContropartita = CLN__STD.NTSCInt(oTabTemp.Rows(0).Item("tb_concova"))
                    Else
                        If CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "O" Or CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" Then
                            strConcov = oApp.Tr(Me, 130366109238165909, "acquisti")
                        ElseIf CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "Y" Then
                            strConcov = oApp.Tr(Me, 130366109333009052, "scarichi prod.")
                        Else
                            strConcov = oApp.Tr(Me, 130366109417383512, "vendite")
                        End If
                        LogWrite(oApp.Tr(Me, 130366109565507564, "Articolo '|" & CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) & "|': codice contropartita |" & strConcov & "| |" & nCodcontro & "| inesistente; viene utilizzato zero."), True)
                    End If
                    oTabTemp.Clear()
                    oTabTemp.Dispose()
                Else
                    If CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "O" Or CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" Then
                        strConcov = oApp.Tr(Me, 130366110952998684, "acquisti")
                    ElseIf CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "Y" Then
                        strConcov = oApp.Tr(Me, 130366111121435106, "scarichi prod.")
                    Else
                        strConcov = oApp.Tr(Me, 130366111203934578, "vendite")
                    End If
                    LogWrite(oApp.Tr(Me, 130366111292059014, "Articolo '|" & CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) & "|': codice contropartita |" & strConcov & "| obbligatoria; viene utilizzato zero."), True)
                End If

                ' List choice by type: O keeps the supplier's list unless there is no supplier
                ' (then nListinoPOF), H always uses nListcstd even over a supplier list, and every
                ' other type uses nListpersccomp.
                If CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "O" Then
                    If nCodclfo = 0 Then nListino = nListinoPOF
                ElseIf CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "H" Then
                    nListino = nListcstd
                Else
                    nListino = nListpersccomp
                End If

                ' Start from the row's own unit and packages; the conversion below may replace
                ' both.
                strUnmis = CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis"))
                dColli = CLN__STD.NTSCDec(ActRowInpOrig("ol_colli"))
                ' When SistemaUnmisColli returns True, quantities are recalculated for the unit it
                ' sets. A conversion message is only shown and does not stop the row. After a
                ' failed conversion, unit and packages are read again from the row. If
                ' ConvQuantUM returns True, they keep the values left by these calls.
                If SistemaUnmisColli(bGestionePrezzi, CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")), bInterna, _
                                     CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")), CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis")), _
                                     strUnmis) = True Then
                    ' ricalcolo delle quantità
                    strErroreConvQuantUM = ""
                    If (CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente _
                                            , CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) _
                                            , CLN__STD.NTSCStr(ActRowInpOrig("ol_ump")) _
                                            , CLN__STD.NTSCDec(ActRowInpOrig("ol_quant")) _
                                            , CLN__STD.NTSCDec(ActRowInpOrig("ol_misura1")) _
                                            , CLN__STD.NTSCDec(ActRowInpOrig("ol_misura2")) _
                                            , CLN__STD.NTSCDec(ActRowInpOrig("ol_misura3")) _
                                            , strUnmis _
                                            , dColli _
                                            , strErroreConvQuantUM _
                                            , 3 _
                                            , "." _
                                            , "." _
                                            , -1 _
                                            , "." _
                                            , -1 _
                                            , "." _
                                            , ".")) = False Then
                        ' A failed conversion only reports its message to the caller; the row is
                        ' still priced and saved with its original unit and packages.
                        If strErroreConvQuantUM <> "" Then
                            ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
                        End If

                        strUnmis = CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis"))
                        dColli = CLN__STD.NTSCDec(ActRowInpOrig("ol_colli"))
                    End If

                End If

                '----------------------------------------------------------------------------------------------------------------
                ' Calcolo dei prezzi
                '-----------------------------------------------------------------------------------------------------------------

                oCondCommReturn = IstanziaSOLNONEXCondCommerciali()
                ' First lookup on the commercial-conditions object: price only, for the row's
                ' article, phase, list, units, currency and the derived document date dtDatprinc.
                oCondCommReturn.bCalcolaPrezzo = True
                With oCondCommReturn.Input

                    .strDitta = strDittaCorrente
                    .strCodart = CLN__STD.NTSCStr(oTabOrdlist.Rows(i).Item("ol_codart"))
                    .nCodlavo = CLN__STD.NTSCInt(oTabOrdlist.Rows(i).Item("ol_codlavo"))
                    .lConto = nCodclfo
                    .nListino = nListino
                    .strUnmis = strUnmis
                    .strUmp = CLN__STD.NTSCStr(oTabOrdlist.Rows(i).Item("ol_ump"))
                    .nFase = CLN__STD.NTSCInt(oTabOrdlist.Rows(i).Item("ol_fase"))
                    .strTipoval = "P"
                    .bConspromo = True
                    .dtDatdoc = dtDatprinc
                    .nCodvalu = lCodvalu
                    .dColli = dColli
                    .dQuant = CLN__STD.NTSCDec(oTabOrdlist.Rows(i).Item("ol_quant"))
                    ' When GestioneUMPrezzo says the price is per unit of measure, strPrzNetUm
                    ' becomes "S". This makes the totals below multiply by packages (dColli)
                    ' instead of quantity, and the flag is saved with the row.
                    If CType(oCleComm, CLELBMENU).GestioneUMPrezzo(bGestionePrezzi, "BSORGSOL", CLN__STD.NTSCStr(oTabOrdlist.Rows(i).Item("ol_tipork")), bInterna, CLN__STD.NTSCStr(oTabOrdlist.Rows(i).Item("ol_codart")), strUnmis, strDittaCorrente) = True Then
                        .bPrezziPerUnmis = True
                        strPrzNetUm = "S"
                    Else
                        .bPrezziPerUnmis = False
                        strPrzNetUm = "N"
                    End If
                    .bConsideraPrezziUnmis = True
                End With
                ' The outputs hold the price, list price, promotion code and net-price flag, which
                ' the later discount lookup reuses.
                CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondCommReturn)
                With oCondCommReturn.OutputPrezzo
                    dPrezzo = .dPrezzo
                    dPrelist = .dPrelist
                    lCodpromo = .nCodpromo
                    strPrznet = .strPrzNet
                End With


                ' With a currency, the looked-up price is kept as the currency price dPrezzoe and
                ' dPrezzo is recomputed through ConvImpValuta at the rate found for dtDatprinc.
                If lCodvalu > 0 Then
                    dPrezzoe = dPrezzo
                    dCambio = oCldEmrp.CercaCambioDiOggi(lCodvalu, CLN__STD.NTSCStr(dtDatprinc))
                    ' A missing rate (0) is replaced by 1 so that the conversion always has a
                    ' usable factor.
                    If dCambio = 0 Then dCambio = 1
                    dPrezzo = oCldEmrp.ConvImpValuta(strDittaCorrente, _
                                                     True, _
                                                     dPrezzoe, _
                                                     lCodvalu, _
                                                     dtDatprinc, _
                                                     dCambio, _
                                                     False _
                                                     )
                End If


                ' Discounts are looked up only for rows with a supplier whose type is neither Y
                ' nor H; all other rows keep the six discounts at 0.
                If nCodclfo > 0 And CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) <> "Y" And CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) <> "H" Then


                    ' SvuotaDati clears the object before it is reused for the discount lookup.
                    ' The price values are already copied into local variables, so they are not
                    ' lost.
                    oCondCommReturn.SvuotaDati()
                    oCondCommReturn.bCalcolaSconti = True
                    With oCondCommReturn.Input

                        .strDitta = strDittaCorrente
                        .strCodart = CLN__STD.NTSCStr(oTabOrdlist.Rows(i).Item("ol_codart"))
                        .lConto = nCodclfo
                        .nClscan = nCodscor
                        .nClscar = nClascon
                        .strTipoval = "P"
                        .bConspromo = True
                        .dtDatdoc = dtDatprinc
                        .nListino = nListino
                        .strPrzNet = strPrznet
                        .dQuant = CLN__STD.NTSCDec(oTabOrdlist.Rows(i).Item("ol_quant"))
                    End With
                    CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondCommReturn)
                    With oCondCommReturn.OutputSconti
                        dSconto1 = .dSconto1
                        dSconto2 = .dSconto2
                        dSconto3 = .dSconto3
                        dSconto4 = .dSconto4
                        dSconto5 = .dSconto5
                        dSconto6 = .dSconto6
                        ' The promotion code from the discount lookup replaces the one from the
                        ' price lookup.
                        lCodpromo = .nPromo
                    End With

                End If

                If strPrzNetUm <> "S" Then
                    ' Totals apply the six discounts in cascade and round to the decimals of
                    ' TrovaNdec(0). Example: price 10, quantity 12, perqta 1, discount1 10 and
                    ' discount2 5 give 10*12/1*0.90*0.95 = 102.6 before rounding.
                    dTotale = CLN__STD.ArrDbl(dPrezzo * CLN__STD.NTSCDec(ActRowInpOrig("ol_quant")) / dPerqta * (100 - dSconto1) / 100 * (100 - dSconto2) / 100 * (100 - dSconto3) / 100 * (100 - dSconto4) / 100 * (100 - dSconto5) / 100 * (100 - dSconto6) / 100, oCldEmrp.TrovaNdec(0))
                    If lCodvalu > 0 Then
                        ' The currency total uses the same formula on dPrezzoe, rounded to the
                        ' decimals of the row's currency.
                        dTotalee = CLN__STD.ArrDbl(dPrezzoe * CLN__STD.NTSCDec(ActRowInpOrig("ol_quant")) / dPerqta * (100 - dSconto1) / 100 * (100 - dSconto2) / 100 * (100 - dSconto3) / 100 * (100 - dSconto4) / 100 * (100 - dSconto5) / 100 * (100 - dSconto6) / 100, oCldEmrp.TrovaNdec(lCodvalu))
                    End If
                Else
                    ' Same cascade as above, but based on packages because prices are per unit of
                    ' measure.
                    dTotale = CLN__STD.ArrDbl(dPrezzo * dColli / dPerqta * (100 - dSconto1) / 100 * (100 - dSconto2) / 100 * (100 - dSconto3) / 100 * (100 - dSconto4) / 100 * (100 - dSconto5) / 100 * (100 - dSconto6) / 100, oCldEmrp.TrovaNdec(0))
                    If lCodvalu > 0 Then
                        dTotalee = CLN__STD.ArrDbl(dPrezzoe * dColli / dPerqta * (100 - dSconto1) / 100 * (100 - dSconto2) / 100 * (100 - dSconto3) / 100 * (100 - dSconto4) / 100 * (100 - dSconto5) / 100 * (100 - dSconto6) / 100, oCldEmrp.TrovaNdec(lCodvalu))
                    End If
                End If
                ' When the supplier has a language code, descriptions and notes from the article's
                ' language record replace the article ones if such a record exists.
                If nCodling > 0 Then
                    If oCldEmrp.LeggiDescrFromArtval(strDittaCorrente, _
                                                     CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")), _
                                                     nCodling, _
                                                     oTabTemp) = False Then
                        Return False
                    End If
                    If oTabTemp.Rows.Count <> 0 Then
                        strDescriz = CLN__STD.NTSCStr(oTabTemp.Rows(0).Item("ax_descr"))
                        strDesint = CLN__STD.NTSCStr(oTabTemp.Rows(0).Item("ax_desint"))
                        strNote = CLN__STD.NTSCStr(oTabTemp.Rows(0).Item("ax_note"))
                    End If
                    oTabTemp.Clear()
                    oTabTemp.Dispose()
                End If

                ' This runs after the language lookup, so notes are blanked whatever their source
                ' whenever ar_pesoca was 1.
                If bGestPeso = False Then
                    strNote = ""
                End If

                ' With bRiportaNoteDb, Y rows take their notes from ol_note. This runs last, so it
                ' overrides both the blanking above and the language notes.
                If bRiportaNoteDb = True Then 'inserito 17.12.2010
                    If CLN__STD.NTSCStr(ActRowInpOrig("ol_tipork")) = "Y" Then
                        strNote = CLN__STD.NTSCStr(ActRowInpOrig("ol_note"))
                    End If
                End If

                ' Writes all derived values back onto the working row identified by ol_progr in
                ' lIIOrlist. An empty product family is written as a single space.
                If oCldEmrp.CreaOrdListLLC8_1_1(strDittaCorrente _
                                              , lIIOrlist _
                                              , CLN__STD.NTSCInt(ActRowInpOrig("ol_progr")) _
                                              , nCodclfo _
                                              , strDescriz _
                                              , dPrezzo _
                                              , dSconto1 _
                                              , dSconto2 _
                                              , dSconto3 _
                                              , nCodaliva _
                                              , dPrezzoe _
                                              , strNote _
                                              , nCodcontro _
                                              , dPrelist _
                                              , CLN__STD.NTSCStr(IIf(strFamprod = "", " ", strFamprod)) _
                                              , dTotale _
                                              , nContropartita _
                                              , strDesint _
                                              , lCodvalu _
                                              , strStato _
                                              , dPerqta _
                                              , dTotalee _
                                              , dSconto4 _
                                              , dSconto5 _
                                              , dSconto6 _
                                              , dtDatprinc _
                                              , nNumeCR _
                                              , strPrzNetUm _
                                              , strUnmis _
                                              , dColli _
                                              , dCambio _
                                              , strPrznet) = False Then
                    Return False
                End If

                ActRowInpOrig = Nothing

            Next i

            ' Enrichment is complete; the table is emptied before it is refilled by the compaction
            ' passes.
            oTabOrdlist.Clear()
            oTabOrdlist.Dispose()

            ' Step 3 merges supplier-order rows sharing a key. For each group, the first matching
            ' row survives with the group totals, and every other member is handed to the merge
            ' call.
            If bRaggArtico = True Then
                nClasses = 0
                nNumRighe = 0

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366111729712463, "Passo 11 di 12: creazione proposte d'ordine (3 di 8: compattamento ordini a fornitore)...")))

                LogWrite(Now & oApp.Tr(Me, 130366111894398909, " Passo 11 di 12: creazione proposte d'ordine (3 di 8: compattamento ordini a fornitore)..."), False)

                ' Returns one row per group, with the grouped quantities in the columns COLLI and
                ' quant that are used below.
                If oCldEmrp.CreaOrdListLLC8_2(strDittaCorrente, _
                                              lIIOrlist, _
                                              bConsideraMisureNeiRaggrupp, _
                                              bNonRaggSeSubCommDiv, _
                                              oTabOrdlist) = False Then
                    Return False
                End If

                nNumRighe = oTabOrdlist.Rows.Count

                For i = 0 To nNumRighe - 1

                    ActRowInpOrig = oTabOrdlist.Rows(i)

                    nClasses += 1

                    dMisura1 = 0
                    dMisura2 = 0
                    dMisura3 = 0
                    strSubCommDiv = ""
                    ' The optional key part is either the three measures or the sub-job. When
                    ' bConsideraMisureNeiRaggrupp is set, the measures win and the sub-job is
                    ' ignored; when neither flag is set, both parts stay empty or zero.
                    If bConsideraMisureNeiRaggrupp = True Then
                        dMisura1 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura1"))
                        dMisura2 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura2"))
                        dMisura3 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura3"))
                    ElseIf bNonRaggSeSubCommDiv = True Then
                        strSubCommDiv = CLN__STD.NTSCStr(ActRowInpOrig("ol_subcommeca"))
                    End If

                    ' Fills oTabTemp with the working rows that match this group's key; their
                    ' order decides which one survives.
                    If oCldEmrp.CreaOrdListLLC8_2_1(strDittaCorrente _
                                                  , lIIOrlist _
                                                  , bConsideraMisureNeiRaggrupp _
                                                  , bNonRaggSeSubCommDiv _
                                                  , CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_fase")) _
                                                  , CLN__STD.NTSCDate(ActRowInpOrig("ol_datcons")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_magaz")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_commeca")) _
                                                  , CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis")) _
                                                  , CLN__STD.NTSCStr(ActRowInpOrig("ol_ump")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_pmtaskid")) _
                                                  , dMisura1 _
                                                  , dMisura2 _
                                                  , dMisura3 _
                                                  , strSubCommDiv _
                                                  , oTabTemp) = False Then
                        Return False
                    End If
                    ' nContaLoop ends at 1 after the surviving row is handled, so the merge loop
                    ' that follows starts from the second member. With an empty oTabTemp it stays
                    ' 0 and that loop does not run.
                    nContaLoop = 0
                    If oTabTemp.Rows.Count <> 0 Then

                        ' The first member becomes the surviving order and receives the whole
                        ' group's packages and quantity as type O.
                        lLastOrd = CLN__STD.NTSCInt(oTabTemp.Rows(nContaLoop).Item("ol_progr"))

                        If oCldEmrp.UpdateQuantTTOrlist(strDittaCorrente, _
                                                        lIIOrlist, _
                                                        lLastOrd, _
                                                        CLN__STD.NTSCDec(ActRowInpOrig("COLLI")), _
                                                        CLN__STD.NTSCDec(ActRowInpOrig("quant")), _
                                                        0, _
                                                        "O") = False Then
                            Return False
                        End If
                        ' The availability side of the surviving order gets the same group totals
                        ' as type O.
                        If oCldEmrp.UpdateQuantZZDispSca(strDittaCorrente, lLastOrd, CLN__STD.NTSCDec(ActRowInpOrig("COLLI")), CLN__STD.NTSCDec(ActRowInpOrig("quant")), "O") = False Then
                            Return False
                        End If

                        nContaLoop += 1

                    End If

                    'inserito 02.10.2013 problema arrotondamenti
                    Do While nContaLoop <> oTabTemp.Rows.Count

                        ' Each remaining member is handed over with the surviving progressive
                        ' lLastOrd, the bTrattaZZAssDisp flag and the lOrdlistDel counter.
                        If oCldEmrp.CreaOrdListLLC8_2_1_1(strDittaCorrente _
                                                        , lIIOrlist _
                                                        , CLN__STD.NTSCInt(oTabTemp.Rows(nContaLoop).Item("ol_progr")) _
                                                        , bTrattaZZAssDisp _
                                                        , lLastOrd _
                                                        , lOrdlistDel _
                                                        ) = False Then
                            Return False
                        End If
                        nContaLoop = nContaLoop + 1

                    Loop

                    ' Group members are released before the next group's lookup refills oTabTemp.
                    oTabTemp.Clear()
                    oTabTemp.Dispose()


                    ActRowInpOrig = Nothing


                Next i

                oTabOrdlist.Clear()
                oTabOrdlist.Dispose()


            End If


            ' Step 4 repeats the grouping for production orders (type H), keyed also on ol_magimp.
            ' It runs only when both bRaggArtico and bCompattaPOP are set.
            If bRaggArtico = True And bCompattaPOP = True Then
                nClasses = 0
                nNumRighe = 0

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366112051429154, "Passo 11 di 12: creazione proposte d'ordine (4 di 8: compattamento ordini di produzione)...")))

                LogWrite(Now & oApp.Tr(Me, 130366112181272073, " Passo 11 di 12: creazione proposte d'ordine (4 di 8: compattamento ordini di produzione)..."), False)

                ' Returns one row per production group with grouped COLLI and quant.
                If oCldEmrp.CreaOrdListLLC8_3(strDittaCorrente, _
                                              lIIOrlist, _
                                              bConsideraMisureNeiRaggrupp, _
                                              bNonRaggSeSubCommDiv, _
                                              oTabOrdlist) = False Then
                    Return False
                End If

                nNumRighe = oTabOrdlist.Rows.Count

                For i = 0 To nNumRighe - 1

                    ActRowInpOrig = oTabOrdlist.Rows(i)

                    nClasses += 1

                    dMisura1 = 0
                    dMisura2 = 0
                    dMisura3 = 0
                    strSubCommDiv = ""
                    If bConsideraMisureNeiRaggrupp = True Then
                        dMisura1 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura1"))
                        dMisura2 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura2"))
                        dMisura3 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura3"))
                    ElseIf bNonRaggSeSubCommDiv = True Then
                        strSubCommDiv = CLN__STD.NTSCStr(ActRowInpOrig("ol_subcommeca"))
                    End If

                    ' Fills oTabTemp with the H rows matching this group's key; the first one
                    ' survives.
                    If oCldEmrp.CreaOrdListLLC8_3_1(strDittaCorrente _
                                                  , lIIOrlist _
                                                  , bConsideraMisureNeiRaggrupp _
                                                  , bNonRaggSeSubCommDiv _
                                                  , CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_fase")) _
                                                  , CLN__STD.NTSCDate(ActRowInpOrig("ol_datcons")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_magaz")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_commeca")) _
                                                  , CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_magimp")) _
                                                  , CLN__STD.NTSCInt(ActRowInpOrig("ol_pmtaskid")) _
                                                  , dMisura1 _
                                                  , dMisura2 _
                                                  , dMisura3 _
                                                  , strSubCommDiv _
                                                  , oTabTemp) = False Then
                        Return False
                    End If
                    nContaLoop = 0
                    If oTabTemp.Rows.Count <> 0 Then

                        ' The first member gets the group totals in the order list and
                        ' availability as type H, and also in the lIIzzatt table by quantity.
                        lLastOrd = CLN__STD.NTSCInt(oTabTemp.Rows(nContaLoop).Item("ol_progr"))

                        If oCldEmrp.UpdateQuantTTOrlist(strDittaCorrente, _
                                                        lIIOrlist, _
                                                        lLastOrd, _
                                                        CLN__STD.NTSCDec(ActRowInpOrig("COLLI")), _
                                                        CLN__STD.NTSCDec(ActRowInpOrig("quant")), _
                                                        0, _
                                                        "H") = False Then
                            Return False
                        End If

                        If oCldEmrp.UpdateQuantZZDispSca(strDittaCorrente, lLastOrd, CLN__STD.NTSCDec(ActRowInpOrig("COLLI")), CLN__STD.NTSCDec(ActRowInpOrig("quant")), "H") = False Then
                            Return False
                        End If

                        If oCldEmrp.UpdateTTZZAtt(strDittaCorrente, lIIzzatt, lLastOrd, CLN__STD.NTSCDec(ActRowInpOrig("quant"))) = False Then
                            Return False
                        End If

                        ' nClassesY counts the Y rows handled for this group.
                        nClassesY = 0

                        ' The key parts are rebuilt from the same row, so they hold the same
                        ' values as in the lookup above.
                        dMisura1 = 0
                        dMisura2 = 0
                        dMisura3 = 0
                        strSubCommDiv = ""
                        If bConsideraMisureNeiRaggrupp = True Then
                            dMisura1 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura1"))
                            dMisura2 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura2"))
                            dMisura3 = CLN__STD.NTSCDec(ActRowInpOrig("ol_misura3"))
                        ElseIf bNonRaggSeSubCommDiv = True Then
                            strSubCommDiv = CLN__STD.NTSCStr(ActRowInpOrig("ol_subcommeca"))
                        End If

                        ' Fills oQtaDisY with the Y rows linked to this group, each with its own
                        ' progressive ProgrY and the COLLI and quant to move.
                        If oCldEmrp.CreaOrdListLLC8_3_1_1(strDittaCorrente _
                                                        , lIIOrlist _
                                                        , bConsideraMisureNeiRaggrupp _
                                                        , bNonRaggSeSubCommDiv _
                                                        , CLN__STD.NTSCStr(ActRowInpOrig("ol_codart")) _
                                                        , CLN__STD.NTSCInt(ActRowInpOrig("ol_fase")) _
                                                        , CLN__STD.NTSCDate(ActRowInpOrig("ol_datcons")) _
                                                        , CLN__STD.NTSCInt(ActRowInpOrig("ol_magaz")) _
                                                        , CLN__STD.NTSCInt(ActRowInpOrig("ol_commeca")) _
                                                        , CLN__STD.NTSCStr(ActRowInpOrig("ol_unmis")) _
                                                        , CLN__STD.NTSCInt(ActRowInpOrig("ol_magimp")) _
                                                        , CLN__STD.NTSCInt(ActRowInpOrig("ol_pmtaskid")) _
                                                        , dMisura1 _
                                                        , dMisura2 _
                                                        , dMisura3 _
                                                        , strSubCommDiv _
                                                        , oQtaDisY) = False Then
                            Return False
                        End If

                        nNumRigheY = oQtaDisY.Rows.Count

                        For j = 0 To nNumRigheY - 1

                            nClassesY += 1

                            ' A null ProgrY is treated as progressive 0.
                            If Not oQtaDisY.Rows(j).Item("ProgrY").Equals(DBNull.Value) Then
                                nRkProd1 = CLN__STD.NTSCInt(oQtaDisY.Rows(j).Item("ProgrY"))
                            Else
                                nRkProd1 = 0
                            End If
                            ' Each Y row is updated as type Y with lLastOrd as its parent, so it
                            ' ends up attached to the surviving production order.
                            If oCldEmrp.UpdateQuantTTOrlist(strDittaCorrente, _
                                                        lIIOrlist, _
                                                        nRkProd1, _
                                                        CLN__STD.NTSCDec(oQtaDisY.Rows(j).Item("COLLI")), _
                                                        CLN__STD.NTSCDec(oQtaDisY.Rows(j).Item("quant")), _
                                                        lLastOrd, _
                                                        "Y") = False Then
                                Return False
                            End If

                            ' The availability update passes the Y packages and quantity negated,
                            ' so they are taken off rather than added.
                            If oCldEmrp.UpdateQuantZZDispSca(strDittaCorrente, nRkProd1, _
                                                             CLN__STD.NTSCDec(oQtaDisY.Rows(j).Item("COLLI")) * -1, _
                                                             CLN__STD.NTSCDec(oQtaDisY.Rows(j).Item("quant")) * -1, "Y") = False Then
                                Return False
                            End If

                        Next j

                        ' The linked Y rows are released, and nContaLoop is set to 1 so the loop
                        ' below skips the surviving first member.
                        oQtaDisY.Clear()
                        oQtaDisY.Dispose()
                        nContaLoop += 1
                    End If


                    'inserito 02.10.2013 problema arrotondamenti
                    Do While nContaLoop <> oTabTemp.Rows.Count

                        ' Every remaining production member is handed over together with the
                        ' lIIzzatt and lIIzzass tables and the lOrdlistDel counter.
                        If oCldEmrp.CreaOrdListLLC8_3_1_2(strDittaCorrente _
                                                        , lIIOrlist _
                                                        , CLN__STD.NTSCInt(oTabTemp.Rows(nContaLoop).Item("ol_progr")) _
                                                        , lIIzzatt _
                                                        , lIIzzass _
                                                        , lOrdlistDel) = False Then
                            Return False
                        End If
                        nContaLoop = nContaLoop + 1

                    Loop

                    oTabTemp.Clear()
                    oTabTemp.Dispose()

                    ActRowInpOrig = Nothing


                Next i
                oTabOrdlist.Clear()
                oTabOrdlist.Dispose()


            End If


            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366112385802014, "Passo 11 di 12: creazione proposte d'ordine (5 di 8: sistemazione proposte imp. produzione)...")))

            LogWrite(Now & oApp.Tr(Me, 130366112508769977, " Passo 11 di 12: creazione proposte d'ordine (5 di 8: sistemazione proposte imp. produzione)..."), False)

            ' Step 5 always runs, with or without compaction, and processes the
            ' production-commitment proposals in lIIOrlist and lIIzzatt. bRiportaFasiFantasmi is
            ' passed through.
            If oCldEmrp.CreaOrdListLLC8_4(strDittaCorrente _
                                        , lIIOrlist _
                                        , bRiportaFasiFantasmi _
                                        , lIIzzatt _
                                        ) = False Then
                Return False
            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366112647050342, "Passo 11 di 12: creazione proposte d'ordine (6 di 8: determinazione progressivi proposte)...")))

            LogWrite(Now & oApp.Tr(Me, 130366112786268201, " Passo 11 di 12: creazione proposte d'ordine (6 di 8: determinazione progressivi proposte)..."), False)

            ' Step 6 receives lContaOrList and the caller's lPrimoRk before the save and reference
            ' steps, which both use them, so it must stay ahead of those steps.
            If oCldEmrp.CreaOrdListLLC8_5(strDittaCorrente _
                                        , lContaOrList _
                                        , lPrimoRk) = False Then
                Return False
            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366112930642277, "Passo 11 di 12: creazione proposte d'ordine (7 di 8: transazione salvataggio proposte d'ordine)...")))

            LogWrite(Now & oApp.Tr(Me, 130366113061110192, " Passo 11 di 12: creazione proposte d'ordine (7 di 8: transazione salvataggio proposte d'ordine)..."), False)

            ' Step 7 saves the proposals using every work table built so far, the plant code,
            ' bTCP, strStato and the progressive values from step 6.
            If oCldEmrp.CreaOrdListLLC8_6(strDittaCorrente _
                                        , lIIOrlist _
                                        , nCodStabilimento _
                                        , lPrimoRk _
                                        , bTCP _
                                        , lIIOrlisttc _
                                        , lIIzzatt _
                                        , lIIzzass _
                                        , lContaOrList _
                                        , strStato) = False Then
                Return False
            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366113199234308, "Passo 11 di 12: creazione proposte d'ordine (8 di 8: salvataggio riferimenti disponibilità)...")))

            LogWrite(Now & oApp.Tr(Me, 130366113332045958, " Passo 11 di 12: creazione proposte d'ordine (8 di 8: salvataggio riferimenti disponibilità)..."), False)

            ' Step 8 stores the availability references starting from lPrimoRk; bTrattaZZAssDisp
            ' is passed through again here.
            If oCldEmrp.CreaOrdListLLC8_7(strDittaCorrente _
                                        , lPrimoRk _
                                        , bTrattaZZAssDisp) = False Then
                Return False
            End If

            ' Reached only when the load, every row and every compaction call and all four final
            ' steps returned True.
            Return True

        Catch ex As Exception
            ' Any exception is logged first. GestErrorCallThrow then decides whether it is
            ' rethrown as NTSException or only reported as an event, in which case the function
            ' returns False.
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

End Class
