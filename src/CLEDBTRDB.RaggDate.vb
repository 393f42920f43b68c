''' <summary>
''' The date grouping of the entity base that CreaDispSca8 (step 3) needs to compile and run.
''' The grouping belongs to issue 3 (CLEDBTRDB.RaggDate): when that lands, this file goes.
''' </summary>
Partial Public Class CLEDBTRDB

    ''' <summary>
    ''' A date moved onto the first day of its grouping period: G blocks of nGgRagg days counted
    ''' from dtDataElab, S week (from Monday), M month, A year, D tens of days (1, 11, 21), Q halves
    ''' of the month (1, 16), B/T/R/U blocks of 2/3/4/6 months. Any other code leaves it as it is.
    ''' </summary>
    Public Overridable Function RaggDate(ByVal bRaggShift As Boolean, ByVal dtIn As Date, ByVal strPerRagg As String,
                                         ByVal nGgRagg As Integer, ByVal bEsclFestivi As Boolean, ByVal strCodart As String,
                                         ByVal nFase As Integer, ByVal nMagaz As Integer, ByVal nCarscar As Integer) As Date
        Dim dt As Date = dtIn.Date
        Dim nMesi As Integer
        Select Case strPerRagg
            Case "G"
                If nGgRagg > 1 Then Return dtDataElab.Date.AddDays(Math.Floor((dt - dtDataElab.Date).TotalDays / nGgRagg) * nGgRagg)
                Return dtIn
            Case "S"
                Return dt.AddDays(-((CInt(dt.DayOfWeek) + 6) Mod 7))
            Case "M"
                Return New Date(dt.Year, dt.Month, 1)
            Case "A"
                Return New Date(dt.Year, 1, 1)
            Case "D"
                Return New Date(dt.Year, dt.Month, If(dt.Day >= 21, 21, If(dt.Day >= 11, 11, 1)))
            Case "Q"
                Return New Date(dt.Year, dt.Month, If(dt.Day >= 16, 16, 1))
            Case "B", "T", "R", "U"
                nMesi = If(strPerRagg = "B", 2, If(strPerRagg = "T", 3, If(strPerRagg = "R", 4, 6)))
                Return New Date(dt.Year, ((dt.Month - 1) \ nMesi) * nMesi + 1, 1)
        End Select
        Return dtIn
    End Function
End Class
