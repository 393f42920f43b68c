''' <summary>
''' The data class of the entity base: the reads of the bill-of-materials explosion and the
''' warehouse mapping.
''' </summary>
Public Class CLDDBTRDB
    Inherits CLD__BASE

    ''' <summary>The article, with its lead times at phase nFase (af_rrfence, af_fcorrlt: NULL without an ARTFASI row).</summary>
    Public Overridable Function LeggiArticolo(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByRef dtt As DataTable) As Boolean
        Riempi(dtt, "SELECT a.*, f.af_rrfence, f.af_fcorrlt FROM ARTICO a LEFT JOIN ARTFASI f ON f.codditt = a.codditt AND f.af_codart = a.ar_codart " &
               "AND f.af_fase = @fase WHERE a.codditt = @ditta AND a.ar_codart = @codart", "@ditta", strDitta, "@codart", strCodart, "@fase", nFase)
        Return True
    End Function

    ''' <summary>
    ''' The rows of bill of materials strCoddb in row order, with the component's type, unit, bill of
    ''' materials, level band, variant flag, option type, phase flag and last phase. Optional filters: valid on dtData, for job
    ''' lCommessa (rows without a job always), for final parent strCodPadre (rows without one always),
    ''' without the rows supplied by the subcontractor.
    ''' </summary>
    Public Overridable Function LeggiDistinta(ByVal strDitta As String, ByVal strCoddb As String, ByVal bFiltroData As Boolean, ByVal dtData As Date,
                                              ByVal bFiltroCommessa As Boolean, ByVal lCommessa As Integer, ByVal bFiltroPadre As Boolean,
                                              ByVal strCodPadre As String, ByVal bEscludiFornitoDaTerz As Boolean, ByRef dtt As DataTable) As Boolean
        Dim strSQL As String = "SELECT d.*, a.ar_tipoart, a.ar_unmis, a.ar_coddb, a.ar_fascialiv, a.ar_gesvar, a.ar_tipoopz, a.ar_gesfasi, a.ar_ultfase FROM DISTBAS d " &
            "LEFT JOIN ARTICO a ON a.codditt = d.codditt AND a.ar_codart = d.db_codart WHERE d.codditt = @ditta AND d.db_coddb = @coddb"
        If bFiltroData Then strSQL &= " AND (COALESCE(d.db_datini, '') = '' OR d.db_datini <= @data) AND (COALESCE(d.db_datfin, '') = '' OR d.db_datfin >= @data)"
        If bFiltroCommessa Then strSQL &= " AND (COALESCE(d.db_commeca, 0) = 0 OR d.db_commeca = @commeca)"
        If bFiltroPadre Then strSQL &= " AND (COALESCE(d.db_codpadre, '') = '' OR d.db_codpadre = @padre)"
        If bEscludiFornitoDaTerz Then strSQL &= " AND COALESCE(d.db_forterz, 'N') <> 'S'"
        Riempi(dtt, strSQL & " ORDER BY d.db_riga", "@ditta", strDitta, "@coddb", strCoddb, "@data", dtData, "@commeca", lCommessa, "@padre", strCodPadre)
        Return True
    End Function

    ''' <summary>
    ''' The routing of bill of materials strCoddb in phase order, each row with its work centre's costs and
    ''' accounts (tb_concova from TABCOVE on tb_ccodcontr); the same optional filters on date and job.
    ''' </summary>
    Public Overridable Function LeggiCicli(ByVal strDitta As String, ByVal strCoddb As String, ByVal bFiltroData As Boolean, ByVal dtData As Date,
                                           ByVal bFiltroCommessa As Boolean, ByVal lCommessa As Integer, ByRef dtt As DataTable) As Boolean
        Dim strSQL As String = "SELECT c.*, t.tb_cmacora, t.tb_cmacoratt, t.tb_pagaora, t.tb_pagaoratt, t.tb_ccodcontr, t.tb_ccodcena, v.tb_concova " &
            "FROM CICLI c LEFT JOIN TABCENT t ON t.codditt = c.codditt AND t.tb_codcent = c.dd_codcent " &
            "LEFT JOIN TABCOVE v ON v.codditt = c.codditt AND v.tb_codcove = t.tb_ccodcontr WHERE c.codditt = @ditta AND c.dd_coddb = @coddb"
        If bFiltroData Then strSQL &= " AND (COALESCE(c.dd_datini, '') = '' OR c.dd_datini <= @data) AND (COALESCE(c.dd_datfin, '') = '' OR c.dd_datfin >= @data)"
        If bFiltroCommessa Then strSQL &= " AND (COALESCE(c.dd_commeca, 0) = 0 OR c.dd_commeca = @commeca)"
        Riempi(dtt, strSQL & " ORDER BY c.dd_fase", "@ditta", strDitta, "@coddb", strCoddb, "@data", dtData, "@commeca", lCommessa)
        Return True
    End Function

    ''' <summary>
    ''' The warehouse that absorbs nMagaz (TABMAGA tb_magass) when bConsMagAss is on; nMagaz itself
    ''' otherwise, or when it has no assimilated warehouse.
    ''' </summary>
    Public Overridable Function ConvMagToMagAss(ByVal strDitta As String, ByVal nMagaz As Integer, ByVal bConsMagAss As Boolean) As Integer
        If Not bConsMagAss Then Return nMagaz
        Dim nMagAss As Integer = NTSCInt(EseguiScalare("SELECT tb_magass FROM TABMAGA WHERE codditt = @ditta AND tb_codmaga = @maga",
                                                       "@ditta", strDitta, "@maga", nMagaz))
        If nMagAss > 0 Then Return nMagAss
        Return nMagaz
    End Function
End Class
