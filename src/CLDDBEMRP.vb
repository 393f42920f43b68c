''' <summary>
''' The data class of the MRP run. This part holds the options, the saved option sets, the code
''' checks and the table-instance ids; each step of the run has its own part
''' (CLDDBEMRP.&lt;step&gt;.vb).
''' </summary>
Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    Public strProgramma As String = "BSDBEMRP"

    ''' <summary>
    ''' An option of the settings store (program, section, subsection, option; keys compared
    ''' without case): the default when it is not stored, the second default when it is stored empty.
    ''' </summary>
    Public Overridable Function GetSettingBus(ByVal strProgr As String, ByVal strSezione As String, ByVal strSottosez As String,
                                              ByVal strOpzione As String, ByVal strDefault As String, ByVal strDimensione As String,
                                              ByVal strDefaultVuoto As String) As String
        Dim o As Object = EseguiScalare("SELECT COALESCE(reg_valore, '') FROM REGISTRO WHERE reg_programma = @progr COLLATE NOCASE " &
                                        "AND reg_sezione = @sez COLLATE NOCASE AND reg_sottosez = @sotto COLLATE NOCASE " &
                                        "AND reg_opzione = @opz COLLATE NOCASE",
                                        "@progr", strProgr, "@sez", strSezione, "@sotto", strSottosez, "@opz", strOpzione)
        If o Is Nothing Then Return strDefault
        If CStr(o) = "" Then Return strDefaultVuoto
        Return CStr(o)
    End Function

    ''' <summary>Adds to the DataSet one table with the company's rows of a parameter table.</summary>
    Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByRef ds As DataSet) As Boolean
        Dim dtt As DataTable = ApriTabella("SELECT * FROM " & strTabella & " WHERE codditt = @ditta", "@ditta", strDitta)
        dtt.TableName = strTabella
        ds.Tables.Add(dtt)
        Return True
    End Function

    ''' <summary>The saved option sets of the program, one row per set.</summary>
    Public Overridable Function CaricaImpostazioni(ByRef dttImpostazione As DataTable) As Boolean
        Riempi(dttImpostazione, "SELECT DISTINCT imp_nome FROM IMPOSTAZIONI WHERE imp_programma = @progr ORDER BY imp_nome",
               "@progr", strProgramma)
        Return True
    End Function

    Public Overridable Function EsistonoImpostazioni() As Boolean
        Return NTSCInt(EseguiScalare("SELECT COUNT(*) FROM IMPOSTAZIONI WHERE imp_programma = @progr", "@progr", strProgramma)) > 0
    End Function

    Public Overridable Function ImpostazioneGiaEsistente(ByVal strLiv2 As String) As Boolean
        Return NTSCInt(EseguiScalare("SELECT COUNT(*) FROM IMPOSTAZIONI WHERE imp_programma = @progr AND imp_nome = @nome COLLATE NOCASE",
                                     "@progr", strProgramma, "@nome", strLiv2)) > 0
    End Function

    ''' <summary>A value of a variant of the company, with its description.</summary>
    Public Overridable Function CheckValvari(ByVal strDitta As String, ByVal strCodvari As String, ByVal strValvari As String,
                                             ByRef strDesvari As String) As Boolean
        Dim dtt As DataTable = ApriTabella("SELECT tb_desvalv FROM TABVALV WHERE codditt = @ditta AND tb_codvari = @codvari AND tb_valvari = @valvari",
                                           "@ditta", strDitta, "@codvari", strCodvari, "@valvari", strValvari)
        If dtt.Rows.Count = 0 Then Return False
        strDesvari = NTSCStr(dtt.Rows(0)!tb_desvalv)
        Return True
    End Function

    ''' <summary>
    ''' A code of a company table (TABSTAG, TABVARI, TABCOVE, ...): key tb_cod + the table's suffix,
    ''' description tb_des + the suffix; "N" codes are numbers. The row goes into dttRow when given.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String,
                                            ByVal strTipoCodice As String, ByRef strDescr As String, ByRef dttRow As DataTable,
                                            ByVal strPar1 As String, ByVal strPar2 As String, ByVal strPar3 As String) As Boolean
        Dim strSuff As String = strTabella.Substring(3).ToLowerInvariant
        Dim oCodice As Object = strCodice
        If strTipoCodice = "N" Then oCodice = NTSCInt(strCodice)
        Dim dtt As DataTable = ApriTabella("SELECT * FROM " & strTabella & " WHERE codditt = @ditta AND tb_cod" & strSuff & " = @cod",
                                           "@ditta", strDitta, "@cod", oCodice)
        If dttRow IsNot Nothing Then Riempi(dttRow, "SELECT * FROM " & strTabella & " WHERE codditt = @ditta AND tb_cod" & strSuff & " = @cod",
                                            "@ditta", strDitta, "@cod", oCodice)
        If dtt.Rows.Count = 0 Then Return False
        If dtt.Columns.Contains("tb_des" & strSuff) Then strDescr = NTSCStr(dtt.Rows(0)("tb_des" & strSuff))
        Return True
    End Function

    ''' <summary>A new instance id of a work table, one more than the last given.</summary>
    Public Overridable Function GetTblInstId(ByVal strTabella As String, ByVal bTemp As Boolean) As Integer
        EseguiComando("INSERT INTO TABINSTID (tii_tabella, tii_ultimo) VALUES (@tab, 1) " &
                      "ON CONFLICT(tii_tabella) DO UPDATE SET tii_ultimo = tii_ultimo + 1", "@tab", strTabella.ToUpperInvariant)
        Return NTSCInt(EseguiScalare("SELECT tii_ultimo FROM TABINSTID WHERE tii_tabella = @tab", "@tab", strTabella.ToUpperInvariant))
    End Function
End Class
