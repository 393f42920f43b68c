''' <summary>Article list and low-level codes, date grouping, end-of-run alert, temporary proposals, final check.</summary>
Public Class LlcTests

    ''' <summary>A -> B -> C with C also used directly in A; D stands alone.</summary>
    Private Sub Distinta(ByVal a As Ambiente)
        ' The four articles sit in ar_fascialiv bands 5 to 8. Only CreaLLCDaFasLiv8(False) reads
        ' these bands, so they play no part in codes computed from the bills.
        a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_coddb, ar_fascialiv) VALUES ('PROVA', 'A', 'DBA', 5), ('PROVA', 'B', 'DBB', 6), ('PROVA', 'C', NULL, 7), ('PROVA', 'D', NULL, 8)")
        ' C is reached twice: at depth 1 directly from A, and at depth 2 through A then B. The
        ' low-level code takes the deeper one, so C ends at 2, not 1.
        a.Sql("INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_coeff) VALUES ('PROVA', 'DBA', 1, 'B', 1), ('PROVA', 'DBA', 2, 'C', 2), ('PROVA', 'DBB', 1, 'C', 1)")
        ' This limit is far above the bill's depth of 2. The cyclic test lowers it to 6.
        a.oEnt.nMaxLiv = 50
    End Sub

    Private Function Livelli(ByVal a As Ambiente) As String
        ' Each row is article, phase and code run together, such as C0=2. Ordering by article and
        ' then phase keeps the string stable, so it can be compared exactly.
        Dim dtt = a.Tab("SELECT zln_codart || zln_fase || '=' || zln_llcode FROM ZZLLC WHERE codditt = 'PROVA' ORDER BY zln_codart, zln_fase")
        Return String.Join(" ", dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Function

    <Fact>
    Public Sub MRPCreaLLCArticoli_OgniArticoloAlLivelloPiuBasso()
        Using a As New Ambiente
            Distinta(a)
            Dim bRicorsione As Boolean
            Assert.True(a.oEnt.MRPCreaLLCArticoli(True, 0, 7, 12, False, False, bRicorsione))
            ' Worked codes: A and D appear under no bill line, so both stay at 0. B is one step
            ' under A. C takes 2, its deeper path.
            Assert.Equal("A0=0 B0=1 C0=2 D0=0", Livelli(a))
            Assert.False(bRicorsione)
            ' The messages must show a pass for level 2 and none for level 3, since no component
            ' lies deeper than 2.
            Assert.Contains("determinazione L.L.C. distinte (livello 2)", a.Testi())
            Assert.DoesNotContain("livello 3", a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub CreaListaArticoli_ConFiltroSoloArticoliFiltratiEComponenti()
        Using a As New Ambiente
            Distinta(a)
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord) VALUES ('PROVA', 'R', 2026, ' ', 1)")
            ' B and D have open lines (or_flevas 'N'), while A's line is marked 'S'.
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_fase, or_flevas) VALUES " &
                  "('PROVA', 'R', 2026, ' ', 1, 1, 'B', 0, 'N'), ('PROVA', 'R', 2026, ' ', 1, 2, 'D', 0, 'N'), ('PROVA', 'R', 2026, ' ', 1, 3, 'A', 0, 'S')")
            ' A is already listed under instance 9, yet the checks below expect only B and C there
            ' after the run.
            a.Sql("INSERT INTO TTSTLOCS (codditt, instid, tl_codart) VALUES ('PROVA', 9, 'A')")
            With a.oEnt
                .lIITTstlocs = 9
                .bFiltroArticoli = True
                .boptFILTAlcuni = True
                .nckFiltcosa(0) = 1
                .bImpegniFilt = True
                ' The extra WHERE text drops D's line, so of the two open lines only B's selects
                ' an article.
                .strSQLWHEREFiltICODBC = "AND or_codart <> 'D'"
                Assert.True(.CreaListaArticoli())
                Dim bRicorsione As Boolean
                Assert.True(.MRPCreaLLCArticoli(True, 0, 7, 12, True, False, bRicorsione))
                Assert.True(.CreaListaArticoliAddLLC())
            End With
            ' With only B and its component C in scope, B starts at 0 although it sits under A in
            ' the full bill. C is 1 rather than 2.
            Assert.Equal("B0=0 C0=1", Livelli(a))
            Dim dtt = a.Tab("SELECT tl_codart, tl_llcode, tl_livello FROM TTSTLOCS WHERE instid = 9 ORDER BY tl_codart")
            ' Each listed article gets the same value in both tl_llcode and tl_livello.
            Assert.Equal("B 0 0|C 1 1", String.Join("|", dtt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1) & " " & r(2))))
        End Using
    End Sub

    <Fact>
    Public Sub CreaListaArticoliAddLLC_ListaVuotaFermaIlLavoro()
        Using a As New Ambiente
            a.oEnt.bFiltroArticoli = True
            a.oEnt.lIITTstlocs = 3
            ' With the filter on and instance 3 empty, the step returns False and logs a message.
            Assert.False(a.oEnt.CreaListaArticoliAddLLC())
            Assert.Contains("Nessun articolo da trattare", a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub MRPCreaLLCArticoli_DistintaCiclicaSuperaLeRicorsioni()
        Using a As New Ambiente
            Distinta(a)
            a.Sql("UPDATE ARTICO SET ar_coddb = 'DBC' WHERE ar_codart = 'C'")
            ' DBC puts B under C while DBB puts C under B, closing a loop B, C, B that no depth
            ' can settle.
            a.Sql("INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_coeff) VALUES ('PROVA', 'DBC', 1, 'B', 1)")
            a.oEnt.nMaxLiv = 6
            Dim bRicorsione As Boolean
            ' Failure shows both in the False result and in bRicorsione, and the reason goes to
            ' the log file.
            Assert.False(a.oEnt.MRPCreaLLCArticoli(True, 0, 7, 12, False, False, bRicorsione))
            Assert.True(bRicorsione)
            Assert.Contains("Superato il numero massimo di ricorsioni", File.ReadAllText(a.oEnt.FileLog))
        End Using
    End Sub

    <Fact>
    Public Sub AggiornaLivello_FasiInCatenaEScritturaSuArtfasi()
        Using a As New Ambiente
            ' A uses phase 20 of P; phase 20 of P comes from its phase 10, which uses C.
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_coddb, ar_gesfasi, ar_ultfase) VALUES ('PROVA', 'A', 'DBA', 'N', 0), ('PROVA', 'P', 'DBP', 'S', 20), ('PROVA', 'C', NULL, 'N', 0)")
            a.Sql("INSERT INTO ARTFASI (codditt, af_codart, af_fase) VALUES ('PROVA', 'P', 10), ('PROVA', 'P', 20)")
            ' The first row links A to phase 20 of P through db_fasecomp. The second puts C under
            ' phase 10 of P's bill.
            a.Sql("INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_fase, db_fasecomp) VALUES ('PROVA', 'DBA', 1, 'P', 0, 20), ('PROVA', 'DBP', 1, 'C', 10, 0)")
            a.oEnt.nMaxLiv = 50
            Dim bRicorsione As Boolean
            Assert.True(a.oEnt.AggiornaLivello(False, False, True, bRicorsione))
            ' Worked chain: A is 0. Phase 20 of P is 1, under A. Phase 10 feeds phase 20, so it is
            ' 2. C, under phase 10, is 3. P's phase 0 is expected at 2, matching phase 10.
            Assert.Equal("A0=0 C0=3 P0=2 P10=2 P20=1", Livelli(a))
            Assert.Equal("10=2 20=1", String.Join(" ", a.Tab("SELECT af_fase || '=' || af_llcode FROM ARTFASI ORDER BY af_fase").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
            ' C's ARTICO row is checked only after the call with True first, and it must carry the
            ' 3 found in ZZLLC.
            Assert.True(a.oEnt.AggiornaLivello(True, False, True, bRicorsione))
            Assert.Equal(3, CInt(a.Tab("SELECT ar_llcode FROM ARTICO WHERE ar_codart = 'C'").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub CreaLLCDaFasLiv8_DaFasciaODaArticolo()
        Using a As New Ambiente
            Distinta(a)
            ' C is the only article given an ar_llcode, so the second call shows where that value
            ' goes.
            a.Sql("UPDATE ARTICO SET ar_llcode = 4 WHERE ar_codart = 'C'")
            Assert.True(a.oEnt.CreaLLCDaFasLiv8(False))
            ' With False the codes are the ar_fascialiv bands 5 to 8 set in Distinta, not the bill
            ' structure.
            Assert.Equal("A0=5 B0=6 C0=7 D0=8", Livelli(a))
            Assert.True(a.oEnt.CreaLLCDaFasLiv8(True))
            ' With True the codes come from ar_llcode: C keeps its 4, and the others, never given
            ' one, get 0.
            Assert.Equal("A0=0 B0=0 C0=4 D0=0", Livelli(a))
        End Using
    End Sub

    <Fact>
    Public Sub RaggDateEx_InizioOFineDelPeriodo()
        Using a As New Ambiente
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_perragg, ar_ggragg) VALUES ('PROVA', 'T', 'T', 0), ('PROVA', 'S', 'S', 0), ('PROVA', 'G', 'G', 1), ('PROVA', 'N', '', 0)")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_perragg, am_ggragg) VALUES ('PROVA', 'T', 2, 0, 'D', 0)")
            ' The caches are loaded after the inserts, so they hold T, S, G, N and T's warehouse-2
            ' row. X is in neither.
            a.oEnt.dttArtArti = a.Tab("SELECT * FROM ARTICO")
            a.oEnt.dttArtMaga = a.Tab("SELECT * FROM ARTMAGA")
            Dim dt As Date
            Dim d As Date = #8/14/2026#
            ' 14 Aug 2026 falls in T's July-to-September quarter. Looking back (-1) gives its
            ' first day, 1 Jul; without bRaggShift, +1 also gives 1 Jul.
            Assert.True(a.oEnt.RaggDateEx(d, False, "T", 0, 1, -1, dt))
            Assert.Equal(#7/1/2026#, dt)
            Assert.True(a.oEnt.RaggDateEx(d, False, "T", 0, 1, 1, dt))
            Assert.Equal(#7/1/2026#, dt)
            a.oEnt.bRaggShift = True
            ' With bRaggShift set, +1 moves to the last day of the quarter, 30 Sep, while -1 still
            ' gives 1 Jul.
            Assert.True(a.oEnt.RaggDateEx(d, False, "T", 0, 1, 1, dt))
            Assert.Equal(#9/30/2026#, dt)
            Assert.True(a.oEnt.RaggDateEx(d, False, "T", 0, 1, -1, dt))
            Assert.Equal(#7/1/2026#, dt)
            ' The warehouse row wins: decades (11-20).
            Assert.True(a.oEnt.RaggDateEx(d, False, "T", 0, 2, 1, dt))
            ' bRaggShift is still set, so +1 gives the last day of the decade.
            Assert.Equal(#8/20/2026#, dt)
            ' S groups by week. Friday 14 Aug 2026 lies in the week Monday 10 to Sunday 16 Aug, so
            ' +1 gives the 16th and -1 the 10th.
            Assert.True(a.oEnt.RaggDateEx(d, False, "S", 0, 1, 1, dt))
            Assert.Equal(#8/16/2026#, dt)
            Assert.True(a.oEnt.RaggDateEx(d, False, "S", 0, 1, -1, dt))
            Assert.Equal(#8/10/2026#, dt)
            ' G groups by 1 day, N has an empty period, and X has no row. Each returns True with
            ' the date unchanged.
            For Each strArt In {"G", "N", "X"}
                Assert.True(a.oEnt.RaggDateEx(d, False, strArt, 0, 1, 1, dt))
                Assert.Equal(d, dt)
            Next
            ' Here the day count 7 is passed directly, and Wednesday 19 Aug 2026 is pulled back to
            ' 17 Aug.
            Assert.Equal(#8/17/2026#, a.oEnt.RaggDate(False, #8/19/2026#, "G", 7, False, "", 0, 0, -1))
        End Using
    End Sub

    <Fact>
    Public Sub RaggDateHelper_StessiPeriodiDiRaggDate()
        Using a As New Ambiente
            For Each strPer In {"D", "Q", "B", "T", "R", "U"}
                For Each d In {#1/1/2024#, #2/29/2024#, #5/15/2025#, #6/16/2025#, #9/21/2025#, #12/31/2025#}
                    ' The helpers must match RaggDate for six periods. The dates cover a leap day,
                    ' a 15th and a 16th, and both ends of a year. False with -1 gives the start;
                    ' True with +1 gives the end.
                    Assert.Equal(a.oEnt.RaggDate(False, d, strPer, 0, False, "", 0, 0, -1), a.oEnt.RaggDateFirstDatePeriod(strPer, d))
                    Assert.Equal(a.oEnt.RaggDate(True, d, strPer, 0, False, "", 0, 0, 1), a.oEnt.RaggDateLastDatePeriod(strPer, d))
                Next
            Next
            ' M is outside the helper's periods. The date comes back unchanged, and the log
            ' records that the function cannot be used.
            Assert.Equal(#3/10/2026#, a.oEnt.RaggDateFirstDatePeriod("M", #3/10/2026#))
            Assert.Contains("non possibile utilizzare la funzione", File.ReadAllText(a.oEnt.FileLog))
        End Using
    End Sub

    <Fact>
    Public Sub AlertMRPEseguito_UnaRigaConIlNumeroDiProposte()
        Using a As New Ambiente
            a.oEnt.lContaOrList = 7
            a.oEnt.lOrdlistDel = 2
            ' Worked count: 7 proposals counted less 2 deleted gives the 5 in the message.
            Assert.True(a.oEnt.AlertMRPEseguito())
            Dim dtt = a.Tab("SELECT * FROM ALERT")
            Assert.Single(dtt.Rows)
            Assert.Equal("PROVA", CStr(dtt.Rows(0)!codditt))
            Assert.Equal("BSDBEMRP", CStr(dtt.Rows(0)!alr_programma))
            Assert.Contains("Elaborazione M.R.P. terminata con successo." & vbCrLf & "5 proposte d'ordine generate.", CStr(dtt.Rows(0)!alr_messaggio))
        End Using
    End Sub

    <Fact>
    Public Sub CancellaOrdlistX_SoloLeProposteTemporaneeDellaDitta()
        Using a As New Ambiente
            ' PROVA 1 has only ol_stato 'X', PROVA 3 has both fields 'X', PROVA 2 has neither, and
            ' ALTRA 1 belongs to another company.
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_stato) VALUES ('PROVA', 1, 'O', 'X'), ('PROVA', 2, 'H', ' '), ('PROVA', 3, 'X', 'X'), ('ALTRA', 1, 'O', 'X')")
            a.Sql("INSERT INTO ORDLISTATT (codditt, za_progr, za_fase) VALUES ('PROVA', 3, 10), ('PROVA', 2, 10)")
            Assert.True(a.oEnt.CancellaOrdlistX())
            ' PROVA's rows with ol_stato 'X' go, whatever their ol_tipork. ALTRA's row stays
            ' although its state is 'X'.
            Assert.Equal("ALTRA 1|PROVA 2", String.Join("|", a.Tab("SELECT codditt || ' ' || ol_progr FROM ORDLIST ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
            ' The phase row of deleted proposal 3 goes with it, and that of kept proposal 2 stays.
            Assert.Equal(2, CInt(a.Tab("SELECT za_progr FROM ORDLISTATT").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub EliminaRecordLLC_LasciaGliArticoliDelPiano()
        Using a As New Ambiente
            a.Sql("INSERT INTO ZZLLC (codditt, zln_codart, zln_fase, zln_llcode) VALUES ('PROVA', 'A', 0, 0), ('PROVA', 'B', 0, 1), ('PROVA', 'C', 0, 2), ('PROVA', 'D', 0, 0)")
            a.Sql("INSERT INTO TTSTLOCS (codditt, instid, tl_codart) VALUES ('PROVA', 4, 'A'), ('PROVA', 4, 'B'), ('PROVA', 4, 'C')")
            a.Sql("INSERT INTO ZZDISPSCA (codditt, ttd_codart) VALUES ('PROVA', 'B'), ('PROVA', 'C'), ('PROVA', 'D')")
            ' Only instance 5 matches lIIOrlist below, so B's row in instance 6 does not count.
            a.Sql("INSERT INTO TTORLIST (codditt, instid, ol_codart) VALUES ('PROVA', 5, 'C'), ('PROVA', 6, 'B')")
            With a.oEnt
                .bFiltroArticoli = True
                .nckSoloArtFilt = 1
                .lIITTstlocs = 4
                .lIIOrlist = 5
                .boptTuttiCoinvolti = True
                ' Kept are articles both in the list (A, B, C) and in ZZDISPSCA (B, C, D). So A
                ' and D lose their codes.
                Assert.True(.EliminaRecordLLC())
                Assert.Equal("B0=1 C0=2", Livelli(a))
                .boptSoloCritici = True
                ' boptSoloCritici also requires a row in instance 5, which leaves only C.
                Assert.True(.EliminaRecordLLC())
                Assert.Equal("C0=2", Livelli(a))
            End With
        End Using
    End Sub

    <Fact>
    Public Sub AssegnaDisponibilitaTestFinale_RegistraSoloLeDifferenze()
        Using a As New Ambiente
            ' Per article, the ttd_quantass sums are A 6, B 5 and E 0.0004.
            a.Sql("INSERT INTO ZZDISPSCA (codditt, ttd_codart, ttd_codmaga, ttd_commeca, ttd_faseterz, ttd_tcindtagl, ttd_quant, ttd_quantass) VALUES " &
                  "('PROVA', 'A', 1, 0, 0, 0, 10, 6), ('PROVA', 'A', 1, 0, 0, 0, -6, 0), ('PROVA', 'B', 1, 0, 0, 0, 5, 5), ('PROVA', 'E', 1, 0, 0, 0, 3, 0.0004)")
            ' The tiporiga 0 rows give A 6 and B 4. B's tiporiga 3 row of 9 stays out of the B
            ' total expected below.
            a.Sql("INSERT INTO ZZASSDISP (codditt, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_tcindtagl, tta_quant, tta_tiporiga, " &
                  "tta_fatipork, tta_faprogrol, tta_dstipork, tta_dsprogrol) VALUES " &
                  "('PROVA', 'A', 1, 0, 0, 0, 6, 0, 'Y', 11, 'O', 10), ('PROVA', 'B', 1, 0, 0, 0, 4, 0, 'R', 1, 'H', 12), ('PROVA', 'B', 1, 0, 0, 0, 9, 3, 'R', 2, ' ', 0)")
            ' Proposal 9 lies below lPrimoRk = 10 and is skipped despite its 99. The others are
            ' compared with the ZZASSDISP rows that point to them.
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_codart, ol_quant) VALUES " &
                  "('PROVA', 9, 'O', 'A', 99), ('PROVA', 10, 'O', 'A', 6), ('PROVA', 11, 'Y', 'A', 7), ('PROVA', 12, 'H', 'B', 4), ('PROVA', 13, 'H', 'B', 2)")
            a.oEnt.lPrimoRk = 10
            Assert.True(a.oEnt.AssegnaDisponibilitaTestFinale())
            Dim aRighe = File.ReadAllLines(a.oEnt.FileLog).Where(Function(s) s.Contains("TEST ZZASSDISP")).ToArray
            ' Three differences are expected: B, 5 against 4; Y/11 as a requirement, 7 against 6;
            ' H/13 as availability, 2 against none. A, O/10 and H/12 match, and E's 0.0004 gives
            ' no line.
            Assert.Equal(3, aRighe.Length)
            Assert.Contains("articolo B, fase 0, taglia '', magazzino 1, commessa 0: ZZDISPSCA=5, ZZASSDISP=4", aRighe(0))
            Assert.Contains("(fabbisogni) proposte d'ordine Y/11, articolo A: ORDLIST=7, ZZASSDISP=6", aRighe(1))
            Assert.Contains("(disponibilità) proposte d'ordine H/13, articolo B: ORDLIST=2, ZZASSDISP=0", aRighe(2))
        End Using
    End Sub

End Class
