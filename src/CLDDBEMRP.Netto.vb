''' <summary>
''' Step 8 of the run (CLEDBEMRP.Netto.vb, .NettoOrdImp.vb, .LeggiEsistenza.vb and .AssegnaDisponibilita.vb):
''' the secondary requirements by low-level code
''' (ZZFABSEC, ttn_), the availability they are netted against (ZZDISPSCA, ttd_: the sum of the
''' signed quantities less what is already assigned, ttd_quantass) and the pending requirements of
''' the availability assignment (ZZASSDISP, tta_).
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>The warehouse a requirement is netted in: the parent's last warehouse, else the parent's.</summary>
    Private Const SQL_MAGNETTO As String = "CASE WHEN COALESCE(z.ttn_ultmagapadr, 0) < 1 THEN z.ttn_codmagapadr ELSE z.ttn_ultmagapadr END"

    ''' <summary>A requirement row with the article columns the netting reads (ARTMAGA by LEFT JOIN: NULL when missing).</summary>
    Private Const SQL_FABSEC As String =
        "SELECT z.*, ar_gescomm, ar_gesfasi, ar_ggant, ar_perragg, ar_ggragg, ar_rrfence, ar_fcorrlt, am_perragg, am_ggragg " &
        "FROM ZZFABSEC z LEFT JOIN ARTICO ar ON ar.codditt = z.codditt AND ar_codart = z.ttn_codart " &
        "LEFT JOIN ARTMAGA am ON am.codditt = z.codditt AND am_codart = z.ttn_codart AND am_fase = z.ttn_faseterz " &
        "AND am_codmaga = " & SQL_MAGNETTO & " "

    ''' <summary>A level-0 requirement with no document reference: an implicit one (reorder point).</summary>
    Private Const SQL_IMPLICITO As String =
        "COALESCE(ttn_liv, 0) = 0 AND COALESCE(ttn_numord, 0) = 0 AND COALESCE(ttn_progrlp, 0) = 0 AND COALESCE(ttn_progrpv, 0) = 0 " &
        "AND COALESCE(ttn_progrol, 0) = 0 AND COALESCE(ttn_taskid, 0) = 0"

    ''' <summary>The instances of the temporary phases, resources, proposals and their sizes are emptied.</summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_1(ByVal strDitta As String, ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer,
                                                            ByVal lIIOrlist As Integer, ByVal lIIOrlisttc As Integer) As Boolean
        EseguiComando("DELETE FROM TTZZATT WHERE codditt = @ditta AND instid = @inst", "@ditta", strDitta, "@inst", lIIzzatt)
        EseguiComando("DELETE FROM TTZZASS WHERE codditt = @ditta AND instid = @inst", "@ditta", strDitta, "@inst", lIIzzass)
        EseguiComando("DELETE FROM TTORLIST WHERE codditt = @ditta AND instid = @inst", "@ditta", strDitta, "@inst", lIIOrlist)
        EseguiComando("DELETE FROM TTORLISTTC WHERE codditt = @ditta AND instid = @inst", "@ditta", strDitta, "@inst", lIIOrlisttc)
        Return True
    End Function

    ''' <summary>The primary requirements of articles that are not in the article filter (TTSTLOCS) are dropped.</summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_2(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        EseguiComando("DELETE FROM ZZFABPRI WHERE codditt = @ditta AND NOT EXISTS (SELECT 1 FROM TTSTLOCS t " &
                      "WHERE t.codditt = ZZFABPRI.codditt AND t.instid = @inst AND t.tl_codart = ZZFABPRI.ttp_codart)",
                      "@ditta", strDitta, "@inst", lIITTstlocs)
        Return True
    End Function

    ''' <summary>
    ''' The secondary requirements start again from the primary ones: level 0, each in its own
    ''' warehouse (parent, root and netting warehouse alike), its article as parent and root, and the
    ''' low-level code of the run (ZZLLC) of the article (of its phase for articles by phase) as band.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_3(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZFABSEC WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("INSERT INTO ZZFABSEC (codditt, instid, ttn_progr, ttn_codart, ttn_codmaga, ttn_datcons, ttn_datord, ttn_unmis, ttn_ump, " &
                      "ttn_colli, ttn_quant, ttn_commeca, ttn_subcommeca, ttn_datval, ttn_codclie, ttn_misura1, ttn_misura2, ttn_misura3, " &
                      "ttn_fascialiv, ttn_commecaord, ttn_subcommeord, ttn_codpadre, ttn_codpadref, ttn_tipork, ttn_anno, ttn_serie, ttn_numord, " &
                      "ttn_riga, ttn_progrlp, ttn_progrpv, ttn_codmagapadr, ttn_ultmaga, ttn_ultmagapadr, ttn_proven, ttn_liv, ttn_gesvarroot, " &
                      "ttn_gesvarpadr, ttn_tiporoot, ttn_tipopadr, ttn_interralb, ttn_rigaprogr, ttn_progrfb, ttn_fase2, ttn_ordmax, ttn_ordmax2, " &
                      "ttn_progrol, ttn_magroot, ttn_magnorm, ttn_fase1, ttn_taskid, ttn_faseterz, ttn_tctaglia, ttn_tcindtagl, ttn_tctagliap, " &
                      "ttn_tcindtaglp, ttn_tctagliapf, ttn_tcindtaglpf, ttn_descr1, ttn_totgg) " &
                      "SELECT p.codditt, p.instid, ROW_NUMBER() OVER (ORDER BY p.ttp_progr), ttp_codart, ttp_codmaga, ttp_datcons, " &
                      "COALESCE(ttp_datord, ttp_datcons), ttp_unmis, ttp_ump, ttp_colli, ttp_quant, COALESCE(ttp_commeca, 0), ttp_subcommeca, ttp_datval, " &
                      "ttp_codclie, ttp_misura1, ttp_misura2, ttp_misura3, " &
                      "COALESCE(zln_llcode, 0), " &
                      "CASE WHEN COALESCE(ttp_commecaord, 0) <> 0 THEN ttp_commecaord ELSE COALESCE(ttp_commeca, 0) END, ttp_subcommeca, " &
                      "ttp_codart, ttp_codart, ttp_tipork, ttp_anno, ttp_serie, ttp_numord, ttp_riga, ttp_progrlp, ttp_progrpv, " &
                      "ttp_codmaga, 0, 0, 'M', 0, ' ', ' ', ' ', ' ', 'N', 0, 0, 0, '2099-01-01', '2099-01-01', " &
                      "COALESCE(ttp_progrol, 0), ttp_codmaga, ttp_codmaga, 0, COALESCE(ttp_taskid, 0), COALESCE(ttp_faseterz, 0), " &
                      "COALESCE(ttp_tctaglia, ' '), COALESCE(ttp_tcindtagl, 0), COALESCE(ttp_tctaglia, ' '), COALESCE(ttp_tcindtagl, 0), " &
                      "COALESCE(ttp_tctaglia, ' '), COALESCE(ttp_tcindtagl, 0), ttp_descr1, COALESCE(ttp_totgg, 0) " &
                      "FROM ZZFABPRI p LEFT JOIN ARTICO ar ON ar.codditt = p.codditt AND ar_codart = ttp_codart " &
                      "LEFT JOIN ZZLLC l ON l.codditt = p.codditt AND zln_codart = ttp_codart " &
                      "AND zln_fase = CASE WHEN ar_gesfasi = 'S' THEN COALESCE(ttp_faseterz, 0) ELSE 0 END " &
                      "WHERE p.codditt = @ditta", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The requirements copied from the primary ones, to be given their warehouses and dates.</summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_4(ByVal strDitta As String, ByRef dttTTOrdOrig As DataTable) As Boolean
        Riempi(dttTTOrdOrig, "SELECT ttn_progr, ttn_codart, ttn_codmaga, ttn_faseterz, ttn_datord, ttn_datcons, ttn_commecaord, ttn_quant, ttn_fascialiv " &
                             "FROM ZZFABSEC WHERE codditt = @ditta ORDER BY ttn_progr", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' The transit and work-centre warehouses of a routing phase (CICLI) of a bill of materials:
    ''' valid at the date unless bNoFiltroDataVal, of the job or of any job with bUsaFiltroCommessa
    ''' (the job's own phase first, then the one of any job).
    ''' </summary>
    Public Overridable Function LeggiMagcentFromCicli(ByVal strDitta As String, ByVal strCoddb As String, ByVal nFase As Integer,
                                                      ByRef dttTemp As DataTable, ByVal bNoFiltroDataVal As Boolean, ByVal dtData As Date,
                                                      ByVal bUsaFiltroCommessa As Boolean, ByVal lCommessa As Integer) As Boolean
        Dim strSQL As String = "SELECT dd_magtran, dd_magcent FROM CICLI WHERE codditt = @ditta AND dd_coddb = @coddb AND dd_fase = @fase"
        If Not bNoFiltroDataVal Then
            strSQL &= " AND COALESCE(dd_datini, '') <= @data AND (COALESCE(dd_datfin, '') = '' OR dd_datfin >= @data)"
        End If
        If bUsaFiltroCommessa Then strSQL &= " AND COALESCE(dd_commeca, 0) IN (0, @commessa)"
        Riempi(dttTemp, strSQL & " ORDER BY COALESCE(dd_commeca, 0) = @commessa DESC, COALESCE(dd_commeca, 0)", "@ditta", strDitta, "@coddb", strCoddb, "@fase", nFase,
               "@data", dtData, "@commessa", lCommessa)
        Return True
    End Function

    ''' <summary>
    ''' One requirement takes its production warehouse (ttn_codmaga, and ttn_ultmaga when it differs
    ''' from the demand's warehouse), the warehouse it is netted in (the transit warehouse or its own),
    ''' the article's types and unit, and its effective date as order date.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_4_1(ByVal strDitta As String, ByVal nMagaz As Integer, ByVal strTipoOpz As String,
                                                              ByVal strTipoForn As String, ByVal strFlagVarPrinc As String, ByVal strFlagVarTCP As String,
                                                              ByVal strUnMisPrinc As String, ByVal nMagazInternoTransito As Integer,
                                                              ByVal dDataEff As Date, ByVal lProgr As Integer) As Boolean
        EseguiComando("UPDATE ZZFABSEC SET ttn_ultmaga = CASE WHEN @maga <> ttn_codmagapadr THEN @maga ELSE 0 END, ttn_codmaga = @maga, " &
                      "ttn_ultmagapadr = @transito, ttn_magnorm = CASE WHEN @transito < 1 THEN ttn_codmagapadr ELSE @transito END, " &
                      "ttn_tiporoot = @tipoopz, ttn_tipopadr = @tipoforn, ttn_gesvarroot = @varprinc, ttn_gesvarpadr = @vartcp, ttn_ump = @ump, " &
                      "ttn_datord = @dataeff WHERE codditt = @ditta AND ttn_progr = @progr",
                      "@maga", nMagaz, "@transito", nMagazInternoTransito, "@tipoopz", strTipoOpz, "@tipoforn", strTipoForn,
                      "@varprinc", strFlagVarPrinc, "@vartcp", strFlagVarTCP, "@ump", strUnMisPrinc, "@dataeff", dDataEff,
                      "@ditta", strDitta, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>
    ''' The low-level codes to process, ascending: those of the run (ZZLLC), those of the
    ''' requirements, and 9999 (where the requirements of a loop in the bills of materials go).
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5(ByVal strDitta As String, ByRef dttLLC As DataTable) As Boolean
        Riempi(dttLLC, "SELECT zln_llcode FROM (SELECT zln_llcode FROM ZZLLC WHERE codditt = @ditta AND zln_llcode IS NOT NULL " &
                       "UNION SELECT ttn_fascialiv FROM ZZFABSEC WHERE codditt = @ditta AND ttn_fascialiv IS NOT NULL " &
                       "UNION SELECT 9999) ORDER BY zln_llcode", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' The requirements of the level whose article and phase are not in the article filter are
    ''' dropped; with the assignment on, the first pass also drops the pending assignment rows of the
    ''' articles outside the filter.
    ''' </summary>
    Public Overridable Function EliminaFabbDaEscludere2(ByVal strDitta As String, ByVal nLLC As Integer, ByVal nLL As Integer,
                                                       ByVal lIITTstlocs As Integer, ByVal bTrattaZZAssDisp As Boolean) As Boolean
        EseguiComando("DELETE FROM ZZFABSEC WHERE codditt = @ditta AND ttn_fascialiv = @llc AND NOT EXISTS (SELECT 1 FROM TTSTLOCS t " &
                      "WHERE t.codditt = ZZFABSEC.codditt AND t.instid = @inst AND t.tl_codart = ZZFABSEC.ttn_codart " &
                      "AND COALESCE(t.tl_fase, 0) = COALESCE(ZZFABSEC.ttn_faseterz, 0))",
                      "@ditta", strDitta, "@llc", nLLC, "@inst", lIITTstlocs)
        If bTrattaZZAssDisp And nLL = 1 Then
            EseguiComando("DELETE FROM ZZASSDISP WHERE codditt = @ditta AND NOT EXISTS (SELECT 1 FROM TTSTLOCS t " &
                          "WHERE t.codditt = ZZASSDISP.codditt AND t.instid = @inst AND t.tl_codart = ZZASSDISP.tta_codart)",
                          "@ditta", strDitta, "@inst", lIITTstlocs)
        End If
        Return True
    End Function

    ''' <summary>
    ''' An implicit requirement of the level is dropped where the same article, phase and netting
    ''' warehouse has a real requirement of the level, which applies the reorder policy in its place.
    ''' With the new reorder-point handling only the rows of the main pass (ttn_totgg 0) are
    ''' considered: the reorder-point rows stay for their own pass.
    ''' </summary>
    Public Overridable Function EliminaFabbisogniImpliciti(ByVal strDitta As String, ByVal nLLC As Integer, ByVal bNuovaGestROP As Boolean) As Boolean
        Dim strROP As String = ""
        If bNuovaGestROP Then strROP = " AND COALESCE(z.ttn_totgg, 0) = 0"
        EseguiComando("DELETE FROM ZZFABSEC WHERE ttn_progr IN (SELECT z.ttn_progr FROM ZZFABSEC z WHERE z.codditt = @ditta " &
                      "AND z.ttn_fascialiv = @llc AND " & SQL_IMPLICITO.Replace("ttn_", "z.ttn_") & strROP & " AND EXISTS (SELECT 1 FROM ZZFABSEC r " &
                      "WHERE r.codditt = z.codditt AND r.ttn_fascialiv = z.ttn_fascialiv AND r.ttn_codart = z.ttn_codart " &
                      "AND COALESCE(r.ttn_faseterz, 0) = COALESCE(z.ttn_faseterz, 0) AND r.ttn_magnorm = z.ttn_magnorm " &
                      "AND NOT (" & SQL_IMPLICITO.Replace("ttn_", "r.ttn_") & "))) AND codditt = @ditta",
                      "@ditta", strDitta, "@llc", nLLC)
        Return True
    End Function

    Public Overridable Function ContaZZFabSec(ByVal strDitta As String, ByVal nLLC As Integer, ByRef nTotRecord As Integer) As Boolean
        nTotRecord = NTSCInt(EseguiScalare("SELECT COUNT(*) FROM ZZFABSEC WHERE codditt = @ditta AND ttn_fascialiv = @llc",
                                           "@ditta", strDitta, "@llc", nLLC))
        Return True
    End Function

    ''' <summary>
    ''' The requirements of the level, with the article's data. Rows that the netting may merge
    ''' (same article, phase, size, date, warehouses, job, units, measures, parent, task) come one
    ''' after the other, and the dates of an article ascend.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5_1(ByVal strDitta As String, ByVal nLLC As Integer, ByVal strSqlAddict As String,
                                                              ByRef dttTTOrdOrig As DataTable) As Boolean
        Riempi(dttTTOrdOrig, SQL_FABSEC & "WHERE z.codditt = @ditta AND z.ttn_fascialiv = @llc" & strSqlAddict &
                             " ORDER BY z.ttn_codart, z.ttn_faseterz, z.ttn_tcindtagl, z.ttn_datcons, z.ttn_magnorm, z.ttn_magroot, " &
                             "z.ttn_codmaga, z.ttn_ultmaga, z.ttn_commecaord, z.ttn_subcommeord, z.ttn_unmis, z.ttn_ump, z.ttn_misura1, " &
                             "z.ttn_misura2, z.ttn_misura3, z.ttn_codpadref, z.ttn_taskid, z.ttn_progr",
               "@ditta", strDitta, "@llc", nLLC)
        Return True
    End Function

    ''' <summary>The maximum lot: of the article in the warehouse and phase (ARTMAGA) when it has a row there, else of the article.</summary>
    Public Overridable Function LottoMassimo(ByVal bEscludiArtmaga As Boolean, ByVal strDitta As String, ByVal strCodart As String,
                                             ByVal nFase As Integer, ByVal nCodmaga As Integer) As Decimal
        If Not bEscludiArtmaga Then
            Dim dtt As DataTable = ApriTabella("SELECT am_maxlotto FROM ARTMAGA WHERE codditt = @ditta AND am_codart = @codart " &
                                               "AND am_fase = @fase AND am_codmaga = @maga", "@ditta", strDitta, "@codart", strCodart,
                                               "@fase", nFase, "@maga", nCodmaga)
            If dtt.Rows.Count > 0 Then Return NTSCDec(dtt.Rows(0)!am_maxlotto)
        End If
        Return NTSCDec(EseguiScalare("SELECT ar_maxlotto FROM ARTICO WHERE codditt = @ditta AND ar_codart = @codart",
                                     "@ditta", strDitta, "@codart", strCodart))
    End Function

    ''' <summary>A transfer proposal (X) of the run that the new transfer can be added to.</summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal strCodart As String,
                                                                ByVal nFase As Integer, ByVal dtDataCons As Date, ByVal nMagazDa As Integer,
                                                                ByVal nMagazA As Integer, ByVal lCommeca As Integer, ByVal strUnmis As String,
                                                                ByVal strUMP As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal,
                                                                ByVal dMisura3 As Decimal, ByVal strSubcomm As String,
                                                                ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean,
                                                                ByRef dttTemp As DataTable) As Boolean
        Dim strSQL As String = "SELECT ol_progr FROM TTORLIST WHERE codditt = @ditta AND instid = @inst AND ol_tipork = 'X' " &
                               "AND ol_codart = @codart AND ol_fase = @fase AND ol_datcons = @datcons AND ol_magaz = @da AND ol_magaz2 = @a " &
                               "AND ol_commeca = @commeca AND ol_unmis = @unmis AND ol_ump = @ump"
        If bConsideraMisureNeiRaggrupp Then strSQL &= " AND ol_misura1 = @mis1 AND ol_misura2 = @mis2 AND ol_misura3 = @mis3"
        If bNonRaggSeSubCommDiv Then strSQL &= " AND ol_subcommeca = @subcomm"
        Riempi(dttTemp, strSQL & " ORDER BY ol_progr", "@ditta", strDitta, "@inst", lIIOrlist, "@codart", strCodart, "@fase", nFase,
               "@datcons", dtDataCons, "@da", nMagazDa, "@a", nMagazA, "@commeca", lCommeca, "@unmis", strUnmis, "@ump", strUMP,
               "@mis1", dMisura1, "@mis2", dMisura2, "@mis3", dMisura3, "@subcomm", strSubcomm)
        Return True
    End Function

    ''' <summary>The availability the reorder-point pass nets against: all of it, at any date.</summary>
    Public Overridable Function LeggiEsistenza8ROP(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                   ByVal nCodmaga As Integer, ByVal lCommeca As Integer) As Decimal
        Return ArrDbl(EseguiScalare("SELECT SUM(ttd_quant - COALESCE(ttd_quantass, 0)) FROM ZZDISPSCA WHERE codditt = @ditta " &
                                     "AND ttd_codart = @codart AND COALESCE(ttd_faseterz, 0) = @fase AND ttd_codmaga = @maga " &
                                     "AND COALESCE(ttd_commeca, 0) = @commeca",
                                     "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@maga", nCodmaga, "@commeca", lCommeca), 3)
    End Function

    ''' <summary>
    ''' The availability of an article, phase, size and warehouse up to a date, as column Somma: of the
    ''' job (strColCommessa ttd_commeca) or of the order's job (ttd_commecaord: what was ordered or is
    ''' kept for the job, also of the articles not managed by job).
    ''' </summary>
    Private Sub LeggiSommaDispSca(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer,
                                  ByVal nCodmaga As Integer, ByVal dtData As Date, ByVal strColCommessa As String, ByVal lCommeca As Integer,
                                  ByRef dt As DataTable)
        Riempi(dt, "SELECT COALESCE(SUM(ttd_quant - COALESCE(ttd_quantass, 0)), 0) AS Somma FROM ZZDISPSCA WHERE codditt = @ditta " &
                   "AND ttd_codart = @codart AND COALESCE(ttd_faseterz, 0) = @fase AND COALESCE(ttd_tcindtagl, 0) = @taglia " &
                   "AND ttd_codmaga = @maga AND COALESCE(" & strColCommessa & ", 0) = @commeca AND ttd_datcons <= @data",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@taglia", nIndiceTaglia, "@maga", nCodmaga,
               "@commeca", lCommeca, "@data", dtData)
    End Sub

    Public Overridable Function LeggiEsistenza8(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtData As Date,
                                                ByVal lCommeca As Integer, ByRef oDt As DataTable) As Boolean
        LeggiSommaDispSca(strDitta, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData, "ttd_commeca", lCommeca, oDt)
        Return True
    End Function

    Public Overridable Function LeggiEsistenza8OrdImp(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                      ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtData As Date,
                                                      ByVal lCommeca As Integer, ByRef dt As DataTable) As Boolean
        LeggiSommaDispSca(strDitta, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData, "ttd_commecaord", lCommeca, dt)
        Return True
    End Function

    ''' <summary>
    ''' The availability movements of the order's job up to a date, oldest first, each with what is
    ''' not yet assigned (ttd_quant) and what is (ttd_quantass).
    ''' </summary>
    Public Overridable Function LeggiEsistenza8OrdImpAssegna(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer,
                                                             ByVal dtData As Date, ByVal lCommeca As Integer, ByVal nFase As Integer,
                                                             ByVal nIndiceTaglia As Integer, ByRef oDt As DataTable) As Boolean
        Riempi(oDt, "SELECT ttd_progr, ttd_tipo, ttd_quant - COALESCE(ttd_quantass, 0) AS ttd_quant, COALESCE(ttd_quantass, 0) AS ttd_quantass " &
                    "FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_codart = @codart AND ttd_codmaga = @maga AND ttd_datcons <= @data " &
                    "AND COALESCE(ttd_commecaord, 0) = @commeca AND COALESCE(ttd_faseterz, 0) = @fase AND COALESCE(ttd_tcindtagl, 0) = @taglia " &
                    "AND ttd_quant - COALESCE(ttd_quantass, 0) <> 0 ORDER BY ttd_datcons, ttd_progr",
               "@ditta", strDitta, "@codart", strCodart, "@maga", nCodmaga, "@data", dtData, "@commeca", lCommeca, "@fase", nFase,
               "@taglia", nIndiceTaglia)
        Return True
    End Function

    ''' <summary>The part of a movement now assigned: what was assigned plus what is assigned now.</summary>
    Public Overridable Function LeggiEsistenza8OrdImpAssegna_1(ByVal strDitta As String, ByVal dQuantAss As Decimal, ByVal dQuantDaAssegn As Decimal,
                                                               ByVal dQuant As Decimal, ByVal lProgr As Integer) As Boolean
        EseguiComando("UPDATE ZZDISPSCA SET ttd_quantass = @ass WHERE codditt = @ditta AND ttd_progr = @progr",
                      "@ass", dQuantAss + dQuantDaAssegn, "@ditta", strDitta, "@progr", lProgr)
        Return True
    End Function

    Private Const SQL_ORDIMP As String = " AND COALESCE(z.ttn_commecaord, 0) <> 0 AND COALESCE(z.ttn_numord, 0) <> 0"

    ''' <summary>The count of the level's requirements of orders and commitments (a job and a document).</summary>
    Public Overridable Function CreaNetFabSecOrdImp_1(ByVal strDitta As String, ByVal nFascialiv As Integer, ByVal strfiltro As String,
                                                      ByRef i As Integer) As Boolean
        i = NTSCInt(EseguiScalare("SELECT COUNT(*) FROM ZZFABSEC z WHERE z.codditt = @ditta AND z.ttn_fascialiv = @liv" & SQL_ORDIMP & strfiltro,
                                  "@ditta", strDitta, "@liv", nFascialiv))
        Return True
    End Function

    ''' <summary>The level's requirements of orders and commitments, by article and date, with the article's data.</summary>
    Public Overridable Function CreaNetFabSecOrdImp_2(ByVal strDitta As String, ByVal nFascialiv As Integer, ByVal strfiltro As String,
                                                      ByRef dta_padr As DataTable) As Boolean
        Riempi(dta_padr, SQL_FABSEC & "WHERE z.codditt = @ditta AND z.ttn_fascialiv = @liv" & SQL_ORDIMP & strfiltro &
                         " ORDER BY z.ttn_codart, z.ttn_faseterz, z.ttn_datcons, z.ttn_progr", "@ditta", strDitta, "@liv", nFascialiv)
        Return True
    End Function

    ''' <summary>A requirement covered by its job's availability is taken out of the netting.</summary>
    Public Overridable Function CreaNetFabSecOrdImp_2_1(ByVal strDitta As String, ByVal lProgr As Integer) As Boolean
        EseguiComando("DELETE FROM ZZFABSEC WHERE codditt = @ditta AND ttn_progr = @progr", "@ditta", strDitta, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>
    ''' The net requirements of orders and commitments (a job and a document), as they stand after
    ''' the netting, are written again to MRP_ORDIMP.
    ''' </summary>
    Public Overridable Function CreaNetFabSecOrdImp2_1(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM MRP_ORDIMP WHERE codditt = @ditta", "@ditta", strDitta)
        EseguiComando("INSERT INTO MRP_ORDIMP (codditt, moi_progrfs, moi_codart, moi_fase, moi_codmaga, moi_datcons, moi_commeca, moi_tipork, " &
                      "moi_anno, moi_serie, moi_numord, moi_riga, moi_ump, moi_quant, moi_liv, moi_fascialiv) " &
                      "SELECT z.codditt, z.ttn_progr, z.ttn_codart, z.ttn_faseterz, " & SQL_MAGNETTO & ", z.ttn_datcons, z.ttn_commecaord, " &
                      "z.ttn_tipork, z.ttn_anno, z.ttn_serie, z.ttn_numord, z.ttn_riga, z.ttn_ump, z.ttn_quant, z.ttn_liv, z.ttn_fascialiv " &
                      "FROM ZZFABSEC z WHERE z.codditt = @ditta" & SQL_ORDIMP, "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The pending requirements (rows of kind 3) of an article, phase, size, warehouse and job, oldest first.</summary>
    Public Overridable Function AssegnaDisponibilita_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                       ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                       ByRef cTabDisp As DataTable) As Boolean
        Riempi(cTabDisp, "SELECT * FROM ZZASSDISP WHERE codditt = @ditta AND tta_codart = @codart AND COALESCE(tta_fase, 0) = @fase " &
                         "AND COALESCE(tta_tcindtagl, 0) = @taglia AND tta_codmaga = @maga AND COALESCE(tta_commeca, 0) = @commeca " &
                         "AND tta_tiporiga = 3 AND tta_quant > 0 ORDER BY tta_fadatcons, tta_progr",
                   "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@taglia", nIndiceTaglia, "@maga", nCodmaga, "@commeca", lCommeca)
        Return True
    End Function
End Class
