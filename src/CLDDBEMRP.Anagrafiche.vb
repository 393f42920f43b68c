''' <summary>
''' Steps 1, 2 and 9 of the run: deleting the generated proposals, the master tables that the run
''' keeps in memory (one row per warehouse / article / article-warehouse), and the reorder policy
''' on the availability rows.
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>
    ''' Deletes the generated (not confirmed) proposals of the plant of the kinds chosen: production
    ''' H with their component lines Y, supplier O, transfer X; with their phases, resources and, on
    ''' bTCP, sizes.
    ''' </summary>
    Public Overridable Function CancellaOrdlist(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nckDelPropOP As Integer,
                                                ByVal nckDelPropOF As Integer, ByVal nckDelPropIT As Integer,
                                                ByVal nCodStabilimento As Integer) As Boolean
        Dim lTipi As New List(Of String)
        If nckDelPropOP = 1 Then lTipi.AddRange(New String() {"'H'", "'Y'"})
        If nckDelPropOF = 1 Then lTipi.Add("'O'")
        If nckDelPropIT = 1 Then lTipi.Add("'X'")
        If lTipi.Count = 0 Then Return True
        Dim strProposte As String = "SELECT ol_progr FROM ORDLIST WHERE codditt = @ditta AND ol_tipork IN (" & String.Join(", ", lTipi) &
                                    ") AND COALESCE(ol_flconf, 'N') <> 'S' AND COALESCE(ol_codstab, 0) = @stab"
        EseguiComando("DELETE FROM ORDLISTATT WHERE codditt = @ditta AND za_progr IN (" & strProposte & ")", "@ditta", strDitta, "@stab", nCodStabilimento)
        EseguiComando("DELETE FROM ORDLISTASS WHERE codditt = @ditta AND zs_progr IN (" & strProposte & ")", "@ditta", strDitta, "@stab", nCodStabilimento)
        If bTCP Then
            EseguiComando("DELETE FROM ORDLISTTC WHERE codditt = @ditta AND ol_progr IN (" & strProposte & ")", "@ditta", strDitta, "@stab", nCodStabilimento)
        End If
        EseguiComando("DELETE FROM ORDLIST WHERE codditt = @ditta AND ol_progr IN (" & strProposte & ")", "@ditta", strDitta, "@stab", nCodStabilimento)
        Return True
    End Function

    ''' <summary>The warehouses of the company.</summary>
    Public Overridable Function Leggi_TABMAGA(ByVal strDitta As String, ByRef dttTabMaga As DataTable) As Boolean
        Riempi(dttTabMaga, "SELECT tb_codmaga, tb_desmaga, tb_flclavo, tb_magconto, tb_appscmin, tb_applotti, tb_escmrp, tb_magass " &
               "FROM TABMAGA WHERE codditt = @ditta ORDER BY tb_codmaga", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The articles of the company, with the per-size column art_sm01 NULL (no sizes here).</summary>
    Public Overridable Function Leggi_ARTICO(ByVal strDitta As String, ByRef dttArtArti As DataTable) As Boolean
        Riempi(dttArtArti, "SELECT ARTICO.*, NULL AS art_sm01 FROM ARTICO WHERE codditt = @ditta ORDER BY ar_codart", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The articles with their per-size values (ARTICOTC; NULL where an article has none).</summary>
    Public Overridable Function Leggi_ARTICO_ARTICOTC(ByVal strDitta As String, ByRef dttArtArtiTC As DataTable) As Boolean
        Riempi(dttArtArtiTC, "SELECT ARTICO.*, ARTICOTC.* FROM ARTICO LEFT JOIN ARTICOTC ON ARTICOTC.codditt = ARTICO.codditt " &
               "AND art_codart = ar_codart WHERE ARTICO.codditt = @ditta ORDER BY ar_codart", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' One row per article-warehouse-phase (ARTMAGA) with the article columns the run reads, and one
    ''' row with NULL am_ columns for an article that has none; amt_sm01 is NULL (no sizes here).
    ''' </summary>
    Public Overridable Function Leggi_ARTMAGA_ARTICO(ByVal strDitta As String, ByRef dttArtMaga As DataTable) As Boolean
        Riempi(dttArtMaga, "SELECT ARTMAGA.*, ar_codart, ar_gesfasi, ar_gescomm, ar_ultfase, ar_codtagl, NULL AS amt_sm01 " &
               "FROM ARTICO LEFT JOIN ARTMAGA ON ARTMAGA.codditt = ARTICO.codditt AND am_codart = ar_codart " &
               "WHERE ARTICO.codditt = @ditta ORDER BY ar_codart, am_codmaga, am_fase", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>As Leggi_ARTMAGA_ARTICO with the per-size values of the article-warehouse-phase (ARTMATC).</summary>
    Public Overridable Function Leggi_ARTMAGA_ARTICO_ARTMATC(ByVal strDitta As String, ByRef dttArtMagaTC As DataTable) As Boolean
        Riempi(dttArtMagaTC, "SELECT ARTMAGA.*, ar_codart, ar_gesfasi, ar_gescomm, ar_ultfase, ar_codtagl, ARTMATC.* " &
               "FROM ARTICO LEFT JOIN ARTMAGA ON ARTMAGA.codditt = ARTICO.codditt AND am_codart = ar_codart " &
               "LEFT JOIN ARTMATC ON ARTMATC.codditt = ARTMAGA.codditt AND amt_codart = am_codart AND amt_codmaga = am_codmaga " &
               "AND amt_fase = am_fase WHERE ARTICO.codditt = @ditta ORDER BY ar_codart, am_codmaga, am_fase", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>
    ''' Puts the reorder policy (ttd_polriord, ttd_scomin, ttd_scomax, ttd_minord) on every
    ''' availability row: the article's (ARTICO), replaced by the article-warehouse-phase's (ARTMAGA)
    ''' where one exists unless bEscludiArtmaga; on bTCP a non-zero per-size value (ARTICOTC, then
    ''' ARTMATC) of the row's size replaces the one before it.
    ''' </summary>
    Public Overridable Function AddPolRiordDispsca(ByVal strDitta As String, ByVal bEscludiArtmaga As Boolean, ByVal bTCP As Boolean) As Boolean
        Dim strArtmaga As String = "FROM ARTMAGA WHERE ARTMAGA.codditt = ZZDISPSCA.codditt AND am_codart = ttd_codart " &
                                   "AND am_codmaga = ttd_codmaga AND am_fase = ttd_faseterz"
        Dim strNN As String
        EseguiComando("UPDATE ZZDISPSCA SET (ttd_polriord, ttd_scomin, ttd_scomax, ttd_minord) = (SELECT ar_polriord, ar_scomin, " &
                      "ar_scomax, ar_minord FROM ARTICO WHERE ARTICO.codditt = ZZDISPSCA.codditt AND ar_codart = ttd_codart) " &
                      "WHERE codditt = @ditta", "@ditta", strDitta)
        If bTCP Then
            For i As Integer = 1 To 10
                strNN = Format(i, "00")
                EseguiComando("UPDATE ZZDISPSCA SET (ttd_scomin, ttd_scomax, ttd_minord) = (SELECT COALESCE(NULLIF(art_sm" & strNN & ", 0), ttd_scomin), " &
                              "COALESCE(NULLIF(art_sx" & strNN & ", 0), ttd_scomax), COALESCE(NULLIF(art_mo" & strNN & ", 0), ttd_minord) " &
                              "FROM ARTICOTC WHERE ARTICOTC.codditt = ZZDISPSCA.codditt AND art_codart = ttd_codart) WHERE codditt = @ditta " &
                              "AND ttd_tcindtagl = @tagl AND EXISTS (SELECT 1 FROM ARTICOTC WHERE ARTICOTC.codditt = ZZDISPSCA.codditt " &
                              "AND art_codart = ttd_codart)", "@ditta", strDitta, "@tagl", i)
            Next
        End If
        If bEscludiArtmaga Then Return True
        EseguiComando("UPDATE ZZDISPSCA SET (ttd_polriord, ttd_scomin, ttd_scomax, ttd_minord) = (SELECT am_polriord, am_scomin, " &
                      "am_scomax, am_minord " & strArtmaga & ") WHERE codditt = @ditta AND EXISTS (SELECT 1 " & strArtmaga & ")",
                      "@ditta", strDitta)
        If bTCP Then
            For i As Integer = 1 To 10
                strNN = Format(i, "00")
                EseguiComando("UPDATE ZZDISPSCA SET (ttd_scomin, ttd_scomax, ttd_minord) = (SELECT COALESCE(NULLIF(amt_sm" & strNN & ", 0), ttd_scomin), " &
                              "COALESCE(NULLIF(amt_sx" & strNN & ", 0), ttd_scomax), COALESCE(NULLIF(amt_mo" & strNN & ", 0), ttd_minord) " &
                              "FROM ARTMATC WHERE ARTMATC.codditt = ZZDISPSCA.codditt AND amt_codart = ttd_codart AND amt_codmaga = ttd_codmaga " &
                              "AND amt_fase = ttd_faseterz) WHERE codditt = @ditta AND ttd_tcindtagl = @tagl AND EXISTS (SELECT 1 FROM ARTMATC " &
                              "WHERE ARTMATC.codditt = ZZDISPSCA.codditt AND amt_codart = ttd_codart AND amt_codmaga = ttd_codmaga " &
                              "AND amt_fase = ttd_faseterz)", "@ditta", strDitta, "@tagl", i)
            Next
        End If
        Return True
    End Function
End Class
