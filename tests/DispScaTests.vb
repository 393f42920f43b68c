''' <summary>Step 3 (time-phased availability), the deletion of generated proposals, the master-table readers, the reorder policy rows.</summary>
Public Class DispScaTests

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

    Private Shared Sub Opzioni(a As Ambiente)
        a.oEnt.strDatelab = (#3/2/2026#).ToShortDateString()
        a.oEnt.dtDataElab = #3/2/2026#
        a.oEnt.nchkConsidera(1) = 1
        a.oEnt.nchkConsidera(3) = 1
        a.oEnt.nchkOrdmp(0) = 1
    End Sub

    Private Shared Function Righe(a As Ambiente) As DataTable
        Return a.Tab("SELECT ttd_tipo, ttd_codart, ttd_codmaga, ttd_datcons, ttd_quant, ttd_tipork, ttd_numord, ttd_commeca, ttd_commecaord FROM ZZDISPSCA ORDER BY ttd_tipo, ttd_codart, ttd_codmaga")
    End Function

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
End Class
