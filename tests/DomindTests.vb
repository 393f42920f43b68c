''' <summary>Step 4: the independent demand (CreaDomind8).</summary>
Public Class DomindTests

    Private Shared Sub Imposta(ByVal a As Ambiente)
        With a.oEnt
            .strDatelab = NTSCStr(#6/15/2026#)
            .lCommecain = 0
            .lCommecafi = 10
        End With
    End Sub

    ''' <summary>codart/warehouse/kind/quantity of each demand row, in the order written.</summary>
    Private Shared Function Righe(ByVal a As Ambiente) As String
        Return String.Join(" ", a.Tab("SELECT tti_codart, tti_codmaga, tti_tipork, tti_quant FROM ZZDOMIND WHERE codditt = 'PROVA' ORDER BY tti_progr").Rows.
                           Cast(Of DataRow).Select(Function(r) r(0) & "/" & r(1) & "/" & Trim(NTSCStr(r(2))) & "/" & NTSCDec(r(3))))
    End Function

    <Fact>
    Public Sub ImpegniClienti_RigheAperteNelFiltro()
        Using a As New Ambiente
            Imposta(a)
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_gescomm, ar_inven) VALUES ('PROVA', 'A', 'S', 'S'), ('PROVA', 'B', 'N', 'N')")
            a.Sql("INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord, ot_conto, ot_datdoc) VALUES " &
                  "('PROVA', 'R', 2026, 'A', 1, 100, '2026-05-01'), ('PROVA', 'V', 2026, 'A', 2, 200, '2026-05-02'), ('ALTRA', 'R', 2026, 'A', 1, 100, '2026-05-01')")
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
                .nchkDomande(0) = 1
                .nchkDomande(4) = 1
                .bImpegniSel = True
                .strSQLWHERE = "AND or_codmaga <> 2"
                .bDatOrdICAElab = True
            End With
            Assert.True(a.oEnt.CreaDomind8())
            Assert.Equal("A/1/R/5 A/1/V/8", Righe(a))
            Dim r As DataRow = a.Tab("SELECT * FROM ZZDOMIND WHERE tti_tipork = 'R'").Rows(0)
            Assert.Equal(#7/1/2026#, NTSCDate(r!tti_datcons))
            Assert.Equal(#5/1/2026#, NTSCDate(r!tti_datord))
            Assert.Equal(10D, NTSCDec(r!tti_colli))
            Assert.Equal("5 5 100 2026 A 1 1", String.Join(" ", r!tti_commeca, r!tti_commecaord, r!tti_codclie, r!tti_anno, r!tti_serie, r!tti_numord, r!tti_riga))
            Assert.Equal(#6/15/2026#, NTSCDate(a.Tab("SELECT tti_datord FROM ZZDOMIND WHERE tti_tipork = 'V'").Rows(0)(0)))
            Assert.Contains("2 di 27: riporto impegni clienti", a.Testi())
        End Using
    End Sub
End Class
