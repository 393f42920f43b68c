''' <summary>
''' The common services handed to the entity as oCleLbmenu: day arithmetic, unit conversion,
''' commercial conditions and alerts. It reads the company database through its own data object.
''' </summary>
Public Class CLELBMENU
    Public oApp As CLE__APP
    Public ocldBase As CLD__BASE

    Public Overridable Function Init(ByVal App As CLE__APP) As Boolean
        oApp = App
        ocldBase = New CLD__BASE
        Return ocldBase.Init(App)
    End Function

    ''' <summary>A date moved by a number of intervals ("d": calendar days).</summary>
    Public Overridable Function DateAddEx(ByVal strDitta As String, ByVal strInterval As String, ByVal dNumero As Double,
                                          ByVal dtData As Date, Optional ByVal nPar1 As Integer = 0, Optional ByVal nPar2 As Integer = 0) As Date
        Return DateAdd(strInterval, dNumero, dtData)
    End Function

    ''' <summary>
    ''' A quantity of article strCodart in unit strUMP converted to unit strUnmis. Each unit of the article has
    ''' its factor, the quantity of the article's unit (ar_unmis) it holds: 1 for ar_unmis, ar_conver for
    ''' ar_unmis2, ar_qtacon2 for ar_confez2, ar_conv4 for ar_um4; a unit with no factor takes the product of the
    ''' measures given. The result is rounded to nDecimali. False with the text in strErr when the article, a
    ''' unit or its factor is missing. The other optional parameters are passed by the callers and not used here.
    ''' </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUMP As String, ByVal dQuantump As Decimal,
                                            ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strUnmis As String,
                                            ByRef dQuant As Decimal, ByRef strErr As String, Optional ByVal nDecimali As Integer = 3,
                                            Optional ByVal strPar1 As String = ".", Optional ByVal strPar2 As String = ".", Optional ByVal dPar1 As Decimal = -1,
                                            Optional ByVal strPar3 As String = ".", Optional ByVal dPar2 As Decimal = -1, Optional ByVal strPar4 As String = ".",
                                            Optional ByVal strPar5 As String = ".") As Boolean
        If strUnmis = strUMP Then
            dQuant = dQuantump
            Return True
        End If
        Dim dtt As DataTable = ocldBase.ApriTabella("SELECT ar_unmis, ar_unmis2, ar_conver, ar_confez2, ar_qtacon2, ar_um4, ar_conv4 FROM ARTICO " &
                                                    "WHERE codditt = @ditta AND ar_codart = @codart", "@ditta", strDitta, "@codart", strCodart)
        If dtt.Rows.Count = 0 Then
            strErr = "Conversione quantità: articolo '" & strCodart & "' inesistente."
            Return False
        End If
        Dim dDa As Decimal = FattoreUM(dtt.Rows(0), strUMP, dMisura1, dMisura2, dMisura3)
        Dim dA As Decimal = FattoreUM(dtt.Rows(0), strUnmis, dMisura1, dMisura2, dMisura3)
        If dDa = 0 Or dA = 0 Then
            strErr = "Conversione quantità: articolo '" & strCodart & "', manca il fattore di conversione da '" & strUMP & "' a '" & strUnmis & "'."
            Return False
        End If
        dQuant = ArrDbl(dQuantump * dDa / dA, nDecimali)
        Return True
    End Function

    ''' <summary>The quantity of the article's unit in one strUM (0 when the article has no such unit or factor).</summary>
    Protected Function FattoreUM(ByVal dr As DataRow, ByVal strUM As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal,
                                 ByVal dMisura3 As Decimal) As Decimal
        Dim dFattore As Decimal
        If strUM = NTSCStr(dr!ar_unmis) Then Return 1
        If strUM = NTSCStr(dr!ar_unmis2) Then
            dFattore = NTSCDec(dr!ar_conver)
        ElseIf strUM = NTSCStr(dr!ar_confez2) Then
            dFattore = NTSCDec(dr!ar_qtacon2)
        ElseIf strUM = NTSCStr(dr!ar_um4) Then
            dFattore = NTSCDec(dr!ar_conv4)
        Else
            Return 0
        End If
        If dFattore = 0 And dMisura1 <> 0 Then
            dFattore = dMisura1
            If dMisura2 <> 0 Then dFattore *= dMisura2
            If dMisura3 <> 0 Then dFattore *= dMisura3
        End If
        Return dFattore
    End Function

    ''' <summary>An empty table of alerts: one row per message, with its company (codditt) and text (strMsg).</summary>
    Public Overridable Function CreaDynasetAlert() As DataTable
        Dim dtt As New DataTable
        dtt.Columns.Add("codditt", GetType(String))
        dtt.Columns.Add("strMsg", GetType(String))
        Return dtt
    End Function

    ''' <summary>Stores the alert rows of a program in ALERT (company, program, type, message).</summary>
    Public Overridable Function Verifica_Genera_Alert(ByVal eTipo As CLN__STD.TipoAlert, ByVal strDitta As String, ByVal strProgramma As String,
                                                      ByVal nPar1 As Integer, ByVal nPar2 As Integer, ByVal dttAlerts As DataTable) As Boolean
        For Each dtr As DataRow In dttAlerts.Rows
            ocldBase.EseguiComando("INSERT INTO ALERT (codditt, alr_programma, alr_tipo, alr_messaggio) VALUES (@ditta, @prog, @tipo, @msg)",
                                   "@ditta", NTSCStr(dtr!codditt), "@prog", strProgramma, "@tipo", CInt(eTipo), "@msg", NTSCStr(dtr!strMsg))
        Next
        Return True
    End Function
End Class
