''' <summary>
''' Step 10 of the run: action suggestions (bring forward AO, postpone PO, cancel CO) on the rows
''' of the time-phased availability (ZZDISPSCA, ttd_), of the assignment of availability to demand
''' (ZZASSDISP, tta_) and of the suggestions written so far (ZZSUGGAZ, tts_).
''' A key is article, phase, size index, warehouse and job. Supply rows that a suggestion can move
''' are the existing orders ($ B C D) and proposals (E F G) of ZZDISPSCA; on ZZASSDISP a supply
''' is an existing document (tta_dstipork O/H/X with a number or a proposal number) and a row
''' without demand side (empty tta_fadatcons) is supply that no demand needs.
''' The reorder policy of a key comes from the ttd_polriord/scomin/scomax/minord columns that
''' AddPolRiordDispsca writes on the key's rows; the days come from ARTICO (ar_ggant, ar_ggpost).
''' </summary>
Partial Public Class CLDDBEMRP

    Private Const strKeyTtd As String = " AND ttd_codart = @codart AND ttd_faseterz = @fase AND ttd_tcindtagl = @tcindtagl " &
                                        "AND ttd_codmaga = @codmaga AND ttd_commeca = @commeca"

    Private Const strTipiSugg As String = "('B','C','D','E','F','G')"

    ''' <summary>The article filter of the run (TTSTLOCS of the instance) on a column, or "".</summary>
    Private Function FiltroArticoliSugg(ByVal strColonna As String, ByVal bFiltroArticoli As Boolean) As String
        If Not bFiltroArticoli Then Return ""
        Return " AND " & strColonna & " IN (SELECT tl_codart FROM TTSTLOCS WHERE codditt = @ditta AND instid = @instid)"
    End Function

    ''' <summary>The reorder policy of every key (the values AddPolRiordDispsca left on its rows).</summary>
    Private Const strPolRiord As String =
        "(SELECT ttd_codart AS pcodart, ttd_faseterz AS pfase, ttd_tcindtagl AS ptcind, ttd_codmaga AS pmaga, ttd_commeca AS pcomm, " &
        "COALESCE(MAX(ttd_polriord), '') AS polriord, COALESCE(MAX(ttd_scomin), 0) AS scomin, " &
        "COALESCE(MAX(ttd_scomax), 0) AS scomax, COALESCE(MAX(ttd_minord), 0) AS minord " &
        "FROM ZZDISPSCA WHERE codditt = @ditta GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca) p " &
        "ON p.pcodart = d.ttd_codart AND p.pfase = d.ttd_faseterz AND p.ptcind = d.ttd_tcindtagl " &
        "AND p.pmaga = d.ttd_codmaga AND p.pcomm = d.ttd_commeca "

    '---------------------------------------------------------------------------------------
    ' Bring forward (CLEDBEMRP.Anticipi.vb)
    '---------------------------------------------------------------------------------------

    ''' <summary>
    ''' The net quantity of every key on every date, sorted by key and date (the caller keeps a
    ''' running balance per key, so earlier dates are returned too), with the key's policy and
    ''' the article's days of advance.
    ''' </summary>
    Public Overridable Function SegnalaAnticipi_1(ByVal strDitta As String, ByVal dtMinAntPost As Date, ByVal bFiltroArticoli As Boolean,
                                                  ByVal lIITTstlocs As Integer, ByRef tb_art As DataTable) As Boolean
        Riempi(tb_art, "SELECT d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons AS datcons, " &
               "SUM(d.ttd_quant) AS quant, p.polriord, p.scomin, p.scomax, p.minord, COALESCE(MAX(ar.ar_ggant), 0) AS GGant, " &
               "COALESCE(MAX(d.ttd_tctaglia), '') AS taglia " &
               "FROM ZZDISPSCA d JOIN " & strPolRiord &
               "LEFT JOIN ARTICO ar ON ar.codditt = d.codditt AND ar.ar_codart = d.ttd_codart " &
               "WHERE d.codditt = @ditta" & FiltroArticoliSugg("d.ttd_codart", bFiltroArticoli) &
               " GROUP BY d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons " &
               "ORDER BY d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons",
               "@ditta", strDitta, "@instid", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' The quantity of the key's orders due on dtDatcons that earlier suggestions already brought
    ''' forward (it is counted at its new date, so the caller takes it off the balance here).
    ''' </summary>
    Public Overridable Function SegnalaAnticipi_1_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                    ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                    ByVal dtDatcons As Date, ByRef tb_tts As DataTable) As Boolean
        Riempi(tb_tts, "SELECT COALESCE(SUM(tts_quant), 0) AS TotAntic FROM ZZSUGGAZ WHERE codditt = @ditta AND tts_tiposug = 'AO' " &
               "AND tts_codart = @codart AND tts_fase = @fase AND tts_tcindtagl = @tcindtagl AND tts_codmaga = @codmaga " &
               "AND tts_commeca = @commeca AND tts_datcons = @datcons",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datcons", dtDatcons)
        Return True
    End Function

    ''' <summary>
    ''' The key's orders and proposals due after dtDatcons and up to dtDatAntic, earliest first:
    ''' those that may be brought forward.
    ''' </summary>
    Public Overridable Function SegnalaAnticipi_1_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                    ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                    ByVal dtDatcons As Date, ByVal dtDatAntic As Date, ByRef tb_ord As DataTable) As Boolean
        Riempi(tb_ord, "SELECT * FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd &
               " AND ttd_tipo IN ('$','B','C','D','E','F','G') AND ttd_quant > 0 AND ttd_datcons > @datcons AND ttd_datcons <= @datantic " &
               "ORDER BY ttd_datcons, ttd_progr",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datcons", dtDatcons, "@datantic", dtDatAntic)
        Return True
    End Function

    ''' <summary>The quantity of one order already brought forward; sRifTts is the caller's " AND tts_..." fragment.</summary>
    Public Overridable Function SegnalaAnticipi_1_2_1(ByVal strDitta As String, ByVal sRifTts As String, ByRef tb_tts As DataTable) As Boolean
        Riempi(tb_tts, "SELECT COALESCE(SUM(tts_quant), 0) AS TotAntic FROM ZZSUGGAZ WHERE codditt = @ditta AND tts_tiposug = 'AO'" & sRifTts,
               "@ditta", strDitta)
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Postpone with the assignment table (CLEDBEMRP.PosticipiNew.vb)
    '---------------------------------------------------------------------------------------

    ''' <summary>
    ''' The existing supplies due from dDataMin on that are assigned to a demand, one row per
    ''' supply: the assigned quantity and the date of the earliest demand it covers, with the
    ''' article's days of postponement.
    ''' </summary>
    Public Overridable Function SegnalaPosticipiNew_1(ByVal strDitta As String, ByVal dDataMin As Date, ByVal bFiltroArticoli As Boolean,
                                                      ByVal lIITTstlocs As Integer, ByRef dtRis As DataTable) As Boolean
        Riempi(dtRis, "SELECT a.tta_codart, a.tta_fase, a.tta_codmaga, a.tta_commeca, a.tta_tcindtagl, MAX(a.tta_tctaglia) AS tta_tctaglia, " &
               "a.tta_dstipork, a.tta_dsanno, a.tta_dsserie, a.tta_dsnumord, a.tta_dsriga, a.tta_dsprogrol, a.tta_dsdatcons, " &
               "SUM(a.tta_quant) AS tta_quant, MIN(a.tta_fadatcons) AS tta_fadatcons, COALESCE(MAX(ar.ar_ggpost), 0) AS ar_ggpost " &
               "FROM ZZASSDISP a LEFT JOIN ARTICO ar ON ar.codditt = a.codditt AND ar.ar_codart = a.tta_codart " &
               "WHERE a.codditt = @ditta AND a.tta_dstipork IN ('O','H','X') AND (a.tta_dsnumord > 0 OR a.tta_dsprogrol > 0) " &
               "AND a.tta_fadatcons > '1900-01-01' AND a.tta_dsdatcons >= @datmin" & FiltroArticoliSugg("a.tta_codart", bFiltroArticoli) &
               " GROUP BY a.tta_codart, a.tta_fase, a.tta_codmaga, a.tta_commeca, a.tta_tcindtagl, a.tta_dstipork, a.tta_dsanno, " &
               "a.tta_dsserie, a.tta_dsnumord, a.tta_dsriga, a.tta_dsprogrol, a.tta_dsdatcons " &
               "ORDER BY a.tta_codart, a.tta_fase, a.tta_codmaga, a.tta_commeca, a.tta_dsdatcons",
               "@ditta", strDitta, "@datmin", dDataMin, "@instid", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' The document line (quantity still to deliver) when the supply is an order, otherwise the
    ''' proposal: unit, quantity, sub-job.
    ''' </summary>
    Public Overridable Function SegnalaPosticipi_Annullamenti_1(ByVal strDitta As String, ByVal bOrdinato As Boolean, ByVal strTipork As String,
                                                                ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer,
                                                                ByVal lRiga As Integer, ByVal lProgrol As Integer, ByRef dt As DataTable) As Boolean
        If bOrdinato Then
            Riempi(dt, "SELECT or_ump AS Ump, COALESCE(or_quant, 0) - COALESCE(or_quaeva, 0) AS quant, or_subcommeca AS subcommeca " &
                   "FROM ORDRIG WHERE codditt = @ditta AND or_tipork = @tipork AND or_anno = @anno AND or_serie = @serie " &
                   "AND or_numord = @numord AND or_riga = @riga",
                   "@ditta", strDitta, "@tipork", strTipork, "@anno", nAnno, "@serie", strSerie, "@numord", lNumord, "@riga", lRiga)
        Else
            Riempi(dt, "SELECT ol_ump AS Ump, ol_quant AS quant, ol_subcommeca AS subcommeca FROM ORDLIST " &
                   "WHERE codditt = @ditta AND ol_progr = @progrol", "@ditta", strDitta, "@progrol", lProgrol)
        End If
        Return True
    End Function

    ''' <summary>The minimum order quantity of the key (ttd_minord).</summary>
    Public Overridable Function SegnalaPosticipi_Annullamenti_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                                ByVal nTcIndTagl As Integer, ByVal lCommeca As Integer, ByVal nCodmaga As Integer,
                                                                ByRef dt As DataTable) As Boolean
        Riempi(dt, "SELECT MAX(ttd_minord) AS ttd_minord FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd,
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga, "@commeca", lCommeca)
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Postpone without the assignment table (CLEDBEMRP.Posticipi.vb)
    '---------------------------------------------------------------------------------------

    ''' <summary>Removes the postponements of an earlier run of the company.</summary>
    Public Overridable Function SegnalaPosticipi_0(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZSUGGAZ WHERE codditt = @ditta AND tts_tiposug = 'PO'", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>Every date of every key from dtMinAntPost on, sorted by key and date, with the key's policy and days of postponement.</summary>
    Public Overridable Function SegnalaPosticipi_1(ByVal strDitta As String, ByVal dtMinAntPost As Date, ByVal bFiltroArticoli As Boolean,
                                                   ByVal lIITTstlocs As Integer, ByRef dttArt As DataTable) As Boolean
        Riempi(dttArt, "SELECT d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons AS datcons, " &
               "p.polriord, p.scomin, p.minord, COALESCE(MAX(ar.ar_ggpost), 0) AS GGpost " &
               "FROM ZZDISPSCA d JOIN " & strPolRiord &
               "LEFT JOIN ARTICO ar ON ar.codditt = d.codditt AND ar.ar_codart = d.ttd_codart " &
               "WHERE d.codditt = @ditta AND d.ttd_datcons >= @datmin" & FiltroArticoliSugg("d.ttd_codart", bFiltroArticoli) &
               " GROUP BY d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons " &
               "ORDER BY d.ttd_codart, d.ttd_faseterz, d.ttd_tcindtagl, d.ttd_codmaga, d.ttd_commeca, d.ttd_datcons",
               "@ditta", strDitta, "@datmin", dtMinAntPost, "@instid", lIITTstlocs)
        Return True
    End Function

    ''' <summary>The availability of the key at dtDatcons (all its rows up to that date).</summary>
    Public Overridable Function SegnalaPosticipi_1_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                     ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal dtDatcons As Date,
                                                     ByVal lCommeca As Integer, ByRef dt As DataTable) As Boolean
        Riempi(dt, "SELECT COALESCE(SUM(ttd_quant), 0) AS Somma FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd & " AND ttd_datcons <= @datcons",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datcons", dtDatcons)
        Return True
    End Function

    ''' <summary>The key's orders and proposals due on dtDatcons that fit whole in the quantity to postpone.</summary>
    Public Overridable Function SegnalaPosticipi_1_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                     ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal dtDatcons As Date,
                                                     ByVal lCommeca As Integer, ByVal dQtaPost As Decimal, ByRef dttOrd As DataTable) As Boolean
        Riempi(dttOrd, "SELECT * FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd & " AND ttd_tipo IN " & strTipiSugg &
               " AND ttd_datcons = @datcons AND ttd_quant > 0 AND ttd_quant <= @qtapost ORDER BY ttd_progr",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datcons", dtDatcons, "@qtapost", dQtaPost)
        Return True
    End Function

    ''' <summary>
    ''' First dtDatcons, the order's date, with the key's availability up to it (all its rows up to
    ''' that date), then each later date of the key with its net quantity, earliest first; the
    ''' caller runs the balance from the order's date and looks for the first date where the order
    ''' is needed.
    ''' </summary>
    Public Overridable Function SegnalaPosticipi_1_2_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                       ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal dtDatcons As Date,
                                                       ByVal lCommeca As Integer, ByRef dttFabb As DataTable) As Boolean
        Riempi(dttFabb, "SELECT @data AS datcons, COALESCE(SUM(ttd_quant), 0) AS quant FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd &
               " AND ttd_datcons <= @data UNION ALL SELECT ttd_datcons, SUM(ttd_quant) FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd &
               " AND ttd_datcons > @data GROUP BY ttd_datcons ORDER BY datcons",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga, "@commeca", lCommeca,
               "@data", dtDatcons)
        Return True
    End Function

    ''' <summary>Moves the availability row of a postponed order to its new date.</summary>
    Public Overridable Function SegnalaPosticipi_1_2_2(ByVal strDitta As String, ByVal dtNuovaData As Date, ByVal lProgr As Integer) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_datcons = @data WHERE codditt = @ditta AND ttd_progr = @progr",
                      "@ditta", strDitta, "@data", dtNuovaData, "@progr", lProgr)
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Cancel (CLEDBEMRP.AnnullamentiNew.vb and .Annullamenti.vb)
    '---------------------------------------------------------------------------------------

    ''' <summary>
    ''' The keys whose final availability is above zero and that have an order or proposal due
    ''' from strDatMin on, with the excess (quant) and the policy.
    ''' </summary>
    Public Overridable Function SegnalaAnnullamenti_1(ByVal strDitta As String, ByVal strDatMin As String, ByVal bFiltroArticoli As Boolean,
                                                      ByVal lIITTstlocs As Integer, ByRef dt As DataTable) As Boolean
        Riempi(dt, "SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, SUM(ttd_quant) AS quant, " &
               "COALESCE(MAX(ttd_polriord), '') AS polriord, COALESCE(MAX(ttd_scomin), 0) AS scomin, " &
               "COALESCE(MAX(ttd_scomax), 0) AS scomax, COALESCE(MAX(ttd_minord), 0) AS minord " &
               "FROM ZZDISPSCA WHERE codditt = @ditta" & FiltroArticoliSugg("ttd_codart", bFiltroArticoli) &
               " GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca " &
               "HAVING SUM(ttd_quant) > 0 AND SUM(CASE WHEN ttd_tipo IN " & strTipiSugg & " AND ttd_datcons >= @datmin THEN 1 ELSE 0 END) > 0 " &
               "ORDER BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca",
               "@ditta", strDitta, "@datmin", NTSCDate(strDatMin), "@instid", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' The key's existing supplies due from strDatMin on that no demand takes (assignment rows
    ''' without demand side), earliest first: the first ones make the safety buffer.
    ''' </summary>
    Public Overridable Function SegnalaAnnullamentiNew_1_1(ByVal strDitta As String, ByVal strDatMin As String, ByVal strCodart As String,
                                                           ByVal nFase As Integer, ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer,
                                                           ByVal lCommeca As Integer, ByRef dts As DataTable) As Boolean
        Riempi(dts, "SELECT * FROM ZZASSDISP WHERE codditt = @ditta AND tta_codart = @codart AND tta_fase = @fase " &
               "AND tta_tcindtagl = @tcindtagl AND tta_codmaga = @codmaga AND tta_commeca = @commeca " &
               "AND tta_dstipork IN ('O','H','X') AND (tta_dsnumord > 0 OR tta_dsprogrol > 0) AND tta_quant > 0 " &
               "AND COALESCE(tta_fadatcons, '') <= '1900-01-01' AND tta_dsdatcons >= @datmin ORDER BY tta_dsdatcons, tta_progr",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datmin", NTSCDate(strDatMin))
        Return True
    End Function

    ''' <summary>The dates of the key that have orders or proposals, with the net quantity of the date, latest first.</summary>
    Public Overridable Function SegnalaAnnullamenti_1_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                        ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                        ByRef dttCons As DataTable) As Boolean
        Riempi(dttCons, "SELECT ttd_datcons, SUM(ttd_quant) AS quant FROM ZZDISPSCA WHERE codditt = @ditta" & strKeyTtd &
               " GROUP BY ttd_datcons HAVING SUM(CASE WHEN ttd_tipo IN " & strTipiSugg & " THEN 1 ELSE 0 END) > 0 ORDER BY ttd_datcons DESC",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga, "@commeca", lCommeca)
        Return True
    End Function

    ''' <summary>
    ''' The key's orders and proposals due on dtDatcons; when postponements are suggested
    ''' (nSugTypePosticipi = 1) those already postponed are left out.
    ''' </summary>
    Public Overridable Function SegnalaAnnullamenti_1_1_1(ByVal strDitta As String, ByVal nSugTypePosticipi As Integer, ByVal strCodart As String,
                                                          ByVal nFase As Integer, ByVal nTcIndTagl As Integer, ByVal nCodmaga As Integer,
                                                          ByVal lCommeca As Integer, ByVal dtDatcons As Date, ByRef dttOrd As DataTable) As Boolean
        Dim strSQL As String = "SELECT * FROM ZZDISPSCA d WHERE codditt = @ditta" & strKeyTtd & " AND ttd_tipo IN " & strTipiSugg &
                               " AND ttd_quant > 0 AND ttd_datcons = @datcons"
        If nSugTypePosticipi = 1 Then
            strSQL &= " AND NOT EXISTS (SELECT 1 FROM ZZSUGGAZ s WHERE s.codditt = d.codditt AND s.tts_tiposug = 'PO' " &
                      "AND s.tts_tipork IS d.ttd_tipork AND s.tts_anno IS d.ttd_anno AND s.tts_serie IS d.ttd_serie " &
                      "AND s.tts_numord IS d.ttd_numord AND s.tts_riga IS d.ttd_riga AND s.tts_progrol IS d.ttd_progrol)"
        End If
        Riempi(dttOrd, strSQL & " ORDER BY ttd_progr",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@tcindtagl", nTcIndTagl, "@codmaga", nCodmaga,
               "@commeca", lCommeca, "@datcons", dtDatcons)
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' The suggestion (all six call sites)
    '---------------------------------------------------------------------------------------

    ''' <summary>One action suggestion (AO bring forward, PO postpone, CO cancel) of an order or proposal.</summary>
    Public Overridable Function InsertZZSuggaz(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String,
                                               ByVal dQuantDoc As Decimal, ByVal dQuant As Decimal, ByVal dtDatcons As Date,
                                               ByVal dtDatSug As Date, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                               ByVal strSubcommeca As String, ByVal strTipoSug As String, ByVal strDescr As String,
                                               ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                               ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrol As Integer,
                                               ByVal strTcTaglia As String, ByVal nTcIndTagl As Integer, ByVal nFase As Integer,
                                               ByVal dMinord As Decimal) As Boolean
        EseguiComando("INSERT INTO ZZSUGGAZ (codditt, tts_progr, tts_codart, tts_ump, tts_quantdoc, tts_quant, tts_datcons, tts_datsug, " &
                      "tts_codmaga, tts_commeca, tts_subcommeca, tts_tiposug, tts_descr, tts_tipork, tts_anno, tts_serie, tts_numord, " &
                      "tts_riga, tts_progrol, tts_tctaglia, tts_tcindtagl, tts_fase, tts_minord) " &
                      "VALUES (@ditta, (SELECT COALESCE(MAX(tts_progr), 0) + 1 FROM ZZSUGGAZ WHERE codditt = @ditta), @codart, @ump, " &
                      "@quantdoc, @quant, @datcons, @datsug, @codmaga, @commeca, @subcommeca, @tiposug, @descr, @tipork, @anno, @serie, " &
                      "@numord, @riga, @progrol, @tctaglia, @tcindtagl, @fase, @minord)",
                      "@ditta", strDitta, "@codart", strCodart, "@ump", strUmp, "@quantdoc", dQuantDoc, "@quant", dQuant,
                      "@datcons", dtDatcons, "@datsug", dtDatSug, "@codmaga", nCodmaga, "@commeca", lCommeca,
                      "@subcommeca", strSubcommeca, "@tiposug", strTipoSug, "@descr", strDescr, "@tipork", strTipork, "@anno", nAnno,
                      "@serie", strSerie, "@numord", lNumord, "@riga", lRiga, "@progrol", lProgrol, "@tctaglia", strTcTaglia,
                      "@tcindtagl", nTcIndTagl, "@fase", nFase, "@minord", dMinord)
        Return True
    End Function

End Class
