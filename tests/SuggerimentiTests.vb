''' <summary>Step 10: action suggestions (bring forward AO, postpone PO, cancel CO) on availability and assignment rows.</summary>
Public Class SuggerimentiTests

    ''' <summary>An availability row of article A, warehouse 1 (as CreaDispSca8 and the netting write them, with the policy of AddPolRiordDispsca).</summary>
    Private Shared Sub Disp(a As Ambiente, nProgr As Integer, strTipo As String, strData As String, dQuant As Decimal,
                            Optional strTipork As String = " ", Optional nNumord As Integer = 0, Optional nProgrol As Integer = 0,
                            Optional strPol As String = "G", Optional dScomin As Decimal = 0, Optional strArt As String = "A")
        a.Sql("INSERT INTO ZZDISPSCA (codditt, ttd_progr, ttd_codart, ttd_codmaga, ttd_faseterz, ttd_tcindtagl, ttd_commeca, ttd_datcons, " &
              "ttd_tipo, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, ttd_progrol, ttd_quant, ttd_ump, ttd_subcommeca, ttd_tctaglia, " &
              "ttd_polriord, ttd_scomin, ttd_scomax, ttd_minord) VALUES ('PROVA', @progr, @art, 1, 0, 0, 0, @data, @tipo, @tipork, " &
              "IIF(@numord > 0, 2026, 0), ' ', @numord, IIF(@numord > 0, 1, 0), @progrol, @quant, 'PZ', ' ', ' ', @pol, @scomin, 0, 0)",
              "@progr", nProgr, "@art", strArt, "@data", strData, "@tipo", strTipo, "@tipork", strTipork, "@numord", nNumord,
              "@progrol", nProgrol, "@quant", dQuant, "@pol", strPol, "@scomin", dScomin)
    End Sub

    ''' <summary>An assignment row of article A: a supply (tipork/numord/progrol), with the demand date or none ('1900-01-01').</summary>
    Private Shared Sub Ass(a As Ambiente, nProgr As Integer, strTipork As String, nNumord As Integer, nProgrol As Integer,
                           strDsData As String, strFaData As String, dQuant As Decimal)
        a.Sql("INSERT INTO ZZASSDISP (codditt, tta_progr, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fadatcons, " &
              "tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, tta_dsdatcons, tta_tctaglia, tta_tcindtagl) " &
              "VALUES ('PROVA', @progr, 'A', 1, 0, 0, @quant, @fa, @tipork, IIF(@numord > 0, 2026, 0), ' ', @numord, IIF(@numord > 0, 1, 0), " &
              "@progrol, @ds, ' ', 0)",
              "@progr", nProgr, "@quant", dQuant, "@fa", strFaData, "@tipork", strTipork, "@numord", nNumord, "@progrol", nProgrol, "@ds", strDsData)
    End Sub

    Private Shared Function Sugg(a As Ambiente) As DataTable
        Return a.Tab("SELECT * FROM ZZSUGGAZ WHERE codditt = 'PROVA' ORDER BY tts_progr")
    End Function

    ''' <summary>Stock 10, order B 30 and proposal E 30 before two demands (40, 10), production order C 20 after them: C is cancelled whole, E for the 20 not needed.</summary>
    <Fact>
    Public Sub SegnalaAnnullamenti_OrdineNonNecessarioEQuotaNonNecessaria()
        Using a As New Ambiente
            Disp(a, 1, "A", "2026-01-01", 10)
            Disp(a, 2, "B", "2026-01-20", 30, "O", 5)
            Disp(a, 3, "S", "2026-02-01", -40)
            Disp(a, 4, "E", "2026-02-15", 30, "O", 0, 12)
            Disp(a, 5, "S", "2026-02-20", -10)
            Disp(a, 6, "C", "2026-03-01", 20, "H", 7)
            a.oEnt.strDatMinAnnul = NTSCStr(#1/1/2026#)
            Assert.True(a.oEnt.SegnalaAnnullamenti())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(2, t.Rows.Count)
            Assert.Equal("CO", NTSCStr(t.Rows(0)!tts_tiposug))
            Assert.Equal("Ordine di produzione (anno 2026) n. 7 riga 1", NTSCStr(t.Rows(0)!tts_descr))
            Assert.Equal(20D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(#3/1/2026#, NTSCDate(t.Rows(0)!tts_datcons))
            Assert.Equal("Proposta ordine a fornitore n. 12", NTSCStr(t.Rows(1)!tts_descr))
            Assert.Equal(20D, NTSCDec(t.Rows(1)!tts_quant))
            Assert.Equal(30D, NTSCDec(t.Rows(1)!tts_quantdoc))
            Assert.Equal(12, NTSCInt(t.Rows(1)!tts_progrol))
        End Using
    End Sub

    ''' <summary>Dates before the minimum cancellation date are not searched; a policy other than G/F/O/M/N cancels nothing.</summary>
    <Fact>
    Public Sub SegnalaAnnullamenti_DataMinimaEPoliticaNonGestita()
        Using a As New Ambiente
            Disp(a, 1, "B", "2026-01-20", 30, "O", 5)
            Disp(a, 2, "C", "2026-03-01", 20, "H", 7)
            Disp(a, 3, "B", "2026-03-01", 30, "O", 8, 0, "Z", 0, "B2")
            a.oEnt.strDatMinAnnul = NTSCStr(#2/1/2026#)
            Assert.True(a.oEnt.SegnalaAnnullamenti())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal(7, NTSCInt(t.Rows(0)!tts_numord))
            Assert.Equal(20D, NTSCDec(t.Rows(0)!tts_quant))
        End Using
    End Sub

    ''' <summary>
    ''' With the assignment table: the 20 of supplier order 5 that no demand takes (30 of 50 are
    ''' assigned) and the whole production proposal 12 get CO suggestions, with the document's
    ''' quantity still to deliver.
    ''' </summary>
    <Fact>
    Public Sub SegnalaAnnullamentiNew_DisponibilitaNonAssegnata()
        Using a As New Ambiente
            Disp(a, 1, "B", "2026-01-20", 50, "O", 5)
            Disp(a, 2, "S", "2026-02-01", -30)
            Disp(a, 3, "F", "2026-03-01", 15, "H", 0, 12)
            Ass(a, 1, "O", 5, 0, "2026-01-20", "2026-02-01", 30)
            Ass(a, 2, "O", 5, 0, "2026-01-20", "1900-01-01", 20)
            Ass(a, 3, "H", 0, 12, "2026-03-01", "1900-01-01", 15)
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_ump, or_quant, or_quaeva, or_subcommeca) " &
                  "VALUES ('PROVA', 'O', 2026, ' ', 5, 1, 'A', 'PZ', 60, 10, ' ')")
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_codart, ol_ump, ol_quant, ol_subcommeca) VALUES ('PROVA', 12, 'H', 'A', 'PZ', 15, ' ')")
            a.oEnt.strDatMinAnnul = NTSCStr(#1/1/2026#)
            Assert.True(a.oEnt.SegnalaAnnullamentiNew())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(2, t.Rows.Count)
            Assert.Equal("Ordine a fornitore (anno 2026) n. 5 riga 1", NTSCStr(t.Rows(0)!tts_descr))
            Assert.Equal(20D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(50D, NTSCDec(t.Rows(0)!tts_quantdoc))
            Assert.Equal("CO", NTSCStr(t.Rows(1)!tts_tiposug))
            Assert.Equal("Proposta ordine di produzione n. 12", NTSCStr(t.Rows(1)!tts_descr))
            Assert.Equal(15D, NTSCDec(t.Rows(1)!tts_quant))
        End Using
    End Sub

    ''' <summary>Policy M keeps the minimum stock (25) out of the unassigned supply, earliest first: 20 kept whole, 5 of the 15 kept.</summary>
    <Fact>
    Public Sub SegnalaAnnullamentiNew_ScortaMinimaTrattenuta()
        Using a As New Ambiente
            Disp(a, 1, "B", "2026-01-20", 50, "O", 5, 0, "M", 25)
            Disp(a, 2, "S", "2026-02-01", -30, , , , "M", 25)
            Disp(a, 3, "F", "2026-03-01", 15, "H", 0, 12, "M", 25)
            Ass(a, 1, "O", 5, 0, "2026-01-20", "2026-02-01", 30)
            Ass(a, 2, "O", 5, 0, "2026-01-20", "1900-01-01", 20)
            Ass(a, 3, "H", 0, 12, "2026-03-01", "1900-01-01", 15)
            a.oEnt.bNoDataMinimaAnnullamenti = True
            Assert.True(a.oEnt.SegnalaAnnullamentiNew())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal(12, NTSCInt(t.Rows(0)!tts_progrol))
            Assert.Equal(10D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(0D, NTSCDec(t.Rows(0)!tts_quantdoc))
        End Using
    End Sub

    ''' <summary>The cached article tables that RaggDateEx reads (as Elabora loads them), no grouping.</summary>
    Private Shared Sub Articoli(a As Ambiente, strArt As String, nGGant As Integer, nGGpost As Integer)
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_ggant, ar_ggpost, ar_perragg, ar_ggragg) VALUES ('PROVA', @art, @ant, @post, ' ', 0)",
              "@art", strArt, "@ant", nGGant, "@post", nGGpost)
        a.oEnt.bEscludiArtmaga = True
        a.oEnt.dttArtArti = a.Tab("SELECT * FROM ARTICO WHERE codditt = 'PROVA'")
        a.oEnt.dtDataElab = #1/1/2026#
        a.oEnt.dtMinAntPost = #1/1/2026#
    End Sub

    ''' <summary>Demand of 30 on 1 Feb, supplier order 5 of 30 due 5 Feb (10 days of advance): one AO to 1 Feb; article C, whose order is due in time, gets none.</summary>
    <Fact>
    Public Sub SegnalaAnticipi_OrdineInRitardoAnticipato()
        Using a As New Ambiente
            Articoli(a, "A", 10, 0)
            Articoli(a, "C", 10, 0)
            Disp(a, 1, "S", "2026-02-01", -30)
            Disp(a, 2, "B", "2026-02-05", 30, "O", 5)
            Disp(a, 3, "B", "2026-01-10", 20, "O", 6, 0, "G", 0, "C")
            Disp(a, 4, "S", "2026-02-01", -20, , , , "G", 0, "C")
            Assert.True(a.oEnt.SegnalaAnticipi())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal("AO", NTSCStr(t.Rows(0)!tts_tiposug))
            Assert.Equal("Ordine a fornitore (anno 2026) n. 5 riga 1", NTSCStr(t.Rows(0)!tts_descr))
            Assert.Equal(30D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(#2/5/2026#, NTSCDate(t.Rows(0)!tts_datcons))
            Assert.Equal(#2/1/2026#, NTSCDate(t.Rows(0)!tts_datsug))
        End Using
    End Sub

    ''' <summary>A need of 50 takes the 20 of both orders within the 5 days of advance; the order due later is not used and the rest is logged.</summary>
    <Fact>
    Public Sub SegnalaAnticipi_PiuOrdiniEFinestra()
        Using a As New Ambiente
            Articoli(a, "A", 5, 0)
            Disp(a, 1, "S", "2026-02-01", -50)
            Disp(a, 2, "B", "2026-02-03", 20, "O", 5)
            Disp(a, 3, "E", "2026-02-05", 20, "O", 0, 12)
            Disp(a, 4, "C", "2026-02-20", 10, "H", 7)
            Assert.True(a.oEnt.SegnalaAnticipi())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(2, t.Rows.Count)
            Assert.Equal(5, NTSCInt(t.Rows(0)!tts_numord))
            Assert.Equal(20D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(12, NTSCInt(t.Rows(1)!tts_progrol))
            Assert.Equal(20D, NTSCDec(t.Rows(1)!tts_quant))
            Assert.Contains("non trovati ordini da anticipare", File.ReadAllText(a.oEnt.FileLog))
        End Using
    End Sub

    ''' <summary>With the assignment table: order 5 due 10 Jan covers a demand of 1 Mar (5 days of postponement): PO to 1 Mar; order 6 due 26 Feb for the same demand is in time.</summary>
    <Fact>
    Public Sub SegnalaPosticipiNew_OrdineInAnticipo()
        Using a As New Ambiente
            Articoli(a, "A", 0, 5)
            Ass(a, 1, "O", 5, 0, "2026-01-10", "2026-03-01", 30)
            Ass(a, 2, "O", 6, 0, "2026-02-26", "2026-03-01", 10)
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_ump, or_quant, or_quaeva, or_subcommeca) " &
                  "VALUES ('PROVA', 'O', 2026, ' ', 5, 1, 'A', 'PZ', 30, 0, ' ')")
            Assert.True(a.oEnt.SegnalaPosticipiNew())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal("PO", NTSCStr(t.Rows(0)!tts_tiposug))
            Assert.Equal(5, NTSCInt(t.Rows(0)!tts_numord))
            Assert.Equal(30D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(30D, NTSCDec(t.Rows(0)!tts_quantdoc))
            Assert.Equal(#3/1/2026#, NTSCDate(t.Rows(0)!tts_datsug))
        End Using
    End Sub

    ''' <summary>Without the assignment table: order 5 of 50 due 10 Jan, first needed on 30 Jan: PO to 30 Jan and its availability row moves there.</summary>
    <Fact>
    Public Sub SegnalaPosticipi_OrdineInAnticipo()
        Using a As New Ambiente
            Articoli(a, "A", 0, 5)
            Disp(a, 1, "B", "2026-01-10", 50, "O", 5)
            Disp(a, 2, "S", "2026-01-30", -50)
            Disp(a, 3, "A", "2026-01-01", 5, , , , "G", 0, "Z")
            Assert.True(a.oEnt.SegnalaPosticipi())
            Dim t As DataTable = Sugg(a)
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal("PO", NTSCStr(t.Rows(0)!tts_tiposug))
            Assert.Equal(50D, NTSCDec(t.Rows(0)!tts_quant))
            Assert.Equal(#1/10/2026#, NTSCDate(t.Rows(0)!tts_datcons))
            Assert.Equal(#1/30/2026#, NTSCDate(t.Rows(0)!tts_datsug))
            Assert.Equal(#1/30/2026#, NTSCDate(a.Tab("SELECT ttd_datcons FROM ZZDISPSCA WHERE ttd_progr = 1").Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>Stock of 2 before order 5 of 6 due 10 Jan, first needed on 1 May: PO to 1 May.</summary>
    <Fact>
    Public Sub SegnalaPosticipi_GiacenzaPrimaDellOrdine()
        Using a As New Ambiente
            Articoli(a, "A", 0, 5)
            Disp(a, 1, "A", "2026-01-01", 2)
            Disp(a, 2, "B", "2026-01-10", 6, "O", 5)
            Disp(a, 3, "S", "2026-05-01", -8)
            Assert.True(a.oEnt.SegnalaPosticipi())
            Assert.Equal(#5/1/2026#, NTSCDate(Sugg(a).Rows(0)!tts_datsug))
        End Using
    End Sub

    ''' <summary>An order needed before its date plus the days of postponement is not postponed, though a need follows the new date.</summary>
    <Fact>
    Public Sub SegnalaPosticipi_NecessarioPrimaDellaNuovaData()
        Using a As New Ambiente
            Articoli(a, "A", 0, 5)
            Disp(a, 1, "B", "2026-01-10", 50, "O", 5)
            Disp(a, 2, "S", "2026-01-12", -50)
            Disp(a, 4, "S", "2026-02-10", -10)
            Disp(a, 3, "A", "2026-01-01", 5, , , , "G", 0, "Z")
            Assert.True(a.oEnt.SegnalaPosticipi())
            Assert.Equal(0, Sugg(a).Rows.Count)
        End Using
    End Sub

End Class
