''' <summary>
''' The writers of the work tables that several steps share: availability (ZZDISPSCA), assignment
''' (ZZASSDISP), secondary and primary requirements (ZZFABSEC, ZZFABPRI), proposals of the run
''' (TTORLIST, TTORLISTTC), their phases and resources (TTZZATT, TTZZASS) and the article list
''' (TTSTLOCS). Each insert takes the columns in the order of its arguments.
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>
    ''' One row of strTabella: strColonne (comma separated, codditt first) take aValori in order; strColProgr,
    ''' when given, gets the company's next progressive.
    ''' </summary>
    Protected Function InserisciRiga(ByVal strTabella As String, ByVal strColProgr As String, ByVal strColonne As String,
                                     ByVal ParamArray aValori() As Object) As Boolean
        ' The column list is split on commas here, and the joined text is what goes into the
        ' INSERT, so each name must be written exactly as the table has it. Every entry in the
        ' list lines up with one value of aValori by position.
        Dim aCol() As String = strColonne.Split(","c)
        ' aParam holds name/value pairs laid out flat, in the same form the other calls in these
        ' files pass to EseguiComando. For three values its six slots read "@p0", v0, "@p1", v1,
        ' "@p2", v2.
        Dim aParam(aValori.Length * 2 - 1) As Object
        Dim strNomi As String = ""
        For i As Integer = 0 To aValori.Length - 1
            ' The parameter names are positional, so @p0 is always the first value. The
            ' progressive subquery below filters on @p0, which is why callers must put the company
            ' code first.
            aParam(i * 2) = "@p" & i
            aParam(i * 2 + 1) = aValori(i)
            ' strNomi becomes the VALUES list, for example "@p0, @p1, @p2". IIf returns Object, so
            ' ToString turns the separator back into text before it is joined.
            strNomi &= IIf(i = 0, "", ", ").ToString & "@p" & i
        Next
        ' An empty strColProgr means the table gets no computed progressive. The caller then
        ' supplies every key column itself, as the TTORLIST, TTORLISTTC, TTZZATT, TTZZASS and
        ' TTSTLOCS writers do.
        If strColProgr <> "" Then
            strColonne &= ", " & strColProgr
            ' The progressive is worked out inside the same INSERT: the highest value of that
            ' column among the company's rows, plus one. With rows 1, 2 and 5 present the new row
            ' gets 6, and a company with no rows gets 1 through COALESCE. Gaps are never refilled.
            ' The column is added last on both sides, so the two lists stay aligned.
            strNomi &= ", (SELECT COALESCE(MAX(" & strColProgr & "), 0) + 1 FROM " & strTabella & " WHERE codditt = @p0)"
        End If
        ' The statement is built from strTabella, strColonne and the generated names. Only the
        ' values travel as parameters, which means table and column names must come from code and
        ' not from input.
        EseguiComando("INSERT INTO " & strTabella & " (" & strColonne & ") VALUES (" & strNomi & ")", aParam)
        ' The result is True whatever the command did. Callers cannot tell from it whether a row
        ' was written.
        Return True
    End Function

    ''' <summary>One movement of the time-phased availability (ttd_progr is the next progressive). strDatOrdMax: a date as text, "" for none.</summary>
    Public Overridable Function InsertZZDispSca(ByVal strDitta As String, ByVal lInstid As Integer, ByVal strCodart As String, ByVal nCodmaga As Integer,
                                                ByVal dtDatcons As Date, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal lProgrol As Integer, ByVal lProgrLP As Integer,
                                                ByVal lProgrPV As Integer, ByVal lLotto As Integer, ByVal lCommeca As Integer, ByVal strUnmis As String,
                                                ByVal strUMP As String, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal strSubcommeca As String,
                                                ByVal lCodclie As Integer, ByVal lProgrFS As Integer, ByVal lProgrFS2 As Integer, ByVal strTipo As String,
                                                ByVal strDescr As String, ByVal strNote As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal,
                                                ByVal dMisura3 As Decimal, ByVal strDatOrdMax As String, ByVal lCommecaOrd As Integer, ByVal lRiserva As Integer,
                                                ByVal lConto As Integer, ByVal lTaskId As Integer, ByVal nFaseterz As Integer, ByVal strTctaglia As String,
                                                ByVal nTcindtagl As Integer) As Boolean
        ' There are 37 values, one for each listed column, with ttd_progr added by InserisciRiga.
        ' IIf evaluates both of its branches, so NTSCDate is called on strDatOrdMax even when it
        ' is empty; in that case Nothing is passed as the value of ttd_datordmax instead of the
        ' date.
        Return InserisciRiga("ZZDISPSCA", "ttd_progr", "codditt,instid,ttd_codart,ttd_codmaga,ttd_datcons,ttd_tipork,ttd_anno,ttd_serie,ttd_numord," &
                             "ttd_riga,ttd_progrol,ttd_progrlp,ttd_progrpv,ttd_lotto,ttd_commeca,ttd_unmis,ttd_ump,ttd_colli,ttd_quant,ttd_subcommeca," &
                             "ttd_codclie,ttd_progrfs,ttd_progrfs2,ttd_tipo,ttd_descr,ttd_note,ttd_misura1,ttd_misura2,ttd_misura3,ttd_datordmax," &
                             "ttd_commecaord,ttd_riserva,ttd_conto,ttd_taskid,ttd_faseterz,ttd_tctaglia,ttd_tcindtagl",
                             strDitta, lInstid, strCodart, nCodmaga, dtDatcons, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrol, lProgrLP,
                             lProgrPV, lLotto, lCommeca, strUnmis, strUMP, dColli, dQuant, strSubcommeca, lCodclie, lProgrFS, lProgrFS2, strTipo,
                             strDescr, strNote, dMisura1, dMisura2, dMisura3, IIf(strDatOrdMax = "", Nothing, NTSCDate(strDatOrdMax)),
                             lCommecaOrd, lRiserva, lConto, lTaskId, nFaseterz, strTctaglia, nTcindtagl)
    End Function

    ''' <summary>The availability rows of the types in strTipi (an SQL list such as "('H','J')") for proposal lProgrol and size nTcindtagl.</summary>
    Public Overridable Function LeggiProgrZZDispsca(ByVal strDitta As String, ByVal strTipi As String, ByVal lProgrol As Integer, ByVal nTcindtagl As Integer,
                                                    ByRef dtt As DataTable) As Boolean
        ' strTipi is pasted into the SQL as it is, so the caller must pass a full bracketed list.
        ' The query has no instid filter and matches rows of the company whatever their instance.
        ' ttd_progr grows with each insert for the company, so the order is the order in which the
        ' rows were written.
        Riempi(dtt, "SELECT ttd_progr FROM ZZDISPSCA WHERE codditt = @ditta AND ttd_tipo IN " & strTipi & " AND ttd_progrol = @progrol " &
               "AND ttd_tcindtagl = @indtagl ORDER BY ttd_progr", "@ditta", strDitta, "@progrol", lProgrol, "@indtagl", nTcindtagl)
        ' True is returned even when no row matches. An empty dtt is the only sign of that.
        Return True
    End Function

    ''' <summary>
    ''' Adds dColli and dQuant to the row with company progressive lProgr, which is the ttd_progr
    ''' that InsertZZDispSca gave it and that LeggiProgrZZDispsca returns. Negative amounts
    ''' subtract.
    ''' </summary>
    Public Overridable Function AddQuantZZDispSca(ByVal strDitta As String, ByVal lProgr As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal) As Boolean
        ' COALESCE treats a NULL quantity as 0. So a row with ttd_quant 10 and dQuant 4 ends at
        ' 14, and a row with NULL ends at 4. When no row has that progressive nothing changes, and
        ' True is still returned.
        EseguiComando("UPDATE ZZDISPSCA SET ttd_colli = COALESCE(ttd_colli, 0) + @colli, ttd_quant = COALESCE(ttd_quant, 0) + @quant " &
                      "WHERE codditt = @ditta AND ttd_progr = @progr", "@ditta", strDitta, "@progr", lProgr, "@colli", dColli, "@quant", dQuant)
        Return True
    End Function

    ''' <summary>
    ''' One row of the assignment table (tta_progr is the next progressive): nTipoRiga 3 a requirement waiting
    ''' for availability, 0 an availability not yet assigned, 1 an assignment of availability to a requirement.
    ''' </summary>
    Public Overridable Function InsertZZAssDisp(ByVal strDitta As String, ByVal lInstid As Integer, ByVal strCodart As String, ByVal nCodmaga As Integer,
                                                ByVal lCommeca As Integer, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal strFaTipork As String,
                                                ByVal nFaAnno As Integer, ByVal strFaSerie As String, ByVal lFaNumord As Integer, ByVal lFaRiga As Integer,
                                                ByVal lFaProgrLP As Integer, ByVal lFaProgrPV As Integer, ByVal lFaProgrOL As Integer,
                                                ByVal lFaTProgrOL As Integer, ByVal dtFaDatcons As Date, ByVal strDsTipork As String, ByVal nDsAnno As Integer,
                                                ByVal strDsSerie As String, ByVal lDsNumord As Integer, ByVal lDsRiga As Integer, ByVal lDsProgrOL As Integer,
                                                ByVal lDsTProgrOL As Integer, ByVal dtDsDatcons As Date, ByVal lFaTaskid As Integer, ByVal strFlag1 As String,
                                                ByVal strFlag2 As String, ByVal lCommecaOrd As Integer, ByVal nTipoRiga As Integer, ByVal strFaImpl As String,
                                                ByVal strTctaglia As String, ByVal nTcindtagl As Integer) As Boolean
        ' Values and columns pair by position, 33 each, and tta_progr is appended by
        ' InserisciRiga. The tta_fa columns are the side that the suggestion queries treat as
        ' demand; an empty tta_fadatcons marks a row with no demand. The tta_ds columns are the
        ' supply document or proposal.
        Return InserisciRiga("ZZASSDISP", "tta_progr", "codditt,instid,tta_codart,tta_codmaga,tta_commeca,tta_fase,tta_quant,tta_fatipork,tta_faanno," &
                             "tta_faserie,tta_fanumord,tta_fariga,tta_faprogrlp,tta_faprogrpv,tta_faprogrol,tta_fatprogrol,tta_fadatcons,tta_dstipork," &
                             "tta_dsanno,tta_dsserie,tta_dsnumord,tta_dsriga,tta_dsprogrol,tta_dstprogrol,tta_dsdatcons,tta_fataskid,tta_flag1," &
                             "tta_flag2,tta_commecaord,tta_tiporiga,tta_faimpl,tta_tctaglia,tta_tcindtagl",
                             strDitta, lInstid, strCodart, nCodmaga, lCommeca, nFase, dQuant, strFaTipork, nFaAnno, strFaSerie, lFaNumord, lFaRiga,
                             lFaProgrLP, lFaProgrPV, lFaProgrOL, lFaTProgrOL, dtFaDatcons, strDsTipork, nDsAnno, strDsSerie, lDsNumord, lDsRiga,
                             lDsProgrOL, lDsTProgrOL, dtDsDatcons, lFaTaskid, strFlag1, strFlag2, lCommecaOrd, nTipoRiga, strFaImpl, strTctaglia,
                             nTcindtagl)
    End Function

    ''' <summary>One proposal of the run, line lProgr of instance lInstid.</summary>
    Public Overridable Function InsertTTOrlist(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal strTipork As String,
                                               ByVal lConto As Integer, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nMagaz2 As Integer,
                                               ByVal nMagimp As Integer, ByVal dtDatcons As Date, ByVal dtDatord As Date, ByVal strUnmis As String,
                                               ByVal strUMP As String, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal lCommeca As Integer,
                                               ByVal strSubcommeca As String, ByVal lCodclie As Integer, ByVal lProgrFS As Integer, ByVal lProgrPad As Integer,
                                               ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal nFase As Integer,
                                               ByVal lTaskId As Integer, ByVal strFlRagg As String, ByVal strNote As String, ByVal strTctaglia As String,
                                               ByVal nTcindtagl As Integer) As Boolean
        ' No progressive column is computed here. The caller's lProgr goes into ol_progr, so
        ' keeping ol_progr unique within codditt and instid is up to the caller. lTaskId is stored
        ' in ol_pmtaskid, not in a column named after it.
        Return InserisciRiga("TTORLIST", "", "codditt,instid,ol_progr,ol_tipork,ol_conto,ol_codart,ol_magaz,ol_magaz2,ol_magimp,ol_datcons,ol_datord," &
                             "ol_unmis,ol_ump,ol_colli,ol_quant,ol_commeca,ol_subcommeca,ol_codclie,ol_progrfs,ol_progrpad,ol_misura1,ol_misura2," &
                             "ol_misura3,ol_fase,ol_pmtaskid,ol_flragg,ol_note,ol_tctaglia,ol_tcindtagl",
                             strDitta, lInstid, lProgr, strTipork, lConto, strCodart, nMagaz, nMagaz2, nMagimp, dtDatcons, dtDatord, strUnmis, strUMP,
                             dColli, dQuant, lCommeca, strSubcommeca, lCodclie, lProgrFS, lProgrPad, dMisura1, dMisura2, dMisura3, nFase, lTaskId,
                             strFlRagg, strNote, strTctaglia, nTcindtagl)
    End Function

    ''' <summary>
    ''' Adds to the colli and quantity of the proposal identified by company, instance and ol_progr.
    ''' Because of the instance in the key, the same lProgr in another run is untouched. True is
    ''' returned even when no proposal matches.
    ''' </summary>
    Public Overridable Function AddQuantTTOrlist(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal dColli As Decimal,
                                                 ByVal dQuant As Decimal) As Boolean
        ' COALESCE treats a NULL quantity as 0. For example, ol_quant 20 plus dQuant -5 gives 15.
        EseguiComando("UPDATE TTORLIST SET ol_colli = COALESCE(ol_colli, 0) + @colli, ol_quant = COALESCE(ol_quant, 0) + @quant " &
                      "WHERE codditt = @ditta AND instid = @instid AND ol_progr = @progr",
                      "@ditta", strDitta, "@instid", lInstid, "@progr", lProgr, "@colli", dColli, "@quant", dQuant)
        Return True
    End Function

    ''' <summary>The quantity of size nTcindtagl of proposal lProgr.</summary>
    Public Overridable Function InsertTTOrlistTC(ByVal nTcindtagl As Integer, ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer,
                                                 ByVal dQuant As Decimal) As Boolean
        ' nTcindtagl is the first argument of this method, but it is passed fourth so that it
        ' lands in ol_tcindtagl, after ol_progr in the column list.
        Return InserisciRiga("TTORLISTTC", "", "codditt,instid,ol_progr,ol_tcindtagl,ol_quant", strDitta, lInstid, lProgr, nTcindtagl, dQuant)
    End Function

    ''' <summary>Adds to the quantity of size nTcindtagl of proposal lProgr (the row is made when missing); size 0 has none.</summary>
    Public Overridable Function AddQuantTTOrlistTC(ByVal nTcindtagl As Integer, ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer,
                                                   ByVal dQuant As Decimal) As Boolean
        ' Size index 0 writes no per-size row at all and reports success. Only proposals with a
        ' real size index get rows in TTORLISTTC.
        If nTcindtagl = 0 Then Return True
        ' The result of EseguiComando is compared with 0, that is, it is read as the number of
        ' rows updated. Zero means this proposal has no row yet for this size.
        If EseguiComando("UPDATE TTORLISTTC SET ol_quant = COALESCE(ol_quant, 0) + @quant WHERE codditt = @ditta AND instid = @instid " &
                         "AND ol_progr = @progr AND ol_tcindtagl = @indtagl", "@ditta", strDitta, "@instid", lInstid, "@progr", lProgr,
                         "@indtagl", nTcindtagl, "@quant", dQuant) = 0 Then
            ' The first amount for a size creates the row with that amount as its starting
            ' quantity. For example, adding 5 and then 3 gives one row holding 8: an insert of 5,
            ' then an update that adds 3.
            Return InsertTTOrlistTC(nTcindtagl, strDitta, lInstid, lProgr, dQuant)
        End If
        ' Reached when the update found the existing size row and added to it.
        Return True
    End Function

    ''' <summary>One secondary requirement (ttn_progr is the next progressive).</summary>
    Public Overridable Function InsertZZFabSec(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal dtDatcons As Date,
                                               ByVal strAlfa As String, ByVal dtDatord As Date, ByVal strUnmis As String, ByVal strUMP As String,
                                               ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal lCommeca As Integer, ByVal strSubcommeca As String,
                                               ByVal dtDatval As Date, ByVal lCodclie As Integer, ByVal nMagimp As Integer, ByVal strTipofab As String,
                                               ByVal lProgrFS As Integer, ByVal lRiserva1 As Integer, ByVal lRiserva2 As Integer, ByVal dMisura1 As Decimal,
                                               ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal nFascialiv As Integer, ByVal lCommecaOrd As Integer,
                                               ByVal strSubcommeOrd As String, ByVal strCodpadre As String, ByVal strCodpadref As String,
                                               ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer,
                                               ByVal lRiga As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal nCodmagaPadr As Integer,
                                               ByVal nUltmaga As Integer, ByVal nUltmagaPadr As Integer, ByVal strProven As String, ByVal nLiv As Integer,
                                               ByVal strGesvarRoot As String, ByVal strGesvarPadr As String, ByVal strTipoRoot As String,
                                               ByVal strTipoPadr As String, ByVal strInterrAlb As String, ByVal lRigaProgr As Integer, ByVal lProgrFB As Integer,
                                               ByVal lFase2 As Integer, ByVal dtOrdMax As Date, ByVal dtOrdMax2 As Date, ByVal lRiserva3 As Integer,
                                               ByVal lProgrOL As Integer, ByVal nMagRoot As Integer, ByVal nMagNorm As Integer, ByVal lFase1 As Integer,
                                               ByVal lTaskId As Integer, ByVal nFaseterz As Integer, ByVal strTctaglia As String, ByVal nTcindtagl As Integer,
                                               ByVal strTctagliaP As String, ByVal nTcindtaglP As Integer, ByVal strTctagliaPF As String,
                                               ByVal nTcindtaglPF As Integer) As Boolean
        ' ZZFABSEC has no instid column here, so a secondary requirement belongs to the company
        ' and not to one run. ttn_progr comes from the company's highest value plus one. Values
        ' pair with columns by position, so a new column needs its value at the same place in both
        ' lists.
        Return InserisciRiga("ZZFABSEC", "ttn_progr", "codditt,ttn_codart,ttn_codmaga,ttn_datcons,ttn_alfa,ttn_datord,ttn_unmis,ttn_ump,ttn_colli," &
                             "ttn_quant,ttn_commeca,ttn_subcommeca,ttn_datval,ttn_codclie,ttn_magimp,ttn_tipofab,ttn_progrfs,ttn_riserva1,ttn_riserva2," &
                             "ttn_misura1,ttn_misura2,ttn_misura3,ttn_fascialiv,ttn_commecaord,ttn_subcommeord,ttn_codpadre,ttn_codpadref,ttn_tipork," &
                             "ttn_anno,ttn_serie,ttn_numord,ttn_riga,ttn_progrlp,ttn_progrpv,ttn_codmagapadr,ttn_ultmaga,ttn_ultmagapadr,ttn_proven," &
                             "ttn_liv,ttn_gesvarroot,ttn_gesvarpadr,ttn_tiporoot,ttn_tipopadr,ttn_interralb,ttn_rigaprogr,ttn_progrfb,ttn_fase2," &
                             "ttn_ordmax,ttn_ordmax2,ttn_riserva3,ttn_progrol,ttn_magroot,ttn_magnorm,ttn_fase1,ttn_taskid,ttn_faseterz,ttn_tctaglia," &
                             "ttn_tcindtagl,ttn_tctagliap,ttn_tcindtaglp,ttn_tctagliapf,ttn_tcindtaglpf",
                             strDitta, strCodart, nCodmaga, dtDatcons, strAlfa, dtDatord, strUnmis, strUMP, dColli, dQuant, lCommeca, strSubcommeca,
                             dtDatval, lCodclie, nMagimp, strTipofab, lProgrFS, lRiserva1, lRiserva2, dMisura1, dMisura2, dMisura3, nFascialiv,
                             lCommecaOrd, strSubcommeOrd, strCodpadre, strCodpadref, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV,
                             nCodmagaPadr, nUltmaga, nUltmagaPadr, strProven, nLiv, strGesvarRoot, strGesvarPadr, strTipoRoot, strTipoPadr,
                             strInterrAlb, lRigaProgr, lProgrFB, lFase2, dtOrdMax, dtOrdMax2, lRiserva3, lProgrOL, nMagRoot, nMagNorm, lFase1,
                             lTaskId, nFaseterz, strTctaglia, nTcindtagl, strTctagliaP, nTcindtaglP, strTctagliaPF, nTcindtaglPF)
    End Function

    ''' <summary>
    ''' One primary requirement (ttp_progr is the next progressive). The validity date is also the order date
    ''' and the job also the order job, as for the requirements copied from the independent demand.
    ''' </summary>
    Public Overridable Function InsertZZFabPri(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer, ByVal dtDatcons As Date,
                                               ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer,
                                               ByVal lRiga As Integer, ByVal lProgrLP As Integer, ByVal lProgrPV As Integer, ByVal strUnmis As String,
                                               ByVal strUMP As String, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal lCommeca As Integer,
                                               ByVal strSubcommeca As String, ByVal lLotto As Integer, ByVal lCodclie As Integer, ByVal dtDatval As Date,
                                               ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal lRiga2 As Integer) As Boolean
        ' dtDatval and lCommeca each appear twice in the value list, the second time to fill the
        ' last two columns. The value list is therefore two longer than the argument list, and
        ' both lists must grow together when a column is added.
        Return InserisciRiga("ZZFABPRI", "ttp_progr", "codditt,ttp_codart,ttp_codmaga,ttp_datcons,ttp_tipork,ttp_anno,ttp_serie,ttp_numord,ttp_riga," &
                             "ttp_progrlp,ttp_progrpv,ttp_unmis,ttp_ump,ttp_colli,ttp_quant,ttp_commeca,ttp_subcommeca,ttp_lotto,ttp_codclie,ttp_datval," &
                             "ttp_misura1,ttp_misura2,ttp_misura3,ttp_riga2,ttp_datord,ttp_commecaord",
                             strDitta, strCodart, nCodmaga, dtDatcons, strTipork, nAnno, strSerie, lNumord, lRiga, lProgrLP, lProgrPV, strUnmis, strUMP,
                             dColli, dQuant, lCommeca, strSubcommeca, lLotto, lCodclie, dtDatval, dMisura1, dMisura2, dMisura3, lRiga2, dtDatval, lCommeca)
    End Function

    ''' <summary>One phase of proposal lProgr.</summary>
    Public Overridable Function InsertTTZZAtt(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal nFase As Integer,
                                              ByVal strCoddb As String, ByVal lCodlavo As Integer, ByVal lRiserva As Integer, ByVal dTempatt As Decimal,
                                              ByVal dTempese As Decimal, ByVal dtDatini As Date, ByVal lProgrSucc As Integer, ByVal lFaseSucc As Integer,
                                              ByVal strRelazsuc As String, ByVal dQuant As Decimal, ByVal lProgrolSucc As Integer, ByVal dtDatfin As Date,
                                              ByVal strTerzista As String, ByVal nAnnoSucc As Integer, ByVal strSerieSucc As String, ByVal lNumordSucc As Integer,
                                              ByVal lRigaSucc As Integer, ByVal strNote As String) As Boolean
        ' Phases are keyed by the caller's lProgr and nFase within the instance; no progressive is
        ' computed. The Succ arguments link a phase to a following phase, proposal or order line,
        ' and are stored exactly as passed.
        Return InserisciRiga("TTZZATT", "", "codditt,instid,za_progr,za_fase,za_coddb,za_codlavo,za_riserva,za_tempatt,za_tempese,za_datini," &
                             "za_progrsucc,za_fasesucc,za_relazsuc,za_quant,za_progrolsucc,za_datfin,za_terzista,za_annosucc,za_seriesucc," &
                             "za_numordsucc,za_rigasucc,za_note",
                             strDitta, lInstid, lProgr, nFase, strCoddb, lCodlavo, lRiserva, dTempatt, dTempese, dtDatini, lProgrSucc, lFaseSucc,
                             strRelazsuc, dQuant, lProgrolSucc, dtDatfin, strTerzista, nAnnoSucc, strSerieSucc, lNumordSucc, lRigaSucc, strNote)
    End Function

    ''' <summary>The work centre and costs of phase nFase of proposal lProgr; the hourly rates stay 0 for stops and subcontract phases.</summary>
    Public Overridable Function InsertTTZZAss(ByVal strDitta As String, ByVal lInstid As Integer, ByVal lProgr As Integer, ByVal nFase As Integer,
                                              ByVal nCodcent As Integer, ByVal dValCont As Decimal, ByVal dValPaga As Decimal, ByVal nCcodcontr As Integer,
                                              ByVal nConcova As Integer, ByVal nCcodcena As Integer, Optional ByVal dCmacora As Decimal = 0,
                                              Optional ByVal dPagaora As Decimal = 0, Optional ByVal dPagaoratt As Decimal = 0,
                                              Optional ByVal dCmacoratt As Decimal = 0) As Boolean
        ' The four optional rates fill the last four columns in this order: cmacora, pagaora,
        ' pagaoratt, cmacoratt. The attrezzaggio pair therefore runs in the reverse order of the
        ' first pair, so a positional call must follow the argument order and not guess it from
        ' the column pairs.
        Return InserisciRiga("TTZZASS", "", "codditt,instid,zs_progr,zs_fase,zs_codcent,zs_valcont,zs_valpaga,zs_ccodcontr,zs_concova,zs_ccodcena," &
                             "zs_cmacora,zs_pagaora,zs_pagaoratt,zs_cmacoratt",
                             strDitta, lInstid, lProgr, nFase, nCodcent, dValCont, dValPaga, nCcodcontr, nConcova, nCcodcena, dCmacora, dPagaora,
                             dPagaoratt, dCmacoratt)
    End Function

    ''' <summary>An article of the run's list with its low-level code at phase nFase.</summary>
    Public Overridable Function InsertTTStlocs(ByVal strDitta As String, ByVal lInstid As Integer, ByVal strCodart As String, ByVal nLlcode As Integer,
                                               ByVal nFase As Integer) As Boolean
        ' These rows are what the suggestion step's article filter reads: it selects tl_codart for
        ' the company and instance. An article written here for the instance therefore falls
        ' inside that filter.
        Return InserisciRiga("TTSTLOCS", "", "codditt,instid,tl_codart,tl_llcode,tl_fase", strDitta, lInstid, strCodart, nLlcode, nFase)
    End Function
End Class
