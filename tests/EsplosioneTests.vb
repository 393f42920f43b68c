''' <summary>Bill-of-materials explosion, primary requirements, purchase and production proposals, unit conversion.</summary>
Public Class EsplosioneTests

    Private Shared Sub Articolo(a As Ambiente, strCodart As String, strTipo As String, Optional strCoddb As String = Nothing,
                                Optional nRrfence As Integer = 0, Optional dFcorrlt As Decimal = 0, Optional strConsmrp As String = "S")
        ' Every article gets unit PZ and supplier 100. The values are passed as named parameters.
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_tipoart, ar_coddb, ar_rrfence, ar_fcorrlt, ar_consmrp, ar_forn) " &
              "VALUES ('PROVA', @art, 'PZ', @tipo, @db, @rr, @fc, @cons, 100)",
              "@art", strCodart, "@tipo", strTipo, "@db", strCoddb, "@rr", nRrfence, "@fc", dFcorrlt, "@cons", strConsmrp)
        ' Each article also gets a ZZLLC row whose last two values are 0 and 1.
        a.Sql("INSERT INTO ZZLLC VALUES ('PROVA', @art, 0, 1)", "@art", strCodart)
    End Sub

    Private Shared Sub Riga(a As Ambiente, strCoddb As String, nRiga As Integer, strComp As String, dCoeff As Decimal, Optional strDatini As String = Nothing)
        ' strDatini defaults to Nothing. Only the test with B passes a start date.
        a.Sql("INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_coeff, db_datini) VALUES ('PROVA', @db, @riga, @comp, @coeff, @ini)",
              "@db", strCoddb, "@riga", nRiga, "@comp", strComp, "@coeff", dCoeff, "@ini", strDatini)
    End Sub

    ''' <summary>The caches and instance ids that Elabora sets before the explosion.</summary>
    Private Shared Sub Prepara(a As Ambiente)
        With a.oEnt
            ' This loads the article, article-warehouse and warehouse tables into the entity's
            ' caches, then sets five distinct instance ids and a level limit of 50.
            .oCldEmrp.Leggi_ARTICO("PROVA", .dttArtArti)
            .oCldEmrp.Leggi_ARTMAGA_ARTICO("PROVA", .dttArtMaga)
            .oCldEmrp.Leggi_TABMAGA("PROVA", .dttTabMaga)
            .lIIOrlist = 1 : .lIIOrlisttc = 2 : .lIIzzatt = 3 : .lIIzzass = 4 : .lIITTstlocs = 5
            .nMaxLiv = 50
            ' This is the same 1 March as the order date that Esplodi passes, so a BOM row
            ' starting 1 June is not yet valid.
            .dtDataElab = #3/1/2026#
        End With
    End Sub

    ''' <summary>One lot of a requirement of nLiv 0 to Trattadb in mode 5, as the netting loop passes it.</summary>
    Private Shared Function Esplodi(a As Ambiente, strCodart As String, dQuant As Decimal, Optional nFase As Integer = 0) As Boolean
        Dim nFaseLiv As Integer = 0
        ' The proposals derive their dates from a delivery of 20 March 2026 and an order date of 1
        ' March. A phase is selected only when nFase is positive.
        Return a.oEnt.Trattadb(strCodart, strCodart, 1, 1, 0, 1, 0, #3/1/2026#, 0, 77, 0, #3/20/2026#, "PZ", "PZ", dQuant, dQuant, 0, 0, 0, 1,
                               a.oEnt.nMaxLiv, nFaseLiv, 2, -1, "", "", True, 5, "R", 2026, "A", 12, 3, 0, 0, "", "M", 0, 0, 0, #12/30/1899#,
                               " ", " ", "N", 0, 0, #1/1/2099#, False, 0, False, nFase > 0, nFase, "", "", 0, 0, "", "")
    End Function

    Private Shared Function Acquisto(a As Ambiente, strCodart As String, dQuant As Decimal) As Boolean
        Dim dtMax As Date
        ' The delivery is 20 March, with the same order keys as Esplodi (R 2026 A 12 row 3).
        Return a.oEnt.TrattaMp5(strCodart, strCodart, 1, "R", 2026, "A", 12, 3, 0, 0, 0, 0, 77, 0, #3/20/2026#, "PZ", "PZ", dQuant, dQuant,
                                0, 0, 0, "", 0, 0, 5, dtMax, 0, 0, False, 0, " ", "")
    End Function

    <Fact>
    Public Sub CreaFabPri8_ComponentiDelFittizio()
        Using a As New Ambiente
            ' F is a phantom with a BOM of B × 2 and C × 3. A demand of 10 F is expected to become
            ' 20 B and 30 C.
            Articolo(a, "F", "F", "F")
            Articolo(a, "B", "M")
            Articolo(a, "C", "M")
            Articolo(a, "R", "P")
            Riga(a, "F", 1, "B", 2)
            Riga(a, "F", 2, "C", 3)
            ' The R demand (type P) is expected to pass through unchanged as 4.
            a.Sql("INSERT INTO ZZDOMIND (codditt, tti_progr, tti_codart, tti_codmaga, tti_datord, tti_datcons, tti_commeca, tti_codclie, tti_unmis, " &
                  "tti_ump, tti_colli, tti_quant, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga) VALUES " &
                  "('PROVA', 1, 'F', 1, '2026-03-01', '2026-03-10', 5, 77, 'PZ', 'PZ', 10, 10, 'R', 2026, 'A', 12, 3), " &
                  "('PROVA', 2, 'R', 1, '2026-03-01', '2026-03-12', 0, 77, 'PZ', 'PZ', 4, 4, 'R', 2026, 'A', 12, 4)")
            a.oEnt.nMaxLiv = 50
            Assert.True(a.oEnt.CreaFabPri8(), a.Testi())
            Dim dtt = a.Tab("SELECT * FROM ZZFABPRI ORDER BY ttp_codart")
            Assert.Equal({"B", "C", "R"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!ttp_codart)).ToArray())
            Assert.Equal(20D, dtt.Rows(0)!ttp_quant)
            Assert.Equal(30D, dtt.Rows(1)!ttp_quant)
            Assert.Equal(4D, dtt.Rows(2)!ttp_quant)
            ' B and C inherit the phantom row's delivery of 10 March, job order 5 and order keys R
            ' 12 row 3. R's row is not checked here.
            For i As Integer = 0 To 1
                Assert.Equal(#3/10/2026#, dtt.Rows(i)!ttp_datcons)
                Assert.Equal(5, dtt.Rows(i)!ttp_commeca)
                Assert.Equal("R", CStr(dtt.Rows(i)!ttp_tipork))
                Assert.Equal(12, dtt.Rows(i)!ttp_numord)
                Assert.Equal(3, dtt.Rows(i)!ttp_riga)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Trattadb_PropostaDiProduzioneFasiEComponenti()
        Using a As New Ambiente
            ' P has a lead time of 2 and a correction factor of 0.1.
            Articolo(a, "P", "P", "P", 2, 0.1D)
            Articolo(a, "A", "M")
            Articolo(a, "B", "M")
            Articolo(a, "N", "M", strConsmrp:="N")
            Riga(a, "P", 1, "A", 2)
            ' B's row starts 1 June, after 1 March, and N is marked ar_consmrp 'N', so A is the
            ' only expected component, 2 × 10 = 20.
            Riga(a, "P", 2, "B", 1, "2026-06-01")
            Riga(a, "P", 3, "N", 1)
            ' Times are per 100 units: phase 10 takes 30 × 10 / 100 = 3 and phase 20 takes 60 × 10
            ' / 100 = 6.
            a.Sql("INSERT INTO CICLI (codditt, dd_coddb, dd_fase, dd_codcent, dd_tempatt, dd_tempese, dd_perqta, dd_terzista) VALUES " &
                  "('PROVA', 'P', 10, 1, 1, 30, 100, ' '), ('PROVA', 'P', 20, 1, 0, 60, 100, ' ')")
            a.Sql("INSERT INTO TABCENT (codditt, tb_codcent, tb_cmacora, tb_cmacoratt, tb_pagaora, tb_pagaoratt) VALUES ('PROVA', 1, 20, 10, 15, 5)")
            Prepara(a)
            Assert.True(Esplodi(a, "P", 10), a.Testi())

            Dim dtt = a.Tab("SELECT * FROM TTORLIST ORDER BY ol_progr")
            Assert.Equal(2, dtt.Rows.Count)
            Assert.Equal("H", CStr(dtt.Rows(0)!ol_tipork))
            Assert.Equal(10D, dtt.Rows(0)!ol_quant)
            Assert.Equal(#3/17/2026#, dtt.Rows(0)!ol_datord)        ' 20/3 less 2 + Int(0.1 x 10) days
            Assert.Equal("Y", CStr(dtt.Rows(1)!ol_tipork))
            Assert.Equal("A", CStr(dtt.Rows(1)!ol_codart))
            Assert.Equal(20D, dtt.Rows(1)!ol_quant)
            ' The component row points to production proposal 1 as its parent.
            Assert.Equal(1, dtt.Rows(1)!ol_progrpad)
            Assert.Equal("I", CStr(a.Tab("SELECT ttd_tipo FROM ZZDISPSCA WHERE ttd_progrol = 1").Rows(0)(0)))

            Dim dttFasi = a.Tab("SELECT * FROM TTZZATT ORDER BY za_fase")
            Assert.Equal(2, dttFasi.Rows.Count)
            Assert.Equal(3D, dttFasi.Rows(0)!za_tempese)
            Assert.Equal(20, dttFasi.Rows(0)!za_fasesucc)
            Assert.Equal(6D, dttFasi.Rows(1)!za_tempese)
            Assert.Equal(70D, a.Tab("SELECT zs_valcont FROM TTZZASS WHERE zs_fase = 10").Rows(0)(0))

            Dim dttFs = a.Tab("SELECT * FROM ZZFABSEC")
            Assert.Single(dttFs.Rows)
            Assert.Equal("A", CStr(dttFs.Rows(0)!ttn_codart))
            Assert.Equal(20D, dttFs.Rows(0)!ttn_quant)
            ' A's secondary requirement is due on the parent's order date, 17 March, at level 1,
            ' with P as the parent.
            Assert.Equal(#3/17/2026#, dttFs.Rows(0)!ttn_datcons)
            Assert.Equal(1, dttFs.Rows(0)!ttn_liv)
            Assert.Equal("P", CStr(dttFs.Rows(0)!ttn_codpadref))
        End Using
    End Sub

    <Fact>
    Public Sub Trattadb_FittizioNellaStessaProposta_AcquistatoATrattaMp5()
        Using a As New Ambiente
            Articolo(a, "P", "P", "P")
            Articolo(a, "F", "F", "F")
            Articolo(a, "A", "M")
            ' F is a phantom inside P's BOM, so 10 × 2 × 3 = 60 of A go straight into proposal 1
            ' and F gets no row.
            Riga(a, "P", 1, "F", 2)
            Riga(a, "F", 1, "A", 3)
            Prepara(a)
            Assert.True(Esplodi(a, "P", 10), a.Testi())
            Dim dtt = a.Tab("SELECT ol_tipork, ol_codart, ol_quant, ol_progrpad FROM TTORLIST ORDER BY ol_progr")
            Assert.Equal(2, dtt.Rows.Count)
            Assert.Equal("A", CStr(dtt.Rows(1)!ol_codart))
            Assert.Equal(60D, dtt.Rows(1)!ol_quant)
            Assert.Equal(1, dtt.Rows(1)!ol_progrpad)

            ' A is of type M, so when exploded on its own it is expected to become purchase
            ' proposal O with progressive 3.
            Assert.True(Esplodi(a, "A", 5), a.Testi())
            Assert.Equal("O", CStr(a.Tab("SELECT ol_tipork FROM TTORLIST WHERE ol_progr = 3").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub TrattaMp5_PropostaAFornitoreRipartita_NonConsideratoNonScrive()
        Using a As New Ambiente
            Articolo(a, "M", "M")
            Articolo(a, "Z", "M", strConsmrp:="N")
            a.Sql("UPDATE ARTICO SET ar_ripriord = 'S', ar_minord = 0 WHERE ar_codart = 'M'")
            ' M splits its purchases between suppliers 200 and 300 at 60 and 40 percent, so 10
            ' gives 6 and 4. Each share gets its own ZZDISPSCA row of type H.
            a.Sql("INSERT INTO RIPFORN VALUES ('PROVA', 'M', 1, 200, 60), ('PROVA', 'M', 2, 300, 40)")
            Prepara(a)
            Assert.True(Acquisto(a, "M", 10), a.Testi())
            Dim dtt = a.Tab("SELECT ol_tipork, ol_conto, ol_quant FROM TTORLIST ORDER BY ol_progr")
            Assert.Equal(2, dtt.Rows.Count)
            Assert.Equal("O", CStr(dtt.Rows(0)!ol_tipork))
            Assert.Equal(200, dtt.Rows(0)!ol_conto)
            Assert.Equal(6D, dtt.Rows(0)!ol_quant)
            Assert.Equal(300, dtt.Rows(1)!ol_conto)
            Assert.Equal(4D, dtt.Rows(1)!ol_quant)
            Assert.Equal(2, a.Tab("SELECT * FROM ZZDISPSCA WHERE ttd_tipo = 'H'").Rows.Count)

            ' Z is marked ar_consmrp 'N'. The call still returns True, but it writes no proposal.
            Assert.True(Acquisto(a, "Z", 10), a.Testi())
            Assert.Equal(2, a.Tab("SELECT * FROM TTORLIST").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TrattaMp5_RipartizioneOltreIl100_NienteDopoIl100EOrdineAnticipato()
        Using a As New Ambiente
            Articolo(a, "M", "M", nRrfence:=10)
            a.Sql("UPDATE ARTICO SET ar_ripriord = 'S', ar_minord = 0")
            a.Sql("INSERT INTO RIPFORN VALUES ('PROVA', 'M', 1, 200, 60), ('PROVA', 'M', 2, 300, 50), ('PROVA', 'M', 3, 400, 30)")
            Prepara(a)
            Assert.True(Acquisto(a, "M", 3), a.Testi())
            ' 60 % to 200, the rest to 300, nothing to 400; ordered the lead time before the delivery
            Dim dtt = a.Tab("SELECT ol_conto || ':' || ol_quant, ol_datord FROM TTORLIST ORDER BY ol_progr")
            ' The shares sum to 140. Supplier 200 gets 3 × 0.6 = 1.8 and supplier 300 gets the
            ' remaining 3 - 1.8 = 1.2.
            Assert.Equal({"200:1.8", "300:1.2"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            ' The delivery of 20 March less the 10-day ar_rrfence gives 10 March.
            Assert.Equal(#3/10/2026#, dtt.Rows(1)!ol_datord)
        End Using
    End Sub

    <Fact>
    Public Sub Trattadb_RigaDiFase0_SoloConLaPrimaFase()
        Using a As New Ambiente
            Articolo(a, "P", "P", "P")
            Articolo(a, "E", "M")
            Riga(a, "P", 1, "E", 1)
            ' P is managed in phases 10 and 20, with 20 as its last phase. E's BOM row has phase
            ' 0.
            a.Sql("UPDATE ARTICO SET ar_gesfasi = 'S', ar_ultfase = 20 WHERE ar_codart = 'P'")
            a.Sql("INSERT INTO ARTFASI (codditt, af_codart, af_fase) VALUES ('PROVA', 'P', 10)")
            a.Sql("INSERT INTO ZZLLC VALUES ('PROVA', 'P', 10, 1)")
            a.Sql("INSERT INTO CICLI (codditt, dd_coddb, dd_fase, dd_perqta) VALUES ('PROVA', 'P', 10, 1), ('PROVA', 'P', 20, 1)")
            Prepara(a)
            Assert.True(Esplodi(a, "P", 10, 20), a.Testi())
            Assert.True(Esplodi(a, "P", 10, 10), a.Testi())
            ' Exploding phase 20 gives H for P at 20 with P at 10 as its Y component. Exploding
            ' phase 10 gives H with E, so the phase-0 row is expected only under the first phase.
            Assert.Equal("H:P:20 Y:P:10 H:P:10 Y:E:0", String.Join(" ", a.Tab("SELECT ol_tipork || ':' || ol_codart || ':' || ol_fase FROM TTORLIST ORDER BY ol_progr").
                                                                       Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
        End Using
    End Sub

    <Fact>
    Public Sub Trattadb_ComponenteAFasiConFase0_PresoAllUltimaFase()
        Using a As New Ambiente
            Articolo(a, "R", "P", "R")
            Articolo(a, "S", "S", "S")
            Riga(a, "R", 1, "S", 2)
            ' S has phases and its last is 20. R's BOM row of 2 is expected to draw S at phase 20:
            ' 3 × 2 = 6.
            a.Sql("UPDATE ARTICO SET ar_gesfasi = 'S', ar_ultfase = 20 WHERE ar_codart = 'S'")
            a.Sql("INSERT INTO ARTFASI (codditt, af_codart, af_fase) VALUES ('PROVA', 'S', 20)")
            a.Sql("INSERT INTO ZZLLC VALUES ('PROVA', 'S', 20, 1)")
            Prepara(a)
            Assert.True(Esplodi(a, "R", 3), a.Testi())
            Assert.Equal("20 6", String.Join(" ", a.Tab("SELECT ol_fase, ol_quant FROM TTORLIST WHERE ol_tipork = 'Y'").Rows(0).ItemArray))
        End Using
    End Sub

    <Fact>
    Public Sub Trattadb_FasiDelFantasmaConLaSuaQuantita()
        Using a As New Ambiente
            a.oEnt.bRiportaFasiFantasmi = True
            Articolo(a, "P", "P", "P")
            Articolo(a, "F", "F", "F")
            Riga(a, "P", 1, "F", 2)
            a.Sql("INSERT INTO CICLI (codditt, dd_coddb, dd_fase, dd_tempese, dd_perqta) VALUES ('PROVA', 'P', 10, 1, 1), ('PROVA', 'F', 5, 1, 1)")
            Prepara(a)
            Assert.True(Esplodi(a, "P", 3), a.Testi())
            ' Phantom F's phase 5 is expected among P's phases with F's quantity 2 × 3 = 6 and
            ' time 1 × 6. P's own phase 10 has 3 and 3.
            Assert.Equal("5 6 6|10 3 3", String.Join("|", a.Tab("SELECT za_fase, za_quant, za_tempese FROM TTZZATT ORDER BY za_fase").
                                                         Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
        End Using
    End Sub

    <Fact>
    Public Sub ConvQuantUM_FattoreDellArticolo_SenzaFattoreErrore()
        Using a As New Ambiente
            ' V converts 12 PZ to one CF and has no factor to SC. W's factor is 0.
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_unmis2, ar_conver, ar_confez2, ar_umdapra) VALUES " &
                  "('PROVA', 'V', 'PZ', 'CF', 12, 'SC', 'S'), ('PROVA', 'W', 'PZ', 'CF', 0, NULL, 'S')")
            Dim dQta As Decimal
            Dim strErr As String = ""
            Assert.True(a.oMenu.ConvQuantUM("PROVA", "V", "PZ", 30, 0, 0, 0, "CF", dQta, strErr))
            ' 30 PZ / 12 = 2.5 CF.
            Assert.Equal(2.5D, dQta)
            Assert.False(a.oMenu.ConvQuantUM("PROVA", "V", "PZ", 30, 0, 0, 0, "SC", dQta, strErr))
            Assert.Contains("manca il fattore di conversione da 'PZ' a 'SC'", strErr)

            ' The purchase proposal in the unit to order: the factor of V converts, W has none and the text is shown.
            Prepara(a)
            a.oEnt.bUsaUMCaricoSuMP = True
            ' With bUsaUMCaricoSuMP the proposal is in CF: 2.5 packages for 30 pieces.
            Assert.True(Acquisto(a, "V", 30), a.Testi())
            Dim dtt = a.Tab("SELECT ol_unmis, ol_colli, ol_quant FROM TTORLIST")
            Assert.Equal("CF", CStr(dtt.Rows(0)!ol_unmis))
            Assert.Equal(2.5D, dtt.Rows(0)!ol_colli)
            Assert.Equal(30D, dtt.Rows(0)!ol_quant)
            ' W still returns True, and the missing factor is reported only as text.
            Assert.True(Acquisto(a, "W", 30))
            Assert.Contains("articolo 'W', manca il fattore di conversione", a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub AssegnaDisponibilitaFabbNonAss_AssegnaLaDisponibilitaAlFabbisogno()
        Using a As New Ambiente
            Articolo(a, "A", "M")
            ' Row 1 is a requirement of 8 (row type 3) for order R 12. Row 2 is a supply of 5 (row
            ' type 0) from order O 7.
            a.Sql("INSERT INTO ZZASSDISP (codditt, tta_progr, instid, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fadatcons, " &
                  "tta_fatipork, tta_fanumord, tta_dstipork, tta_dsnumord, tta_dsdatcons, tta_commecaord, tta_tiporiga, tta_faimpl, tta_tcindtagl) VALUES " &
                  "('PROVA', 1, 0, 'A', 1, 0, 0, 8, '2026-03-10', 'R', 12, ' ', 0, '1900-01-01', 0, 3, 'N', 0), " &
                  "('PROVA', 2, 0, 'A', 1, 0, 0, 5, '1900-01-01', ' ', 0, 'O', 7, '2026-03-05', 0, 0, 'N', 0)")
            a.oEnt.dtDataElab = #3/1/2026#
            Assert.True(a.oEnt.AssegnaDisponibilitaFabbNonAss("A", 0, 0, 0, " "), a.Testi())
            Dim dtt = a.Tab("SELECT tta_tiporiga, tta_quant, tta_fanumord, tta_dsnumord FROM ZZASSDISP ORDER BY tta_tiporiga")
            Assert.Equal(2, dtt.Rows.Count)                     ' the supply is used up and its row goes
            Assert.Equal(1, dtt.Rows(0)!tta_tiporiga)
            ' All 5 are assigned in a type-1 row that links requirement 12 with supply 7, and 8 -
            ' 5 = 3 remain as type 3.
            Assert.Equal(5D, dtt.Rows(0)!tta_quant)
            Assert.Equal(12, dtt.Rows(0)!tta_fanumord)
            Assert.Equal(7, dtt.Rows(0)!tta_dsnumord)
            Assert.Equal(3, dtt.Rows(1)!tta_tiporiga)
            Assert.Equal(3D, dtt.Rows(1)!tta_quant)             ' still to assign
        End Using
    End Sub
End Class
