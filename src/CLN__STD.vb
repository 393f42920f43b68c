''' <summary>
''' Framework functions that the entity calls unqualified: null-tolerant conversions, rounding,
''' filter literals, error handling, the company's licensed modules and class loading by name.
''' </summary>
Public Module CLN__STD

    Public Enum TipoAlert
        GenericoInfo = 0
    End Enum

    ''' <summary>The empty date of the program (the OLE zero date).</summary>
    Public ReadOnly DataVuota As Date = #12/30/1899#

    Public Function NTSCInt(ByVal o As Object) As Integer
        Try
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return 0
            If TypeOf o Is Boolean Then Return CInt(o)
            If TypeOf o Is String Then
                Dim d As Double
                If Double.TryParse(CStr(o), NumberStyles.Any, CultureInfo.CurrentCulture, d) OrElse
                   Double.TryParse(CStr(o), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return CInt(d)
                Return 0
            End If
            Return CInt(o)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Text of a value; NULL gives "". Blanks are kept as they are.</summary>
    Public Function NTSCStr(ByVal o As Object) As String
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
        Return CStr(o)
    End Function

    Public Function NTSCDec(ByVal o As Object) As Decimal
        Try
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return 0D
            If TypeOf o Is String Then
                Dim d As Decimal
                If Decimal.TryParse(CStr(o), NumberStyles.Any, CultureInfo.CurrentCulture, d) OrElse
                   Decimal.TryParse(CStr(o), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
                Return 0D
            End If
            Return CDec(o)
        Catch ex As Exception
            Return 0D
        End Try
    End Function

    ''' <summary>A date from a Date, a date text of the current culture or yyyy-MM-dd; NULL or "" give the empty date.</summary>
    Public Function NTSCDate(ByVal o As Object) As Date
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return DataVuota
        If TypeOf o Is Date Then Return CDate(o)
        Dim strData As String = CStr(o).Trim
        Dim dt As Date
        If strData = "" Then Return DataVuota
        If Date.TryParseExact(strData, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        If Date.TryParse(strData, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return dt
        Return DataVuota
    End Function

    Public Function ArrDbl(ByVal dValore As Object, ByVal nDecimali As Integer) As Decimal
        Return Math.Round(NTSCDec(dValore), nDecimali, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>A text literal for DataTable.Select filters.</summary>
    Public Function CStrSQL(ByVal o As Object) As String
        Return "'" & NTSCStr(o).Replace("'", "''") & "'"
    End Function

    ''' <summary>The text of an error, as the callers show it in an event or an exception.</summary>
    Public Function GestError(ByVal ex As Exception, ByVal oSender As Object, Optional ByVal strTitolo As String = "",
                              Optional ByVal oInfoError As Object = Nothing, Optional ByVal strExtra As String = "",
                              Optional ByVal bMostra As Boolean = True) As String
        Dim strMetodo As String = ""
        If ex.TargetSite IsNot Nothing Then strMetodo = " (" & ex.TargetSite.Name & ")"
        Return "Errore: " & ex.Message & strMetodo
    End Function

    ''' <summary>False: errors go out as remote events and the step returns False (batch run).</summary>
    Public Function GestErrorCallThrow() As Boolean
        Return False
    End Function

    ''' <summary>The company's licensed modules. There is no licence here, so no module is on.</summary>
    Public Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Creates a class of this program by its name (the part after the last dot of strClasse).
    ''' </summary>
    Public Function SOLNONEXIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strModulo As String,
                                        ByVal strClasse As String, ByRef objOut As Object, ByRef strErr As String,
                                        ByVal bRemoting As Boolean, ByVal strServer As String, ByVal strPorta As String) As Boolean
        Dim strNome As String = strClasse.Substring(strClasse.LastIndexOf("."c) + 1)
        Dim tp As Type = GetType(CLN__STD).Assembly.GetType("SytaVan." & strNome, False, True)
        If tp Is Nothing Then
            strErr = strModulo & ": " & strClasse
            Return False
        End If
        objOut = Activator.CreateInstance(tp)
        Return True
    End Function

    ''' <summary>
    ''' Runs the custom redefinition of a method when a custom class holds one; the ByRef values
    ''' it leaves are copied back into the list. False when there is no custom class or method.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oSender As Object, ByVal m As MethodBase,
                                              ByVal arrParam As ArrayList, ByRef objRet As Object) As Boolean
        If oCustom Is Nothing Then Return False
        Dim mi As MethodInfo = oCustom.GetType.GetMethod(m.Name)
        If mi Is Nothing Then Return False
        Dim aParam() As Object = arrParam.ToArray
        objRet = mi.Invoke(oCustom, aParam)
        For i As Integer = 0 To aParam.Length - 1
            arrParam(i) = aParam(i)
        Next
        Return True
    End Function

End Module
