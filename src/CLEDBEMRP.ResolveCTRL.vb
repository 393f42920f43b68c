' Turns a fixed set of bracketed placeholder tokens into text for years, months or dates, computed
' from the local clock at call time. Any input that is not one of the listed tokens comes back
' unchanged. If resolution fails, the error is logged and then either thrown again wrapped in
' SOLNONEXException or raised as a remote event, depending on GestErrorCallThrow.
Imports BE
Imports System.Data.OleDb
Imports SytaVan.CLN__STD

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB
    '---------------------------------------------------------------------------------------
    ' procedure : ResolveCTRL
    '  Funzione di risoluzione dei Parametri e delle variabili stringa da 'Coda'
    '  in input la stringa 'strIn'
    '  ritorna la sotto-stringa risolta
    '---------------------------------------------------------------------------------------
    Public Overridable Function ResolveCTRL(ByVal strIn As String) As String
        Dim strOut As String
        Dim dtmData As Date
        Dim intMonth As Integer
        Dim intYear As Integer
        Try

            ' The default result is the input itself, so unknown tokens and ordinary text pass
            ' through untouched.
            strOut = strIn
            ' The whole string must equal a token, so text that only contains a token, such as
            ' "[#ANNO ATTUALE] x", is returned as it is.
            Select Case strIn
                Case "[#ANNO ATTUALE]"
                    dtmData = Date.Now
                    intYear = dtmData.Year
                    strOut = intYear.ToString()
                Case "[#ANNO SCORSO]"
                    ' Stepping back one year from 29 February gives 28 February, so the year is
                    ' always the current year minus one, for example 2024 gives "2023".
                    dtmData = DateAdd("yyyy", -1, Date.Now)
                    intYear = dtmData.Year
                    strOut = intYear.ToString()
                ' Gives the same result as "[#ANNO ATTUALE]".
                Case "[#ANNO CORRENTE]"
                    dtmData = Date.Now
                    intYear = dtmData.Year
                    strOut = intYear.ToString()
                Case "[#ANNO CORRENTE-1]"
                    dtmData = DateAdd("yyyy", -1, Date.Now)
                    intYear = dtmData.Year
                    strOut = intYear.ToString()
                Case "[#ANNO CORRENTE+1]"
                    dtmData = DateAdd("yyyy", 1, Date.Now)
                    intYear = dtmData.Year
                    strOut = intYear.ToString()
                Case "[#MESE ATTUALE]"
                    dtmData = Date.Now
                    intMonth = dtmData.Month
                    ' The month has no leading zero, so March gives "3".
                    strOut = intMonth.ToString()
                Case "[#MESE SCORSO]"
                    ' In January this gives "12", the December of the previous year.
                    dtmData = DateAdd("m", -1, Date.Now)
                    intMonth = dtmData.Month
                    strOut = intMonth.ToString()
                Case "[#DATA ODIERNA]"
                    dtmData = Date.Now
                    ' The short date format follows the current culture of the thread.
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA+1M]"
                    ' Adding months keeps the day where possible and otherwise uses the last day
                    ' of the target month, so 31 January plus one month gives 28 or 29 February.
                    dtmData = DateAdd("m", 1, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA+2M]"
                    dtmData = DateAdd("m", 2, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA+3M]"
                    dtmData = DateAdd("m", 3, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA+4M]"
                    dtmData = DateAdd("m", 4, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA+5M]"
                    dtmData = DateAdd("m", 5, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-7]"
                    ' Unlike the tokens below, this one and the -15 token subtract exact days.
                    dtmData = DateAdd("d", -7, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-15]"
                    dtmData = DateAdd("d", -15, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-30]"
                    ' From -30 to -360, each token subtracts its number divided by 30 as whole
                    ' calendar months, not days, so on 31 March "-30" gives 28 or 29 February.
                    dtmData = DateAdd("m", -1, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-60]"
                    dtmData = DateAdd("m", -2, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-90]"
                    dtmData = DateAdd("m", -3, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-120]"
                    dtmData = DateAdd("m", -4, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-150]"
                    dtmData = DateAdd("m", -5, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-180]"
                    dtmData = DateAdd("m", -6, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-210]"
                    dtmData = DateAdd("m", -7, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-240]"
                    dtmData = DateAdd("m", -8, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-270]"
                    dtmData = DateAdd("m", -9, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-300]"
                    dtmData = DateAdd("m", -10, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-330]"
                    dtmData = DateAdd("m", -11, Date.Now)
                    strOut = dtmData.ToShortDateString()
                Case "[#DATA ODIERNA-360]"
                    ' Twelve months back is the same calendar date one year earlier, or 28
                    ' February if today is 29 February.
                    dtmData = DateAdd("m", -12, Date.Now)
                    strOut = dtmData.ToShortDateString()
            End Select
        Catch ex As Exception
            LogWrite(ex.Message, True)
            ' When this is true the wrapped exception leaves the function, so nothing is returned.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' Otherwise the error is only reported through an event and execution goes on to
                ' return a value.
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", _
                oApp.InfoError, "", False)))
            End If
            ' After a handled error the caller gets the original token back instead of a partly
            ' resolved value.
            strOut = strIn

        End Try
        Return strOut

    End Function

End Class
