''' <summary>
''' The final check of the assignments (AssegnaDisponibilitaTestFinale): the quantity assigned on
''' ZZDISPSCA (ttd_quantass) against the supply rows of ZZASSDISP (tta_tiporiga 0) per key, and the
''' quantity of each proposal of the run against ZZASSDISP on the demand side (fa) and on the supply
''' side (ds). Each sum comes back as one row, or no row when there is nothing to add.
''' </summary>
Partial Public Class CLDDBEMRP

    ''' <summary>ZZDISPSCA per article, warehouse, job, phase and size: the assigned total (Somma) and the size (taglia).</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_1(ByVal strDitta As String, ByRef dtArticoloFaseScal8 As DataTable) As Boolean
        Riempi(dtArticoloFaseScal8, "SELECT ttd_codart, COALESCE(ttd_codmaga, 0) AS ttd_codmaga, COALESCE(ttd_commeca, 0) AS ttd_commeca, " &
               "COALESCE(ttd_faseterz, 0) AS ttd_faseterz, COALESCE(ttd_tcindtagl, 0) AS ttd_tcindtagl, MAX(COALESCE(ttd_tctaglia, '')) AS taglia, " &
               "SUM(COALESCE(ttd_quantass, 0)) AS Somma FROM ZZDISPSCA WHERE codditt = @ditta " &
               "GROUP BY ttd_codart, COALESCE(ttd_codmaga, 0), COALESCE(ttd_commeca, 0), COALESCE(ttd_faseterz, 0), COALESCE(ttd_tcindtagl, 0) " &
               "ORDER BY ttd_codart, 2, 3, 4, 5", "@ditta", strDitta)
        Return True
    End Function

    ''' <summary>The ZZASSDISP supply rows of the same key (Somma1); no row when there is none.</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_1_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodmaga As Integer,
                                                                   ByVal lCommeca As Integer, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer,
                                                                   ByRef dtSumAssDisp As DataTable) As Boolean
        Riempi(dtSumAssDisp, "SELECT SUM(tta_quant) AS Somma1 FROM ZZASSDISP WHERE codditt = @ditta AND tta_codart = @codart " &
               "AND COALESCE(tta_codmaga, 0) = @maga AND COALESCE(tta_commeca, 0) = @comm AND COALESCE(tta_fase, 0) = @fase " &
               "AND COALESCE(tta_tcindtagl, 0) = @tagl AND COALESCE(tta_tiporiga, 0) = 0 GROUP BY tta_codart",
               "@ditta", strDitta, "@codart", strCodart, "@maga", nCodmaga, "@comm", lCommeca, "@fase", nFase, "@tagl", nIndiceTaglia)
        Return True
    End Function

    ''' <summary>
    ''' Prepares the checks by proposal: indexes of ZZASSDISP by the proposal of the demand side and
    ''' of the supply side, so that each sum does not read the whole table.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_2(ByVal strDitta As String) As Boolean
        EseguiComando("CREATE INDEX IF NOT EXISTS ZZASSDISP_FA ON ZZASSDISP (codditt, tta_fatipork, tta_faprogrol)")
        EseguiComando("CREATE INDEX IF NOT EXISTS ZZASSDISP_DS ON ZZASSDISP (codditt, tta_dstipork, tta_dsprogrol)")
        Return True
    End Function

    ''' <summary>The proposals of the run (from lPrimoRk) that are demand: component (Y) and transfer (X) rows.</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_3(ByVal strDitta As String, ByVal lPrimoRk As Integer, ByRef dtArticoloFaseScal8 As DataTable) As Boolean
        Riempi(dtArticoloFaseScal8, "SELECT ol_tipork, ol_progr, ol_codart, ol_quant FROM ORDLIST WHERE codditt = @ditta AND ol_progr >= @primo " &
               "AND ol_tipork IN ('Y', 'X') ORDER BY ol_progr", "@ditta", strDitta, "@primo", lPrimoRk)
        Return True
    End Function

    ''' <summary>ZZASSDISP on the demand side of one proposal (Somma1); no row when there is none.</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_3_1(ByVal strDitta As String, ByVal strTipork As String, ByVal lProgr As Integer,
                                                                   ByRef dtSumAssDisp As DataTable) As Boolean
        Riempi(dtSumAssDisp, "SELECT SUM(tta_quant) AS Somma1 FROM ZZASSDISP WHERE codditt = @ditta AND tta_fatipork = @tipork AND tta_faprogrol = @progr " &
               "GROUP BY tta_fatipork", "@ditta", strDitta, "@tipork", strTipork, "@progr", lProgr)
        Return True
    End Function

    ''' <summary>The proposals of the run (from lPrimoRk) that are supply: supplier (O), production (H) and transfer (X) rows.</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_4(ByVal strDitta As String, ByVal lPrimoRk As Integer, ByRef dtArticoloFaseScal8 As DataTable) As Boolean
        Riempi(dtArticoloFaseScal8, "SELECT ol_tipork, ol_progr, ol_codart, ol_quant FROM ORDLIST WHERE codditt = @ditta AND ol_progr >= @primo " &
               "AND ol_tipork IN ('O', 'H', 'X') ORDER BY ol_progr", "@ditta", strDitta, "@primo", lPrimoRk)
        Return True
    End Function

    ''' <summary>ZZASSDISP on the supply side of one proposal (Somma1); no row when there is none.</summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_4_1(ByVal strDitta As String, ByVal strTipork As String, ByVal lProgr As Integer,
                                                                   ByRef dtSumAssDisp As DataTable) As Boolean
        Riempi(dtSumAssDisp, "SELECT SUM(tta_quant) AS Somma1 FROM ZZASSDISP WHERE codditt = @ditta AND tta_dstipork = @tipork AND tta_dsprogrol = @progr " &
               "GROUP BY tta_dstipork", "@ditta", strDitta, "@tipork", strTipork, "@progr", lProgr)
        Return True
    End Function

End Class
