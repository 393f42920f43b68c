''' <summary>
''' The data methods of step 5 (primary requirements) and of the bill-of-materials explosion: the
''' article, phase, supplier-split, task and low-level-code reads of TrattaMp5 and TrattaSl5_*, the
''' phases of the proposals, and the assignment of availability to requirements (ZZASSDISP).
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>Empties the company's primary requirements.</summary>
    Public Overridable Function CreaFabPri8_1(ByVal strDitta As String) As Boolean
        EseguiComando("DELETE FROM ZZFABPRI WHERE codditt = @ditta", "@ditta", strDitta)
        Return True
    End Function

    Private Const WHERE_FITTIZIO As String = "EXISTS (SELECT 1 FROM ARTICO a WHERE a.codditt = d.codditt AND a.ar_codart = d.tti_codart AND a.ar_tipoart = 'F')"

    ''' <summary>The independent demand of the articles that are not phantoms becomes primary requirements (sizes only with bTCP).</summary>
    Public Overridable Function CreaFabPri8_2(ByVal strDitta As String, ByVal bTCP As Boolean) As Boolean
        EseguiComando("INSERT INTO ZZFABPRI (codditt, instid, ttp_progr, ttp_codart, ttp_codmaga, ttp_datcons, ttp_tipork, ttp_anno, ttp_serie, " &
                      "ttp_numord, ttp_riga, ttp_progrlp, ttp_progrpv, ttp_unmis, ttp_ump, ttp_colli, ttp_quant, ttp_commeca, ttp_subcommeca, " &
                      "ttp_lotto, ttp_codclie, ttp_datval, ttp_misura1, ttp_misura2, ttp_misura3, ttp_riga2, ttp_datord, ttp_faseterz, " &
                      "ttp_commecaord, ttp_progrol, ttp_taskid, ttp_tctaglia, ttp_tcindtagl, ttp_descr1, ttp_totgg) " &
                      "SELECT d.codditt, d.instid, (SELECT COALESCE(MAX(ttp_progr), 0) FROM ZZFABPRI WHERE codditt = @ditta) + " &
                      "ROW_NUMBER() OVER (ORDER BY d.tti_progr), d.tti_codart, d.tti_codmaga, d.tti_datcons, d.tti_tipork, d.tti_anno, " &
                      "d.tti_serie, d.tti_numord, d.tti_riga, d.tti_progrlp, d.tti_progrpv, d.tti_unmis, d.tti_ump, d.tti_colli, d.tti_quant, " &
                      "d.tti_commeca, d.tti_subcommeca, d.tti_lotto, d.tti_codclie, d.tti_datord, d.tti_misura1, d.tti_misura2, d.tti_misura3, 0, " &
                      "d.tti_datord, d.tti_faseterz, d.tti_commecaord, d.tti_progrol, d.tti_taskid, " &
                      "CASE WHEN @tcp <> 0 THEN d.tti_tctaglia ELSE ' ' END, CASE WHEN @tcp <> 0 THEN d.tti_tcindtagl ELSE 0 END, " &
                      "d.tti_descr1, d.tti_totgg FROM ZZDOMIND d WHERE d.codditt = @ditta AND NOT " & WHERE_FITTIZIO,
                      "@ditta", strDitta, "@tcp", bTCP)
        Return True
    End Function

    ''' <summary>The independent demand of the phantom articles (ar_tipoart "F"), to be exploded.</summary>
    Public Overridable Function CreaFabPri8_3(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT d.* FROM ZZDOMIND d WHERE d.codditt = @ditta AND " & WHERE_FITTIZIO & " ORDER BY d.tti_progr", "@ditta", strDitta)
        Return True
    End Function

#Region "Assignment of availability (ZZASSDISP)"
    ''' <summary>The requirements of an article, phase and size still waiting for availability (tta_tiporiga 3), earliest first; only inventory articles unless bIncludiArtNoInventario.</summary>
    Public Overridable Function AssegnaDisponibilitaFabbNonAss_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                                 ByVal nTcindtagl As Integer, ByVal bIncludiArtNoInventario As Boolean,
                                                                 ByRef dtt As DataTable) As Boolean
        Dim strSQL As String = "SELECT z.* FROM ZZASSDISP z WHERE z.codditt = @ditta AND z.tta_tiporiga = 3 AND z.tta_codart = @codart " &
                               "AND z.tta_fase = @fase AND COALESCE(z.tta_tcindtagl, 0) = @indtagl"
        If Not bIncludiArtNoInventario Then strSQL &= " AND EXISTS (SELECT 1 FROM ARTICO a WHERE a.codditt = z.codditt AND a.ar_codart = z.tta_codart AND COALESCE(a.ar_inven, 'S') = 'S')"
        Riempi(dtt, strSQL & " ORDER BY z.tta_fadatcons, z.tta_progr", "@ditta", strDitta, "@codart", strCodart, "@fase", nFase, "@indtagl", nTcindtagl)
        Return True
    End Function

    ''' <summary>
    ''' Assigns to one requirement the availability (tta_tiporiga 0) of its article, phase, warehouse, size and
    ''' job that is there by dtDataValutaz, earliest first: with bCollega only the availability tied to the
    ''' order job lCommecaOrd, otherwise only the availability tied to no order job. Each assignment is a row
    ''' with tta_tiporiga 1 that carries both sides; the availability used is taken off its row and dQuant
    ''' keeps what is still to assign.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaCollega(ByVal strDitta As String, ByVal bCollega As Boolean, ByVal strCodart As String,
                                                            ByVal nFase As Integer, ByVal nCodmaga As Integer, ByVal dtFaDatcons As Date,
                                                            ByVal lCommeca As Integer, ByVal lCommecaOrd As Integer, ByRef dQuant As Decimal,
                                                            ByVal strFaTipork As String, ByVal nFaAnno As Integer, ByVal strFaSerie As String,
                                                            ByVal lFaNumord As Integer, ByVal lFaRiga As Integer, ByVal lFaProgrLP As Integer,
                                                            ByVal lFaProgrPV As Integer, ByVal lFaProgrOL As Integer, ByVal lFaTProgrOL As Integer,
                                                            ByVal lFaTaskid As Integer, ByVal lInstid As Integer, ByVal strFaImpl As String,
                                                            ByVal dtDataValutaz As Date, ByVal nTcindtagl As Integer, ByVal strTctaglia As String) As Boolean
        Dim strSQL As String = "SELECT * FROM ZZASSDISP WHERE codditt = @ditta AND tta_tiporiga = 0 AND tta_codart = @codart AND tta_fase = @fase " &
                               "AND tta_codmaga = @codmaga AND COALESCE(tta_tcindtagl, 0) = @indtagl AND tta_quant > 0 " &
                               "AND COALESCE(tta_dsdatcons, '') <= @data AND COALESCE(tta_commeca, 0) = @commeca"
        If bCollega Then
            strSQL &= " AND tta_commecaord = @commecaord"
        Else
            strSQL &= " AND COALESCE(tta_commecaord, 0) = 0"
        End If
        Dim dtt As DataTable = ApriTabella(strSQL & " ORDER BY tta_dsdatcons, tta_progr", "@ditta", strDitta, "@codart", strCodart, "@fase", nFase,
                                           "@codmaga", nCodmaga, "@indtagl", nTcindtagl, "@data", dtDataValutaz, "@commeca", lCommeca,
                                           "@commecaord", lCommecaOrd)
        For Each dr As DataRow In dtt.Rows
            If dQuant <= 0 Then Exit For
            Dim dAss As Decimal = Math.Min(dQuant, NTSCDec(dr!tta_quant))
            EseguiComando("UPDATE ZZASSDISP SET tta_quant = tta_quant - @quant WHERE codditt = @ditta AND tta_progr = @progr",
                          "@ditta", strDitta, "@progr", NTSCInt(dr!tta_progr), "@quant", dAss)
            If Not InsertZZAssDisp(strDitta, lInstid, strCodart, nCodmaga, lCommeca, nFase, dAss, strFaTipork, nFaAnno, strFaSerie, lFaNumord,
                                   lFaRiga, lFaProgrLP, lFaProgrPV, lFaProgrOL, lFaTProgrOL, dtFaDatcons, NTSCStr(dr!tta_dstipork),
                                   NTSCInt(dr!tta_dsanno), NTSCStr(dr!tta_dsserie), NTSCInt(dr!tta_dsnumord), NTSCInt(dr!tta_dsriga),
                                   NTSCInt(dr!tta_dsprogrol), NTSCInt(dr!tta_dstprogrol), NTSCDate(dr!tta_dsdatcons), lFaTaskid, "N", "N",
                                   lCommecaOrd, 1, strFaImpl, strTctaglia, nTcindtagl) Then Return False
            dQuant -= dAss
        Next
        EseguiComando("DELETE FROM ZZASSDISP WHERE codditt = @ditta AND tta_tiporiga = 0 AND tta_quant <= 0", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>A requirement fully assigned: its waiting row goes.</summary>
    Public Overridable Function AssegnaDisponibilita_1_1(ByVal strDitta As String, ByVal lProgr As Integer) As Boolean
        EseguiComando("DELETE FROM ZZASSDISP WHERE codditt = @ditta AND tta_progr = @progr", "@ditta", strDitta, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>A requirement partly assigned: its waiting row keeps the quantity still to assign.</summary>
    Public Overridable Function AssegnaDisponibilita_1_2(ByVal strDitta As String, ByVal lProgr As Integer, ByVal dQuant As Decimal) As Boolean
        EseguiComando("UPDATE ZZASSDISP SET tta_quant = @quant WHERE codditt = @ditta AND tta_progr = @progr",
                      "@ditta", strDitta, "@progr", lProgr, "@quant", dQuant)
        Return True
    End Function
#End Region

#Region "Reads of TrattaMp5 and TrattaSl5_*"
    ''' <summary>The article with its per-size data (art_ columns NULL without an ARTICOTC row).</summary>
    Public Overridable Function TrattaMP5_1(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT a.*, t.* FROM ARTICO a LEFT JOIN ARTICOTC t ON t.codditt = a.codditt AND t.art_codart = a.ar_codart " &
               "WHERE a.codditt = @ditta AND a.ar_codart = @codart", "@ditta", strDitta, "@codart", strCodart)
        Return True
    End Function

    Public Overridable Function TrattaMP5_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByRef dtt As DataTable) As Boolean
        Return LeggiLeadTimeFromArtfasi(strDitta, strCodart, nFase, dtt)
    End Function

    ''' <summary>The lead times of an article at a phase (ARTFASI).</summary>
    Public Overridable Function LeggiLeadTimeFromArtfasi(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer,
                                                         ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT af_rrfence, af_fcorrlt FROM ARTFASI WHERE codditt = @ditta AND af_codart = @codart AND af_fase = @fase",
               "@ditta", strDitta, "@codart", strCodart, "@fase", nFase)
        Return True
    End Function

    ''' <summary>The supplier split of an article, in row order.</summary>
    Public Overridable Function TrattaMP5_3(ByVal strDitta As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT caf_conto, caf_percrip FROM RIPFORN WHERE codditt = @ditta AND caf_codart = @codart ORDER BY caf_riga",
               "@ditta", strDitta, "@codart", strCodart)
        Return True
    End Function

    ''' <summary>The task of a job.</summary>
    Public Overridable Function TrattaMP5_SL5_1(ByVal strDitta As String, ByVal lCommeca As Integer, ByVal lTaskId As Integer, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT tsk_tipotask FROM PMTASK WHERE codditt = @ditta AND tsk_commeca = @commeca AND tsk_taskid = @taskid",
               "@ditta", strDitta, "@commeca", lCommeca, "@taskid", lTaskId)
        Return True
    End Function

    ''' <summary>
    ''' The proposals of the run that a new quantity can join: same type, article, phase, delivery date,
    ''' warehouse, job, units and task, the measures with bConsideraMisure, the sub-job with
    ''' bNonRaggSeSubCommDiv, and not split (ol_flragg "S").
    ''' </summary>
    Public Overridable Function TrattaMP5_SL5_2(ByVal strDitta As String, ByVal lInstid As Integer, ByVal strTipork As String, ByVal strCodart As String,
                                                ByVal nFase As Integer, ByVal dtDatcons As Date, ByVal nCodmaga As Integer, ByVal lCommeca As Integer,
                                                ByVal strUnmis As String, ByVal strUMP As String, ByVal lTaskId As Integer, ByVal dMisura1 As Decimal,
                                                ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubcommeca As String,
                                                ByVal bConsideraMisure As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dtt As DataTable) As Boolean
        Dim strSQL As String = "SELECT ol_progr FROM TTORLIST WHERE codditt = @ditta AND instid = @instid AND ol_tipork = @tipork AND ol_codart = @codart " &
                               "AND ol_fase = @fase AND ol_datcons = @datcons AND ol_magaz = @magaz AND ol_commeca = @commeca AND ol_unmis = @unmis " &
                               "AND ol_ump = @ump AND ol_pmtaskid = @taskid AND ol_flragg = 'S'"
        If bConsideraMisure Then strSQL &= " AND ol_misura1 = @mis1 AND ol_misura2 = @mis2 AND ol_misura3 = @mis3"
        If bNonRaggSeSubCommDiv Then strSQL &= " AND ol_subcommeca = @subc"
        Riempi(dtt, strSQL & " ORDER BY ol_progr", "@ditta", strDitta, "@instid", lInstid, "@tipork", strTipork, "@codart", strCodart, "@fase", nFase,
               "@datcons", dtDatcons, "@magaz", nCodmaga, "@commeca", lCommeca, "@unmis", strUnmis, "@ump", strUMP, "@taskid", lTaskId,
               "@mis1", dMisura1, "@mis2", dMisura2, "@mis3", dMisura3, "@subc", strSubcommeca)
        Return True
    End Function

    ''' <summary>The progressive of the last availability row written (column Progr).</summary>
    Public Overridable Function TrattaSL5A_1(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT MAX(ttd_progr) AS Progr FROM ZZDISPSCA WHERE codditt = @ditta", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The subcontract code of a production proposal (from its subcontract or stop phase).</summary>
    Public Overridable Function TrattaSL5B_1(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal lCodlavo As Integer) As Boolean
        EseguiComando("UPDATE TTORLIST SET ol_codlavo = @codlavo WHERE codditt = @ditta AND instid = @instid AND ol_progr = @progr",
                      "@ditta", strDitta, "@instid", lInstid, "@progr", lProgr, "@codlavo", lCodlavo)
        Return True
    End Function

    ''' <summary>The article of a configurable model for a colour (ar_valvar1) and, when given, a size variant (ar_valvar2).</summary>
    Public Overridable Function TrattaSL5C_1(ByVal strDitta As String, ByVal strCodmod As String, ByVal strColore As String, ByRef dtt As DataTable,
                                             ByVal strVariante As String) As Boolean
        Riempi(dtt, "SELECT ar_codart FROM ARTICO WHERE codditt = @ditta AND ar_codmod = @codmod AND ar_valvar1 = @colore " &
               "AND (@variante = '' OR ar_valvar2 = @variante) ORDER BY ar_codart",
               "@ditta", strDitta, "@codmod", strCodmod, "@colore", strColore, "@variante", strVariante)
        Return True
    End Function

    ''' <summary>The low-level code of the run (ZZLLC) of an article, or of its phase when it is managed by phases; no row when not computed.</summary>
    Public Overridable Function TrattaSL5C_2(ByVal strDitta As String, ByVal strCodart As String, ByVal strGesfasi As String, ByVal nFase As Integer,
                                             ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT zln_llcode FROM ZZLLC WHERE codditt = @ditta AND zln_codart = @codart AND zln_fase = @fase AND zln_llcode IS NOT NULL",
               "@ditta", strDitta, "@codart", strCodart, "@fase", IIf(strGesfasi = "S", nFase, 0))
        Return True
    End Function

    ''' <summary>
    ''' Closes a production proposal once its phases and components are written: its order date, and that of
    ''' its availability row, become the start of its first phase. lIIzzass and bTrattaZZAssDisp are passed by
    ''' the caller and not needed here.
    ''' </summary>
    Public Overridable Function TrattaSL5D_1(ByVal strDitta As String, ByVal lProgrOL As Integer, ByVal lProgrDS As Integer, ByVal lIIOrlist As Integer,
                                             ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer, ByVal bTrattaZZAssDisp As Boolean) As Boolean
        Dim o As Object = EseguiScalare("SELECT MIN(za_datini) FROM TTZZATT WHERE codditt = @ditta AND instid = @instid AND za_progr = @progr",
                                        "@ditta", strDitta, "@instid", lIIzzatt, "@progr", lProgrOL)
        If o Is Nothing Then Return True
        EseguiComando("UPDATE TTORLIST SET ol_datord = @data WHERE codditt = @ditta AND instid = @instid AND ol_progr = @progr",
                      "@ditta", strDitta, "@instid", lIIOrlist, "@progr", lProgrOL, "@data", NTSCDate(o))
        EseguiComando("UPDATE ZZDISPSCA SET ttd_datordmax = @data WHERE codditt = @ditta AND ttd_progr = @progr",
                      "@ditta", strDitta, "@progr", lProgrDS, "@data", NTSCDate(o))
        Return True
    End Function
