''' <summary>Step 4: the independent demand (CreaDomind8).</summary>
Public Class DomindTests

    ''' <summary>
    ''' Every test here starts from this: the elaboration date is 15 June 2026 and the job-order
    ''' range is 0 to 10. Rows with a job order outside the range are expected to be dropped, and
    ''' dates moved forward land on 15 June.
    ''' </summary>
    Private Shared Sub Imposta(ByVal a As Ambiente)
        With a.oEnt
            .strDatelab = NTSCStr(#6/15/2026#)
            .lCommecain = 0
            .lCommecafi = 10
        End With
    End Sub

    ''' <summary>codart/warehouse/kind/quantity of each demand row, in the order written.</summary>
    Private Shared Function Righe(ByVal a As Ambiente) As String
        ' Rows are read in tti_progr order, so each expected string also checks the order in which
        ' the demand rows were written. The kind is trimmed, so a blank kind shows as two adjacent
        ' slashes, as in "L/1//5".
        Return String.Join(" ", a.Tab("SELECT tti_codart, tti_codmaga, tti_tipork, tti_quant FROM ZZDOMIND WHERE codditt = 'PROVA' ORDER BY tti_progr").Rows.
                           Cast(Of DataRow).Select(Function(r) r(0) & "/" & r(1) & "/" & Trim(NTSCStr(r(2))) & "/" & NTSCDec(r(3))))
    End Function

    <Fact>
    Public Sub ImpegniClienti_RigheAperteNelFiltro()
        ' Each of the seven order rows is built to meet one filter. Only the first and the sixth
        ' are expected to become demand.
        Using a As New Ambiente
            Imposta(a)
            ' Article A is flagged 'S' in both ARTICO columns and B is flagged 'N'. The row of B
            ' (row 4) is expected to be dropped.
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_gescomm, ar_inven) VALUES ('PROVA', 'A', 'S', 'S'), ('PROVA', 'B', 'N', 'N')")
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord, ot_conto, ot_datdoc) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 100, '2026-05-01'), ('PROVA', 'V', 2026, 'A', 2, 200, '2026-05-02'), ('ALTRA', 'R', 2026, 'A', 1, 100, '2026-05-01')")
            ' Row 1 is expected to stay open for 10 ordered - 3 evaded - 2 prepared = 5. Row 2 is
            ' closed (or_flevas 'S'), row 3 has job order 50, outside 0..10, and the last row
            ' belongs to company ALTRA.
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_commeca, or_datcons, " &
                  "or_unmis, or_ump, or_colli, or_quant, or_quaeva, or_quapre, or_flevas) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 1, 'A', 1, 5, '2026-07-01', 'CF', 'PZ', 20, 10, 3, 2, 'N'), " &
                  "('PROVA', 'R', 2026, 'A', 1, 2, 'A', 1, 5, '2026-07-01', 'PZ', 'PZ', 4, 4, 0, 0, 'S'), " &
                  "('PROVA', 'R', 2026, 'A', 1, 3, 'A', 1, 50, '2026-07-01', 'PZ', 'PZ', 4, 4, 0, 0, 'N'), " &
                  "('PROVA', 'R', 2026, 'A', 1, 4, 'B', 1, 5, '2026-07-01', 'PZ', 'PZ', 4, 4, 0, 0, 'N'), " &
                  "('PROVA', 'R', 2026, 'A', 1, 5, 'A', 2, 5, '2026-07-01', 'PZ', 'PZ', 7, 7, 0, 0, 'N'), " &
                  "('PROVA', 'V', 2026, 'A', 2, 1, 'A', 1, 0, '2026-08-01', 'PZ', 'PZ', 8, 8, 0, 0, 'N'), " &
                  "('ALTRA', 'R', 2026, 'A', 1, 1, 'A', 1, 5, '2026-07-01', 'PZ', 'PZ', 9, 9, 0, 0, 'N')")
            With a.oEnt
                ' Switches 0 and 4 are the only sources turned on. The expected result holds rows
                ' of kind R and V and nothing else.
                .nchkDomande(0) = 1
                .nchkDomande(4) = 1
                .bImpegniSel = True
                ' This filter on ORDRIG columns removes row 5, which sits in warehouse 2.
                .strSQLWHERE = "AND or_codmaga <> 2"
                ' With this flag the V row is expected to take the elaboration date as its order
                ' date. The R row keeps the ot_datdoc of its header, 1 May.
                .bDatOrdICAElab = True
            End With
            Assert.True(a.oEnt.CreaDomind8())
            Assert.Equal("A/1/R/5 A/1/V/8", Righe(a))
            Dim r As DataRow = a.Tab("SELECT * FROM ZZDOMIND WHERE tti_tipork = 'R'").Rows(0)
            Assert.Equal(#7/1/2026#, NTSCDate(r!tti_datcons))
            Assert.Equal(#5/1/2026#, NTSCDate(r!tti_datord))
            ' The order had 20 packages for 10 pieces and half of it is still open, so 20 × 5 / 10
            ' = 10 packages are expected.
            Assert.Equal(10D, NTSCDec(r!tti_colli))
            ' Job order 5 is expected both as tti_commeca and as tti_commecaord, and the customer
            ' 100 comes from the header's ot_conto.
            Assert.Equal("5 5 100 2026 A 1 1", String.Join(" ", r!tti_commeca, r!tti_commecaord, r!tti_codclie, r!tti_anno, r!tti_serie, r!tti_numord, r!tti_riga))
            Assert.Equal(#6/15/2026#, NTSCDate(a.Tab("SELECT tti_datord FROM ZZDOMIND WHERE tti_tipork = 'V'").Rows(0)(0)))
            ' The progress text shows this source as step 2 of 27.
            Assert.Contains("2 di 27: riporto impegni clienti", a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub AltreFonti_SoloQuelleAccese()
        Using a As New Ambiente
            Imposta(a)
            ' The reorder candidates are R1 (policy M, minimum 10), R2 (policy G, minimum 5) and
            ' R3 (policy N, minimum 4, stock warehouse 2). L, P and C have policy G and no
            ' minimum.
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_polriord, ar_scomin, ar_magstock) VALUES ('PROVA', 'L', 'PZ', 'G', 0, 0), " &
                  "('PROVA', 'P', 'PZ', 'G', 0, 0), ('PROVA', 'C', 'PZ', 'G', 0, 0), ('PROVA', 'R1', 'PZ', 'M', 10, 0), ('PROVA', 'R2', 'PZ', 'G', 5, 0), " &
                  "('PROVA', 'R3', 'PZ', 'N', 4, 2)")
            ' Production list 1 lies in lDacodlpro..lAcodlpro (1..5) and gives 6 - 1 = 5. List 9
            ' lies outside that range and is expected to be dropped.
            a.Sql("INSERT INTO LISTPROD (codditt, lp_codlpro, lp_progr, lp_codart, lp_codmaga, lp_datcons, lp_commeca, lp_quant, lp_quaeva) VALUES " &
                  "('PROVA', 1, 77, 'L', 1, '2026-07-01', 0, 6, 1), ('PROVA', 9, 78, 'L', 1, '2026-07-01', 0, 6, 0)")
            ' Task 3 and task 4 differ only in their fifth value. With nckSoloTaskRilasciati set,
            ' only task 3's rows are expected.
            a.Sql("INSERT INTO PMTASK VALUES ('PROVA', 5, 3, 'A', 'S', 'S'), ('PROVA', 5, 4, 'A', 'N', 'S')")
            ' The second row of task 3 has warehouse 0 and no date. It is expected under warehouse
            ' 9, which is nMagazInternoTransitoSL, with kind R, as "P/9/R/3".
            a.Sql("INSERT INTO PMAPPROV (codditt, pa_commeca, pa_taskid, pa_riga, pa_codart, pa_codmaga, pa_datcons, pa_quant) VALUES " &
                  "('PROVA', 5, 3, 1, 'P', 1, '2026-07-01', 2), ('PROVA', 5, 3, 2, 'P', 0, NULL, 3), ('PROVA', 5, 4, 1, 'P', 1, '2026-07-01', 9)")
            ' Only order 10 (kind H, ot_flconf 'S') is expected to give a row, its line C for 6.
            ' Order 11 is not confirmed, and the '#' and 'X' orders are expected to be ignored.
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord, ot_flconf) VALUES ('PROVA', 'H', 2026, ' ', 10, 'S'), " &
                  "('PROVA', 'H', 2026, ' ', 11, 'N'), ('PROVA', '#', 2026, ' ', 12, 'S'), ('PROVA', 'X', 2026, ' ', 13, 'S')")
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_commeca, or_datcons, or_quant) VALUES " &
                  "('PROVA', 'Y', 2026, ' ', 10, 1, 'C', 1, 0, '2026-07-01', 6), ('PROVA', 'Y', 2026, ' ', 11, 1, 'C', 1, 0, '2026-07-01', 5), " &
                  "('PROVA', '#', 2026, ' ', 12, 1, 'C', 1, 0, '2026-07-01', 4), ('PROVA', 'X', 2026, ' ', 13, 1, 'C', 1, 0, '2026-07-01', 3)")
            ' Of these proposals only 501, of kind Y and child of 500, is expected, as "C/1/Y/7".
            ' Rows 500 and 502 add nothing.
            a.Sql("INSERT INTO ORDLIST (codditt, ol_progr, ol_tipork, ol_flconf, ol_codart, ol_magaz, ol_datcons, ol_quant, ol_progrpad) VALUES " &
                  "('PROVA', 500, 'H', 'N', 'L', 1, '2026-07-01', 1, 0), ('PROVA', 501, 'Y', 'N', 'C', 1, '2026-07-01', 7, 500), " &
                  "('PROVA', 502, 'X', 'N', 'C', 1, '2026-07-01', 8, 0)")
            a.Sql("INSERT INTO ESISTENZE (codditt, es_codart, es_codmaga, es_fase, es_commeca, es_esist, es_prenot) VALUES " &
                  "('PROVA', 'R1', 1, 0, 0, 4, 1), ('PROVA', 'R2', 1, 0, 0, 0, 0)")
            ' The ARTMAGA minimum 12 is the one expected for R1. Net stock is 4 - 1 = 3, which
            ' gives 12 - 3 = 9, not 10 - 3 = 7.
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_polriord, am_scomin) VALUES ('PROVA', 'R1', 1, 0, 'M', 12)")
            With a.oEnt
                .nchkDomande(1) = 1 : .lDacodlpro = 1 : .lAcodlpro = 5
                .nchkDomande(5) = 1 : .nckSoloTaskRilasciati = 1 : .nMagazInternoTransitoSL = 9
                .nchkConsidera(2) = 1 : .nchkOrdslpf(0) = 1
                .nchkConsidera(4) = 1 : .nchkPropslpf(1) = 1
                .nchkDomande(3) = 1 : .boptTipofabimp(0) = True
            End With
            Assert.True(a.oEnt.CreaDomind8())
            ' R2 (policy G) is absent. R3 has no stock row, so it asks for its full minimum 4 in
            ' its stock warehouse 2.
            Assert.Equal("L/1//5 P/1//2 P/9/R/3 C/1/Y/6 C/1/Y/7 R1/1//9 R3/2//4", Righe(a))
            ' Each source leaves its key in its own column: list progressive 77, task 3, order
            ' number 10 and proposal 501.
            Assert.Equal("77 3 10 501", String.Join(" ", a.Tab("SELECT MAX(tti_progrlp), MAX(tti_taskid), MAX(tti_numord), MAX(tti_progrol) FROM ZZDOMIND").Rows(0).ItemArray))
        End Using
    End Sub

    <Fact>
    Public Sub NessunaDomanda_DopoLeEliminazioni_False()
        Using a As New Ambiente
            Imposta(a)
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart) VALUES ('PROVA', 'A')")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_escmrp) VALUES ('PROVA', 3, 'S')")
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord) VALUES ('PROVA', 'R', 2026, 'A', 1)")
            ' Row 1 is fully evaded (5 of 5), and row 2 sits in warehouse 3, which TABMAGA marks
            ' tb_escmrp 'S'. Neither row is expected to become demand.
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_commeca, or_quant, or_quaeva) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 1, 'A', 1, 0, 5, 5), ('PROVA', 'R', 2026, 'A', 1, 2, 'A', 3, 0, 5, 0)")
            a.oEnt.nchkDomande(0) = 1
            ' With no demand left, the method returns False, prints the message, never reaches
            ' step 19 and leaves ZZDOMIND empty.
            Assert.False(a.oEnt.CreaDomind8())
            Assert.Contains("Nessuna domanda indipendente da elaborare.", a.Testi())
            Assert.DoesNotContain("19 di 27", a.Testi())
            Assert.Equal(0, a.Tab("SELECT * FROM ZZDOMIND").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NuovaGestROP_RigaROPSenzaMancanzaRestaEDateSpostate()
        Using a As New Ambiente
            Imposta(a)
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_polriord, ar_scomin, ar_gescomm) VALUES ('PROVA', 'R1', 'PZ', 'M', 10, 'N'), ('PROVA', 'A', 'PZ', 'G', 0, 'S')")
            ' Stock 15 already covers R1's minimum 10. Yet with bNuovaGestROP its reorder row is
            ' expected to stay, with quantity 0 and tti_totgg 1.
            a.Sql("INSERT INTO ESISTENZE (codditt, es_codart, es_codmaga, es_esist, es_prenot) VALUES ('PROVA', 'R1', 1, 15, 0)")
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord) VALUES ('PROVA', 'R', 2026, 'A', 1)")
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_commeca, or_datcons, or_quant) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 1, 'A', 1, 0, '2026-06-01', 5)")
            With a.oEnt
                .nchkDomande(0) = 1
                .nchkDomande(3) = 1 : .boptTipofabimp(2) = True : .bNuovaGestROP = True
                ' The customer row is due 1 June, before the elaboration date of 15 June, so it is
                ' expected to move to 15 June.
                .nckPosticipaDateAnte = 1
                ' The row has job order 0 and article A is flagged ar_gescomm 'S'. It is expected
                ' to take job order 8, and the log names it.
                .bConsideraCommessaPredef = True : .lCommessaPredef = 8
            End With
            Assert.True(a.oEnt.CreaDomind8())
            Assert.Equal("A/1/R/5 R1/1//0", Righe(a))
            Assert.Equal(1, NTSCInt(a.Tab("SELECT tti_totgg FROM ZZDOMIND WHERE tti_codart = 'R1'").Rows(0)(0)))
            Dim r As DataRow = a.Tab("SELECT tti_datcons, tti_commeca FROM ZZDOMIND WHERE tti_codart = 'A'").Rows(0)
            Assert.Equal(#6/15/2026#, NTSCDate(r!tti_datcons))
            Assert.Equal(8, NTSCInt(r!tti_commeca))
            Assert.Contains("commessa predefinita 8", File.ReadAllText(a.oEnt.FileLog))
        End Using
    End Sub

    <Fact>
    Public Sub NuovaGestROP_MagazzinoAssimilato_LaRigaROPPassaAlMagazzinoCheAssorbe()
        Using a As New Ambiente
            Imposta(a)
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_polriord, ar_scomin, ar_gescomm) VALUES ('PROVA', 'R1', 'PZ', 'M', 10, 'N')")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_magass) VALUES ('PROVA', 1, 0), ('PROVA', 4, 1)")
            ' Warehouse 4 points to warehouse 1 through tb_magass. Its 3 pieces count against R1's
            ' minimum 10 in warehouse 1, giving 10 - 3 = 7.
            a.Sql("INSERT INTO ESISTENZE (codditt, es_codart, es_codmaga, es_esist, es_prenot) VALUES ('PROVA', 'R1', 4, 3, 0)")
            With a.oEnt
                .nchkDomande(3) = 1 : .boptTipofabimp(2) = True : .bNuovaGestROP = True
                .bConsMagAss = True
            End With
            ' The printed texts serve as the failure message.
            Assert.True(a.oEnt.CreaDomind8(), a.Testi())
            ' the stock of warehouse 4 is netted in warehouse 1: so is its reorder point
            Assert.Equal("R1/1//7", Righe(a))
        End Using
    End Sub

    <Fact>
    Public Sub FpFence_AnticipaLaConsegnaDegliImpegniClientiFittizi_SenzaPeriodoNonRaggruppa()
        Using a As New Ambiente
            Imposta(a)
            ' F is of type F and A of type P, both with ar_fpfence 3. Only F's delivery is
            ' expected to move back three days, from 10 July to 7 July.
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_tipoart, ar_fpfence) VALUES ('PROVA', 'F', 'F', 3), ('PROVA', 'A', 'P', 3)")
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord) VALUES ('PROVA', 'R', 2026, 'A', 1)")
            a.Sql("INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_commeca, or_datcons, or_quant) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 1, 'F', 1, 0, '2026-07-10', 5), ('PROVA', 'R', 2026, 'A', 1, 2, 'A', 1, 0, '2026-07-10', 5)")
            a.oEnt.nchkDomande(0) = 1
            a.oEnt.bAnticipaDatconsSuICDiFpFence = True
            a.oEnt.bRaggArtico = True
            Assert.True(a.oEnt.CreaDomind8())
            Assert.Equal(#7/7/2026#, NTSCDate(a.Tab("SELECT tti_datcons FROM ZZDOMIND WHERE tti_codart = 'F'").Rows(0)(0)))
            Assert.Equal(#7/10/2026#, NTSCDate(a.Tab("SELECT tti_datcons FROM ZZDOMIND WHERE tti_codart = 'A'").Rows(0)(0)))
            ' "27 di 27" shows that the run reached its last step.
            Assert.Contains("27 di 27", a.Testi())
        End Using
    End Sub
End Class
