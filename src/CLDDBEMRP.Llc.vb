''' <summary>
''' Steps 6 and 7 of the run: the article list of the filter (TTSTLOCS, rows of the instance
''' lIITTstlocs; tl_livello is the filter round that added the row) and the low-level codes. The codes
''' of a run are in ZZLLC: one row per article with zln_fase 0, and one per ARTFASI phase of the
''' articles managed by phases; the stored codes are ar_llcode (ARTICO) and af_llcode (ARTFASI).
''' Also the deletion of the temporary proposals (state "X").
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>Deletes the company's temporary proposals (ol_stato "X"), with their phases and resources (and sizes with bTCP).</summary>
    Public Overridable Function CancellaOrdlistX(ByVal strDitta As String, ByVal bTCP As Boolean) As Boolean
        Const strProposteX As String = "(SELECT ol_progr FROM ORDLIST WHERE codditt = @ditta AND ol_stato = 'X')"
        If bTCP Then EseguiComando("DELETE FROM ORDLISTTC WHERE codditt = @ditta AND ol_progr IN " & strProposteX, "@ditta", strDitta)
        EseguiComando("DELETE FROM ORDLISTATT WHERE codditt = @ditta AND za_progr IN " & strProposteX, "@ditta", strDitta)
        EseguiComando("DELETE FROM ORDLISTASS WHERE codditt = @ditta AND zs_progr IN " & strProposteX, "@ditta", strDitta)
        EseguiComando("DELETE FROM ORDLIST WHERE codditt = @ditta AND ol_stato = 'X'", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>Deletes the rows of one instance of a work table.</summary>
    Public Overridable Function ResetTblInstId(ByVal strTabella As String, ByVal bTemp As Boolean, ByVal lInstId As Integer) As Boolean
        EseguiComando("DELETE FROM " & strTabella & " WHERE instid = @inst", "@inst", lInstId)
        Return True
    End Function

    ''' <summary>Adds to the list the articles of the open lines of customer orders (R, V); bImpegniFilt appends the filter of the parameter file.</summary>
    Public Overridable Function CreaListaArticoli_1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal bIncludiArtNoInventario As Boolean,
                                                    ByVal bImpegniFilt As Boolean, ByVal strSQLWHEREFiltICODBC As String) As Boolean
        Dim strSQL As String = "INSERT INTO TTSTLOCS (codditt, instid, tl_codart, tl_llcode, tl_fase) " &
            "SELECT DISTINCT @ditta, @inst, or_codart, 0, COALESCE(or_fase, 0) FROM ORDRIG " &
            "JOIN ORDTES ON ot_tipork = or_tipork AND ot_anno = or_anno AND ot_serie = or_serie AND ot_numord = or_numord AND ORDTES.codditt = ORDRIG.codditt " &
            "JOIN ARTICO ON ARTICO.codditt = ORDRIG.codditt AND ar_codart = or_codart " &
            "WHERE ORDRIG.codditt = @ditta AND or_tipork IN ('R', 'V') AND or_flevas <> 'S'" & FiltroNuoviTTStlocs("or_codart", "COALESCE(or_fase, 0)")
        If Not bIncludiArtNoInventario Then strSQL &= " AND ar_inven = 'S'"
        If bImpegniFilt Then strSQL &= " " & strSQLWHEREFiltICODBC
        EseguiComando(strSQL, "@ditta", strDitta, "@inst", lIITTstlocs)
        Return True
    End Function

    ''' <summary>Adds to the list the articles of the production lists from lFiltDaLista to lFiltALista.</summary>
    Public Overridable Function CreaListaArticoli_2(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal bIncludiArtNoInventario As Boolean,
                                                    ByVal lFiltDaLista As Integer, ByVal lFiltALista As Integer) As Boolean
        Dim strSQL As String = "INSERT INTO TTSTLOCS (codditt, instid, tl_codart, tl_llcode, tl_fase) " &
            "SELECT DISTINCT @ditta, @inst, lp_codart, 0, COALESCE(lp_fase, 0) FROM LISTPROD " &
            "JOIN ARTICO ON ARTICO.codditt = LISTPROD.codditt AND ar_codart = lp_codart " &
            "WHERE LISTPROD.codditt = @ditta AND lp_codlpro BETWEEN @da AND @a" & FiltroNuoviTTStlocs("lp_codart", "COALESCE(lp_fase, 0)")
        If Not bIncludiArtNoInventario Then strSQL &= " AND ar_inven = 'S'"
        EseguiComando(strSQL, "@ditta", strDitta, "@inst", lIITTstlocs, "@da", lFiltDaLista, "@a", lFiltALista)
        Return True
    End Function

    ''' <summary>
    ''' Adds to the list the size-and-colour articles (ar_codtagl not 0) of the year, season and variant
    ''' value given; a year or season 0 and an empty variant select any.
    ''' </summary>
    Public Overridable Function CreaListaArticoli_3(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal nAnnoTCO As Integer, ByVal nCodStag As Integer,
                                                    ByVal strCodvar1 As String, ByVal strValvar1 As String) As Boolean
        Dim strSQL As String = "INSERT INTO TTSTLOCS (codditt, instid, tl_codart, tl_llcode, tl_fase) " &
            "SELECT @ditta, @inst, ar_codart, 0, 0 FROM ARTICO WHERE codditt = @ditta AND COALESCE(ar_codtagl, 0) <> 0" & FiltroNuoviTTStlocs("ar_codart", "0")
        If nAnnoTCO <> 0 Then strSQL &= " AND ar_annotc = @anno"
        If nCodStag <> 0 Then strSQL &= " AND ar_codstag = @stag"
        If NTSCStr(strCodvar1).Trim <> "" Then strSQL &= " AND ar_codvar1 = @codvar AND ar_valvar1 = @valvar"
        EseguiComando(strSQL, "@ditta", strDitta, "@inst", lIITTstlocs, "@anno", nAnnoTCO, "@stag", nCodStag, "@codvar", strCodvar1, "@valvar", strValvar1)
        Return True
    End Function

    ''' <summary>Rows of articles not managed by phases get phase 0; an article/phase pair is then kept once.</summary>
    Public Overridable Function CreaListaArticoli_4(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        EseguiComando("UPDATE TTSTLOCS SET tl_fase = 0 WHERE codditt = @ditta AND instid = @inst AND EXISTS " &
                      "(SELECT 1 FROM ARTICO WHERE ARTICO.codditt = TTSTLOCS.codditt AND ar_codart = tl_codart AND ar_gesfasi <> 'S')",
                      "@ditta", strDitta, "@inst", lIITTstlocs)
        EseguiComando("DELETE FROM TTSTLOCS WHERE codditt = @ditta AND instid = @inst AND rowid NOT IN " &
                      "(SELECT MIN(rowid) FROM TTSTLOCS WHERE codditt = @ditta AND instid = @inst GROUP BY tl_codart, tl_fase)",
                      "@ditta", strDitta, "@inst", lIITTstlocs)
        Return True
    End Function

    ''' <summary>The condition that leaves out an article/phase pair already in the list.</summary>
    Private Function FiltroNuoviTTStlocs(ByVal strCodart As String, ByVal strFase As String) As String
        Return " AND NOT EXISTS (SELECT 1 FROM TTSTLOCS t WHERE t.codditt = @ditta AND t.instid = @inst AND t.tl_codart = " & strCodart &
               " AND t.tl_fase = " & strFase & ")"
    End Function

    ''' <summary>
    ''' First round: the codes of the run start again from ZZLLC at level 0, one row per article
    ''' (phase 0) and one per ARTFASI phase of the articles managed by phases.
    ''' </summary>
    Public Overridable Function CalcolaLLCPrimoGiroInizio(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZLLC WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("INSERT INTO ZZLLC (codditt, zln_codart, zln_fase, zln_llcode) SELECT codditt, ar_codart, 0, 0 FROM ARTICO WHERE codditt = @ditta",
                      "@ditta", strDitta)
        EseguiComando("INSERT INTO ZZLLC (codditt, zln_codart, zln_fase, zln_llcode) SELECT DISTINCT ARTFASI.codditt, af_codart, af_fase, 0 FROM ARTFASI " &
                      "JOIN ARTICO ON ARTICO.codditt = ARTFASI.codditt AND ar_codart = af_codart " &
                      "WHERE ARTFASI.codditt = @ditta AND ar_gesfasi = 'S' AND af_fase <> 0", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>Round 0 of the filter: the rows of the list that no round has marked yet.</summary>
    Public Overridable Function CreazioneFiltroArticoli0(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        EseguiComando("UPDATE TTSTLOCS SET tl_livello = 0 WHERE codditt = @ditta AND instid = @inst AND tl_livello IS NULL",
                      "@ditta", strDitta, "@inst", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' One round of the filter: the bill-of-materials components of the articles added by the last
    ''' round join the list with the next round; bNoFigli when no article was added.
    ''' </summary>
    Public Overridable Function CreazioneFiltroArticoli1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByRef bNoFigli As Boolean) As Boolean
        Dim nGiro As Integer = NTSCInt(EseguiScalare("SELECT MAX(tl_livello) FROM TTSTLOCS WHERE codditt = @ditta AND instid = @inst",
                                                     "@ditta", strDitta, "@inst", lIITTstlocs))
        Dim nAggiunti As Integer = EseguiComando(
            "INSERT INTO TTSTLOCS (codditt, instid, tl_codart, tl_llcode, tl_fase, tl_livello) " &
            "SELECT DISTINCT @ditta, @inst, db_codart, 0, COALESCE(db_fasecomp, 0), @giro + 1 FROM TTSTLOCS l " &
            "JOIN ARTICO p ON p.codditt = l.codditt AND p.ar_codart = l.tl_codart " &
            "JOIN DISTBAS d ON d.codditt = p.codditt AND d.db_coddb = p.ar_coddb " &
            "WHERE l.codditt = @ditta AND l.instid = @inst AND l.tl_livello = @giro AND NOT EXISTS " &
            "(SELECT 1 FROM TTSTLOCS t WHERE t.codditt = @ditta AND t.instid = @inst AND t.tl_codart = d.db_codart)",
            "@ditta", strDitta, "@inst", lIITTstlocs, "@giro", nGiro)
        bNoFigli = (nAggiunti = 0)
        Return True
    End Function

    ''' <summary>The final filter: the codes of the run are computed only for the articles of the list.</summary>
    Public Overridable Function CreazioneFiltroArticoli2(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        EseguiComando("DELETE FROM ZZLLC WHERE codditt = @ditta AND NOT EXISTS " &
                      "(SELECT 1 FROM TTSTLOCS WHERE TTSTLOCS.codditt = ZZLLC.codditt AND instid = @inst AND tl_codart = zln_codart)",
                      "@ditta", strDitta, "@inst", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' One level: the rows of ZZLLC that hang under a row of level nLLC go to level nLLC + 1, so each
    ''' ends at the lowest level where it appears. A component hangs under its parent's row (phase 0,
    ''' or the parent phase db_fase), at its phase db_fasecomp when it is managed by phases (its last
    ''' phase when db_fasecomp is 0); a phase hangs under the next phase of the same article.
    ''' bLLCTrovati is True when no row moved: the caller then stops going down.
    ''' </summary>
    Public Overridable Function CalcolaLLC(ByVal strDitta As String, ByVal nLLC As Integer, ByRef bLLCTrovati As Boolean) As Boolean
        Dim nSpostati As Integer = EseguiComando(
            "UPDATE ZZLLC SET zln_llcode = @liv + 1 WHERE codditt = @ditta AND zln_llcode <= @liv AND (zln_codart, zln_fase) IN (" &
            "SELECT d.db_codart, CASE WHEN c.ar_gesfasi = 'S' THEN CASE WHEN COALESCE(d.db_fasecomp, 0) <> 0 THEN d.db_fasecomp ELSE COALESCE(c.ar_ultfase, 0) END ELSE 0 END " &
            "FROM ZZLLC z JOIN ARTICO p ON p.codditt = z.codditt AND p.ar_codart = z.zln_codart " &
            "JOIN DISTBAS d ON d.codditt = p.codditt AND d.db_coddb = p.ar_coddb " &
            "JOIN ARTICO c ON c.codditt = d.codditt AND c.ar_codart = d.db_codart " &
            "WHERE z.codditt = @ditta AND z.zln_llcode = @liv AND (z.zln_fase = 0 OR d.db_fase = z.zln_fase) " &
            "UNION SELECT z.zln_codart, (SELECT MAX(af_fase) FROM ARTFASI a WHERE a.codditt = z.codditt AND a.af_codart = z.zln_codart AND a.af_fase < z.zln_fase) " &
            "FROM ZZLLC z WHERE z.codditt = @ditta AND z.zln_llcode = @liv AND z.zln_fase > 0)",
            "@ditta", strDitta, "@liv", nLLC)
        bLLCTrovati = (nSpostati = 0)
        Return True
    End Function

    ''' <summary>
    ''' Final update of the codes of the run: the article row (phase 0) of an article managed by
    ''' phases takes the lowest level of its phases. bModLEX changes nothing (no LEX module here).
    ''' </summary>
    Public Overridable Function CalcolaLLCPrimoGiroFine(ByVal strDitta As String, ByVal bModLEX As Boolean) As Boolean
        EseguiComando("UPDATE ZZLLC SET zln_llcode = (SELECT MAX(f.zln_llcode) FROM ZZLLC f WHERE f.codditt = ZZLLC.codditt AND f.zln_codart = ZZLLC.zln_codart) " &
                      "WHERE codditt = @ditta AND zln_fase = 0", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>Puts the codes of the run on the rows of the list and counts the articles of the list.</summary>
    Public Overridable Function CreaListaArticoliAddLLC_1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByRef lArticoliDaTrattare As Integer) As Boolean
        EseguiComando("UPDATE TTSTLOCS SET tl_llcode = COALESCE(" &
                      "(SELECT zln_llcode FROM ZZLLC WHERE ZZLLC.codditt = TTSTLOCS.codditt AND zln_codart = tl_codart AND zln_fase = tl_fase), " &
                      "(SELECT zln_llcode FROM ZZLLC WHERE ZZLLC.codditt = TTSTLOCS.codditt AND zln_codart = tl_codart AND zln_fase = 0), 0) " &
                      "WHERE codditt = @ditta AND instid = @inst", "@ditta", strDitta, "@inst", lIITTstlocs)
        lArticoliDaTrattare = NTSCInt(EseguiScalare("SELECT COUNT(DISTINCT tl_codart) FROM TTSTLOCS WHERE codditt = @ditta AND instid = @inst",
                                                    "@ditta", strDitta, "@inst", lIITTstlocs))
        Return True
    End Function

    ''' <summary>
    ''' The codes of the run without computing them: from the stored codes (bDaArtico: ar_llcode,
    ''' af_llcode) or from the article's level band (ar_fascialiv, for the article and its phases).
    ''' </summary>
    Public Overridable Function CreaLLCDaFasLiv8_1(ByVal strDitta As String, ByVal bDaArtico As Boolean, ByVal bModLEX As Boolean) As Boolean
        EseguiComando("DELETE FROM ZZLLC WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("INSERT INTO ZZLLC (codditt, zln_codart, zln_fase, zln_llcode) SELECT codditt, ar_codart, 0, COALESCE(" &
                      IIf(bDaArtico, "ar_llcode", "ar_fascialiv").ToString & ", 0) FROM ARTICO WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("INSERT INTO ZZLLC (codditt, zln_codart, zln_fase, zln_llcode) SELECT ARTFASI.codditt, af_codart, af_fase, COALESCE(" &
                      IIf(bDaArtico, "af_llcode", "ar_fascialiv").ToString & ", 0) FROM ARTFASI " &
                      "JOIN ARTICO ON ARTICO.codditt = ARTFASI.codditt AND ar_codart = af_codart " &
                      "WHERE ARTFASI.codditt = @ditta AND ar_gesfasi = 'S' AND af_fase <> 0", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>Stores the codes of the run: on ARTICO (ar_llcode) with bArtico, otherwise on ARTFASI (af_llcode).</summary>
    Public Overridable Function AggiornaLLC(ByVal strDitta As String, ByVal bArtico As Boolean) As Boolean
        If bArtico Then
            EseguiComando("UPDATE ARTICO SET ar_llcode = (SELECT zln_llcode FROM ZZLLC WHERE ZZLLC.codditt = ARTICO.codditt AND zln_codart = ar_codart AND zln_fase = 0) " &
                          "WHERE codditt = @ditta AND EXISTS (SELECT 1 FROM ZZLLC WHERE ZZLLC.codditt = ARTICO.codditt AND zln_codart = ar_codart AND zln_fase = 0)",
                          "@ditta", strDitta)
        Else
            EseguiComando("UPDATE ARTFASI SET af_llcode = (SELECT zln_llcode FROM ZZLLC WHERE ZZLLC.codditt = ARTFASI.codditt AND zln_codart = af_codart AND zln_fase = af_fase) " &
                          "WHERE codditt = @ditta AND EXISTS (SELECT 1 FROM ZZLLC WHERE ZZLLC.codditt = ARTFASI.codditt AND zln_codart = af_codart AND zln_fase = af_fase)",
                          "@ditta", strDitta)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Leaves in ZZLLC only the articles the plan shows: with the article filter and nckSoloArtFilt
    ''' the articles of the list; with "involved" (boptTuttiCoinvolti, boptMagazCoinv) the articles with
    ''' availability or demand rows (ZZDISPSCA); with "critical" (boptSoloCritici,
    ''' boptSoloCriticiCoinvolti, boptSoloMagCoinv) the articles with proposals of the run (TTORLIST).
    ''' ZZLLC has no warehouse, so the per-warehouse options select by article.
    ''' </summary>
    Public Overridable Function EliminaRecordLLC(ByVal strDitta As String, ByVal bFiltroArticoli As Boolean, ByVal nckSoloArtFilt As Integer,
                                                 ByVal lIITTstlocs As Integer, ByVal lIIOrlist As Integer, ByVal boptTuttiCoinvolti As Boolean,
                                                 ByVal boptMagazCoinv As Boolean, ByVal boptSoloCritici As Boolean, ByVal boptSoloCriticiCoinvolti As Boolean,
                                                 ByVal boptSoloMagCoinv As Boolean) As Boolean
        Const strElimina As String = "DELETE FROM ZZLLC WHERE codditt = @ditta AND NOT EXISTS "
        If bFiltroArticoli And nckSoloArtFilt = 1 Then
            EseguiComando(strElimina & "(SELECT 1 FROM TTSTLOCS WHERE TTSTLOCS.codditt = ZZLLC.codditt AND instid = @inst AND tl_codart = zln_codart)",
                          "@ditta", strDitta, "@inst", lIITTstlocs)
        End If
        If boptTuttiCoinvolti Or boptMagazCoinv Then
            EseguiComando(strElimina & "(SELECT 1 FROM ZZDISPSCA WHERE ZZDISPSCA.codditt = ZZLLC.codditt AND ttd_codart = zln_codart)", "@ditta", strDitta)
        End If
        If boptSoloCritici Or boptSoloCriticiCoinvolti Or boptSoloMagCoinv Then
            EseguiComando(strElimina & "(SELECT 1 FROM TTORLIST WHERE TTORLIST.codditt = ZZLLC.codditt AND instid = @inst AND ol_codart = zln_codart)",
                          "@ditta", strDitta, "@inst", lIIOrlist)
        End If
        Return True
    End Function

End Class
