' Reads how much of an item is available in a warehouse for a phase and size index at a valuation
' date, and hands that availability out to a requested quantity, with the database work done by
' oCldEmrp. Every full method first offers its arguments to CheckInvokeCustomFunction, and an
' override found there replaces the built-in logic, with any ByRef results copied back from the
' argument list. The valuation date starts from dtDataElab, regrouped through RaggDate when
' bRaggArtico is set, and goes through ConvDataValutazDisponib with the delivery date. When nGGant
' is positive and the date is not before dtMinAntPost, it is moved nGGant days later and realigned
' by RaggDateEx. The shorter overloads only fill fixed defaults and forward. Errors are either
' reported as a remote event or rethrown as SOLNONEXException, as GestErrorCallThrow decides.
Imports System.Reflection
Imports BEFrameWork._MsgBox
Imports SytaVan.Strutture
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

#Region " Oggetti "
#End Region 'Oggetti

    'lCommessaPredef        : Commessa Predefinita di Input per DISPONIBILITA'
    'bConsideraCommessaPredef       : Se true scala l'eventuale disponibilita' sulla commessa predefinita
    'Memorizzo la data minima ammissibile per le antergazioni elaborando il grafico.

#Region "Disponibilita' Magazzino"

    ''' <summary>
    ''' Walks the availability rows in the order oCldEmrp returns them and assigns their quantity to
    ''' dQuant, recording each assignment through LeggiEsistenza8OrdImpAssegna_1. It returns False
    ''' when a date or data step fails, and it stops at the first row after which nothing more is
    ''' requested.
    ''' </summary>
    Public Overridable Function LeggiEsistenza8OrdImpAssegna(ByVal strCodart As String, ByVal nFase As Integer, _
    ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, _
    ByVal nGGant As Integer, ByVal dQuant As Decimal, ByVal strPerRagg As String, ByVal nGgRagg As Integer) As Boolean
        Dim oDt As New DataTable
        Dim i As Integer
        Dim arrParam As ArrayList
        Dim oRis As Object

        Try
            oRis = Nothing
            arrParam = New ArrayList(New Object() {strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataCons, lCommeca _
                                                  , nGGant, dQuant, strPerRagg, nGgRagg})
            ' A custom override, when present, replaces the whole method, and its result is taken
            ' from oRis.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, arrParam, oRis) Then
                Return CBool(oRis)
            End If

            Dim dQuantAssegn As Decimal
            Dim dQuantDaAssegn As Decimal
            Dim oRow As DataRow
            dQuantAssegn = 0
            Dim dtDataOrdInteg As Date
            ' Without grouping on the article, the reference date is dtDataElab unchanged.
            dtDataOrdInteg = dtDataElab
            'assegna la data integrata se l'articolo ha il flag raggruppato, eventualmente anticipata o posticipata in base alla data di consegna relativa all'ordine
            'che si sta considerando.
            If bRaggArtico Then
                ' The grouped date depends on the grouping period and days passed by the caller,
                ' strPerRagg and nGgRagg.
                dtDataOrdInteg = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, nCodmaga, 1)
            End If
            Dim dtData As Date
            'assegna la data integrata se eveutalmente posticipata
            dtData = ConvDataValutazDisponib(dtDataCons, dtDataOrdInteg)
            '--------------------
            'Trovo le giacenze e integro se anticipo o posticipo
            '--------------------
            If nGGant > 0 Then
                If dtData >= dtMinAntPost Then
                    'antergazione
                    dtData = DateAdd("d", nGGant, dtData)
                    ' RaggDateEx writes the realigned date back into dtData, and if it fails the
                    ' method returns False before any row is read.
                    If Not RaggDateEx(dtData, False, strCodart, nFase, nCodmaga, 1, dtData) Then
                        Return False
                    End If
                End If
            End If
            ' oDt receives the candidate rows for item, warehouse, date, job, phase and size, and
            ' their order is the order in which quantity gets assigned.
            If Not oCldEmrp.LeggiEsistenza8OrdImpAssegna(strDittaCorrente, strCodart, nCodmaga, dtData, lCommeca _
                                                       , nFase, nIndiceTaglia, oDt) Then
                Return False
            End If
            '------------------
            For i = 0 To oDt.Rows.Count - 1
                oRow = oDt.Rows(i)
                ' This is a running total over every row, of any type, rounded to three decimals.
                ' Negative quantities lower it, so a row of a listed type can only take what the
                ' earlier rows leave above zero.
                dQuantAssegn = ArrDbl(dQuantAssegn + NTSCDec(oRow("ttd_quant")), 3)
                If dQuantAssegn > 0 Then
                    ' Only rows whose ttd_tipo is one of the letters A through L, or "$", receive
                    ' an assignment; other rows only feed the running total.
                    If NTSCStr(oRow("ttd_tipo")) = "A" Or NTSCStr(oRow("ttd_tipo")) = "B" Or NTSCStr(oRow("ttd_tipo")) = "C" Or NTSCStr(oRow("ttd_tipo")) = "D" _
                        Or NTSCStr(oRow("ttd_tipo")) = "E" Or NTSCStr(oRow("ttd_tipo")) = "F" Or NTSCStr(oRow("ttd_tipo")) = "G" Or NTSCStr(oRow("ttd_tipo")) = "H" _
                        Or NTSCStr(oRow("ttd_tipo")) = "I" Or NTSCStr(oRow("ttd_tipo")) = "J" Or NTSCStr(oRow("ttd_tipo")) = "K" Or NTSCStr(oRow("ttd_tipo")) = "L" _
                        Or NTSCStr(oRow("ttd_tipo")) = "$" Then
                        ' The amount assigned is the smaller of what is still requested and the
                        ' running total.
                        If dQuant < dQuantAssegn Then
                            ' The request is fully covered here: dQuant drops to 0, which ends the
                            ' loop once this row is recorded.
                            dQuantDaAssegn = dQuant
                            dQuant = 0
                        Else
                            dQuantDaAssegn = dQuantAssegn
                            dQuant = ArrDbl(dQuant - dQuantDaAssegn, 3)
                        End If
                        ' Example: rows of 5 (unlisted type) then 3 (type A) with dQuant 10 give
                        ' running totals of 5 and then 8. The A row takes 8, leaving dQuant at 2
                        ' and the total at 0. With dQuant 6 instead, 6 is assigned, dQuant becomes
                        ' 0 and 2 stays in the total.
                        dQuantAssegn = ArrDbl(dQuantAssegn - dQuantDaAssegn, 3)
                        'rimette la quantita' non ancora assegnata e da riconsiderare per le eventuali coperture
                        If Not oCldEmrp.LeggiEsistenza8OrdImpAssegna_1(strDittaCorrente, NTSCDec(oRow("ttd_quantass")) _
                                                                     , dQuantDaAssegn, NTSCDec(oRow("ttd_quant")), NTSCInt(oRow("ttd_progr"))) Then
                            ' A failure while recording returns False, and assignments already
                            ' recorded for earlier rows are not undone here.
                            Return False
                        End If
                    End If
                End If
                ' This test runs after every row, assigned or not, so a request of 0 still
                ' processes the first row and then stops.
                If dQuant = 0 Then Exit For
                oRow = Nothing
            Next i
            oDt.Clear()
            oDt.Dispose()
            Return True

        Catch ex As Exception
            ' When GestErrorCallThrow is false, the error is only reported through a remote event
            ' and the function ends without a Return, so the caller gets False.
            If Not GestErrorCallThrow() Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the full overload with "G" and 1 as grouping period and days, passing the
    ''' availability and predefined-job values straight back.
    ''' </summary>
    Public Overridable Function LeggiEsistenza8(ByVal strCodart As String, ByVal nFase As Integer _
    , ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal nGGant As Integer _
    , ByRef dSumCommPredef As Decimal, ByVal nIndiceTaglia As Integer, ByRef dEsistenza As Decimal _
    ) As Boolean
        Try
            Return LeggiEsistenza8(strCodart, nFase, nCodmaga, dtDataCons, lCommeca, nGGant _
                                   , dSumCommPredef, nIndiceTaglia, dEsistenza, "G", 1)
        Catch ex As Exception
            If Not GestErrorCallThrow() Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try
    End Function

    'dSumCommPredef       : Restituisce l'eventuale Disponibilita' sulle commesse Predefinite
    Public Overridable Function LeggiEsistenza8(ByVal strCodart As String, ByVal nFase As Integer _
    , ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal nGGant As Integer _
    , ByRef dSumCommPredef As Decimal, ByVal nIndiceTaglia As Integer, ByRef dEsistenza As Decimal _
    , ByVal strPerRagg As String, ByVal nGgRagg As Integer _
    ) As Boolean
        ' Reads the stock at the valuation date for the job and, when enabled, for the predefined
        ' job, and when the shift applies also at the shifted date. For each job it returns the
        ' larger reading through dEsistenza and dSumCommPredef.
        Dim oDt As New DataTable

        Dim dEsist As Decimal
        Dim dGacAnteG As Decimal
        Dim bAntergoAnteG As Boolean
        Dim dEsistCommPredef As Decimal
        Dim dGacAnteGComPredef As Decimal
        Dim arrParam As ArrayList
        Dim oRis As Object

        Try
            oRis = Nothing
            arrParam = New ArrayList(New Object() {strCodart, nFase, nCodmaga, dtDataCons, lCommeca, nGGant, dSumCommPredef _
                                                   , nIndiceTaglia, dEsistenza, strPerRagg, nGgRagg})
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, arrParam, oRis) Then
                ' Positions 6 and 8 of arrParam hold dSumCommPredef and dEsistenza, so values set
                ' by the override reach the caller.
                dSumCommPredef = NTSCDec(arrParam(6))
                dEsistenza = NTSCDec(arrParam(8))
                Return CBool(oRis)
            End If

            ' Both outputs are cleared first and are written again only at the end, so any early
            ' False return leaves them at 0.
            dEsistenza = 0
            dEsist = 0
            dGacAnteG = 0
            bAntergoAnteG = False
            dEsistCommPredef = 0
            dGacAnteGComPredef = 0
            dSumCommPredef = 0
            Dim bAntergoAnteGComPredef As Boolean = False

            Dim dtData As Date
            Dim dtDataOrdInteg As Date
            dtDataOrdInteg = dtDataElab
            'assegna la data integrata se l'articolo ha il flag raggruppato, eventualmente anticipata o posticipata in base alla data di consegna relativa all'ordine
            'che si sta considerando.
            If bRaggArtico Then
                dtDataOrdInteg = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, nCodmaga, 1)
            End If
            'assegna la data integrata se eveutalmente posticipata
            dtData = ConvDataValutazDisponib(dtDataCons, dtDataOrdInteg)

            '--------------------
            'Seleziono esistenza attuale e per bucket antergato
            '--------------------
            If Not oCldEmrp.LeggiEsistenza8(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData, lCommeca, oDt) Then
                Return False
            End If
            If oDt.Rows.Count > 0 Then
                ' Only the Somma column of the first row is used, rounded to three decimals; with
                ' no row the value stays 0.
                dEsist = ArrDbl(NTSCDec(oDt.Rows(0).Item("Somma")), 3)
            End If
            oDt.Clear()
            oDt.Dispose()

            '------------------
            'trova le eventuali disponibilita' sulla commessa predefinita
            '------------------
            If bConsideraCommessaPredef And lCommeca > 0 And lCommessaPredef > 0 And lCommessaPredef <> lCommeca Then
                ' The predefined job is read only when the option is on, both job numbers are
                ' positive and they differ, so a request already on the predefined job is not read
                ' a second time.
                If Not oCldEmrp.LeggiEsistenza8(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData _
                                              , lCommessaPredef, oDt) Then
                    Return False
                End If
                If oDt.Rows.Count > 0 Then
                    dEsistCommPredef = ArrDbl(NTSCDec(oDt.Rows(0).Item("Somma")), 3)
                End If
                oDt.Clear()
                oDt.Dispose()
            End If
            '------------------
            If nGGant > 0 Then
                ' This is the same shift rule as in LeggiEsistenza8OrdImpAssegna: nGGant days
                ' later, then realigned by RaggDateEx, and a failed realignment returns False.
                If dtData >= dtMinAntPost Then
                    'antergazione
                    dtData = DateAdd("d", nGGant, dtData)
                    If Not RaggDateEx(dtData, False, strCodart, nFase, nCodmaga, 1, dtData) Then
                        Return False
                    End If
                    If Not oCldEmrp.LeggiEsistenza8(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData, lCommeca, oDt) Then
                        Return False
                    End If
                    If oDt.Rows.Count > 0 Then
                        ' The shifted reading takes part in the final result only when the query
                        ' returned a row, which bAntergoAnteG records.
                        dGacAnteG = ArrDbl(NTSCDec(oDt.Rows(0).Item("Somma")), 3)
                        bAntergoAnteG = True
                    End If
                    oDt.Clear()
                    oDt.Dispose()
                    '-------------------
                    'Ricerco anche le eventuali disponibilita' sulla commessa predefinita all'antergazione
                    'N.B. : Spostato da "trova le eventuali disponibilita'..." perche' , in fase di Antergazione, 
                    '           bisogna considerare anche le commesse predefinite ricremate a natura ordine "I"
                    '-------------------
                    If bConsideraCommessaPredef And lCommeca > 0 And lCommessaPredef > 0 And lCommessaPredef <> lCommeca Then
                        ' The predefined job is read again at the shifted date, under the same
                        ' four conditions as the unshifted read.
                        If Not oCldEmrp.LeggiEsistenza8(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtData _
                                                      , lCommessaPredef, oDt) Then
                            Return False
                        End If
                        If oDt.Rows.Count > 0 Then
                            dGacAnteGComPredef = ArrDbl(NTSCDec(oDt.Rows(0).Item("Somma")), 3)
                            bAntergoAnteGComPredef = True
                        End If
                        oDt.Clear()
                        oDt.Dispose()
                    End If

                End If
            End If
            'Originariamente, l'aggiunta della giacenza antergata veniva fatta all'interno del caso Antergazione.
            'Lo spostamento evita il problema della disponibilita' sommata nel "riempimento parziale" delle
            'commesse riempite per buchi sul grafico perche' non consentivano le relative copertura creando
            'problemi di disponibilita con altre commesse
            If bAntergoAnteG Then
                ' Each job keeps the larger of its current and shifted readings. A current 4 and a
                ' shifted 7 give 7, while a current 4 and a shifted 2 keep 4. With no shifted row
                ' the current value stands, even if it is negative.
                If dGacAnteG > dEsist Then
                    dEsist = dGacAnteG
                End If
            End If
            If bAntergoAnteGComPredef Then
                If dGacAnteGComPredef > dEsistCommPredef Then
                    dEsistCommPredef = dGacAnteGComPredef
                End If
            End If
            ' The ByRef outputs are set only here, after every query has succeeded.
            dEsistenza = dEsist
            dSumCommPredef = dEsistCommPredef
            Return True
        Catch ex As Exception
            If Not GestErrorCallThrow() Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try
    End Function
