''' <summary>
''' Step 3 of the run, the time-phased availability (ZZDISPSCA, ttd_). Supply rows carry ttd_tipo
''' A stock, C production order, B supplier order, $ open supplier order, D transfer commitment
''' (load), F/E/G production/supplier/transfer proposal, a positive ttd_quant in ttd_ump, the
''' document (ttd_tipork/anno/serie/numord/riga) or the proposal (ttd_progrol), the order's job in
''' ttd_commeca and ttd_commecaord and its phase in ttd_faseterz (sub-step 13 clears them on
''' articles that are not managed by job / by phase).
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>1: empties the availability, the assignment and the action-suggestion records of the company.</summary>
    Public Overridable Function CreaDispSca8_1(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("DELETE FROM ZZASSDISP WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("DELETE FROM ZZSUGGAZ WHERE codditt = @ditta", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>2: stock on hand of the articles managed neither by job nor by phase, per warehouse.</summary>
    Public Overridable Function CreaDispSca8_2(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal strDatelab As String,
                                               ByVal nchkPrenotDisp As Integer, ByVal nchkConsidera() As Integer) As Boolean
        Return InserisciEsistenze(strDitta, strDatelab, nchkPrenotDisp, nchkConsidera, "0", "0",
                                  "COALESCE(ar_gesfasi, 'N') <> 'S' AND COALESCE(ar_gescomm, 'N') <> 'S'")
    End Function

    ''' <summary>3: stock on hand of the job-managed articles, per warehouse and job.</summary>
    Public Overridable Function CreaDispSca8_3(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal strDatelab As String,
                                               ByVal nchkPrenotDisp As Integer, ByVal nchkConsidera() As Integer) As Boolean
        Return InserisciEsistenze(strDitta, strDatelab, nchkPrenotDisp, nchkConsidera, "COALESCE(es_commeca, 0)", "0",
                                  "COALESCE(ar_gesfasi, 'N') <> 'S' AND ar_gescomm = 'S'")
    End Function

    ''' <summary>4: stock on hand of the phase-managed articles, per warehouse and phase (and job when job-managed).</summary>
    Public Overridable Function CreaDispSca8_4(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal strDatelab As String,
                                               ByVal nchkPrenotDisp As Integer, ByVal nchkConsidera() As Integer) As Boolean
        Return InserisciEsistenze(strDitta, strDatelab, nchkPrenotDisp, nchkConsidera,
                                  "CASE WHEN ar_gescomm = 'S' THEN COALESCE(es_commeca, 0) ELSE 0 END", "COALESCE(es_fase, 0)",
                                  "ar_gesfasi = 'S'")
    End Function

    ''' <summary>5: open lines of production orders (H) in the states chosen, with the production-order filter when it is on.</summary>
    Public Overridable Function CreaDispSca8_5(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPrenotDisp As Integer,
                                               ByVal nchkOrdslpf() As Integer, ByVal bOPSel As Boolean, ByVal strSQLWHEREOP As String) As Boolean
        Dim strWhere As String = " AND COALESCE(ot_flconf, 'N') IN " & StatiConferma(nchkOrdslpf)
        If bOPSel Then strWhere &= " " & strSQLWHEREOP
        Return InserisciDispSca(strDitta, "C", SelOrdini("or_codmaga", strWhere), "@tipork", "H", "@prenot", nchkPrenotDisp)
    End Function

    ''' <summary>6: open lines of supplier orders (O) in the states chosen.</summary>
    Public Overridable Function CreaDispSca8_6(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPrenotDisp As Integer,
                                               ByVal nchkOrdmp() As Integer) As Boolean
        Return InserisciDispSca(strDitta, "B", SelOrdini("or_codmaga", " AND COALESCE(ot_flconf, 'N') IN " & StatiConferma(nchkOrdmp)),
                                "@tipork", "O", "@prenot", nchkPrenotDisp)
    End Function

    ''' <summary>7: lines of open supplier orders ($) not delivered at all.</summary>
    Public Overridable Function CreaDispSca8_7(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPrenotDisp As Integer) As Boolean
        Return InserisciDispSca(strDitta, "$", SelOrdini("or_codmaga", " AND COALESCE(or_quaeva, 0) = 0"),
                                "@tipork", "$", "@prenot", nchkPrenotDisp)
    End Function

    ''' <summary>8: open lines of transfer commitments (X) in the states chosen, loaded into the receiving warehouse.</summary>
    Public Overridable Function CreaDispSca8_8(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkImptra() As Integer) As Boolean
        Return InserisciDispSca(strDitta, "D", SelOrdini("or_magaz2", " AND COALESCE(ot_flconf, 'N') IN " & StatiConferma(nchkImptra)),
                                "@tipork", "X", "@prenot", 1)
    End Function

    ''' <summary>9: production-order proposals (H), confirmed (0) and/or generated (1).</summary>
    Public Overridable Function CreaDispSca8_9(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPropslpf() As Integer) As Boolean
        Return InserisciDispSca(strDitta, "F", SelProposte("ol_magaz", nchkPropslpf), "@tipork", "H")
    End Function

    ''' <summary>10: supplier-order proposals (O), confirmed (0) and/or generated (1).</summary>
    Public Overridable Function CreaDispSca8_10(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPropmp() As Integer) As Boolean
        Return InserisciDispSca(strDitta, "E", SelProposte("ol_magaz", nchkPropmp), "@tipork", "O")
    End Function

    ''' <summary>11: transfer-commitment proposals (X), loaded into the receiving warehouse.</summary>
    Public Overridable Function CreaDispSca8_11(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkProptra() As Integer) As Boolean
        Return InserisciDispSca(strDitta, "G", SelProposte("ol_magaz2", nchkProptra), "@tipork", "X")
    End Function

    ''' <summary>12: rows of a warehouse that another absorbs (tb_magass) move to that warehouse.</summary>
    Public Overridable Function CreaDispSca8_12(ByVal strDitta As String) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_codmaga = (SELECT tb_magass FROM TABMAGA WHERE TABMAGA.codditt = ZZDISPSCA.codditt " &
                      "AND tb_codmaga = ttd_codmaga) WHERE codditt = @ditta AND EXISTS (SELECT 1 FROM TABMAGA WHERE TABMAGA.codditt = " &
                      "ZZDISPSCA.codditt AND tb_codmaga = ttd_codmaga AND COALESCE(tb_magass, 0) <> 0)", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>13: the job stays only on job-managed articles (ar_gescomm S), the phase only on phase-managed ones.</summary>
    Public Overridable Function CreaDispSca8_13(ByVal strDitta As String, ByVal bModLEX As Boolean) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_commeca = 0 WHERE codditt = @ditta AND ttd_commeca <> 0 AND NOT EXISTS (SELECT 1 " &
                      "FROM ARTICO WHERE ARTICO.codditt = ZZDISPSCA.codditt AND ar_codart = ttd_codart AND ar_gescomm = 'S')", "@ditta", strDitta)
        EseguiComando("UPDATE ZZDISPSCA SET ttd_faseterz = 0 WHERE codditt = @ditta AND ttd_faseterz <> 0 AND NOT EXISTS (SELECT 1 " &
                      "FROM ARTICO WHERE ARTICO.codditt = ZZDISPSCA.codditt AND ar_codart = ttd_codart AND ar_gesfasi = 'S')", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' 14: delivery dates of orders and proposals. Ignoring the dates on orders ($ B C E F), on
    ''' commitments (D G) or on the orders of reorder-point articles (policy M or N) puts them on the
    ''' processing date; rows still due before it become available on strDatadisp when one is given.
    ''' </summary>
    Public Overridable Function CreaDispSca8_14(ByVal strDitta As String, ByVal strDatadisp As String, ByVal strDatelab As String,
                                                ByVal bNonConsidDataOrdiniROP As Boolean, ByVal nchkNonconsdatord As Integer,
                                                ByVal nchkNonconsDatImp As Integer) As Boolean
        Dim dtElab As Date = NTSCDate(strDatelab)
        Dim dtDisp As Date = NTSCDate(strDatadisp)
        If nchkNonconsdatord = 1 Then
            EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @data WHERE codditt = @ditta AND ttd_tipo IN ('$', 'B', 'C', 'E', 'F')",
                          "@ditta", strDitta, "@data", dtElab)
        End If
        If nchkNonconsDatImp = 1 Then
            EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @data WHERE codditt = @ditta AND ttd_tipo IN ('D', 'G')",
                          "@ditta", strDitta, "@data", dtElab)
        End If
        If bNonConsidDataOrdiniROP Then
            EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @data WHERE codditt = @ditta AND ttd_tipo <> 'A' AND " &
                          "COALESCE((SELECT NULLIF(am_polriord, '') FROM ARTMAGA WHERE ARTMAGA.codditt = ZZDISPSCA.codditt AND am_codart = ttd_codart " &
                          "AND am_codmaga = ttd_codmaga AND am_fase = ttd_faseterz), (SELECT ar_polriord FROM ARTICO WHERE ARTICO.codditt = " &
                          "ZZDISPSCA.codditt AND ar_codart = ttd_codart)) IN ('M', 'N')", "@ditta", strDitta, "@data", dtElab)
        End If
        If dtDisp <> DataVuota Then
            EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @disp WHERE codditt = @ditta AND ttd_tipo <> 'A' AND ttd_datcons < @data",
                          "@ditta", strDitta, "@data", dtElab, "@disp", dtDisp)
        End If
        Return True
    End Function

    ''' <summary>15: rows of articles not managed by phase that have a grouping period, with the article-warehouse (phase 0) and article periods.</summary>
    Public Overridable Function CreaDispSca8_15(ByVal strDitta As String, ByRef dstDisp As DataTable) As Boolean
        Riempi(dstDisp, SelRaggruppamenti("0", "COALESCE(ar_gesfasi, 'N') <> 'S'"), "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>15_1: the row ttd_progr takes the grouped delivery date strChiave.</summary>
    Public Overridable Function CreaDispSca8_15_1(ByVal strDitta As String, ByVal strAmPerragg As String, ByVal strArPerragg As String,
                                                  ByVal strChiave As String, ByVal lProgr As Integer) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @data WHERE codditt = @ditta AND ttd_progr = @progr",
                      "@ditta", strDitta, "@data", NTSCDate(strChiave), "@progr", lProgr)
        Return True
    End Function

    ''' <summary>16: as 15 for the phase-managed articles, with the article-warehouse of the row's phase.</summary>
    Public Overridable Function CreaDispSca8_16(ByVal strDitta As String, ByRef dstDisp As DataTable) As Boolean
        Riempi(dstDisp, SelRaggruppamenti("ttd_faseterz", "ar_gesfasi = 'S'"), "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>17: removes the rows of the warehouses excluded from MRP (tb_escmrp S).</summary>
    Public Overridable Function CreaDispSca8_17(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_codmaga IN (SELECT tb_codmaga FROM TABMAGA " &
                      "WHERE codditt = @ditta AND tb_escmrp = 'S')", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' 18: one supply record of ZZASSDISP (tta_tiporiga 0, no demand yet) for each row with a
    ''' positive quantity, carrying the row's document or proposal and date on the ds side.
    ''' </summary>
    Public Overridable Function CreaDispSca8_18(ByVal strDitta As String) As Boolean
        Dim lBase As Integer = NTSCInt(EseguiScalare("SELECT MAX(tta_progr) FROM ZZASSDISP WHERE codditt = @ditta", "@ditta", strDitta))
        EseguiComando("INSERT INTO ZZASSDISP (codditt, tta_progr, instid, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, " &
                      "tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, tta_faprogrol, " &
                      "tta_fatprogrol, tta_fadatcons, tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, " &
                      "tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_flag1, tta_flag2, tta_commecaord, tta_tiporiga, tta_faimpl, " &
                      "tta_tctaglia, tta_tcindtagl) " &
                      "SELECT codditt, @base + ROW_NUMBER() OVER (ORDER BY ttd_progr), 0, ttd_codart, ttd_codmaga, ttd_commeca, ttd_faseterz, " &
                      "ttd_quant, ' ', 0, ' ', 0, 0, 0, 0, 0, 0, '1900-01-01', ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                      "ttd_progrol, 0, ttd_datcons, 0, 'N', 'N', ttd_commecaord, 0, 'N', ttd_tctaglia, ttd_tcindtagl " &
                      "FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_quant > 0", "@ditta", strDitta, "@base", lBase)
        Return True
    End Function

    ''' <summary>19: drops the rows left with no quantity (at 3 decimals).</summary>
    Public Overridable Function CreaDispSca8_19(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZDISPSCA WHERE codditt = @ditta AND ROUND(COALESCE(ttd_quant, 0), 3) = 0", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' Adds to ZZDISPSCA, with ttd_tipo strTipo, the rows of strSelect with a quantity, numbered on
    ''' from the company's last ttd_progr. strSelect gives codart, codmaga, datcons, tipork, anno,
    ''' serie, numord, riga, progrol, lotto, commeca, commecaord, faseterz, ump, quant, subcommeca,
    ''' descr, misura1-3 and conto; its parameters follow.
    ''' </summary>
    Private Function InserisciDispSca(ByVal strDitta As String, ByVal strTipo As String, ByVal strSelect As String,
                                      ByVal ParamArray aParam() As Object) As Boolean
        Dim lBase As Integer = NTSCInt(EseguiScalare("SELECT MAX(ttd_progr) FROM ZZDISPSCA WHERE codditt = @ditta", "@ditta", strDitta))
        Dim lParam As New List(Of Object)(aParam)
        lParam.AddRange(New Object() {"@ditta", strDitta, "@tipo", strTipo, "@base", lBase})
        EseguiComando("INSERT INTO ZZDISPSCA (codditt, instid, ttd_progr, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, " &
                      "ttd_serie, ttd_numord, ttd_riga, ttd_progrol, ttd_progrlp, ttd_progrpv, ttd_lotto, ttd_commeca, ttd_unmis, ttd_ump, " &
                      "ttd_colli, ttd_quant, ttd_subcommeca, ttd_codclie, ttd_progrfs, ttd_progrfs2, ttd_tipo, ttd_descr, ttd_note, " &
                      "ttd_misura1, ttd_misura2, ttd_misura3, ttd_datordmax, ttd_commecaord, ttd_riserva, ttd_conto, ttd_taskid, " &
                      "ttd_faseterz, ttd_tctaglia, ttd_tcindtagl, ttd_quantass) " &
                      "SELECT @ditta, 0, @base + ROW_NUMBER() OVER (ORDER BY s.codart, s.codmaga, s.datcons, s.numord, s.riga, s.progrol), " &
                      "s.codart, s.codmaga, s.datcons, s.tipork, s.anno, s.serie, s.numord, s.riga, s.progrol, 0, 0, s.lotto, s.commeca, " &
                      "s.ump, s.ump, s.quant, s.quant, s.subcommeca, 0, 0, 0, @tipo, s.descr, '', s.misura1, s.misura2, s.misura3, '', " &
                      "s.commecaord, 0, s.conto, 0, s.faseterz, ' ', 0, 0 " &
                      "FROM (" & strSelect & ") s WHERE s.quant <> 0", lParam.ToArray)
        Return True
    End Function

    ''' <summary>
    ''' Stock rows (A) on the processing date: the articles of the classes chosen (nchkConsidera ESPF
    ''' finished P, ESSL semi-finished S, ESMP raw material M) that meet strCond, summed per warehouse and
    ''' the given job and phase; the reserved quantity is left out unless it counts as available.
    ''' </summary>
    Private Function InserisciEsistenze(ByVal strDitta As String, ByVal strDatelab As String, ByVal nchkPrenotDisp As Integer,
                                        ByVal nchkConsidera() As Integer, ByVal strCommessa As String, ByVal strFase As String,
                                        ByVal strCond As String) As Boolean
        Dim lClassi As New List(Of String)
        If nchkConsidera(CLEDBEMRP.ESPF) = 1 Then lClassi.Add("'P'")
        If nchkConsidera(CLEDBEMRP.ESSL) = 1 Then lClassi.Add("'S'")
        If nchkConsidera(CLEDBEMRP.ESMP) = 1 Then lClassi.Add("'M'")
        If lClassi.Count = 0 Then Return True
        ' A constant 0 is left out of GROUP BY, where SQLite would read it as a column number.
        Return InserisciDispSca(strDitta, "A",
            "SELECT es_codart AS codart, es_codmaga AS codmaga, @data AS datcons, ' ' AS tipork, 0 AS anno, ' ' AS serie, 0 AS numord, " &
            "0 AS riga, 0 AS progrol, 0 AS lotto, " & strCommessa & " AS commeca, " & strCommessa & " AS commecaord, " & strFase & " AS faseterz, " &
            "MAX(ar_unmis) AS ump, SUM(COALESCE(es_esist, 0) - CASE WHEN @prenot = 1 THEN 0 ELSE COALESCE(es_prenot, 0) END) AS quant, " &
            "' ' AS subcommeca, MAX(ar_descr) AS descr, 0 AS misura1, 0 AS misura2, 0 AS misura3, 0 AS conto " &
            "FROM ESISTENZE JOIN ARTICO ON ARTICO.codditt = ESISTENZE.codditt AND ar_codart = es_codart " &
            "WHERE ESISTENZE.codditt = @ditta AND ar_tipoart IN (" & String.Join(", ", lClassi) & ") AND " & strCond & " " &
            "GROUP BY es_codart, es_codmaga" & If(strCommessa = "0", "", ", " & strCommessa) & If(strFase = "0", "", ", " & strFase),
            "@data", NTSCDate(strDatelab), "@prenot", nchkPrenotDisp)
    End Function

    ''' <summary>
    ''' The open quantity of the order lines of type @tipork that are not closed, in strMagazzino
    ''' (reserved quantity left out unless @prenot is 1), with the header's account; strWhere is
    ''' appended as given.
    ''' </summary>
    Private Function SelOrdini(ByVal strMagazzino As String, ByVal strWhere As String) As String
        Return "SELECT or_codart AS codart, " & strMagazzino & " AS codmaga, or_datcons AS datcons, or_tipork AS tipork, or_anno AS anno, " &
               "COALESCE(NULLIF(or_serie, ''), ' ') AS serie, or_numord AS numord, or_riga AS riga, 0 AS progrol, COALESCE(or_lotto, 0) AS lotto, " &
               "COALESCE(or_commeca, 0) AS commeca, COALESCE(or_commeca, 0) AS commecaord, COALESCE(or_fase, 0) AS faseterz, or_ump AS ump, " &
               "COALESCE(or_quant, 0) - COALESCE(or_quaeva, 0) - CASE WHEN @prenot = 1 THEN 0 ELSE COALESCE(or_quapre, 0) END AS quant, " &
               "COALESCE(NULLIF(or_subcommeca, ''), ' ') AS subcommeca, or_descr AS descr, COALESCE(or_misura1, 0) AS misura1, " &
               "COALESCE(or_misura2, 0) AS misura2, COALESCE(or_misura3, 0) AS misura3, COALESCE(ot_conto, 0) AS conto " &
               "FROM ORDRIG LEFT JOIN ORDTES ON ot_tipork = or_tipork AND ot_anno = or_anno AND ot_serie = or_serie AND ot_numord = or_numord " &
               "AND ORDTES.codditt = ORDRIG.codditt " &
               "WHERE ORDRIG.codditt = @ditta AND or_tipork = @tipork AND COALESCE(or_flevas, 'N') <> 'S' " &
               "AND COALESCE(or_quant, 0) - COALESCE(or_quaeva, 0) > 0" & strWhere
    End Function

    ''' <summary>The order proposals of type @tipork in the states chosen (0 confirmed, 1 generated), in strMagazzino.</summary>
    Private Function SelProposte(ByVal strMagazzino As String, ByVal nchkStati() As Integer) As String
        Return "SELECT ol_codart AS codart, " & strMagazzino & " AS codmaga, ol_datcons AS datcons, ol_tipork AS tipork, 0 AS anno, " &
               "' ' AS serie, 0 AS numord, 0 AS riga, ol_progr AS progrol, 0 AS lotto, COALESCE(ol_commeca, 0) AS commeca, " &
               "COALESCE(ol_commeca, 0) AS commecaord, COALESCE(ol_fase, 0) AS faseterz, ol_ump AS ump, COALESCE(ol_quant, 0) AS quant, " &
               "COALESCE(NULLIF(ol_subcommeca, ''), ' ') AS subcommeca, ol_descr AS descr, COALESCE(ol_misura1, 0) AS misura1, " &
               "COALESCE(ol_misura2, 0) AS misura2, COALESCE(ol_misura3, 0) AS misura3, COALESCE(ol_conto, 0) AS conto " &
               "FROM ORDLIST WHERE codditt = @ditta AND ol_tipork = @tipork AND COALESCE(ol_flconf, 'N') IN " & StatiConferma(nchkStati)
    End Function

    ''' <summary>The confirmation states chosen: index 0 confirmed (S), index 1 not confirmed / generated (N).</summary>
    Private Function StatiConferma(ByVal nchkStati() As Integer) As String
        Dim lStati As New List(Of String)
        If nchkStati(0) = 1 Then lStati.Add("'S'")
        If nchkStati(1) = 1 Then lStati.Add("'N'")
        If lStati.Count = 0 Then lStati.Add("''")
        Return "(" & String.Join(", ", lStati) & ")"
    End Function

    ''' <summary>Rows to group (sub-steps 15 and 16): am_ columns NULL where the article has no row for the warehouse and phase.</summary>
    Private Function SelRaggruppamenti(ByVal strFase As String, ByVal strCond As String) As String
        Return "SELECT ttd_progr, ttd_datcons, ttd_codart, ttd_codmaga, ttd_faseterz, am_perragg, ar_perragg, am_ggragg, ar_ggragg " &
               "FROM ZZDISPSCA JOIN ARTICO ON ARTICO.codditt = ZZDISPSCA.codditt AND ar_codart = ttd_codart " &
               "LEFT JOIN ARTMAGA ON ARTMAGA.codditt = ZZDISPSCA.codditt AND am_codart = ttd_codart AND am_codmaga = ttd_codmaga " &
               "AND am_fase = " & strFase & " " &
               "WHERE ZZDISPSCA.codditt = @ditta AND " & strCond & " AND (COALESCE(am_perragg, '') <> '' OR COALESCE(ar_perragg, '') <> '') " &
               "ORDER BY ttd_progr"
    End Function
End Class
