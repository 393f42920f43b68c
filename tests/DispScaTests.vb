''' <summary>Step 3 (time-phased availability), the deletion of generated proposals, the master-table readers, the reorder policy rows.</summary>
Public Class DispScaTests

    ''' <summary>
    ''' Inserts a PROVA article whose description repeats its code, with unit PZ, type 'M', zero
    ''' grouping days and the grouping period given.
    ''' </summary>
    Private Shared Sub Articolo(a As Ambiente, strCodart As String, Optional strPerragg As String = Nothing)
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_tipoart, ar_perragg, ar_ggragg) VALUES ('PROVA', @art, @art, 'PZ', 'M', @per, 0)",
              "@art", strCodart, "@per", strPerragg)
    End Sub

    Private Shared Sub Ordine(a As Ambiente, strTipork As String, nNumord As Integer, strCodart As String, nMaga As Integer,
                              strDatcons As String, dQuant As Decimal, Optional strFlconf As String = "S", Optional nCommeca As Integer = 0)
        a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord, ot_conto, ot_flconf) VALUES ('PROVA', @tk, 2026, ' ', @num, 55, @conf)",
              "@tk", strTipork, "@num", nNumord, "@conf", strFlconf)
        a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_fase, or_commeca, " &
              "or_datcons, or_ump, or_quant, or_quaeva, or_quapre) VALUES ('PROVA', @tk, 2026, ' ', @num, 1, @art, @maga, 0, @comm, @dat, 'PZ', @q, 0, 0)",
              "@tk", strTipork, "@num", nNumord, "@art", strCodart, "@maga", nMaga, "@comm", nCommeca, "@dat", strDatcons, "@q", dQuant)
    End Sub

    ''' <summary>
    ''' Sets processing date 2 March 2026 both as short-date text and as a Date so the two agree,
    ''' plus the option flags every test here starts from.
    ''' </summary>
    Private Shared Sub Opzioni(a As Ambiente)
        a.oEnt.strDatelab = (#3/2/2026#).ToShortDateString()
        a.oEnt.dtDataElab = #3/2/2026#
        a.oEnt.nchkConsidera(1) = 1
        a.oEnt.nchkConsidera(3) = 1
        a.oEnt.nchkOrdmp(0) = 1
    End Sub

    ''' <summary>
    ''' Sorted by type, article and warehouse so the expected rows can be addressed by position.
    ''' </summary>
    Private Shared Function Righe(a As Ambiente) As DataTable
        Return a.Tab("SELECT ttd_tipo, ttd_codart, ttd_codmaga, ttd_datcons, ttd_quant, ttd_tipork, ttd_numord, ttd_commeca, ttd_commecaord FROM ZZDISPSCA ORDER BY ttd_tipo, ttd_codart, ttd_codmaga")
    End Function

    ''' <summary>
    ''' Stock of 10 in warehouse 1 and a confirmed supplier order of 5 due 20 March give two rows.
    ''' Type A, the stock, is dated on the processing date. Type B, the order, is dated on its
    ''' delivery and keeps its kind and number. With bTrattaZZAssDisp set, both also appear in
    ''' ZZASSDISP as positive tiporiga 0 rows.
    ''' </summary>
    <Fact>
    Public Sub CreaDispSca8_ScortaEOrdineAFornitore()
        Using a As New Ambiente
            Articolo(a, "A")
            a.Sql("INSERT INTO ESISTENZE VALUES ('PROVA', 'A', 1, 0, 0, 10, 0)")
            Ordine(a, "O", 7, "A", 1, "2026-03-20", 5)
            Opzioni(a)
            a.oEnt.bTrattaZZAssDisp = True
            Assert.True(a.oEnt.CreaDispSca8(), a.Testi())
            Dim dtt = Righe(a)
            Assert.Equal(2, dtt.Rows.Count)
            Assert.Equal("A", CStr(dtt.Rows(0)!ttd_tipo))
            Assert.Equal(#3/2/2026#, dtt.Rows(0)!ttd_datcons)
            Assert.Equal(10D, dtt.Rows(0)!ttd_quant)
            Assert.Equal("B", CStr(dtt.Rows(1)!ttd_tipo))
            Assert.Equal(#3/20/2026#, dtt.Rows(1)!ttd_datcons)
            Assert.Equal(5D, dtt.Rows(1)!ttd_quant)
            Assert.Equal("O", CStr(dtt.Rows(1)!ttd_tipork))
            Assert.Equal(7, dtt.Rows(1)!ttd_numord)
            Assert.Equal(2, a.Tab("SELECT * FROM ZZASSDISP WHERE tta_tiporiga = 0 AND tta_quant > 0").Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Warehouse 2 is flagged tb_escmrp 'S', so its stock of 4 must be absent. Of five orders only
    ''' 7 and 11 remain, so three rows are expected.
    ''' </summary>
    <Fact>
    Public Sub CreaDispSca8_LasciaFuoriCioCheLeOpzioniEscludono()
        Using a As New Ambiente
            Articolo(a, "A")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_escmrp) VALUES ('PROVA', 1, 'N'), ('PROVA', 2, 'S')")
            a.Sql("INSERT INTO ESISTENZE VALUES ('PROVA', 'A', 1, 0, 0, 10, 0), ('PROVA', 'A', 2, 0, 0, 4, 0)")
            Ordine(a, "O", 7, "A", 1, "2026-03-20", 5)
            Ordine(a, "O", 8, "A", 1, "2026-03-21", 6, "N")      ' not confirmed
            Ordine(a, "$", 9, "A", 1, "2026-03-22", 7)           ' open orders off
            Ordine(a, "H", 10, "A", 1, "2026-03-23", 8)          ' production orders on, filtered
            Ordine(a, "H", 11, "A", 1, "2026-03-24", 9)
            Opzioni(a)
            ' These flags with bOPSel take in 'H' orders, and strSQLWHEREOP acts as an extra
            ' condition dropping order 10.
            a.oEnt.nchkConsidera(2) = 1
            a.oEnt.nchkOrdslpf(0) = 1
            a.oEnt.bOPSel = True
            a.oEnt.strSQLWHEREOP = "AND or_numord <> 10"
            Assert.True(a.oEnt.CreaDispSca8(), a.Testi())
            Dim dtt = Righe(a)
            Assert.Equal(3, dtt.Rows.Count)
            Assert.Equal("A|1|10", $"{dtt.Rows(0)!ttd_tipo}|{dtt.Rows(0)!ttd_codmaga}|{dtt.Rows(0)!ttd_quant}")
            Assert.Equal("B|7", $"{dtt.Rows(1)!ttd_tipo}|{dtt.Rows(1)!ttd_numord}")
            Assert.Equal("C|11", $"{dtt.Rows(2)!ttd_tipo}|{dtt.Rows(2)!ttd_numord}")
        End Using
    End Sub

    ''' <summary>
    ''' Both articles group by month on the article, but B's ARTMAGA row says 'S' for warehouse 1
    ''' and must win. So the same 20 March delivery goes to 1 March for A, the first of the month,
    ''' and to 16 March for B, that week's Monday.
    ''' </summary>
    <Fact>
    Public Sub CreaDispSca8_RaggruppamentoSpostaLeDate()
        Using a As New Ambiente
            Articolo(a, "A", "M")
            Articolo(a, "B", "M")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_perragg) VALUES ('PROVA', 'B', 1, 0, 'S')")
            Ordine(a, "O", 7, "A", 1, "2026-03-20", 5)
            Ordine(a, "O", 8, "B", 1, "2026-03-20", 5)
            Opzioni(a)
            a.oEnt.bRaggArtico = True
            Assert.True(a.oEnt.CreaDispSca8(), a.Testi())
            Dim dtt = Righe(a)
            Assert.Equal(#3/1/2026#, dtt.Rows(0)!ttd_datcons)     ' article period: month
            Assert.Equal(#3/16/2026#, dtt.Rows(1)!ttd_datcons)    ' article-warehouse period: week
        End Using
    End Sub

    ''' <summary>
    ''' An order of warehouse 3 due 10 February, before the availability date 5 March, must move to
    ''' 5 March. Warehouse 3 carries tb_magass 1, so the row lands in warehouse 1, and the order's
    ''' job 9 survives only in ttd_commecaord.
    ''' </summary>
    <Fact>
    Public Sub CreaDispSca8_ScadutiMagazziniAssimilatiECommessa()
        Using a As New Ambiente
            Articolo(a, "A")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_magass) VALUES ('PROVA', 3, 1)")
            Ordine(a, "O", 7, "A", 3, "2026-02-10", 5, nCommeca:=9)
            Opzioni(a)
            a.oEnt.strDatadisp = (#3/5/2026#).ToShortDateString()
            a.oEnt.nchkConsMagAss = 1
            a.oEnt.bConsMagAss = True
            Assert.True(a.oEnt.CreaDispSca8(), a.Testi())
            Dim r = Righe(a).Rows(0)
            Assert.Equal(#3/5/2026#, r!ttd_datcons)
            Assert.Equal(1, r!ttd_codmaga)
            Assert.Equal(0, r!ttd_commeca)          ' not a job-managed article
            Assert.Equal(9, r!ttd_commecaord)
        End Using
    End Sub

    ''' <summary>
    ''' A filter naming a nonexistent column makes the step return False. The error naming the
    ''' column goes out as an event, and FileLog must contain "5 di 19".
    ''' </summary>
    <Fact>
    Public Sub CreaDispSca8_FiltroErratoFermaIlPasso()
        Using a As New Ambiente
            Articolo(a, "A")
            Opzioni(a)
            a.oEnt.nchkConsidera(2) = 1
            a.oEnt.nchkOrdslpf(0) = 1
            a.oEnt.bOPSel = True
            a.oEnt.strSQLWHEREOP = "AND nessuna_colonna = 1"
            Assert.False(a.oEnt.CreaDispSca8())
            Assert.Contains("nessuna_colonna", a.Testi())
            Assert.Contains("5 di 19", File.ReadAllText(a.oEnt.FileLog))
        End Using
    End Sub

    ''' <summary>
    ''' With the OP and OF flags on, the unconfirmed PROVA proposals of types H, Y and O with
    ''' ol_codstab 0 (1, 2 and 3) must go. Type X, the confirmed 5, the ol_codstab 2 row and ALTRA's
    ''' 7 stay, and ORDLISTATT loses only proposal 1's row.
    ''' </summary>
    <Fact>
    Public Sub CancellaOrdlist_SoloITipiSceltiGeneratiDelloStabilimento()
        Using a As New Ambiente
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_flconf, ol_codstab) VALUES " &
                  "('PROVA', 1, 'H', 'N', 0), ('PROVA', 2, 'Y', 'N', 0), ('PROVA', 3, 'O', 'N', 0), ('PROVA', 4, 'X', 'N', 0), " &
                  "('PROVA', 5, 'O', 'S', 0), ('PROVA', 6, 'H', 'N', 2), ('ALTRA', 7, 'O', 'N', 0)")
            a.Sql("INSERT INTO ORDLISTATT (codditt, za_progr, za_fase) VALUES ('PROVA', 1, 10), ('PROVA', 6, 10)")
            a.oEnt.nckDelPropOP = 1
            a.oEnt.nckDelPropOF = 1
            Assert.True(a.oEnt.oCldEmrp.CancellaOrdlist(a.oEnt.strDittaCorrente, a.oEnt.bTCP, a.oEnt.nckDelPropOP, a.oEnt.nckDelPropOF,
                                                        a.oEnt.nckDelPropIT, a.oEnt.nCodStabilimento))
            Dim dtt = a.Tab("SELECT ol_progr FROM ORDLIST ORDER BY ol_progr")
            Assert.Equal("4,5,6,7", String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) r!ol_progr)))
            Assert.Equal(6, a.Tab("SELECT za_progr FROM ORDLISTATT").Rows(0)!za_progr)
            Assert.Single(a.Tab("SELECT * FROM ORDLISTATT").Rows)
        End Using
    End Sub

    ''' <summary>
    ''' Warehouse 1 has no ARTMAGA row, so it takes the article's policy M with minimum 20, order
    ''' minimum 5 and no maximum. Warehouse 2 takes its ARTMAGA row: N, maximum 50, order minimum 8,
    ''' no minimum.
    ''' </summary>
    <Fact>
    Public Sub AddPolRiordDispsca_PoliticaDellArticoloODelMagazzino()
        Using a As New Ambiente
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_polriord, ar_scomin, ar_minord) VALUES ('PROVA', 'A', 'M', 20, 5)")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_polriord, am_scomax, am_minord) VALUES ('PROVA', 'A', 2, 0, 'N', 50, 8)")
            a.Sql("INSERT INTO ZZDISPSCA (codditt, ttd_progr, ttd_codart, ttd_codmaga, ttd_faseterz, ttd_quant) VALUES ('PROVA', 1, 'A', 1, 0, 3), ('PROVA', 2, 'A', 2, 0, -4)")
            Assert.True(a.oEnt.oCldEmrp.AddPolRiordDispsca(a.oEnt.strDittaCorrente, a.oEnt.bEscludiArtmaga, a.oEnt.bTCP))
            Dim dtt = a.Tab("SELECT ttd_polriord, ttd_scomin, ttd_scomax, ttd_minord FROM ZZDISPSCA ORDER BY ttd_progr")
            Assert.Equal("M|20||5", $"{dtt.Rows(0)!ttd_polriord}|{dtt.Rows(0)!ttd_scomin}|{dtt.Rows(0)!ttd_scomax}|{dtt.Rows(0)!ttd_minord}")
            Assert.Equal("N||50|8", $"{dtt.Rows(1)!ttd_polriord}|{dtt.Rows(1)!ttd_scomin}|{dtt.Rows(1)!ttd_scomax}|{dtt.Rows(1)!ttd_minord}")
            ' With bEscludiArtmaga True the warehouse row is ignored, and row 2 falls back to the
            ' article's M.
            Assert.True(a.oEnt.oCldEmrp.AddPolRiordDispsca(a.oEnt.strDittaCorrente, True, a.oEnt.bTCP))
            Assert.Equal("M", CStr(a.Tab("SELECT ttd_polriord FROM ZZDISPSCA WHERE ttd_progr = 2").Rows(0)!ttd_polriord))
        End Using
    End Sub

    ''' <summary>
    ''' ALTRA's warehouse is left out, but the flagged warehouse 2 is read. The article-warehouse
    ''' reader gives one row per ARTMAGA row plus one per article without any, with NULL am_ and
    ''' amt_ columns.
    ''' </summary>
    <Fact>
    Public Sub LeggiAnagrafiche_UnaRigaPerMagazzinoArticoloEArticoloMagazzino()
        Using a As New Ambiente
            Articolo(a, "A")
            Articolo(a, "B")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_escmrp, tb_magass) VALUES ('PROVA', 1, 'N', 0), ('PROVA', 2, 'S', 1), ('ALTRA', 3, 'N', 0)")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_polriord) VALUES ('PROVA', 'A', 1, 0, 'M')")
            Dim o = a.oEnt.oCldEmrp
            Assert.True(o.Leggi_TABMAGA(a.oEnt.strDittaCorrente, a.oEnt.dttTabMaga))
            Assert.True(o.Leggi_ARTICO(a.oEnt.strDittaCorrente, a.oEnt.dttArtArti))
            Assert.True(o.Leggi_ARTMAGA_ARTICO(a.oEnt.strDittaCorrente, a.oEnt.dttArtMaga))
            Assert.Equal(2, a.oEnt.dttTabMaga.Rows.Count)
            Assert.Equal(1, a.oEnt.dttTabMaga.Select("tb_codmaga = 2")(0)!tb_magass)
            Assert.Equal(2, a.oEnt.dttArtArti.Rows.Count)
            Assert.Equal("", NTSCStr(a.oEnt.dttArtArti.Select("ar_codart = 'A'")(0)!art_sm01))
            Assert.Equal(2, a.oEnt.dttArtMaga.Rows.Count)
            Assert.Single(a.oEnt.dttArtMaga.Select("am_codart = 'A' AND am_fase = 0 AND am_codmaga = 1"))
            Dim rB = a.oEnt.dttArtMaga.Select("ar_codart = 'B'")(0)
            Assert.True(IsDBNull(rB!am_codmaga) And IsDBNull(rB!am_perragg) And IsDBNull(rB!amt_sm01))
        End Using
    End Sub
End Class
