' Assigns available stock to the open demand rows of one article, phase and size, and records a
' parent item's demand with a delivery date that may be regrouped. The short
' AssegnaDisponibilitaFabbNonAss overload hands its arguments to the full one, together with
' grouping period "G" and length 1. The full overload loads the open rows through oCldEmrp. For
' each row it derives an evaluation delivery date from dtDataElab, the grouping settings and
' nGGant. It then asks oCldEmrp to cover the row's quantity in up to two passes and updates or
' closes the row according to what is left. TrattaMp1 regroups the delivery date when bRaggArtico
' is set and inserts one record through InsertZZFabPri.
#Region " Imports "

Imports System.Data.SqlTypes
Imports System.Reflection

Imports SytaVan.CLN__STD

#End Region

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

#Region "Dichiarazione variabili"

#End Region

#Region "Funzioni generali"
    ''' <summary>
    ''' Short overload: it always uses grouping period "G" with length 1 and otherwise behaves like
    ''' the full overload.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaFabbNonAss(ByVal strCodart As String, _
                                                    ByVal nFase As Integer, _
                                                    ByVal nGGant As Integer, _
                                                    ByVal nIndiceTaglia As Integer, _
                                                    ByVal strDescrTaglia As String) As Boolean
        Try
            Return AssegnaDisponibilitaFabbNonAss(strCodart, nFase, nGGant, nIndiceTaglia, strDescrTaglia, "G", 1)

        Catch ex As Exception
            ' When errors are not rethrown, a remote event is raised instead and the function ends
            ' without a Return, so the caller gets False, the default Boolean value.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when every row has been processed. The first failing oCldEmrp or date call
    ''' returns False at once, and rows handled before it keep whatever was already written for
    ''' them.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaFabbNonAss(ByVal strCodart As String, ByVal nFase As Integer, ByVal nGGant As Integer, ByVal nIndiceTaglia As Integer, ByVal strDescrTaglia As String, ByVal strPerRagg As String, ByVal nGgRagg As Integer) As Boolean
        ' The loader below fills this table with the rows to assign; the loop reads its tta_
        ' columns and INSTID.
        Dim tb As New DataTable
        Dim dQuant As Decimal
        Dim dQuantResogg As Decimal
        Dim dtDataValutaz As DateTime
        Dim dtDataConsValutaz As DateTime
        Try
            ' valutazione 1: lato domanda (modif. 22/8/07)
            ' -------------------------------------------------------------------------------------------------------
            Dim aParamsList As New ArrayList(New Object() {strCodart, nFase, nGGant, nIndiceTaglia, strDescrTaglia, strPerRagg, nGgRagg})
            Dim objRet As Object = Nothing
            ' If a custom implementation is registered for this method, its result replaces the
            ' whole standard logic below. aParamsList must keep the order of the signature so the
            ' custom code receives the right values.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, aParamsList, objRet) Then
                ' la funzione e' stata ridefinita a livello custom
                Return CBool(objRet)
            End If

            ' bIncludiArtNoInventario is handed to the loader. A False result aborts before any
            ' row is processed.
            If Not oCldEmrp.AssegnaDisponibilitaFabbNonAss_1(strDittaCorrente, _
                strCodart, _
                nFase, _
                nIndiceTaglia, _
                bIncludiArtNoInventario, _
                tb) Then
                Return False
            End If

            For i As Integer = 0 To tb.Rows.Count - 1

                ' The order-level job counts only when the row has no job of its own. A positive
                ' tta_commeca zeroes lCommecaOrd, which skips the first, job-linked pass below.
                Dim lCommecaOrd As Integer = NTSCInt(tb.Rows(i).Item("tta_commecaord"))
                If CLN__STD.NTSCInt(tb.Rows(i).Item("tta_commeca")) > 0 Then
                    lCommecaOrd = 0
                End If

                ' modifica 2006-10-25: lato domanda deve tener conto del parametro di raggruppamento
                ' perche' raggruppare dalla data di consegna che comunque e' gia' raggruppata, riaggrega
                ' e sposta la consegna all'inizio del periodo di raggrupp., potenzialmente entro il periodo
                ' congelato
                ' -------------------------------------------------------------------------------------------------------------------------
                dtDataValutaz = dtDataElab
                ' With article grouping on, RaggDate moves the base date according to strPerRagg
                ' and nGgRagg for the row's warehouse. Otherwise dtDataElab is used unchanged.
                If bRaggArtico Then
                    dtDataValutaz = RaggDate(bRaggShift, dtDataElab, strPerRagg, nGgRagg, False, strCodart, nFase, NTSCInt(tb.Rows(i).Item("tta_codmaga")), 1)
                End If
                ' incorpora il check sulle date
                dtDataConsValutaz = ConvDataValutazDisponib(NTSCDate(tb.Rows(i).Item("tta_fadatcons")), _
                    dtDataValutaz)

                ' slittamento in avanti a causa di nGGAnt (non compatibile con il limite nmin in pratica) 
                If nGGant > 0 And dtDataConsValutaz >= dtMinAntPost Then
                    ' Example: nGGant = 3 and an evaluation date on day 10 give day 13, which
                    ' RaggDateEx may then round to its grouping interval. The shift applies only
                    ' to dates at or after dtMinAntPost.
                    dtDataConsValutaz = DateAdd("d", nGGant, dtDataConsValutaz)
                    ' gg. ant. dovuti al ragg. arrotondamento a intervallo settimanale
                    If Not RaggDateEx(dtDataConsValutaz, False, strCodart, nFase, NTSCInt(tb.Rows(i).Item("tta_codmaga")), 1, dtDataConsValutaz) Then
                        Return False
                    End If
                End If

                ' Rows flagged "S" in tta_faimpl get a fixed far-future evaluation date, so they
                ' rank after every ordinary delivery. The same flag also suppresses the log line
                ' further down.
                If NTSCStr(tb.Rows(i).Item("tta_faimpl")) = "S" Then
                    dtDataConsValutaz = #12/31/2099#
                End If

                dQuant = NTSCDec(tb.Rows(i).Item("tta_quant"))
                ' dQuant keeps the row's original quantity. dQuantResogg is the value handed to
                ' each AssegnaDisponibilitaCollega call and checked after it, which decides which
                ' branch runs.
                dQuantResogg = dQuant

                ' aggiunto 2007-10-04
                If lCommecaOrd > 0 And NTSCInt(tb.Rows(i).Item("tta_commeca")) = 0 Then
                    If Not oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, True, _
                        strCodart, _
                        nFase, _
                        NTSCInt(tb.Rows(i).Item("tta_codmaga")), _
                        NTSCDate(tb.Rows(i).Item("tta_fadatcons")), _
                        NTSCInt(tb.Rows(i).Item("tta_commeca")), _
                        NTSCInt(tb.Rows(i).Item("tta_commecaord")), _
                        dQuantResogg, _
                        NTSCStr(tb.Rows(i).Item("tta_fatipork")), _
                        NTSCInt(tb.Rows(i).Item("tta_faanno")), _
                        NTSCStr(tb.Rows(i).Item("tta_faserie")), _
                        NTSCInt(tb.Rows(i).Item("tta_fanumord")), _
                        NTSCInt(tb.Rows(i).Item("tta_fariga")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrlp")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrpv")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrol")), _
                        NTSCInt(tb.Rows(i).Item("tta_fatprogrol")), _
                        NTSCInt(tb.Rows(i).Item("tta_fataskid")), _
                        NTSCInt(tb.Rows(i).Item("INSTID")), _
                        NTSCStr(tb.Rows(i).Item("tta_faimpl")), _
                        dtDataConsValutaz, _
                        nIndiceTaglia, _
                        strDescrTaglia) Then
                        Return False
                    End If

                End If
                ' Second pass, with False: it runs only while some quantity is still open, so a
                ' row fully covered by the first pass skips it.
                If dQuantResogg > 0 Then ' condizione inserita nell'EMR old se assegnata copmletamente esci
                    If Not oCldEmrp.AssegnaDisponibilitaCollega(strDittaCorrente, _
                        False, _
                        strCodart, _
                        nFase, _
                        NTSCInt(tb.Rows(i).Item("tta_codmaga")), _
                        NTSCDate(tb.Rows(i).Item("tta_fadatcons")), _
                        NTSCInt(tb.Rows(i).Item("tta_commeca")), _
                        NTSCInt(tb.Rows(i).Item("tta_commecaord")), _
                        dQuantResogg, _
                        NTSCStr(tb.Rows(i).Item("tta_fatipork")), _
                        NTSCInt(tb.Rows(i).Item("tta_faanno")), _
                        NTSCStr(tb.Rows(i).Item("tta_faserie")), _
                        NTSCInt(tb.Rows(i).Item("tta_fanumord")), _
                        NTSCInt(tb.Rows(i).Item("tta_fariga")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrlp")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrpv")), _
                        NTSCInt(tb.Rows(i).Item("tta_faprogrol")), _
                        NTSCInt(tb.Rows(i).Item("tta_fatprogrol")), _
                        NTSCInt(tb.Rows(i).Item("tta_fataskid")), _
                        NTSCInt(tb.Rows(i).Item("INSTID")), _
                        NTSCStr(tb.Rows(i).Item("tta_faimpl")), _
                        dtDataConsValutaz, _
                        nIndiceTaglia, _
                        strDescrTaglia) Then

                        Return False
                    End If
                End If

                ' Three outcomes. A partly covered row gets its residual written by
                ' AssegnaDisponibilita_1_2. A row with nothing assigned is left as it is and may
                ' be logged. A row with no open quantity is passed to AssegnaDisponibilita_1_1.
                If dQuantResogg > 0 Then ' aggiunto 2007-05-09
                    ' inserisce l'eventuale residuo
                    If ArrDbl(dQuantResogg, 3) <> ArrDbl(dQuant, 3) Then
                        If Not oCldEmrp.AssegnaDisponibilita_1_2(strDittaCorrente, _
                            NTSCInt(tb.Rows(i).Item("tta_progr")), _
                            dQuantResogg) Then
                            Return False
                        End If
                    End If

                    If NTSCStr(tb.Rows(i).Item("tta_faimpl")) <> "S" Then
                        ' For rows not flagged "S", logs the uncovered quantity together with the
                        ' article, phase, size, both jobs and the warehouse.
                        LogWrite(oApp.Tr(Me, 130366015374349083, "TEST ZZASSDISP: non assegnata q.tà |" & dQuantResogg & "| sull'articolo |" & UCase(strCodart) & "|, fase |" & nFase & "|, taglia '|" & UCase(NTSCStr(tb.Rows(i).Item("tta_tctaglia"))) & "|', comm. |" & NTSCInt(tb.Rows(i).Item("tta_commeca")) & "|, comm. ord. |" & NTSCInt(tb.Rows(i).Item("tta_commecaord")) & "|, mag. |" & NTSCInt(tb.Rows(i).Item("tta_codmaga")) & "|"), True)
                    End If

                ElseIf Not oCldEmrp.AssegnaDisponibilita_1_1(strDittaCorrente, _
                        NTSCInt(tb.Rows(i).Item("tta_progr"))) Then
                    Return False
                End If

            Next

            ' The table is cleared and disposed only on this success path; the early Return False
            ' exits skip it.
            tb.Clear()
            tb.Dispose()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


#End Region

#Region "Funzioni specifiche Emr"

#Region "MP1"

#Region "TrattaMp1"

    ''' <summary>
    ''' Records one demand entry for a parent item, carrying the warehouse, job, customer, lot,
    ''' quantities, measures and order reference. Returns False if date regrouping or the insert
    ''' fails.
    ''' </summary>
    Public Overrides Function TrattaMp1(ByVal strCodpadre As String, _
        ByVal strCodRoot As String, _
        ByVal nCodmaga As Integer, _
        ByVal dtDatVal As DateTime, _
        ByVal lCommeca As Integer, _
        ByVal lCodclie As Integer, _
        ByVal lLotto As Integer, _
        ByVal dtDataCons As Date, _
        ByVal strUnmis As String, _
        ByVal strUMP As String, _
        ByVal dQuant As Decimal, _
        ByVal dQuantump As Decimal, _
        ByVal dMisura1 As Decimal, _
        ByVal dMisura2 As Decimal, _
        ByVal dMisura3 As Decimal, _
        ByVal strRifTiprk As String, _
        ByVal nRifAnno As Integer, _
        ByVal strRifSerie As String, _
        ByVal lRifNumord As Integer, _
        ByVal lRifRiga As Integer, _
        ByVal lRifProgrLP As Integer, _
        ByVal lRifProgrPV As Integer, _
        ByVal strSubc As String) As Boolean
        Try
            ' deve inserire anche consegna, commessa ordine anche se subcomm
            Dim lRiga As Integer = lRifRiga
            Dim lRiga2 As Integer = 0

            ' A row number without an order number is moved to the second row argument. Example:
            ' lRifNumord = 0 and lRifRiga = 5 give lRiga 0 and lRiga2 5. With lRifNumord = 12, the
            ' result is lRiga 5 and lRiga2 0.
            If lRifNumord = 0 And Not lRifRiga = 0 Then
                lRiga = 0
                lRiga2 = lRifRiga
            End If

            Dim dtDataConsValutaz As Date = dtDataCons

            If bRaggArtico Then
                ' Regrouping runs here with phase 0 and -1 as the sixth argument. Without article
                ' grouping, the delivery date is inserted unchanged.
                If Not RaggDateEx(dtDataCons, False, strCodpadre, 0, nCodmaga, -1, dtDataConsValutaz) Then
                    Return False
                End If
            End If

            ' Both dates are passed: dtDataConsValutaz, possibly regrouped, as the delivery date,
            ' and dtDatVal unchanged near the end of the argument list.
            If Not oCldEmrp.InsertZZFabPri(strDittaCorrente, strCodpadre, nCodmaga, _
                dtDataConsValutaz, _
                strRifTiprk, nRifAnno, strRifSerie, lRifNumord, lRiga, lRifProgrLP, lRifProgrPV, strUnmis, strUMP, _
                dQuant, dQuantump, lCommeca, strSubc, lLotto, lCodclie, dtDatVal, _
                dMisura1, dMisura2, dMisura3, lRiga2) Then

                Return False
            End If

            Return True


        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If

        End Try
    End Function

#End Region

#End Region ' MP1
#End Region

#Region "Funzioni di basso livello calcolo CDP"

#End Region
End Class
