''' <summary>
''' The data-layer base: the one connection to the company database (SQLite stands in for the
''' ERP's database server) and the query helpers that every data method uses. Parameters are
''' given as name/value pairs; dates are bound as yyyy-MM-dd text.
''' </summary>
Public Class CLD__BASE
    ''' <summary>
    ''' Set by Init and shared by every query helper, so Init must run before any of them.
    ''' </summary>
    Public oApp As CLE__APP
    Public oConn As SqliteConnection

    Public Overridable Function Init(ByVal App As CLE__APP) As Boolean
        oApp = App
        ' ReadWrite mode opens only an existing database file and does not create a missing one;
        ' the connection stays open for the life of the object.
        oConn = New SqliteConnection("Data Source=" & App.strDatabase & ";Mode=ReadWrite")
        oConn.Open()
        Return True
    End Function

    Private Function CreaComando(ByVal strSQL As String, ByVal aParam() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = oConn.CreateCommand
        cmd.CommandText = strSQL
        ' Arguments are read in name/value pairs, so a trailing name with no value is ignored:
        ' five arguments bind only the pairs starting at 0 and 2, and an empty list binds nothing.
        For i As Integer = 0 To aParam.Length - 2 Step 2
            Dim o As Object = aParam(i + 1)
            If o Is Nothing Then
                ' Nothing is bound as DBNull so it is stored as SQL NULL.
                o = DBNull.Value
            ElseIf TypeOf o Is Date Then
                o = CDate(o).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            ElseIf TypeOf o Is Decimal Then
                o = CDbl(o)
            ElseIf TypeOf o Is Boolean Then
                ' VB converts True to -1 and False to 0, so those are the stored values.
                o = CInt(o)
            End If
            cmd.Parameters.AddWithValue(CStr(aParam(i)), o)
        Next
        Return cmd
    End Function

    ''' <summary>A statement; returns the count of rows it touched.</summary>
    Public Function EseguiComando(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As Integer
        Using cmd As SqliteCommand = CreaComando(strSQL, aParam)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Public Function EseguiScalare(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As Object
        Using cmd As SqliteCommand = CreaComando(strSQL, aParam)
            Dim o As Object = cmd.ExecuteScalar()
            ' A NULL in the first column and an empty result both reach the caller as Nothing.
            If TypeOf o Is DBNull Then Return Nothing
            Return o
        End Using
    End Function

    ''' <summary>
    ''' A SELECT into a new DataTable. Columns declared INTEGER come back as Integer, NUMERIC as
    ''' Decimal, TEXT as String, and text columns that hold yyyy-MM-dd dates as Date.
    ''' </summary>
    Public Function ApriTabella(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Dim dtt As New DataTable
        Riempi(dtt, strSQL, aParam)
        Return dtt
    End Function

    ''' <summary>The same into a table of the caller: created when Nothing, emptied first otherwise.</summary>
    Public Sub Riempi(ByRef dtt As DataTable, ByVal strSQL As String, ByVal ParamArray aParam() As Object)
        ' Reset drops columns as well as rows, because the column types are rebuilt from this
        ' result.
        If dtt Is Nothing Then dtt = New DataTable Else dtt.Reset()
        Dim lRighe As New List(Of Object())
        Dim aTipi() As String
        Dim aNomi() As String
        Using cmd As SqliteCommand = CreaComando(strSQL, aParam)
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                ReDim aTipi(rd.FieldCount - 1)
                ReDim aNomi(rd.FieldCount - 1)
                For i As Integer = 0 To rd.FieldCount - 1
                    aNomi(i) = rd.GetName(i)
                    aTipi(i) = rd.GetDataTypeName(i).ToUpperInvariant
                Next
                ' Every row is buffered before any column is added, because TipoColonna needs all
                ' the values of a column to choose its type.
                While rd.Read()
                    Dim aVal(rd.FieldCount - 1) As Object
                    rd.GetValues(aVal)
                    lRighe.Add(aVal)
                End While
            End Using
        End Using
        For i As Integer = 0 To aNomi.Length - 1
            Dim tp As Type = TipoColonna(aTipi(i), lRighe, i)
            Dim strNome As String = aNomi(i)
            Dim n As Integer = 1
            ' Duplicate names get a counter suffix: a second "id" becomes "id2" and a third "id3".
            While dtt.Columns.Contains(strNome)
                n += 1
                strNome = aNomi(i) & n
            End While
            dtt.Columns.Add(strNome, tp)
        Next
        dtt.BeginLoadData()
        For Each aVal As Object() In lRighe
            For i As Integer = 0 To aVal.Length - 1
                If Not TypeOf aVal(i) Is DBNull Then
                    Dim tp As Type = dtt.Columns(i).DataType
                    If tp Is GetType(Date) Then
                        ' Only the first 10 characters are parsed, which drops a " 00:00:00" time
                        ' part.
                        aVal(i) = Date.ParseExact(CStr(aVal(i)).Substring(0, 10), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                    Else
                        ' Long and Double values are converted to the column type; a Long outside
                        ' the Integer range throws here.
                        aVal(i) = Convert.ChangeType(aVal(i), tp, CultureInfo.InvariantCulture)
                    End If
                End If
            Next
            dtt.Rows.Add(aVal)
        Next
        dtt.EndLoadData()
        ' Rows end up Unchanged, so the loaded data does not count as pending edits.
        dtt.AcceptChanges()
    End Sub

    Private Shared ReadOnly reData As New Regex("^\d{4}-\d{2}-\d{2}( 00:00:00)?$")

    ''' <summary>
    ''' The type comes from the values first. Any text makes the column Date if every text matches
    ''' reData and no number is present, and String otherwise. With no text, the declared type
    ''' decides, then the kinds of numbers seen.
    ''' </summary>
    Private Function TipoColonna(ByVal strTipo As String, ByVal lRighe As List(Of Object()), ByVal i As Integer) As Type
        Dim bTesto, bReale, bIntero, bData As Boolean
        bData = True
        For Each aVal As Object() In lRighe
            Dim o As Object = aVal(i)
            If TypeOf o Is String Then
                bTesto = True
                If Not reData.IsMatch(CStr(o)) Then bData = False
            ElseIf TypeOf o Is Double Then
                bReale = True
            ElseIf TypeOf o Is Long Then
                bIntero = True
            End If
        Next
        If bTesto Then
            If bData AndAlso Not bReale AndAlso Not bIntero Then Return GetType(Date)
            Return GetType(String)
        End If
        ' An INT declared type wins even over real values, which are then rounded into Integer.
        If strTipo.StartsWith("INT") Then Return GetType(Integer)
        If strTipo = "NUMERIC" OrElse bReale Then Return GetType(Decimal)
        If bIntero Then Return GetType(Integer)
        ' An empty declared type with no usable values, such as an expression column over zero
        ' rows, becomes Decimal.
        If strTipo = "" Then Return GetType(Decimal)
        Return GetType(String)
    End Function

    ''' <summary>One activity-log record.</summary>
    Public Overridable Function ScriviActLog(ByVal strDitta As String, ByVal strProgramma As String, ByVal strProgramma2 As String,
                                             ByVal strRif1 As String, ByVal strRif2 As String, ByVal strTipo As String,
                                             ByVal strStato As String, ByVal strTesto As String, ByVal bAttesa As Boolean) As Boolean
        ' The timestamp carries a time of day, so when read back through Riempi it usually fails
        ' reData and the column comes back as String.
        EseguiComando("INSERT INTO ACTLOG (codditt, al_data, al_programma, al_programma2, al_rif1, al_rif2, al_tipo, al_stato, al_testo) " &
                      "VALUES (@ditta, @data, @prog, @prog2, @rif1, @rif2, @tipo, @stato, @testo)",
                      "@ditta", strDitta, "@data", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                      "@prog", strProgramma, "@prog2", strProgramma2, "@rif1", strRif1, "@rif2", strRif2,
                      "@tipo", strTipo, "@stato", strStato, "@testo", strTesto)
        ' The only return is True; a failing insert surfaces as an exception from EseguiComando.
        Return True
    End Function
End Class
