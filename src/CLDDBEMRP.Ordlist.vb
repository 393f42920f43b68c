''' <summary>
''' Step 11 of the run (CreaOrdListLLC8): the temporary proposals of TTORLIST completed with prices
''' and discounts, merged by article and date, numbered and saved into ORDLIST with their phases,
''' resources and sizes; the availability rows then point at the saved proposals.
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>Every temporary proposal of the instance with its article (ar_) and account (an_).</summary>
    Public Overridable Function CreaOrdListLLC8_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByRef dttOut As DataTable) As Boolean
        Riempi(dttOut, "SELECT t.*, a.ar_codart, a.ar_descr, a.ar_desint, a.ar_note, a.ar_codiva, a.ar_controa, a.ar_contros, a.ar_controp, " &
                       "a.ar_perqta, a.ar_pesoca, a.ar_famprod, a.ar_clascon, a.ar_rrfence, a.ar_fcorrlt, a.ar_numecr, a.ar_gesfasi, " &
                       "n.an_conto, n.an_valuta, n.an_codese, n.an_listino, n.an_clascon, n.an_codling " &
                       "FROM TTORLIST t LEFT JOIN ARTICO a ON a.codditt = t.codditt AND a.ar_codart = t.ol_codart " &
                       "LEFT JOIN ANAGRA n ON n.codditt = t.codditt AND n.an_conto = t.ol_conto " &
                       "WHERE t.codditt = @ditta AND t.instid = @inst ORDER BY t.ol_progr",
               "@ditta", strDitta, "@inst", lIIOrlist)
        Return True
    End Function

    ''' <summary>Stores the order data of one temporary proposal (supplier, texts, prices, discounts, totals).</summary>
    Public Overridable Function CreaOrdListLLC8_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal lProgr As Integer,
                                                    ByVal lConto As Integer, ByVal strDescr As String, ByVal dPrezzo As Decimal,
                                                    ByVal dSconto1 As Decimal, ByVal dSconto2 As Decimal, ByVal dSconto3 As Decimal,
                                                    ByVal nCodiva As Integer, ByVal dPrezzoe As Decimal, ByVal strNote As String,
                                                    ByVal nControp As Integer, ByVal dPrelist As Decimal, ByVal strFamprod As String,
                                                    ByVal dValore As Decimal, ByVal nConcova As Integer, ByVal strDesint As String,
                                                    ByVal nCodvalu As Integer, ByVal strStato As String, ByVal dPerqta As Decimal,
                                                    ByVal dValorev As Decimal, ByVal dSconto4 As Decimal, ByVal dSconto5 As Decimal,
                                                    ByVal dSconto6 As Decimal, ByVal dtDatdoc As Date, ByVal nNumecr As Integer,
                                                    ByVal strPrzNetUm As String, ByVal strUnmis As String, ByVal dColli As Decimal,
                                                    ByVal dCambio As Decimal, ByVal strPrzNet As String) As Boolean
        EseguiComando("UPDATE TTORLIST SET ol_conto = @conto, ol_descr = @descr, ol_prezzo = @prezzo, ol_scont1 = @s1, ol_scont2 = @s2, " &
                      "ol_scont3 = @s3, ol_codiva = @codiva, ol_prezvalc = @prezzoe, ol_note = @note, ol_controp = @controp, " &
                      "ol_prelist = @prelist, ol_famprod = @famprod, ol_valore = @valore, ol_concova = @concova, ol_desint = @desint, " &
                      "ol_codvalu = @codvalu, ol_stato = @stato, ol_perqta = @perqta, ol_valorev = @valorev, ol_scont4 = @s4, " &
                      "ol_scont5 = @s5, ol_scont6 = @s6, ol_datdoc = @datdoc, ol_numecr = @numecr, ol_prznetum = @prznetum, " &
                      "ol_unmis = @unmis, ol_colli = @colli, ol_cambio = @cambio, ol_prznet = @prznet " &
                      "WHERE codditt = @ditta AND instid = @inst AND ol_progr = @progr",
                      "@conto", lConto, "@descr", strDescr, "@prezzo", dPrezzo, "@s1", dSconto1, "@s2", dSconto2, "@s3", dSconto3,
                      "@codiva", nCodiva, "@prezzoe", dPrezzoe, "@note", strNote, "@controp", nControp, "@prelist", dPrelist,
                      "@famprod", strFamprod, "@valore", dValore, "@concova", nConcova, "@desint", strDesint, "@codvalu", nCodvalu,
                      "@stato", strStato, "@perqta", dPerqta, "@valorev", dValorev, "@s4", dSconto4, "@s5", dSconto5, "@s6", dSconto6,
                      "@datdoc", dtDatdoc, "@numecr", nNumecr, "@prznetum", strPrzNetUm, "@unmis", strUnmis, "@colli", dColli,
                      "@cambio", dCambio, "@prznet", strPrzNet, "@ditta", strDitta, "@inst", lIIOrlist, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>
    ''' The WHERE of a group of mergeable proposals ("S" in ol_flragg) of one kind: article, phase,
    ''' delivery date, warehouse, job, unit, task, and ol_ump (supplier orders) or ol_magimp
    ''' (production orders); measures when bConsideraMisure, else the sub-job when bNonRaggSeSubCommDiv.
    ''' </summary>
    Private Function FiltroGruppo(ByVal strAlias As String, ByVal strTipork As String, ByVal bConsideraMisure As Boolean,
                                  ByVal bNonRaggSeSubCommDiv As Boolean) As String
        Dim a As String = strAlias
        Dim strSQL As String = a & "codditt = @ditta AND " & a & "instid = @inst AND " & a & "ol_tipork = @tipork AND " &
                               a & "ol_flragg = 'S' AND " & a & "ol_codart = @codart AND " & a & "ol_fase = @fase AND " &
                               a & "ol_datcons = @datcons AND " & a & "ol_magaz = @magaz AND " & a & "ol_commeca = @commeca AND " &
                               a & "ol_unmis = @unmis AND COALESCE(" & a & "ol_pmtaskid, 0) = @taskid AND "
        If strTipork = "O" Then strSQL &= a & "ol_ump = @ump" Else strSQL &= a & "ol_magimp = @magimp"
        If bConsideraMisure Then
            strSQL &= " AND COALESCE(" & a & "ol_misura1, 0) = @mis1 AND COALESCE(" & a & "ol_misura2, 0) = @mis2 AND COALESCE(" & a & "ol_misura3, 0) = @mis3"
        ElseIf bNonRaggSeSubCommDiv Then
            strSQL &= " AND " & a & "ol_subcommeca = @subcomm"
        End If
        Return strSQL
    End Function

    ''' <summary>The groups of more than one mergeable proposal of a kind, with their packages (COLLI) and quantity (quant).</summary>
    Private Function GruppiDaCompattare(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal strTipork As String,
                                        ByVal bConsideraMisure As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean,
                                        ByRef dttOut As DataTable) As Boolean
        Dim strCampi As String = "ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_pmtaskid, " &
                                 IIf(strTipork = "O", "ol_ump", "ol_magimp").ToString
        If bConsideraMisure Then
            strCampi &= ", ol_misura1, ol_misura2, ol_misura3"
        ElseIf bNonRaggSeSubCommDiv Then
            strCampi &= ", ol_subcommeca"
        End If
        Riempi(dttOut, "SELECT " & strCampi & ", SUM(ol_colli) AS COLLI, SUM(ol_quant) AS quant FROM TTORLIST " &
                       "WHERE codditt = @ditta AND instid = @inst AND ol_tipork = @tipork AND ol_flragg = 'S' " &
                       "GROUP BY " & strCampi & " HAVING COUNT(*) > 1 ORDER BY MIN(ol_progr)",
               "@ditta", strDitta, "@inst", lIIOrlist, "@tipork", strTipork)
        Return True
    End Function

    Private Function ParametriGruppo(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal strTipork As String, ByVal strCodart As String, ByVal nFase As Integer,
                                     ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer, ByVal strUnmis As String,
                                     ByVal strUmp As String, ByVal nMagimp As Integer, ByVal nPmTaskid As Integer, ByVal dMisura1 As Decimal,
                                     ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubComm As String) As Object()
        Return New Object() {"@ditta", strDitta, "@inst", lIIOrlist, "@tipork", strTipork, "@codart", strCodart, "@fase", nFase, "@datcons", dtDatcons,
                             "@magaz", nMagaz, "@commeca", nCommeca, "@unmis", strUnmis, "@ump", strUmp, "@magimp", nMagimp,
                             "@taskid", nPmTaskid, "@mis1", dMisura1, "@mis2", dMisura2, "@mis3", dMisura3, "@subcomm", strSubComm}
    End Function

    ''' <summary>Groups of supplier-order proposals to merge.</summary>
    Public Overridable Function CreaOrdListLLC8_2(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisure As Boolean,
                                                  ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttOut As DataTable) As Boolean
        Return GruppiDaCompattare(strDitta, lIIOrlist, "O", bConsideraMisure, bNonRaggSeSubCommDiv, dttOut)
    End Function

    ''' <summary>The supplier-order proposals of one group; the first (lowest ol_progr) survives.</summary>
    Public Overridable Function CreaOrdListLLC8_2_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisure As Boolean,
                                                    ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer,
                                                    ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer,
                                                    ByVal strUnmis As String, ByVal strUmp As String, ByVal nPmTaskid As Integer,
                                                    ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal,
                                                    ByVal strSubComm As String, ByRef dttOut As DataTable) As Boolean
        Riempi(dttOut, "SELECT ol_progr FROM TTORLIST WHERE " & FiltroGruppo("", "O", bConsideraMisure, bNonRaggSeSubCommDiv) & " ORDER BY ol_progr",
               ParametriGruppo(strDitta, lIIOrlist, "O", strCodart, nFase, dtDatcons, nMagaz, nCommeca, strUnmis, strUmp, 0, nPmTaskid,
                               dMisura1, dMisura2, dMisura3, strSubComm))
        Return True
    End Function

    ''' <summary>
    ''' Removes a merged supplier-order proposal and its availability rows (H/J); its assignments
    ''' move to the surviving proposal lLastOrd. lOrdlistDel counts the removed proposals.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_2_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal lProgr As Integer,
                                                      ByVal bTrattaZZAssDisp As Boolean, ByVal lLastOrd As Integer,
                                                      ByRef lOrdlistDel As Integer) As Boolean
        If bTrattaZZAssDisp Then
            EseguiComando("UPDATE ZZASSDISP SET tta_dstprogrol = @last WHERE codditt = @ditta AND tta_dstipork = 'O' AND tta_dstprogrol = @progr",
                          "@last", lLastOrd, "@ditta", strDitta, "@progr", lProgr)
        End If
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_tipo IN ('H', 'J') AND ttd_progrol = @progr",
                      "@ditta", strDitta, "@progr", lProgr)
        lOrdlistDel += EseguiComando("DELETE FROM TTORLIST WHERE codditt = @ditta AND instid = @inst AND ol_progr = @progr",
                                     "@ditta", strDitta, "@inst", lIIOrlist, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>Groups of production-order proposals to merge.</summary>
    Public Overridable Function CreaOrdListLLC8_3(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisure As Boolean,
                                                  ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttOut As DataTable) As Boolean
        Return GruppiDaCompattare(strDitta, lIIOrlist, "H", bConsideraMisure, bNonRaggSeSubCommDiv, dttOut)
    End Function

    ''' <summary>The production-order proposals of one group; the first (lowest ol_progr) survives.</summary>
    Public Overridable Function CreaOrdListLLC8_3_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisure As Boolean,
                                                    ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer,
                                                    ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer,
                                                    ByVal strUnmis As String, ByVal nMagimp As Integer, ByVal nPmTaskid As Integer,
                                                    ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal,
                                                    ByVal strSubComm As String, ByRef dttOut As DataTable) As Boolean
        Riempi(dttOut, "SELECT ol_progr FROM TTORLIST WHERE " & FiltroGruppo("", "H", bConsideraMisure, bNonRaggSeSubCommDiv) & " ORDER BY ol_progr",
               ParametriGruppo(strDitta, lIIOrlist, "H", strCodart, nFase, dtDatcons, nMagaz, nCommeca, strUnmis, "", nMagimp, nPmTaskid,
                               dMisura1, dMisura2, dMisura3, strSubComm))
        Return True
    End Function

    ''' <summary>
    ''' The component lines (Y) of a group of production orders, the n-th line of a component in each
    ''' order summed together: one row each with its totals (COLLI, quant) and the line that keeps them
    ''' (ProgrY: the first, i.e. the survivor's).
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisure As Boolean,
                                                      ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer,
                                                      ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer,
                                                      ByVal strUnmis As String, ByVal nMagimp As Integer, ByVal nPmTaskid As Integer,
                                                      ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal,
                                                      ByVal strSubComm As String, ByRef dttOut As DataTable) As Boolean
        Const strRiga As String = "y.ol_codart, y.ol_fase, y.ol_magaz, y.ol_unmis, y.ol_ump, y.ol_misura1, y.ol_misura2, y.ol_misura3"
        Riempi(dttOut, "SELECT MIN(y.ol_progr) AS ProgrY, SUM(y.ol_colli) AS COLLI, SUM(y.ol_quant) AS quant FROM (SELECT y.*, " &
                       "ROW_NUMBER() OVER (PARTITION BY y.ol_progrpad, " & strRiga & " ORDER BY y.ol_progr) AS nRigaY " &
                       "FROM TTORLIST h JOIN TTORLIST y ON y.codditt = h.codditt AND y.instid = h.instid AND y.ol_tipork = 'Y' " &
                       "AND y.ol_progrpad = h.ol_progr WHERE " & FiltroGruppo("h.", "H", bConsideraMisure, bNonRaggSeSubCommDiv) & ") y " &
                       "GROUP BY " & strRiga & ", y.nRigaY ORDER BY MIN(y.ol_progr)",
               ParametriGruppo(strDitta, lIIOrlist, "H", strCodart, nFase, dtDatcons, nMagaz, nCommeca, strUnmis, "", nMagimp, nPmTaskid,
                               dMisura1, dMisura2, dMisura3, strSubComm))
        Return True
    End Function

    ''' <summary>
    ''' Removes a merged production-order proposal with its component lines (those not moved to the
    ''' survivor), its phases and resources and their availability rows (I/K, T). lOrdlistDel counts
    ''' the removed proposals and lines.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3_1_2(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal lProgr As Integer,
                                                      ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer,
                                                      ByRef lOrdlistDel As Integer) As Boolean
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_tipo = 'T' AND ttd_progrol IN " &
                      "(SELECT ol_progr FROM TTORLIST WHERE codditt = @ditta AND instid = @inst AND ol_tipork = 'Y' AND ol_progrpad = @progr)",
                      "@ditta", strDitta, "@inst", lIIOrlist, "@progr", lProgr)
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_tipo IN ('I', 'K') AND ttd_progrol = @progr",
                      "@ditta", strDitta, "@progr", lProgr)
        EseguiComando("DELETE FROM TTZZATT WHERE codditt = @ditta AND instid = @inst AND za_progr = @progr",
                      "@ditta", strDitta, "@inst", lIIzzatt, "@progr", lProgr)
        EseguiComando("DELETE FROM TTZZASS WHERE codditt = @ditta AND instid = @inst AND zs_progr = @progr",
                      "@ditta", strDitta, "@inst", lIIzzass, "@progr", lProgr)
        lOrdlistDel += EseguiComando("DELETE FROM TTORLIST WHERE codditt = @ditta AND instid = @inst AND " &
                                     "(ol_progr = @progr OR (ol_tipork = 'Y' AND ol_progrpad = @progr))",
                                     "@ditta", strDitta, "@inst", lIIOrlist, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>
    ''' Sets the packages and quantity of a proposal to its group's, and its values to those of the new quantity at
    ''' its price and discounts, as step 11 computes them; a component line (Y) also moves to the order lProgrPadre.
    ''' </summary>
    Public Overridable Function UpdateQuantTTOrlist(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal lProgr As Integer,
                                                    ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal lProgrPadre As Integer,
                                                    ByVal strTipork As String) As Boolean
        Dim strPadre As String = ""
        If strTipork = "Y" Then strPadre = ", ol_progrpad = @padre"
        Const strNetto As String = " * CASE WHEN ol_prznetum = 'S' THEN @colli ELSE @quant END / ol_perqta * (100 - ol_scont1) / 100 * " &
            "(100 - ol_scont2) / 100 * (100 - ol_scont3) / 100 * (100 - ol_scont4) / 100 * (100 - ol_scont5) / 100 * (100 - ol_scont6) / 100"
        EseguiComando("UPDATE TTORLIST SET ol_colli = @colli, ol_quant = @quant, ol_valore = ROUND(ol_prezzo" & strNetto & ", @dec), " &
                      "ol_valorev = CASE WHEN ol_codvalu > 0 THEN ROUND(ol_prezvalc" & strNetto & ", COALESCE((SELECT tb_decimp FROM TABVALU " &
                      "WHERE codditt = @ditta AND tb_codvalu = ol_codvalu), 2)) ELSE ol_valorev END" & strPadre &
                      " WHERE codditt = @ditta AND instid = @inst AND ol_progr = @progr AND ol_tipork = @tipork",
                      "@colli", dColli, "@quant", dQuant, "@padre", lProgrPadre, "@ditta", strDitta, "@inst", lIIOrlist,
                      "@progr", lProgr, "@tipork", strTipork, "@dec", TrovaNdec(0))
        Return True
    End Function

    ''' <summary>
    ''' Sets the packages and quantity of the availability rows of a temporary proposal: H/J rows of a
    ''' supplier order (O), I/K of a production order (H), the demand rows T of a component line (Y).
    ''' </summary>
    Public Overridable Function UpdateQuantZZDispSca(ByVal strDitta As String, ByVal lProgrol As Integer, ByVal dColli As Decimal,
                                                     ByVal dQuant As Decimal, ByVal strTipork As String) As Boolean
        Dim strTipi As String
        Select Case strTipork
            Case "O"
                strTipi = "('H', 'J')"
            Case "H"
                strTipi = "('I', 'K')"
            Case Else
                strTipi = "('T')"
        End Select
        EseguiComando("UPDATE ZZDISPSCA SET ttd_colli = @colli, ttd_quant = @quant WHERE codditt = @ditta AND ttd_tipo IN " & strTipi &
                      " AND ttd_progrol = @progrol",
                      "@colli", dColli, "@quant", dQuant, "@ditta", strDitta, "@progrol", lProgrol)
        Return True
    End Function

    ''' <summary>Sets the quantity of the phases of a merged production order; the run time of an internal phase follows it, a subcontract phase or chain stop keeps its own.</summary>
    Public Overridable Function UpdateTTZZAtt(ByVal strDitta As String, ByVal lIIzzatt As Integer, ByVal lProgr As Integer,
                                              ByVal dQuant As Decimal) As Boolean
        EseguiComando("UPDATE TTZZATT SET za_quant = @quant, za_tempese = CASE WHEN za_terzista IN ('S', 'E') THEN za_tempese " &
                      "ELSE ROUND(za_tempese * @quant / za_quant, 4) END WHERE codditt = @ditta AND instid = @inst AND za_progr = @progr",
                      "@quant", dQuant, "@ditta", strDitta, "@inst", lIIzzatt, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>The component lines (Y) of a production order take its document date.</summary>
    Public Overridable Function CreaOrdListLLC8_4(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bRiportaFasiFantasmi As Boolean,
                                                  ByVal lIIzzatt As Integer) As Boolean
        EseguiComando("UPDATE TTORLIST SET ol_datdoc = (SELECT h.ol_datdoc FROM TTORLIST h WHERE h.codditt = TTORLIST.codditt " &
                      "AND h.instid = TTORLIST.instid AND h.ol_progr = TTORLIST.ol_progrpad AND h.ol_tipork = 'H') " &
                      "WHERE codditt = @ditta AND instid = @inst AND ol_tipork = 'Y' AND EXISTS (SELECT 1 FROM TTORLIST h " &
                      "WHERE h.codditt = TTORLIST.codditt AND h.instid = TTORLIST.instid AND h.ol_progr = TTORLIST.ol_progrpad AND h.ol_tipork = 'H')",
                      "@ditta", strDitta, "@inst", lIIOrlist)
        Return True
    End Function

    ''' <summary>The first number of the proposals to save: one more than the company's last in ORDLIST.</summary>
    Public Overridable Function CreaOrdListLLC8_5(ByVal strDitta As String, ByRef lContaOrList As Integer, ByRef lPrimoRk As Integer) As Boolean
        lPrimoRk = NTSCInt(EseguiScalare("SELECT MAX(ol_progr) FROM ORDLIST WHERE codditt = @ditta", "@ditta", strDitta)) + 1
        Return True
    End Function

    ''' <summary>
    ''' In one transaction, the temporary proposals become ORDLIST rows numbered from lPrimoRk (temporary
    ''' progressive n gives lPrimoRk + n - 1, component lines keep their order), with the plant and the
    ''' state (" " generated, "X" temporary for the print); their phases, resources and, with sizes
    ''' (bTCP), their per-size quantities go with them.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_6(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nCodStabilimento As Integer,
                                                  ByVal lPrimoRk As Integer, ByVal bTCP As Boolean, ByVal lIIOrlisttc As Integer,
                                                  ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer, ByVal lContaOrList As Integer,
                                                  ByVal strStato As String) As Boolean
        Const strColonne As String = "ol_tipork, ol_conto, ol_codart, ol_descr, ol_desint, ol_magaz, ol_magaz2, ol_magimp, ol_datcons, " &
            "ol_datord, ol_datdoc, ol_unmis, ol_ump, ol_colli, ol_quant, ol_commeca, ol_subcommeca, ol_codclie, ol_progrfs, " &
            "ol_misura1, ol_misura2, ol_misura3, ol_fase, ol_pmtaskid, ol_flragg, ol_note, ol_tctaglia, ol_tcindtagl, ol_codlavo, " &
            "ol_prezzo, ol_prezvalc, ol_prelist, ol_perqta, ol_scont1, ol_scont2, ol_scont3, ol_scont4, ol_scont5, ol_scont6, " &
            "ol_codiva, ol_controp, ol_concova, ol_famprod, ol_valore, ol_valorev, ol_codvalu, ol_cambio, ol_numecr, ol_prznetum, ol_prznet"
        Const strAtt As String = "za_fase, za_coddb, za_codlavo, za_riserva, za_tempatt, za_tempese, za_datini, za_datfin, za_quant, " &
            "za_fasesucc, za_relazsuc, za_progrolsucc, za_annosucc, za_seriesucc, za_numordsucc, za_rigasucc, za_terzista, za_note"
        Const strAss As String = "zs_fase, zs_codcent, zs_valcont, zs_valpaga, zs_ccodcontr, zs_concova, zs_ccodcena, " &
            "zs_cmacora, zs_pagaora, zs_pagaoratt, zs_cmacoratt"
        Dim lDelta As Integer = lPrimoRk - 1
        EseguiComando("BEGIN")
        Try
            EseguiComando("INSERT INTO ORDLIST (codditt, ol_progr, ol_stato, ol_flconf, ol_codstab, ol_progrpad, " & strColonne & ") " &
                          "SELECT codditt, ol_progr + @delta, @stato, 'N', @stab, CASE WHEN ol_progrpad > 0 THEN ol_progrpad + @delta ELSE 0 END, " &
                          strColonne & " FROM TTORLIST WHERE codditt = @ditta AND instid = @inst ORDER BY ol_progr",
                          "@delta", lDelta, "@stato", strStato, "@stab", nCodStabilimento, "@ditta", strDitta, "@inst", lIIOrlist)
            EseguiComando("INSERT INTO ORDLISTATT (codditt, za_progr, za_progrsucc, " & strAtt & ") " &
                          "SELECT codditt, za_progr + @delta, CASE WHEN za_progrsucc > 0 THEN za_progrsucc + @delta ELSE 0 END, " & strAtt &
                          " FROM TTZZATT WHERE codditt = @ditta AND instid = @inst",
                          "@delta", lDelta, "@ditta", strDitta, "@inst", lIIzzatt)
            EseguiComando("INSERT INTO ORDLISTASS (codditt, zs_progr, " & strAss & ") SELECT codditt, zs_progr + @delta, " & strAss &
                          " FROM TTZZASS WHERE codditt = @ditta AND instid = @inst",
                          "@delta", lDelta, "@ditta", strDitta, "@inst", lIIzzass)
            If bTCP Then
                EseguiComando("INSERT INTO ORDLISTTC (codditt, ol_progr, ol_tcindtagl, ol_quant) SELECT codditt, ol_progr + @delta, " &
                              "ol_tcindtagl, ol_quant FROM TTORLISTTC WHERE codditt = @ditta AND instid = @inst",
                              "@delta", lDelta, "@ditta", strDitta, "@inst", lIIOrlisttc)
            End If
            EseguiComando("COMMIT")
        Catch
            EseguiComando("ROLLBACK")
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The availability rows of the run (H/J, I/K, U/L, and T of component lines) and, with
    ''' bTrattaZZAssDisp, the assignments take the saved numbers of the temporary proposals they refer to.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_7(ByVal strDitta As String, ByVal lPrimoRk As Integer, ByVal bTrattaZZAssDisp As Boolean) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_progrol = ttd_progrol + @delta WHERE codditt = @ditta " &
                      "AND ttd_tipo IN ('H', 'J', 'I', 'K', 'U', 'L', 'T') AND ttd_progrol > 0",
                      "@delta", lPrimoRk - 1, "@ditta", strDitta)
        If bTrattaZZAssDisp Then
            EseguiComando("UPDATE ZZASSDISP SET tta_dsprogrol = tta_dstprogrol + @delta WHERE codditt = @ditta AND tta_dstprogrol > 0",
                          "@delta", lPrimoRk - 1, "@ditta", strDitta)
            EseguiComando("UPDATE ZZASSDISP SET tta_faprogrol = tta_fatprogrol + @delta WHERE codditt = @ditta AND tta_fatprogrol > 0",
                          "@delta", lPrimoRk - 1, "@ditta", strDitta)
        End If
        Return True
    End Function

    ''' <summary>The rate of a currency on a date (the last one given up to it), 0 when none.</summary>
    Public Overridable Function CercaCambioDiOggi(ByVal nCodvalu As Integer, ByVal strData As String) As Decimal
        Return NTSCDec(EseguiScalare("SELECT cb_cambio FROM CAMBI WHERE cb_codvalu = @valu AND cb_data <= @data ORDER BY cb_data DESC LIMIT 1",
                                     "@valu", nCodvalu, "@data", NTSCDate(strData)))
    End Function

    ''' <summary>
    ''' An amount of currency nCodvalu in the company's currency (bDaValuta) or the other way, at the
    ''' rate dCambio (units of the currency for one of the company's; 0: the rate on dtData); with
    ''' bArrotonda rounded to the decimals of the target currency.
    ''' </summary>
    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bDaValuta As Boolean, ByVal dImporto As Decimal,
                                              ByVal nCodvalu As Integer, ByVal dtData As Date, ByVal dCambio As Decimal,
                                              ByVal bArrotonda As Boolean) As Decimal
        Dim dRis As Decimal
        If dCambio = 0 Then dCambio = CercaCambioDiOggi(nCodvalu, NTSCStr(dtData))
        If dCambio = 0 Then Return dImporto
        If bDaValuta Then dRis = dImporto / dCambio Else dRis = dImporto * dCambio
        If bArrotonda Then
            dRis = ArrDbl(dRis, NTSCInt(EseguiScalare("SELECT tb_decimp FROM TABVALU WHERE codditt = @ditta AND tb_codvalu = @valu",
                                                      "@ditta", strDitta, "@valu", IIf(bDaValuta, 0, nCodvalu))))
        End If
        Return dRis
    End Function

    ''' <summary>The description, internal description and note of an article in a language (ARTVAL).</summary>
    Public Overridable Function LeggiDescrFromArtval(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodling As Integer,
                                                     ByRef dttOut As DataTable) As Boolean
        Riempi(dttOut, "SELECT ax_descr, ax_desint, ax_note FROM ARTVAL WHERE codditt = @ditta AND ax_codart = @codart AND ax_codling = @ling",
               "@ditta", strDitta, "@codart", strCodart, "@ling", nCodling)
        Return True
    End Function
End Class
