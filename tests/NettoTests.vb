''' <summary>Net requirements by low-level code, reorder policies, availability reading and assignment.</summary>
Public Class NettoTests

    ''' <summary>The caches, instance ids and options that Elabora sets before step 8.</summary>
    Private Shared Sub Prepara(a As Ambiente)
        With a.oEnt
            .oCldEmrp.Leggi_ARTICO("PROVA", .dttArtArti)
            .oCldEmrp.Leggi_ARTMAGA_ARTICO("PROVA", .dttArtMaga)
            .oCldEmrp.Leggi_TABMAGA("PROVA", .dttTabMaga)
            .lIIOrlist = 1 : .lIIOrlisttc = 2 : .lIIzzatt = 3 : .lIIzzass = 4 : .lIITTstlocs = 5
            .nMaxLiv = 50
            .dtDataElab = #3/1/2026#
            .strDatelab = "2026-03-01"
            For i As Integer = 0 To 6
                .nchkNetfabpri(i) = 1
            Next
        End With
    End Sub

    ''' <summary>An article with its low-level code of the run (ZZLLC).</summary>
    Private Shared Sub Articolo(a As Ambiente, strCodart As String, strTipo As String, nLLC As Integer, Optional strCoddb As String = Nothing,
                                Optional dMaxLotto As Decimal = 0, Optional strGescomm As String = "N")
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_tipoart, ar_coddb, ar_forn, ar_polriord, ar_maxlotto, ar_gescomm) " &
              "VALUES ('PROVA', @art, 'PZ', @tipo, @db, 100, 'G', @max, @comm)", "@art", strCodart, "@tipo", strTipo, "@db", strCoddb,
              "@max", dMaxLotto, "@comm", strGescomm)
        a.Sql("INSERT INTO ZZLLC VALUES ('PROVA', @art, 0, @llc)", "@art", strCodart, "@llc", nLLC)
    End Sub

    ''' <summary>A primary requirement of a customer order line, in warehouse 1.</summary>
    Private Shared Sub Fabbisogno(a As Ambiente, strCodart As String, dQuant As Decimal, strDatcons As String, Optional lCommeca As Integer = 0)
        a.Sql("INSERT INTO ZZFABPRI (codditt, instid, ttp_progr, ttp_codart, ttp_codmaga, ttp_datcons, ttp_datord, ttp_tipork, ttp_anno, ttp_serie, " &
              "ttp_numord, ttp_riga, ttp_unmis, ttp_ump, ttp_colli, ttp_quant, ttp_commeca, ttp_codclie) " &
              "VALUES ('PROVA', 0, (SELECT COUNT(*) + 1 FROM ZZFABPRI), @art, 1, @data, @data, 'R', 2026, 'A', 12, 3, 'PZ', 'PZ', @q, @q, @comm, 77)",
              "@art", strCodart, "@data", strDatcons, "@q", dQuant, "@comm", lCommeca)
    End Sub

    ''' <summary>An availability movement of warehouse 1 (as step 3 writes it).</summary>
    Private Shared Sub Disponibilita(a As Ambiente, strCodart As String, dQuant As Decimal, strDatcons As String, Optional strTipo As String = "A",
                                     Optional lCommeca As Integer = 0)
        a.Sql("INSERT INTO ZZDISPSCA (codditt, instid, ttd_progr, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_commeca, ttd_commecaord, " &
              "ttd_faseterz, ttd_tcindtagl, ttd_ump, ttd_colli, ttd_quant, ttd_tipo, ttd_quantass) " &
              "VALUES ('PROVA', 0, (SELECT COUNT(*) + 1 FROM ZZDISPSCA), @art, 1, @data, ' ', @comm, @comm, 0, 0, 'PZ', @q, @q, @tipo, 0)",
              "@art", strCodart, "@data", strDatcons, "@q", dQuant, "@tipo", strTipo, "@comm", lCommeca)
    End Sub

    Private Shared Function Proposte(a As Ambiente, strTipork As String) As String
        Return String.Join(" ", a.Tab("SELECT ol_codart || ':' || CAST(ol_quant AS INTEGER) FROM TTORLIST WHERE ol_tipork = @t ORDER BY ol_progr",
                                      "@t", strTipork).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Function

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_NettaEAssegnaLaDisponibilita()
        Using a As New Ambiente
            Articolo(a, "A", "M", 0)
            Fabbisogno(a, "A", 100, "2026-03-20")
            Disponibilita(a, "A", 30, "2026-03-01")
            a.oEnt.oCldEmrp.CreaDispSca8_18("PROVA")
            Prepara(a)
            a.oEnt.bTrattaZZAssDisp = True
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            Assert.Equal("A:70", Proposte(a, "O"))
            ' the requirement is a movement of the availability, and the availability is assigned to it: 30 of stock, 70 of the proposal
            Assert.Equal(-100D, a.Tab("SELECT ttd_quant FROM ZZDISPSCA WHERE ttd_tipo = 'S'").Rows(0)(0))
            Dim dtt = a.Tab("SELECT tta_dstipork, tta_quant, tta_fatipork, tta_fanumord FROM ZZASSDISP WHERE tta_tiporiga = 1 ORDER BY tta_progr")
            Assert.Equal(2, dtt.Rows.Count)
            Assert.Equal(30D, dtt.Rows(0)!tta_quant)
            Assert.Equal("O", CStr(dtt.Rows(1)!tta_dstipork))
            Assert.Equal(70D, dtt.Rows(1)!tta_quant)
            Assert.Equal("R", CStr(dtt.Rows(0)!tta_fatipork))
            Assert.Equal(12, dtt.Rows(0)!tta_fanumord)
            Assert.Empty(a.Tab("SELECT * FROM ZZASSDISP WHERE tta_tiporiga = 3 AND tta_quant > 0").Rows)
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_CopertoDallaGiacenza_NessunaProposta()
        Using a As New Ambiente
            Articolo(a, "A", "M", 0)
            Fabbisogno(a, "A", 100, "2026-03-20")
            Disponibilita(a, "A", 120, "2026-03-01")
            Prepara(a)
            Assert.False(a.oEnt.CreaNetFabSecLowLevelCode8())
            Assert.Contains("Tutti i fabbisogni sono già soddisfatti dalle disponibilità.", a.Testi())
            Assert.Empty(a.Tab("SELECT * FROM TTORLIST").Rows)
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_IComponentiSonoNettatiAlLivelloSeguente()
        Using a As New Ambiente
            Articolo(a, "P", "P", 0, "P")
            Articolo(a, "C", "M", 1)
            a.Sql("INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_coeff) VALUES ('PROVA', 'P', 1, 'C', 2)")
            Fabbisogno(a, "P", 10, "2026-03-20")
            Disponibilita(a, "C", 5, "2026-03-01")
            Prepara(a)
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            Assert.Equal("P:10", Proposte(a, "H"))
            Assert.Equal("C:20", Proposte(a, "Y"))
            Assert.Equal("C:15", Proposte(a, "O"))           ' the component's requirement of 20 less its stock of 5
            Assert.Equal(1, a.Tab("SELECT ttn_fascialiv FROM ZZFABSEC WHERE ttn_codart = 'C'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_OltreIlLottoMassimoPiuProposte()
        Using a As New Ambiente
            Articolo(a, "A", "M", 0, dMaxLotto:=40)
            Fabbisogno(a, "A", 100, "2026-03-20")
            Prepara(a)
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            Assert.Equal("A:40 A:40 A:20", Proposte(a, "O"))
        End Using
    End Sub

    <Fact>
    Public Sub LeggiEsistenza8_DisponibilitaAllaData()
        Using a As New Ambiente
            Articolo(a, "A", "M", 0)
            Disponibilita(a, "A", 10, "2026-03-01", lCommeca:=5)
            Disponibilita(a, "A", -4, "2026-03-05", "S", 5)
            Disponibilita(a, "A", 20, "2026-03-15", "B", 5)
            Disponibilita(a, "A", 7, "2026-03-01", lCommeca:=9)
            Prepara(a)
            Dim dEsist, dPredef As Decimal
            Assert.True(a.oEnt.LeggiEsistenza8("A", 0, 1, #3/10/2026#, 5, 0, dPredef, 0, dEsist))
            Assert.Equal(6D, dEsist)                                 ' the order of the 15th comes later
            Assert.Equal(0D, dPredef)
            a.oEnt.bConsideraCommessaPredef = True
            a.oEnt.lCommessaPredef = 9
            Assert.True(a.oEnt.LeggiEsistenza8("A", 0, 1, #3/10/2026#, 5, 0, dPredef, 0, dEsist))
            Assert.Equal(7D, dPredef)                                ' the stock of the default job
            Assert.True(a.oEnt.LeggiEsistenza8("A", 0, 1, #3/10/2026#, 5, 10, dPredef, 0, dEsist))
            Assert.Equal(26D, dEsist)                                ' 10 days of anticipation: also read on the 20th, the larger wins
            a.oEnt.bRaggArtico = True
            a.oEnt.bRaggShift = True
            Assert.True(a.oEnt.LeggiEsistenza8("A", 0, 1, #3/10/2026#, 5, 0, dPredef, 0, dEsist, "M", 0))
            Assert.Equal(26D, dEsist)                                ' grouped by month: valued at the end of the period
            Dim dOrdImp As Decimal
            Assert.True(a.oEnt.LeggiEsistenza8OrdImp("A", 0, 0, 1, #3/10/2026#, 9, 0, dOrdImp))
            Assert.Equal(7D, dOrdImp)
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecOrdImp_LaDisponibilitaDellaCommessaPrimaDelNetto()
        For Each bNonPreassegnare As Boolean In {False, True}
            Using a As New Ambiente
                Articolo(a, "N", "M", 0)
                Fabbisogno(a, "N", 50, "2026-03-10", 7)
                Fabbisogno(a, "N", 30, "2026-03-20", 5)
                ' a supplier order of 40 placed for job 5 (free for the netting: the article is not managed by job)
                a.Sql("INSERT INTO ZZDISPSCA (codditt, ttd_progr, ttd_codart, ttd_codmaga, ttd_datcons, ttd_commeca, ttd_commecaord, ttd_faseterz, " &
                      "ttd_tcindtagl, ttd_ump, ttd_colli, ttd_quant, ttd_tipo, ttd_quantass) VALUES ('PROVA', 1, 'N', 1, '2026-03-01', 0, 5, 0, 0, 'PZ', 40, 40, 'B', 0)")
                Prepara(a)
                a.oEnt.bNonPreassegnareArticoliCommOrdImp = bNonPreassegnare
                Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
                If bNonPreassegnare Then
                    ' netted by date: job 7 on the 10th takes 40 of job 5's order, and job 5 on the 20th is all to order
                    Assert.Equal("N:10 N:30", Proposte(a, "O"))
                    Assert.Equal(2, a.Tab("SELECT COUNT(*) FROM MRP_ORDIMP").Rows(0)(0))
                Else
                    ' job 5's 30 is covered by its own order first and taken out of the netting; job 7 nets against the 10 left
                    Assert.Equal("N:40", Proposte(a, "O"))
                    Assert.Equal(30D, a.Tab("SELECT ttd_quantass FROM ZZDISPSCA WHERE ttd_progr = 1").Rows(0)(0))
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CreaNetFabSecOrdImp_PreassegnazioneFinoAlProgressivo()
        Using a As New Ambiente
            Articolo(a, "P", "M", 0, strGescomm:="S")
            Disponibilita(a, "P", -5, "2026-03-01", lCommeca:=5)
            Disponibilita(a, "P", 10, "2026-03-11", "B", 5)
            Disponibilita(a, "P", 3, "2026-03-31", "B", 5)
            Fabbisogno(a, "P", 6, "2026-03-21", 5)
            Fabbisogno(a, "P", 8, "2026-04-10", 5)
            Prepara(a)
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            ' the job's stock of -5 takes 5 of the +10 order: 5 and 3 are assigned, 14 - 8 = 6 to order
            Assert.Equal("P:6", Proposte(a, "O"))
            ' the requirement of 8 covered by the job is recorded with its own quantity
            Assert.Equal(-8D, a.Tab("SELECT ttd_colli FROM ZZDISPSCA WHERE ttd_tipo = 'S' AND ttd_quant = 0").Rows(0)(0))
            Assert.Equal("5 3", String.Join(" ", a.Tab("SELECT CAST(ttd_quantass AS INTEGER) FROM ZZDISPSCA WHERE ttd_tipo = 'B' ORDER BY ttd_progr").
                                                 Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_PassoDelPuntoDiRiordino()
        Using a As New Ambiente
            PuntoDiRiordino(a, 12)
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            ' 12 in stock and 3 on order, at any date, are below the reorder point of 20: 5 to order, raised to the lot of 10,
            ' due after the article's lead time from the processing date
            Assert.Equal("R:10", Proposte(a, "O"))
            Assert.Equal(#3/5/2026#, a.Tab("SELECT ol_datcons FROM TTORLIST").Rows(0)(0))
        End Using
        Using a As New Ambiente
            ' a ROP row whose only reference is progrpv is a movement of the availability, as one of an order: 12 + 3 - 7 = 8, 12 to order in lots of 10
            a.Sql("INSERT INTO ZZFABPRI (codditt, instid, ttp_progr, ttp_codart, ttp_codmaga, ttp_datcons, ttp_datord, ttp_tipork, ttp_numord, " &
                  "ttp_unmis, ttp_ump, ttp_colli, ttp_quant, ttp_commeca, ttp_progrpv, ttp_totgg) VALUES ('PROVA', 0, 2, 'R', 1, '2026-02-28', '2026-02-28', ' ', 0, 'PZ', 'PZ', 7, 7, 0, 4, 1)")
            PuntoDiRiordino(a, 12)
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            Assert.Equal(-7D, a.Tab("SELECT ttd_quant FROM ZZDISPSCA WHERE ttd_tipo = 'S' AND ttd_progrpv = 4").Rows(0)(0))
            Assert.Equal("R:20", Proposte(a, "O"))
        End Using
    End Sub

    ''' <summary>A reorder-point article R (point 20, lot 10) with its implicit requirement (no document, no quantity) and stock.</summary>
    Private Shared Sub PuntoDiRiordino(a As Ambiente, dGiac As Decimal)
        Articolo(a, "R", "M", 0)
        a.Sql("UPDATE ARTICO SET ar_polriord = 'M', ar_scomin = 20, ar_minord = 10, ar_rrfence = 4")
        a.Sql("INSERT INTO ZZFABPRI (codditt, instid, ttp_progr, ttp_codart, ttp_codmaga, ttp_datcons, ttp_datord, ttp_tipork, ttp_numord, " &
              "ttp_unmis, ttp_ump, ttp_colli, ttp_quant, ttp_commeca, ttp_totgg) VALUES ('PROVA', 0, 1, 'R', 1, '2026-03-01', '2026-03-01', ' ', 0, 'PZ', 'PZ', 0, 0, 0, 1)")
        Disponibilita(a, "R", dGiac, "2026-03-01")
        Disponibilita(a, "R", 3, "2026-05-01", "B")
        Prepara(a)
        a.oEnt.bNuovaGestROP = True
        a.oEnt.nchkDomande(3) = 1
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_PuntoDiRiordinoCoperto_NessunaProposta()
        Using a As New Ambiente
            PuntoDiRiordino(a, 30)
            Assert.False(a.oEnt.CreaNetFabSecLowLevelCode8())
            Assert.Empty(a.Tab("SELECT * FROM TTORLIST").Rows)
        End Using
    End Sub

    <Fact>
    Public Sub CreaNetFabSecLowLevelCode8_SoloGliArticoliDelFiltro()
        Using a As New Ambiente
            Articolo(a, "A", "M", 0)
            Articolo(a, "B", "M", 0)
            Fabbisogno(a, "A", 10, "2026-03-20")
            Fabbisogno(a, "B", 20, "2026-03-20")
            a.Sql("INSERT INTO TTSTLOCS (codditt, instid, tl_codart, tl_llcode, tl_fase) VALUES ('PROVA', 5, 'A', 0, 0)")
            Prepara(a)
            a.oEnt.bFiltroArticoli = True
            Assert.True(a.oEnt.CreaNetFabSecLowLevelCode8(), a.Testi())
            Assert.Equal("A:10", Proposte(a, "O"))
        End Using
    End Sub

    Private Shared Function Politica(ByVal a As Ambiente, ByVal strCodart As String, ByVal nMaga As Integer, ByVal dEsist As Decimal,
                              ByVal dFabb As Decimal, Optional ByRef dMaxLotto As Decimal = 0) As Decimal
        Dim dQuant, dColli As Decimal
        Assert.True(a.oEnt.ApplicaPolRiordLLC8(strCodart, 0, nMaga, dEsist, dFabb, dFabb, "PZ", "PZ", 0, 0, 0, dQuant, dColli, dMaxLotto, 0, 0))
        Assert.Equal(dQuant, dColli)
        Return dQuant
    End Function

    <Fact>
    Public Sub ApplicaPolRiordLLC8_PoliticheDiRiordino()
        Using a As New Ambiente
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_polriord, ar_scomin, ar_scomax, ar_minord, ar_sublotto, ar_maxlotto) VALUES " &
                  "('PROVA', 'G', 'PZ', 'G', 0, 0, 0, 0, 0), ('PROVA', 'F', 'PZ', 'F', 0, 0, 10, 0, 0), ('PROVA', 'FS', 'PZ', 'F', 0, 0, 10, 4, 0), " &
                  "('PROVA', 'O', 'PZ', 'O', 0, 0, 10, 0, 0), ('PROVA', 'M', 'PZ', 'M', 20, 0, 10, 0, 0), ('PROVA', 'N', 'PZ', 'N', 20, 100, 0, 0, 0), " &
                  "('PROVA', 'AM', 'PZ', 'G', 0, 0, 0, 0, 0)")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_polriord, am_minord, am_maxlotto) VALUES ('PROVA', 'AM', 1, 0, 'O', 50, 200)")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_applotti) VALUES ('PROVA', 1, 'S'), ('PROVA', 2, 'N')")
            Prepara(a)
            Assert.Equal(70D, Politica(a, "G", 1, 30, 100))        ' pure requirement: the shortfall
            Assert.Equal(0D, Politica(a, "G", 1, 120, 100))        ' covered by stock: nothing
            Assert.Equal(30D, Politica(a, "F", 1, 0, 25))          ' lot: multiples of the minimum
            Assert.Equal(28D, Politica(a, "FS", 1, 0, 25))         ' 20 + the rest in sublots of 4
            Assert.Equal(10D, Politica(a, "O", 1, 0, 7))           ' minimum lot: a floor only
            Assert.Equal(25D, Politica(a, "O", 1, 0, 25))
            Assert.Equal(10D, Politica(a, "M", 1, 30, 15))         ' below the reorder point (15 < 20): 5, raised to the lot
            Assert.Equal(0D, Politica(a, "M", 1, 50, 15))          ' above it: nothing
            Assert.Equal(95D, Politica(a, "N", 1, 50, 45))         ' restore the stock to its maximum: 100 - 5
            Assert.Equal(25D, Politica(a, "F", 2, 0, 25))          ' warehouse without lots: F becomes G
            Dim dMaxLotto As Decimal
            Assert.Equal(50D, Politica(a, "AM", 1, 0, 10, dMaxLotto)) ' ARTMAGA's policy wins over ARTICO's
            Assert.Equal(200D, dMaxLotto)
            Assert.Equal(10D, Politica(a, "AM", 2, 0, 10))         ' no ARTMAGA row for warehouse 2: ARTICO's G
        End Using
    End Sub
End Class
