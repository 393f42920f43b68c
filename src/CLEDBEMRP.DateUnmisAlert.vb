' Computes the first and last dates of grouping periods shorter than a year, finds the last day of
' a month, and raises dates to a floor date. It also picks an article's second unit of measure
' from the cached dttArtArti table, and posts an info alert when the processing run finishes. The
' period functions call RaggDateLastDayMonth to find month ends. The date functions read the
' shared dtDataElab and bConvDatord members. ConvDataValutazDisponib with one argument passes
' dtDataElab to the two-argument overload, which first gives CheckInvokeCustomFunction a chance to
' supply the result. Errors go through GestError and are either thrown or raised as a remote
' event, as GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports System.TimeSpan
Imports Microsoft.VisualBasic.DateAndTime

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DO

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Returns the first day of the period of type strPerRagg that contains dtIn. Codes "G", "S",
    ''' "M", "A" and any unknown code are logged and give back dtIn unchanged. Example: "T" with
    ''' month 8, day 14 maps month 8 to quarter 3, and 3 * 3 - 2 = 7 gives the 1st of month 7 of the
    ''' same year.
    ''' </summary>
    Public Overridable Function RaggDateFirstDatePeriod(ByVal strPerRagg As String, ByVal dtIn As Date) As Date
        Dim nMonth As Integer
        Dim nDay As Integer
        Dim nRet As Integer

        Select Case strPerRagg
            Case "G", "S", "M", "A"
                LogWrite(oApp.Tr(Me, 130366717028595375, "Funzione RaggDateFirstDatePeriod: non possibile utilizzare la funzione con i periodi 'Giorno', 'Settimana', 'Mese' e 'Anno'."), True)
                RaggDateFirstDatePeriod = dtIn
            Case "D"
                ' Each month is split into three parts that start on days 1, 11 and 21, so day 25
                ' gives day 21.
                nDay = DatePart("d", dtIn)
                Select Case nDay
                    Case 1 To 10
                        nRet = 1
                    Case 11 To 20
                        nRet = 11
                    Case 21 To 31
                        nRet = 21
                End Select
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), DatePart("m", dtIn), nRet)

            Case "Q"
                ' The month is split into two halves that start on days 1 and 16.
                nDay = DatePart("d", dtIn)
                Select Case nDay
                    Case 1 To 15
                        nRet = 1
                    Case 16 To 31
                        nRet = 16
                End Select
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), DatePart("m", dtIn), nRet)

            Case "B"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2
                        nRet = 1
                    Case 3, 4
                        nRet = 2
                    Case 5, 6
                        nRet = 3
                    Case 7, 8
                        nRet = 4
                    Case 9, 10
                        nRet = 5
                    Case 11, 12
                        nRet = 6
                End Select
                ' nRet is the two-month block number, and nRet * 2 - 1 is its first month: block 4
                ' starts in month 7.
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 2 - 1, 1)

            Case "T"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3
                        nRet = 1
                    Case 4, 5, 6
                        nRet = 2
                    Case 7, 8, 9
                        nRet = 3
                    Case 10, 11, 12
                        nRet = 4
                End Select
                ' nRet * 3 - 2 gives the quarter's first month: quarter 2 starts in month 4.
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 3 - 2, 1)
            Case "R"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3, 4
                        nRet = 1
                    Case 5, 6, 7, 8
                        nRet = 2
                    Case 9, 10, 11, 12
                        nRet = 3
                End Select
                ' Four-month block nRet starts in month nRet * 4 - 3: block 2 starts in month 5,
                ' block 3 in month 9.
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 4 - 3, 1)

            Case "U"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3, 4, 5, 6
                        nRet = 1
                    Case 7, 8, 9, 10, 11, 12
                        nRet = 2
                End Select
                ' Half-year nRet starts in month nRet * 6 - 5, so month 1 or month 7.
                RaggDateFirstDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 6 - 5, 1)

            Case Else
                LogWrite(oApp.Tr(Me, 130366717237344039, "Funzione RaggDateFirstDatePeriod: periodo di raggruppamento non consentito."), True)
                RaggDateFirstDatePeriod = dtIn
        End Select

    End Function


    ''' <summary>
    ''' Mirrors RaggDateFirstDatePeriod but returns the last day of the period containing dtIn, with
    ''' the same codes rejected and dtIn returned for them. The final month of each block is nRet
    ''' times the block length, and its real last day comes from RaggDateLastDayMonth, so month
    ''' lengths and leap years are handled.
    ''' </summary>
    Public Overridable Function RaggDateLastDatePeriod(ByVal strPerRagg As String, ByVal dtIn As Date) As Date
        Dim nMonth As Integer
        Dim nDay As Integer
        Dim nRet As Integer

        Select Case strPerRagg
            Case "G", "S", "M", "A"
                LogWrite(oApp.Tr(Me, 130366717471873788, "Funzione RaggDateLastDatePeriod: non possibile utilizzare la funzione con i periodi 'Giorno', 'Settimana', 'Mese' e 'Anno'."), True)
                RaggDateLastDatePeriod = dtIn
            Case "D"
                nDay = DatePart("d", dtIn)
                Select Case nDay
                    Case 1 To 10
                        nRet = 10
                    Case 11 To 20
                        nRet = 20
                    Case 21 To 31
                        ' The third part of the month ends on the month's real last day, for
                        ' example 29 for February in a leap year, not on a fixed day 30 or 31.
                        nRet = RaggDateLastDayMonth(DatePart("m", dtIn), DatePart("yyyy", dtIn))
                End Select
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), DatePart("m", dtIn), nRet)

            Case "Q"
                nDay = DatePart("d", dtIn)
                Select Case nDay
                    Case 1 To 15
                        nRet = 15
                    Case 16 To 31
                        ' The second half ends on the real month end, 28 to 31.
                        nRet = RaggDateLastDayMonth(DatePart("m", dtIn), DatePart("yyyy", dtIn))
                End Select
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), DatePart("m", dtIn), nRet)

            Case "B"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2
                        nRet = 1
                    Case 3, 4
                        nRet = 2
                    Case 5, 6
                        nRet = 3
                    Case 7, 8
                        nRet = 4
                    Case 9, 10
                        nRet = 5
                    Case 11, 12
                        nRet = 6
                End Select
                ' nRet * 2 is the block's last month: block 3 ends in month 6, and
                ' RaggDateLastDayMonth(6, year) gives 30.
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 2, RaggDateLastDayMonth(nRet * 2, DatePart("yyyy", dtIn)))

            Case "T"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3
                        nRet = 1
                    Case 4, 5, 6
                        nRet = 2
                    Case 7, 8, 9
                        nRet = 3
                    Case 10, 11, 12
                        nRet = 4
                End Select
                ' Quarter 1 ends in month 3, on day 31.
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 3, RaggDateLastDayMonth(nRet * 3, DatePart("yyyy", dtIn)))
            Case "R"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3, 4
                        nRet = 1
                    Case 5, 6, 7, 8
                        nRet = 2
                    Case 9, 10, 11, 12
                        nRet = 3
                End Select
                ' Four-month block 1 ends in month 4, on day 30.
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 4, RaggDateLastDayMonth(nRet * 4, DatePart("yyyy", dtIn)))
            Case "U"
                nMonth = DatePart("m", dtIn)
                Select Case nMonth
                    Case 1, 2, 3, 4, 5, 6
                        nRet = 1
                    Case 7, 8, 9, 10, 11, 12
                        nRet = 2
                End Select
                ' Half-year 2 ends in month 12, on day 31.
                RaggDateLastDatePeriod = DateSerial(DatePart("yyyy", dtIn), nRet * 6, RaggDateLastDayMonth(nRet * 6, DatePart("yyyy", dtIn)))

            Case Else
                LogWrite(oApp.Tr(Me, 130366717652966379, "Funzione RaggDateLastDatePeriod: periodo di raggruppamento non consentito."), True)
                RaggDateLastDatePeriod = dtIn
        End Select

    End Function

    ''' <summary>
    ''' Finds the month length by starting at day 28 and adding 1 to 4 days until the month changes.
    ''' The last day is then 28 + i - 1. For February in a non-leap year, i = 1 already reaches the
    ''' next month, so the result is 28. For a 31-day month, the change happens at i = 4, giving 31.
    ''' Every month has 28 to 31 days, so the loop always exits with a value for months 1 to 12.
    ''' </summary>
    Public Overridable Function RaggDateLastDayMonth(ByVal nMonth As Integer, ByVal nYear As Integer) As Integer
        Dim i As Integer, nRet As Integer
        Dim dt1 As Date

        dt1 = DateSerial(nYear, nMonth, 28)
        For i = 1 To 4
            If DatePart("m", DateAdd("d", i, dt1)) <> nMonth Then
                nRet = 28 + i - 1
                Exit For
            End If
        Next
        Return nRet
    End Function
    ''' <summary>
    ''' Uses the shared dtDataElab as the floor date.
    ''' </summary>
    Public Overridable Function ConvDataValutazDisponib(ByVal dtIn As Date) As Date
        Try


            Return ConvDataValutazDisponib(dtIn, dtDataElab)

        Catch ex As Exception

            ' When GestErrorCallThrow is False, the remote event is raised and the function ends
            ' without a Return. It then yields the default Date value.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function
    Public Overridable Function ConvDataValutazDisponib(ByVal dtIn As Date, ByVal dtDataElabRagg As Date) As Date

        Try
            Dim vRet As Object = Nothing
            Dim alParams As New ArrayList(New Object() {dtIn, dtDataElabRagg})
            ' When CheckInvokeCustomFunction returns True, the value it put in vRet is converted
            ' to DateTime and returned, and the built-in rule below is skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, alParams, vRet) Then
                Return CType(vRet, DateTime)
            End If
            ' Returns the later of the two dates. When they are equal, dtIn is returned.
            If dtIn < dtDataElabRagg Then
                Return dtDataElabRagg
            Else
                Return dtIn
            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

    Public Overridable Function ConvDataOrdlist(ByVal dtIn As Date) As Date

        Try
            'Se bConvDatord è attivo, le date precedenti a dtDataElab
            'vengono sostituite con dtDataElab.
            If bConvDatord Then
                ' Same floor as ConvDataValutazDisponib, but without the custom-function hook, and
                ' it applies only while bConvDatord is set.
                If dtIn < dtDataElab Then
                    Return dtDataElab
                Else
                    Return dtIn
                End If
            Else
                Return dtIn
            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns True only when price handling is on, the article code is neither "D" nor "M", the
    ''' row type is "O" (or "H" with bTerzista set), and the article's ar_umpdapra is "C" or "S".
    ''' "C" takes ar_confez2 as the second unit and "S" takes ar_unmis2. strUnmis2 is overwritten
    ''' only when that unit differs from strUnmis, so otherwise it keeps the caller's value. Every
    ''' other path ends without assigning the result and returns False.
    ''' </summary>
    Public Overridable Function SistemaUnmisColli(ByVal bGestisciPrezzi As Boolean, ByVal strTipork As String, ByVal bTerzista As Boolean, ByVal strCodart As String, ByVal strUnmis As String _
                                                  , ByRef strUnmis2 As String) As Boolean

        Try
            Dim drTemp() As DataRow 'doppio della dttArtArti!

            If bGestisciPrezzi Then
                If strCodart <> "D" And strCodart <> "M" Then
                    Select Case strTipork
                        Case "O"

                            ' CStrSQL builds the quoted code for the DataTable.Select filter. Only
                            ' the first matching row is used.
                            drTemp = dttArtArti.Select("ar_codart = " & CStrSQL(strCodart))

                            ' With Option Strict Off, a non-zero Length counts as True, so an
                            ' article missing from dttArtArti skips the lookup.
                            If drTemp.Length Then

                                If NTSCStr(drTemp(0)("ar_umpdapra")) = "C" Then
                                    If strUnmis = NTSCStr(drTemp(0)("ar_confez2")) Then
                                    Else
                                        strUnmis2 = NTSCStr(drTemp(0)("ar_confez2"))
                                    End If
                                    SistemaUnmisColli = True
                                    Exit Function
                                ElseIf NTSCStr(drTemp(0)("ar_umpdapra")) = "S" Then
                                    If strUnmis = NTSCStr(drTemp(0)("ar_unmis2")) Then
                                    Else
                                        strUnmis2 = NTSCStr(drTemp(0)("ar_unmis2"))
                                    End If
                                    SistemaUnmisColli = True
                                    Exit Function
                                End If

                            End If
                            ' Reached only when no row matched or ar_umpdapra is neither "C" nor
                            ' "S". The function then goes on to return False.
                            drTemp = Nothing

                        Case "H"

                            ' For type "H", the same rule applies only when bTerzista is set.
                            If bTerzista Then
                                drTemp = dttArtArti.Select("ar_codart = " & CStrSQL(strCodart))

                                If drTemp.Length Then
                                    If NTSCStr(drTemp(0)("ar_umpdapra")) = "C" Then
                                        If strUnmis = NTSCStr(drTemp(0)("ar_confez2")) Then
                                        Else
                                            strUnmis2 = NTSCStr(drTemp(0)("ar_confez2"))
                                        End If
                                        SistemaUnmisColli = True
                                        Exit Function
                                    ElseIf NTSCStr(drTemp(0)("ar_umpdapra")) = "S" Then
                                        If strUnmis = NTSCStr(drTemp(0)("ar_unmis2")) Then
                                        Else
                                            strUnmis2 = NTSCStr(drTemp(0)("ar_unmis2"))
                                        End If
                                        SistemaUnmisColli = True
                                        Exit Function
                                    End If
                                End If
                                drTemp = Nothing
                            End If
                    End Select
                End If
            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Builds a one-row alert table, fills in the current company and a message, and passes it to
    ''' Verifica_Genera_Alert as a GenericoInfo alert. Returns True once that call completes.
    ''' </summary>
    Public Overridable Function AlertMRPEseguito() As Boolean
        Dim dttAlerts As DataTable = Nothing

        Try
            ' oCleComm is cast to CLELBMENU, both to create the alert table and to send it. If it
            ' is another type, the cast throws and the catch block handles it.
            dttAlerts = CType(Me.oCleComm, CLELBMENU).CreaDynasetAlert()
            dttAlerts.Rows.Add(dttAlerts.NewRow())
            dttAlerts.Rows(0).Item("codditt") = strDittaCorrente
            ' The count reported is lContaOrList minus lOrdlistDel. For example, 120 created and
            ' 20 deleted gives 100 generated proposals. The message starts with the current date
            ' and time.
            dttAlerts.Rows(0).Item("strMsg") = Date.Now _
                & vbCrLf & oApp.Tr(Me, 128735766416222000, "Elaborazione M.R.P. terminata con successo.|" & vbCrLf & CStr(lContaOrList - lOrdlistDel) & "| proposte d'ordine generate.")
            ' Commits the added row, so the table is handed over with its row in the Unchanged
            ' state.
            dttAlerts.AcceptChanges()
            CType(Me.oCleComm, CLELBMENU).Verifica_Genera_Alert(CLN__STD.TipoAlert.GenericoInfo, strDittaCorrente, "BSDBEMRP", 1, 0, dttAlerts)
            Return True
        Catch ex As Exception
            ' The exception message is logged before the usual throw-or-event handling. On the
            ' event path the function returns False.
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

End Class
