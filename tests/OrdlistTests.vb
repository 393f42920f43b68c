''' <summary>Step 11: order proposals from the temporary ones, with prices, discounts, units and merging.</summary>
Public Class OrdlistTests

    ''' <summary>Article A (purchase contra-account 5, discount class 2), supplier 100 (price list 1, discount class 3), one temporary instance.</summary>
    Private Function Prepara() As Ambiente
        ' Article A's class 2 and supplier 100's class 3 select the SCONTI row with discounts 10
        ' and 5. The list price of A is 10 in currency 0. Every instance id is set to 1, the
        ' instance under which Proposta writes its rows.
        Dim a As New Ambiente
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_codiva, ar_controa, ar_perqta, ar_clascon, ar_famprod, ar_rrfence, ar_fcorrlt, ar_unmis, ar_confez2) " &
              "VALUES ('PROVA', 'A', 'Articolo A', 22, 5, 1, 2, 'F1', 2, 0.1, 'PZ', 'CF'), ('PROVA', 'C', 'Componente C', 22, 5, 1, 0, '', 0, 0, 'PZ', '')")
        a.Sql("INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_valuta, an_listino, an_clascon) VALUES ('PROVA', 100, 'Fornitore', 0, 1, 3)")
        a.Sql("INSERT INTO TABCOVE VALUES ('PROVA', 5, 'Acquisti', 400)")
        a.Sql("INSERT INTO TABVALU VALUES ('PROVA', 0, 'EUR', 2), ('PROVA', 1, 'USD', 2)")
        a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_flclavo) VALUES ('PROVA', 1, ' '), ('PROVA', 2, ' ')")
        a.Sql("INSERT INTO LISTINI (codditt, lc_listino, lc_codart, lc_codvalu, lc_prezzo) VALUES ('PROVA', 1, 'A', 0, 10)")
        a.Sql("INSERT INTO SCONTI (codditt, so_clscar, so_clscan, so_sconto1, so_sconto2) VALUES ('PROVA', 2, 3, 10, 5)")
        a.oEnt.lIIOrlist = 1 : a.oEnt.lIIzzatt = 1 : a.oEnt.lIIzzass = 1 : a.oEnt.lIIOrlisttc = 1
        ' CreaOrdListLLC8 reads warehouses and articles from these cached tables, so a test that
        ' changes ARTICO must reload dttArtArti.
        a.oEnt.dttTabMaga = a.Tab("SELECT * FROM TABMAGA")
        a.oEnt.dttArtArti = a.Tab("SELECT * FROM ARTICO")
        Return a
    End Function

    ''' <summary>A temporary proposal as the netting writes it (delivery 2026-03-10, order date 2026-03-01, unit PZ).</summary>
    Private Sub Proposta(ByVal a As Ambiente, ByVal lProgr As Integer, ByVal strTipork As String, ByVal lConto As Integer, ByVal strCodart As String,
                         ByVal dQuant As Decimal, Optional ByVal lPadre As Integer = 0)
        ' A type H row gets ol_magimp 2, and every other type gets 0. Colli equal the quantity,
        ' and ol_flragg is 'S'.
        a.Sql("INSERT INTO TTORLIST (codditt, instid, ol_progr, ol_tipork, ol_conto, ol_codart, ol_magaz, ol_magimp, ol_datcons, ol_datord, " &
              "ol_unmis, ol_ump, ol_colli, ol_quant, ol_commeca, ol_subcommeca, ol_progrpad, ol_misura1, ol_misura2, ol_misura3, ol_fase, " &
              "ol_pmtaskid, ol_flragg, ol_note, ol_codlavo) VALUES ('PROVA', 1, @p, @t, @c, @a, 1, @mi, '2026-03-10', '2026-03-01', " &
              "'PZ', 'PZ', @q, @q, 0, ' ', @pad, 0, 0, 0, 0, 0, 'S', '', 0)",
              "@p", lProgr, "@t", strTipork, "@c", lConto, "@a", strCodart, "@mi", IIf(strTipork = "H", 2, 0), "@q", dQuant, "@pad", lPadre)
        ' lContaOrList is left at the highest temporary number written.
        a.oEnt.lContaOrList = lProgr
    End Sub

    Private Sub Disponibilita(ByVal a As Ambiente, ByVal strTipo As String, ByVal lProgrol As Integer, ByVal dQuant As Decimal)
        ' ttd_progrol takes the same value as ttd_progr, and the tests check that it is renumbered
        ' to the final proposal number.
        a.Sql("INSERT INTO ZZDISPSCA (codditt, instid, ttd_progr, ttd_codart, ttd_tipo, ttd_progrol, ttd_colli, ttd_quant) " &
              "VALUES ('PROVA', 0, @p, 'A', @t, @p, @q, @q)", "@t", strTipo, "@p", lProgrol, "@q", dQuant)
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_ScriveLeProposteConPrezzoEScontiNumerateDopoLUltima()
        Using a = Prepara()
            ' ORDLIST already holds number 7, so new proposals are numbered from 8, and lPrimoRk
            ' returns 8.
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_codart) VALUES ('PROVA', 7, 'O', 'Z')")
            Proposta(a, 1, "O", 100, "A", 50)
            Proposta(a, 2, "H", 0, "A", 23)
            Proposta(a, 3, "Y", 0, "C", 46, 2)
            Disponibilita(a, "H", 1, 50)
            a.oEnt.nCodStabilimento = 3
            Dim lPrimoRk As Integer
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", lPrimoRk), a.Testi())
            Assert.Equal(8, lPrimoRk)
            ' lContaOrList now counts the three written rows.
            Assert.Equal(3, a.oEnt.lContaOrList)
            Dim dtt = a.Tab("SELECT * FROM ORDLIST WHERE ol_progr >= 8 ORDER BY ol_progr")
            Assert.Equal(3, dtt.Rows.Count)
            With dtt.Rows(0)
                Assert.Equal({"O", " ", "3", "100", "Articolo A", "PZ", "50"}, {!ol_tipork, !ol_stato, !ol_codstab, !ol_conto, !ol_descr, !ol_unmis, !ol_quant}.Select(Function(o) NTSCStr(o)))
                ' The contra-account 5 brings account 400 from TABCOVE. Value: 50 × 10 = 500, less
                ' 10% = 450, less 5% = 427.5.
                Assert.Equal({5D, 400D, 10D, 10D, 5D, 427.5D}, {!ol_controp, !ol_concova, !ol_prezzo, !ol_scont1, !ol_scont2, !ol_valore}.Select(Function(o) NTSCDec(o)))
                Assert.Equal(#3/1/2026#, CDate(!ol_datdoc))
            End With
            ' The production order is dated back by its lead time: 2 + Int(0.1 x 23) = 4 days; its
            ' component line takes that date and the saved number of its order.
            Assert.Equal(#3/6/2026#, CDate(dtt.Rows(1)!ol_datdoc))
            ' The production order gets no discount.
            Assert.Equal(0D, NTSCDec(dtt.Rows(1)!ol_scont1))
            Assert.Equal(#3/6/2026#, CDate(dtt.Rows(2)!ol_datdoc))
            ' The component's parent, temporary 2, became 9, since temporary 1 became 8.
            Assert.Equal(9, NTSCInt(dtt.Rows(2)!ol_progrpad))
            ' The availability row linked to temporary 1 now points to 8.
            Assert.Equal(8, NTSCInt(a.Tab("SELECT ttd_progrol FROM ZZDISPSCA").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_SoloStampa_ProposteTemporaneeX()
        Using a = Prepara()
            Proposta(a, 1, "O", 100, "A", 5)
            ' Status "X" is copied into ol_stato of the written proposals.
            Assert.True(a.oEnt.CreaOrdListLLC8("X", 0))
            Assert.Equal("X", NTSCStr(a.Tab("SELECT ol_stato FROM ORDLIST").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_ArticoloInesistente_Interrompe()
        Using a = Prepara()
            Proposta(a, 1, "O", 100, "Q", 5)
            ' Article Q is not in ARTICO: the call returns False and leaves no row in ORDLIST.
            Assert.False(a.oEnt.CreaOrdListLLC8(" ", 0))
            Assert.Contains("Articolo 'Q' non più esistente", a.Testi())
            Assert.Equal(0, a.Tab("SELECT * FROM ORDLIST").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_RaggruppaProposteAFornitore()
        Using a = Prepara()
            Proposta(a, 1, "O", 100, "A", 30)
            Proposta(a, 2, "O", 100, "A", 20)
            Disponibilita(a, "H", 1, 30)
            Disponibilita(a, "J", 2, 20)
            a.Sql("INSERT INTO ZZASSDISP (codditt, tta_codart, tta_quant, tta_dstipork, tta_dstprogrol) VALUES ('PROVA', 'A', 20, 'O', 2)")
            a.oEnt.bRaggArtico = True
            a.oEnt.bTrattaZZAssDisp = True
            ' With bRaggArtico, the two supplier proposals for A (30 + 20) merge into number 1
            ' with 50, and lOrdlistDel counts the one row removed. With bTrattaZZAssDisp, the
            ' assignment pointing to 2 is moved to 1.
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", 0), a.Testi())
            Dim dtt = a.Tab("SELECT ol_progr, ol_quant FROM ORDLIST")
            Assert.Equal(1, dtt.Rows.Count)
            Assert.Equal({1D, 50D}, {NTSCDec(dtt.Rows(0)(0)), NTSCDec(dtt.Rows(0)(1))})
            Assert.Equal(1, a.oEnt.lOrdlistDel)
            ' The availability row of number 1 now carries the merged 50.
            Assert.Equal("1 50", String.Join(" ", a.Tab("SELECT ttd_progrol, ttd_quant FROM ZZDISPSCA").Rows(0).ItemArray))
            Assert.Equal(1, NTSCInt(a.Tab("SELECT tta_dsprogrol FROM ZZASSDISP").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_CompattaOrdiniDiProduzioneConIComponenti()
        Using a = Prepara()
            Proposta(a, 1, "H", 0, "A", 10)
            Proposta(a, 2, "Y", 0, "C", 20, 1)
            Proposta(a, 3, "H", 0, "A", 5)
            Proposta(a, 4, "Y", 0, "C", 10, 3)
            Disponibilita(a, "T", 2, -20)
            Disponibilita(a, "T", 4, -10)
            ' Only the production orders carry phase rows in TTZZATT, 10 and 5 for phase 10.
            a.Sql("INSERT INTO TTZZATT (codditt, instid, za_progr, za_fase, za_quant) VALUES ('PROVA', 1, 1, 10, 10), ('PROVA', 1, 3, 10, 5)")
            a.oEnt.bRaggArtico = True
            a.oEnt.bCompattaPOP = True
            ' bCompattaPOP merges the two production orders (10 + 5 = 15) and their components (20
            ' + 10 = 30, parent 1). lOrdlistDel then counts the removed H and Y rows, and the
            ' phase quantity becomes 15.
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", 0), a.Testi())
            Dim dtt = a.Tab("SELECT ol_tipork, ol_progr, ol_quant, ol_progrpad FROM ORDLIST ORDER BY ol_progr")
            Assert.Equal("H 1 15 0|Y 2 30 1", String.Join("|", dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.Equal(2, a.oEnt.lOrdlistDel)
            Assert.Equal("1 15", String.Join(" ", a.Tab("SELECT za_progr, za_quant FROM ORDLISTATT").Rows(0).ItemArray))
            ' The component's availability row adds up both demands: -20 + -10 = -30.
            Assert.Equal("2 -30", String.Join(" ", a.Tab("SELECT ttd_progrol, ttd_quant FROM ZZDISPSCA").Rows(0).ItemArray))
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_Compatta_OgniRigaConLaSuaRigaTempiEValore()
        Using a = Prepara()
            ' For p = 1 and 4, each loop writes an H order, two components and a supplier order: H
            ' 11 and 14, components 21/24 and 3/6, O 21 and 24.
            For Each p In {1, 4}
                Proposta(a, p, "H", 0, "A", 10 + p)
                Proposta(a, p + 1, "Y", 0, "C", 20 + p, p)
                Proposta(a, p + 2, "Y", 0, "C", 2 + p, p)
                Proposta(a, p + 6, "O", 100, "A", 20 + p)
            Next
            a.Sql("INSERT INTO TTZZATT (codditt, instid, za_progr, za_fase, za_quant, za_tempese, za_terzista) VALUES " &
                  "('PROVA', 1, 1, 10, 11, 5.5, ' '), ('PROVA', 1, 1, 20, 11, 32, 'S')")
            a.oEnt.bRaggArtico = True
            a.oEnt.bCompattaPOP = True
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", 0), a.Testi())
            ' Components merge by position: 21 + 24 = 45 and 3 + 6 = 9. Only the supplier order is
            ' valued: 45 × 10 × 0.9 × 0.95 = 384.75.
            Assert.Equal("H 25 0|Y 45 0|Y 9 0|O 45 384.75", String.Join("|", a.Tab("SELECT ol_tipork || ' ' || ol_quant || ' ' || ol_valore FROM ORDLIST ORDER BY ol_progr").
                                                          Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
            ' Phase 10 time scales with quantity: 5.5 for 11 becomes 5.5 / 11 × 25 = 12.5. The
            ' subcontracted phase 20 keeps 32.
            Assert.Equal("25 12.5|25 32", String.Join("|", a.Tab("SELECT za_quant || ' ' || za_tempese FROM ORDLISTATT ORDER BY za_fase").
                                                          Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_PrezzoInValutaValidoAllaDataESenzaListinoZero()
        Using a = Prepara()
            ' The supplier now buys in currency 1, so A's price list in currency 0 is not used.
            a.Sql("UPDATE ANAGRA SET an_valuta = 1")
            a.Sql("INSERT INTO LISTINI (codditt, lc_listino, lc_codart, lc_codvalu, lc_datini, lc_prezzo) " &
                  "VALUES ('PROVA', 1, 'A', 1, '2026-01-01', 110), ('PROVA', 1, 'A', 1, '2026-04-01', 200)")
            ' For the 1 March order, the 1 January price 110 and rate 1.1 apply. The later 1 April
            ' price and 1 May rate are not yet valid.
            a.Sql("INSERT INTO CAMBI VALUES (1, '2026-01-01', 1.1), (1, '2026-05-01', 2)")
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_descr) VALUES ('PROVA', 'B', 'Senza listino')")
            Proposta(a, 1, "O", 100, "A", 50)
            Proposta(a, 2, "O", 100, "B", 4)
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", 0), a.Testi())
            Dim dtt = a.Tab("SELECT ol_prezvalc, ol_cambio, ol_prezzo, ol_scont1, ol_scont2, ol_valore, ol_valorev FROM ORDLIST ORDER BY ol_progr")
            ' 110 / 1.1 = 100 in the home currency. The value is 50 × 100 × 0.855 = 4275, and in
            ' currency it is 50 × 110 × 0.855 = 4702.5.
            Assert.Equal({110D, 1.1D, 100D, 10D, 5D, 4275D, 4702.5D}, dtt.Rows(0).ItemArray.Select(Function(o) NTSCDec(o)))
            ' Article B has no price list, so its price and value are 0.
            Assert.Equal({0D, 0D}, {NTSCDec(dtt.Rows(1)!ol_prezzo), NTSCDec(dtt.Rows(1)!ol_valore)})
        End Using
    End Sub

    <Fact>
    Public Sub CreaOrdListLLC8_UnitaDiAcquistoConvertitaEPrezzoPerUnita_ConversioneFallita()
        Using a = Prepara()
            ' With ar_umpdapra 'C' and 12 per pack, A is bought in its second unit, CF.
            a.Sql("UPDATE ARTICO SET ar_umpdapra = 'C', ar_qtacon2 = 12")
            a.Sql("INSERT INTO LISTINI (codditt, lc_listino, lc_codart, lc_codvalu, lc_unmis, lc_prezzo) VALUES ('PROVA', 1, 'A', 0, 'CF', 60)")
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_umpdapra, ar_confez2) VALUES ('PROVA', 'B', 'Senza fattore', 'C', 'CF')")
            a.oEnt.dttArtArti = a.Tab("SELECT * FROM ARTICO")
            ' bGestionePrezzi is set before the run.
            a.oEnt.bGestionePrezzi = True
            Proposta(a, 1, "O", 100, "A", 24)
            Proposta(a, 2, "O", 100, "B", 5)
            Assert.True(a.oEnt.CreaOrdListLLC8(" ", 0), a.Testi())
            Dim dtt = a.Tab("SELECT ol_unmis, ol_colli, ol_quant, ol_prezzo, ol_prznetum, ol_valore FROM ORDLIST ORDER BY ol_progr")
            ' 24 pieces become 2 CF at the CF list price of 60. The value is 2 × 60 × 0.9 × 0.95 =
            ' 102.6.
            Assert.Equal("CF 2 24 60 S 102.6", String.Join(" ", dtt.Rows(0).ItemArray))
            ' B has no conversion factor, so it stays in PZ; the failure is only reported, and the
            ' call still returns True.
            Assert.Equal("PZ 5 5", String.Join(" ", dtt.Rows(1).ItemArray.Take(3)))
            Assert.Contains("articolo 'B', manca il fattore di conversione da 'PZ' a 'CF'", a.Testi())
        End Using
    End Sub
End Class