#End Region

#Region "Phases of the proposals"
    ''' <summary>How many times phase nFase is in proposal lProgr (column Totale).</summary>
    Public Overridable Function TrattaFase5_1(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal nFase As Integer,
                                              ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT COUNT(*) AS Totale FROM TTZZATT WHERE codditt = @ditta AND instid = @instid AND za_progr = @progr AND za_fase = @fase",
               "@ditta", strDitta, "@instid", lInstid, "@progr", lProgr, "@fase", nFase)
        Return True
    End Function

    ''' <summary>Adds a quantity and its run time to phase nFase of proposal lProgr.</summary>
    Public Overridable Function TrattaFase5_2(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal nFase As Integer,
                                              ByVal dQuant As Decimal, ByVal dTempese As Decimal) As Boolean
        EseguiComando("UPDATE TTZZATT SET za_quant = COALESCE(za_quant, 0) + @quant, za_tempese = COALESCE(za_tempese, 0) + @tempese " &
                      "WHERE codditt = @ditta AND instid = @instid AND za_progr = @progr AND za_fase = @fase",
                      "@ditta", strDitta, "@instid", lInstid, "@progr", lProgr, "@fase", nFase, "@quant", dQuant, "@tempese", dTempese)
        Return True
    End Function

    ''' <summary>The decimals of the amounts of a currency (0: the company's), 2 when the currency has none recorded.</summary>
    Public Overridable Function TrovaNdec(ByVal nCodvalu As Integer) As Integer
        Dim o As Object = EseguiScalare("SELECT tb_decimp FROM TABVALU WHERE codditt = @ditta AND tb_codvalu = @codvalu",
                                        "@ditta", oApp.Ditta, "@codvalu", nCodvalu)
        If o Is Nothing Then Return 2
        Return NTSCInt(o)
    End Function
#End Region
End Class