#End Region 'Disponibilita' Magazzino

    ''' <summary>
    ''' Forwards to the next overload with bSaltaLoop set to False and returns its result and
    ''' dQuantNonAss unchanged.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilita(ByVal strCodart As String, ByVal nFase As Integer _
    , ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer _
    , ByVal lCommecaOrd As Integer, ByVal dQuant As Decimal, ByVal nGGant As Integer _
    , ByVal strFATipork As String, ByVal nFAAnno As Integer, ByVal strFASerie As String _
    , ByVal lFANumord As Integer, ByVal lFARiga As Integer, ByVal lFAListProd As Integer _
    , ByVal lFAPrevVend As Integer, ByVal lFAProgrOL As Integer, ByVal lFAProgrOLTMP As Integer _
    , ByVal lFATaskid As Integer, ByVal lFaCommessaTask As Integer, ByVal strFAImpl As String _
    , ByRef dQuantNonAss As Decimal, ByVal nIndiceTaglia As Integer, ByVal strDescrTaglia As String) As Boolean
        Try
            Return AssegnaDisponibilita(strCodart, nFase _
                                        , nCodmaga, dtDataCons, lCommeca _
                                        , lCommecaOrd, dQuant, nGGant _
                                        , strFATipork, nFAAnno, strFASerie _
                                        , lFANumord, lFARiga, lFAListProd _
                                        , lFAPrevVend, lFAProgrOL, lFAProgrOLTMP _
                                        , lFATaskid, lFaCommessaTask, strFAImpl _
                                        , dQuantNonAss, nIndiceTaglia, strDescrTaglia, False)
        Catch ex As Exception
            If Not GestErrorCallThrow() Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lets a custom override handle the assignment; otherwise it adds the default grouping
    ''' arguments and forwards.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilita(ByVal strCodart As String, ByVal nFase As Integer _
    , ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer _
    , ByVal lCommecaOrd As Integer, ByVal dQuant As Decimal, ByVal nGGant As Integer _
    , ByVal strFATipork As String, ByVal nFAAnno As Integer, ByVal strFASerie As String _
    , ByVal lFANumord As Integer, ByVal lFARiga As Integer, ByVal lFAListProd As Integer _
    , ByVal lFAPrevVend As Integer, ByVal lFAProgrOL As Integer, ByVal lFAProgrOLTMP As Integer _
    , ByVal lFATaskid As Integer, ByVal lFaCommessaTask As Integer, ByVal strFAImpl As String _
    , ByRef dQuantNonAss As Decimal, ByVal nIndiceTaglia As Integer, ByVal strDescrTaglia As String, ByVal bSaltaLoop As Boolean _
    ) As Boolean

        Dim arrParam As ArrayList
        Dim oRis As Object

        Try
            oRis = Nothing
            arrParam = New ArrayList(New Object() { _
                strCodart, nFase, nCodmaga, dtDataCons, lCommeca, lCommecaOrd, dQuant, nGGant, strFATipork _
                , nFAAnno, strFASerie, lFANumord, lFARiga, lFAListProd, lFAPrevVend, lFAProgrOL, lFAProgrOLTMP _
                , lFATaskid, lFaCommessaTask, strFAImpl, dQuantNonAss, nIndiceTaglia, strDescrTaglia, bSaltaLoop})
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, arrParam, oRis) Then
                ' Position 20 of arrParam holds dQuantNonAss, so the override's value for it is
                ' copied back to the caller.
                dQuantNonAss = NTSCDec(arrParam(20))
                Return CBool(oRis)
            End If
            ' Without an override, the call goes on to the overload that also takes grouping
            ' period and days, fixed here as "G" and 1.
            Return AssegnaDisponibilita(strCodart, nFase _
                                        , nCodmaga, dtDataCons, lCommeca _
                                        , lCommecaOrd, dQuant, nGGant _
                                        , strFATipork, nFAAnno, strFASerie _
                                        , lFANumord, lFARiga, lFAListProd _
                                        , lFAPrevVend, lFAProgrOL, lFAProgrOLTMP _
                                        , lFATaskid, lFaCommessaTask, strFAImpl _
                                        , dQuantNonAss, nIndiceTaglia, strDescrTaglia, bSaltaLoop, "G", 1)
        Catch ex As Exception
            If Not GestErrorCallThrow() Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try
    End Function

End Class
