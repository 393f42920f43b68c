Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLDDBEMRP

Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB
	
	
    '''' <summary>
    '''' Ricalcola le quantità per la creazione dei net fabbisogni di secondo livello
    '''' e crea i net fabbisogni sulla tabella MRP_ORDIMP
    '''' </summary>
    '''' <param name="nFascialiv">Indice della fascia di livello da elaborare</param>
    '''' <returns>Boolean
    '''' <para><c>true</c> se l'operazione è andata a buon fine</para>
    '''' <para><c>false</c> se si è verificato un errore</para>
    '''' </returns>
    Public Overridable Function CreaNetFabSecOrdImp(ByVal nFascialiv As Integer, ByVal lCurliv As Integer, ByVal lMaxLiv As Integer) As Boolean
        'Dimensione del vettore dichiarato
        Dim i As Integer
        Dim nQuantResid As Decimal
        Dim dtDataElabRagg, dtDataConsVal As Date
        Dim dta_padr As New DataTable
        Dim nrigapadr As Integer
        Dim nCodmaga, nCodmagaPadr, nCodmagaRiga As Integer
        Dim strfiltro As String
        Dim nEsistenza As Decimal
        Dim Index As Integer
        Dim dta_padrRow As DataRow

        Try

            strfiltro = ""
            ' With the new ROP handling only rows with ttn_totgg = 0 are read. The same filter
            ' goes to both queries below.
            If bNuovaGestROP Then strfiltro = " AND ttn_totgg = 0"

            'Controlla numero di livelli
            If Not oCldEmrp.CreaNetFabSecOrdImp_1(strDittaCorrente, nFascialiv, strfiltro, i) Then
                Return False
            End If

            If Not oCldEmrp.CreaNetFabSecOrdImp_2(strDittaCorrente, nFascialiv, strfiltro, dta_padr) Then
                Return False
            End If

            nrigapadr = 0
            For Index = 0 To dta_padr.Rows.Count - 1
                dta_padrRow = dta_padr.Rows(Index)
                nrigapadr = nrigapadr + 1
                nCodmaga = NTSCInt(dta_padrRow("ttn_ultmaga"))
                ' Below level band 9999 a warehouse of -1 becomes 0. In band 9999 it stays -1, and
                ' since it is not 0 the row's ttn_codmaga is then taken.
                If nFascialiv < 9999 And nCodmaga = -1 Then
                    nCodmaga = 0
                End If
                ' The parent warehouse is ttn_UltMagaPadr when that is 1 or more, otherwise
                ' ttn_CodMagaPadr. All reads, assignments and inserts below use it.
                nCodmagaPadr = NTSCInt(IIf(NTSCInt(dta_padrRow("ttn_UltMagaPadr")) < 1, dta_padrRow("ttn_CodMagaPadr"), dta_padrRow("ttn_UltMagaPadr")))
                If nCodmaga = 0 Then
                    nCodmagaRiga = 0
                Else
                    nCodmagaRiga = NTSCInt(dta_padrRow("ttn_codmaga"))
                End If
                If nCodmagaPadr = nCodmagaRiga Then
                    nCodmagaRiga = 0
                End If

                ' Existence is forced to zero in these cases: flag IMPCLI, IMPCLIAP or IMPCOMM is
                ' zero for order type "R", "V" or "#"; flag LISTPROD is zero for a row with
                ' ttn_progrlp; flag PMTASK is zero for a row with ttn_taskid; or flag FABBIMPL is
                ' zero for a row with no order, progr or task reference. nchkNetfabpri must
                ' therefore hold at least seven entries. With zero existence a row counts as
                ' covered only if its quantity is zero or less.
                If (nchkNetfabpri(IMPCLI) = 0 And NTSCStr(dta_padrRow("ttn_tipork")) = "R") Or (nchkNetfabpri(IMPCLIAP) = 0 And NTSCStr(dta_padrRow("ttn_tipork")) = "V") Or (nchkNetfabpri(IMPCOMM) = 0 And NTSCStr(dta_padrRow("ttn_tipork")) = "#") Or (nchkNetfabpri(LISTPROD) = 0 And NTSCInt(dta_padrRow("ttn_progrlp")) <> 0) Or (nchkNetfabpri(PMTASK) = 0 And NTSCInt(dta_padrRow("ttn_taskid")) <> 0) Or (nchkNetfabpri(FABBIMPL) = 0 And NTSCInt(dta_padrRow("ttn_numord")) = 0 And NTSCInt(dta_padrRow("ttn_progrlp")) = 0 And NTSCInt(dta_padrRow("ttn_progrpv")) = 0 And NTSCInt(dta_padrRow("ttn_progrol")) = 0 And NTSCInt(dta_padrRow("ttn_taskid")) = 0) Then
                    nEsistenza = 0
                Else

                    ' Grouping period and days come from the am_ fields when those are non-empty,
                    ' otherwise from the ar_ fields. Lead days are passed only when nckGestAnt is
                    ' 1.
                    If Not LeggiEsistenza8OrdImp(NTSCStr(dta_padrRow("ttn_codart")), NTSCInt(dta_padrRow("ttn_faseterz")), NTSCInt(dta_padrRow("ttn_tcindtagl")), nCodmagaPadr, NTSCDate(dta_padrRow("ttn_datcons")), NTSCInt(dta_padrRow("ttn_commecaord")), _
                    NTSCInt(IIf(nckGestAnt = 1, dta_padrRow("ar_ggant"), 0)), nEsistenza, NTSCStr(IIf(NTSCStr(dta_padrRow("am_perragg")) = "", dta_padrRow("ar_perragg"), dta_padrRow("am_perragg"))), NTSCInt(IIf(NTSCStr(dta_padrRow("am_ggragg")) = "", dta_padrRow("ar_ggragg"), dta_padrRow("am_ggragg")))) Then
                        Return False
                    End If
                End If
                ' Both sides go through ArrDbl at three places, as the stock sum does in
                ' LeggiEsistenza8OrdImp, so they are compared at the same precision.
                If ArrDbl(nEsistenza, 3) >= ArrDbl(NTSCDec(dta_padrRow("ttn_quant")), 3) Then
                    ' Each covered row goes through these steps in order: remove the net
                    ' requirement for ttn_progr, assign the stock, record the scheduled
                    ' availability, then optionally link the assignment. No transaction is opened
                    ' here. A False return therefore leaves earlier rows, and earlier steps of
                    ' this row, already written.
                    If Not oCldEmrp.CreaNetFabSecOrdImp_2_1(strDittaCorrente, NTSCInt(dta_padrRow("ttn_progr"))) Then
                        Return False
                    End If

                    ' This is called with the same arguments as the read above, plus the full
                    ' ttn_quant. The assignment therefore works on the same warehouse, date and
                    ' grouping that showed coverage.
                    If Not LeggiEsistenza8OrdImpAssegna(NTSCStr(dta_padrRow("ttn_codart")), NTSCInt(dta_padrRow("ttn_faseterz")), NTSCInt(dta_padrRow("ttn_tcindtagl")), nCodmagaPadr, NTSCDate(dta_padrRow("ttn_datcons")), NTSCInt(dta_padrRow("ttn_commecaord")), _
                    NTSCInt(IIf(nckGestAnt = 1, dta_padrRow("ar_ggant"), 0)), NTSCDec(dta_padrRow("ttn_quant")), NTSCStr(IIf(NTSCStr(dta_padrRow("am_perragg")) = "", dta_padrRow("ar_perragg"), dta_padrRow("am_perragg"))), NTSCInt(IIf(NTSCStr(dta_padrRow("am_ggragg")) = "", dta_padrRow("ar_ggragg"), dta_padrRow("am_ggragg")))) Then
                        Return False
                    End If

                    If Not oCldEmrp.InsertZZDispSca(strDittaCorrente, 0, NTSCStr(dta_padrRow("ttn_codart")), nCodmagaPadr, NTSCDate(dta_padrRow("ttn_datcons")), _
                                    NTSCStr(dta_padrRow("ttn_tipork")), NTSCInt(dta_padrRow("ttn_anno")), NTSCStr(dta_padrRow("ttn_serie")), _
                                    NTSCInt(dta_padrRow("ttn_numord")), NTSCInt(dta_padrRow("ttn_riga")), NTSCInt(dta_padrRow("ttn_progrol")), NTSCInt(dta_padrRow("ttn_progrlp")), NTSCInt(dta_padrRow("ttn_progrpv")), _
                                    0, 0, NTSCStr(dta_padrRow("ttn_ump")), NTSCStr(dta_padrRow("ttn_ump")), NTSCDec(dta_padrRow("ttn_quant")) * -1, 0, _
                                    " ", NTSCInt(dta_padrRow("ttn_codclie")), NTSCInt(dta_padrRow("ttn_progr")), NTSCInt(dta_padrRow("ttn_progr")), "S", _
                                    NTSCStr(dta_padrRow("ttn_descr1")), "", 0, 0, 0, "", NTSCInt(dta_padrRow("ttn_commecaord")), _
                                    0, 0, NTSCInt(dta_padrRow("ttn_taskid")), NTSCInt(dta_padrRow("ttn_faseterz")), NTSCStr(dta_padrRow("ttn_tctaglia")), NTSCInt(dta_padrRow("ttn_tcindtagl"))) Then Return False

                    If bTrattaZZAssDisp Then
                        ' The link step starts from the full row quantity. Whatever is still in
                        ' nQuantResid after the call is logged below.
                        nQuantResid = NTSCDec(dta_padrRow("ttn_quant"))
                        dtDataElabRagg = dtDataElab
                        ' This repeats the valuation-date steps of LeggiEsistenza8OrdImp so that
                        ' the linked assignment uses the same date the stock was read at. Changes
                        ' to one must be copied to the other. There is one difference: the read
                        ' keeps the shifted date only when it shows more stock, but this always
                        ' moves to the shifted date when lead days apply.
                        If bRaggArtico Then dtDataElabRagg = RaggDate(bRaggShift, dtDataElab, NTSCStr(IIf(NTSCStr(dta_padrRow("am_perragg")) = "", dta_padrRow("ar_perragg"), dta_padrRow("am_perragg"))), NTSCInt(IIf(NTSCStr(dta_padrRow("am_ggragg")) = "", dta_padrRow("ar_ggragg"), dta_padrRow("am_ggragg"))), False, NTSCStr(dta_padrRow("ttn_codart")), NTSCInt(dta_padrRow("ttn_faseterz")), nCodmagaPadr, 1)
                        dtDataConsVal = ConvDataValutazDisponib(NTSCDate(dta_padrRow("ttn_datcons")), dtDataElabRagg)
                        If nckGestAnt = 1 And NTSCInt(dta_padrRow("ar_ggant")) > 0 And dtDataConsVal >= dtMinAntPost Then
                            dtDataConsVal = DateAdd("d", dta_padrRow("ar_ggant"), dtDataConsVal)
                            If Not RaggDateEx(dtDataConsVal, False, NTSCStr(dta_padrRow("ttn_codart")), NTSCInt(dta_padrRow("ttn_faseterz")), nCodmagaPadr, 1, dtDataConsVal) Then Return False
                        End If

                        If Not oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, True, NTSCStr(dta_padrRow("ttn_codart")), NTSCInt(dta_padrRow("ttn_faseterz")), nCodmagaPadr, NTSCDate(dta_padrRow("ttn_datcons")), 0, NTSCInt(dta_padrRow("ttn_commecaord")), nQuantResid, _
                                        NTSCStr(dta_padrRow("ttn_tipork")), NTSCInt(dta_padrRow("ttn_anno")), NTSCStr(dta_padrRow("ttn_serie")), NTSCInt(dta_padrRow("ttn_numord")), NTSCInt(dta_padrRow("ttn_riga")), _
                                        NTSCInt(dta_padrRow("ttn_progrlp")), NTSCInt(dta_padrRow("ttn_progrpv")), NTSCInt(dta_padrRow("ttn_progrol")), 0, NTSCInt(dta_padrRow("ttn_taskid")), NTSCInt(dta_padrRow("INSTID")), _
                                        "N", dtDataConsVal, NTSCInt(dta_padrRow("ttn_tcindtagl")), NTSCStr(dta_padrRow("ttn_tctaglia"))) Then Return False

                        ' A leftover quantity is logged only as a diagnostic. The row still counts
                        ' as processed and the loop continues.
                        If nQuantResid > 0 Then
                            LogWrite(oApp.Tr(Me, 130366003830015213, "TEST ZZASSDISP: non assegnata qtà |" & nQuantResid & "| sull'articolo |" & UCase(NTSCStr(dta_padrRow("ttn_codart"))) & "|, per la commessa ordini/impegni |" & NTSCInt(dta_padrRow("ttn_commecaord")) & "| (nella routine LeggiEsistenza8OrdImp era presente disponibilità!)"), True)
                        End If
                    End If
                End If
                dta_padrRow = Nothing
            Next

            dta_padr.Clear()
            dta_padr.Dispose()

            Return True

        Catch ex As Exception
            LogWrite(ex.Message, True)
            ' Depending on GestErrorCallThrow, the error is either thrown or raised as a remote
            ' event. In the second case the function ends without a Return and yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    '''' <summary>
    '''' Crea i net fabbisogni di secondo livello sulla tabella degli ordini impegni
    '''' </summary>
    '''' <returns>Boolean
    '''' <para><c>true</c> se l'operazione è andata a buon fine</para>
    '''' <para><c>false</c> se si è verificato un errore</para>
    '''' </returns>
    Public Overridable Function CreaNetFabSecOrdImp2() As Boolean
        Try
            If Not oCldEmrp.CreaNetFabSecOrdImp2_1(strDittaCorrente) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    '''' <summary>
    '''' Calcola la disponibilità di un articolo per la produzione del secondo livello
    '''' </summary>
    '''' <param name="strCodart">Codice dell'articolo da elaborare</param>
    '''' <param name="nFase">Indice della fase da elaborare</param>
    '''' <param name="nIndiceTaglia">Indice della taglia da elaborare</param>
    '''' <param name="nCodmaga">Codice del magazzino da elaborare</param>
    '''' <param name="dtDataCons">Data consegna dell'articolo da elaborare</param>
    '''' <param name="lCommeca">Codice della commessa da elaborare</param>
    '''' <param name="nGGant">Giorni di anticipo da utilizzare</param>
    '''' <param name="dEsistenza">Disponibilità calcolata</param>
    '''' <returns>Boolean
    ''''<para><c>true</c> se l'operazione è andata a buon fine (indipendentemente dalla disponibilità)</para>
    ''''<para><c>false</c> se si è verificato un errore</para>
    ''''</returns>
    '''' <remarks>Calcola la disponibilità in giacenza dell'articolo</remarks>
    Public Overridable Function LeggiEsistenza8OrdImp(ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal nGGant As Integer, ByRef dEsistenza As Decimal) As Boolean
        Try
            ' This overload reads with grouping period "G" and 1 grouping day.
            Return LeggiEsistenza8OrdImp(strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataCons, lCommeca, nGGant, dEsistenza, "G", 1)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

    '''' <summary> Calcola la disponibilità di un articolo per la produzione del secondo livello
    ''''<para>Date le date dell'ordine di produzione e dell'ordine del cliente calcola la disponibilità in giacenza alla data.</para>
    ''''</summary>
    '''' <param name="strCodart">Codice dell'articolo da elaborare</param>
    '''' <param name="nFase">Indice della fase da elaborare</param>
    '''' <param name="nIndiceTaglia">Indice della taglia da elaborare</param>
    '''' <param name="nCodmaga">Codice del magazzino da elaborare</param>
    '''' <param name="dtDataCons">Data consegna dell'articolo da elaborare</param>
    '''' <param name="lCommeca">Codice della commessa da elaborare</param>
    '''' <param name="nGGant">Giorni di anticipo da utilizzare</param>
    '''' <param name="strPerRagg">Periodicità di ragruppamento</param>
    '''' <param name="nGgRagg">Numero di giorni di ragruppamento</param>
    '''' <param name="dEsistenza">Disponibilità calcolata</param>
    '''' <returns>Boolean
    ''''<para><c>true</c> se l'operazione è andata a buon fine (indipendentemente dalla disponibilità)</para>
    ''''<para><c>false</c> se si è verificato un errore</para>
    ''''</returns>
    Public Overridable Function LeggiEsistenza8OrdImp(ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal nGGant As Integer, ByRef dEsistenza As Decimal, ByVal strPerRagg As String, ByVal nGgRagg As Integer) As Boolean
        Dim dataSet As String = ""
        Dim dtgiacenza As New DataTable
        Dim dDispMag As Decimal
        Dim dDispMagAnt As Decimal
        Dim dtDataConsVal As Date
        Dim dtDataElabRagg As Date
        Dim bTrovDispAnt As Boolean

        Try

            Dim oRis As Object = Nothing
            Dim pl As New ArrayList(New Object() {strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataCons, lCommeca, nGGant, dEsistenza, strPerRagg, nGgRagg})
            ' When a custom override is present it replaces the whole calculation. Its result is
            ' read from position 7 of pl, so that index must stay matched to dEsistenza in the
            ' list.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, pl, oRis) Then
                dEsistenza = NTSCDec(pl(7))
                Return oRis
            End If

            dDispMag = 0
            dDispMagAnt = 0
            bTrovDispAnt = False
            dtDataElabRagg = dtDataElab
            If bRaggArtico = True Then ' se Il parametro w_NEW (verifica rottura articolo) è attivo allora ricerco la dtDataElabRagg di ragguppamento
                dtDataElabRagg = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, nCodmaga, 1)
            End If

            dtDataConsVal = ConvDataValutazDisponib(dtDataCons, dtDataElabRagg)

            'Lettura dati dalla tabella Giacenze non a lotto
            If Not oCldEmrp.LeggiEsistenza8OrdImp(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataConsVal, lCommeca, dtgiacenza) Then
                Return False
            End If

            ' No stock rows means zero availability at that date.
            If dtgiacenza.Rows.Count > 0 Then
                dDispMag = ArrDbl(NTSCDec(dtgiacenza.Rows(0).Item("Somma")), 3)
            End If

            dtgiacenza.Clear()
            dtgiacenza.Dispose()

            ' Lead days are applied only when positive, and only for valuation dates on or after
            ' dtMinAntPost. Otherwise only the first reading counts.
            If nGGant > 0 Then
                If dtDataConsVal >= dtMinAntPost Then

                    dtDataConsVal = DateAdd("d", nGGant, dtDataConsVal)
                    ' The shifted date goes through RaggDateEx before the second read. A False
                    ' from it stops the calculation.
                    If Not RaggDateEx(dtDataConsVal, False, strCodart, nFase, nCodmaga, 1, dtDataConsVal) Then Return False

                    'Lettura dati dalla tabella Giacenze non a lotto
                    If Not oCldEmrp.LeggiEsistenza8OrdImp(strDittaCorrente, strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataConsVal, lCommeca, dtgiacenza) Then
                        Return False
                    End If

                    If dtgiacenza.Rows.Count > 0 Then
                        dDispMagAnt = ArrDbl(NTSCDec(dtgiacenza.Rows(0).Item("Somma")), 3)
                        bTrovDispAnt = True
                    End If

                    dtgiacenza.Clear()
                    dtgiacenza.Dispose()

                End If
            End If

            ' The larger of the two readings wins. For example, 40 at the valuation date and 55 at
            ' the date moved by lead days gives 55, while 60 and 40 gives 60. If the second read
            ' returns no rows, the first value stays.
            If bTrovDispAnt Then
                If dDispMagAnt > dDispMag Then
                    dDispMag = dDispMagAnt
                End If
            End If

            ' dEsistenza is set only when every read has succeeded. On a False return it keeps the
            ' caller's value.
            dEsistenza = dDispMag

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    '''' <summary>
    '''' Assegna la disponibilità dell'articolo agli ordini impegni
    '''' </summary>
    '''' <param name="strCodart">Codice dell'articolo da elaborare</param>
    '''' <param name="nFase">Indice della fase da elaborare</param>
    '''' <param name="nIndiceTaglia">Indice della taglia da elaborare</param>
    '''' <param name="nCodmaga">Codice del magazzino da elaborare</param>
    '''' <param name="dtDataCons">Data consegna dell'articolo da elaborare</param>
    '''' <param name="lCommeca">Codice della commessa da elaborare</param>
    '''' <param name="nGGant">Giorni di anticipo da utilizzare</param>
    '''' <param name="dQuant">Quantità da elaborare</param>
    '''' <returns>Boolean
    ''''<para><c>true</c> se l'operazione è andata a buon fine</para>
    ''''<para><c>false</c> se si è verificato un errore</para>
    '''' </returns>
    Public Overridable Function LeggiEsistenza8OrdImpAssegna(ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal nGGant As Integer, ByVal dQuant As Decimal) As Boolean
        Try
            ' This uses the same defaults as the read overload: period "G" and 1 grouping day.
            Return LeggiEsistenza8OrdImpAssegna(strCodart, nFase, nIndiceTaglia, nCodmaga, dtDataCons, lCommeca, nGGant, dQuant, "G", 1)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

End Class
