' Turns one routing phase into temporary MRP records. TrattaFase5 reads one cycle row and works
' out its lot time, plus its accounting and pay cost for real resources. It then writes one
' activity row (ZZ_att) and one resource row (ZZ_ass) through oCldEmrp, indexed by the shared
' lIIzzatt and lIIzzass counters. Before writing, phantom or TCP phases are checked for an
' existing copy, and a duplicate is skipped rather than failed. TrattaSl5_D only forwards its row
' numbers and the class counters to oCldEmrp.TrattaSL5D_1. Both methods return True to continue
' and False to stop.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLI
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__APP

Partial Public Class CLEDBEMRP
	Inherits CLEDBTRDB
	
	
    'True --> il programma può continuare
    'False---> non può continuare: errore fatale oppure utente che sceglie di uscire dalla procedura
    Public Overrides Function TrattaSl5_D(ByVal lRigaScrittaOL As Integer, ByVal lRigaScrittaDS As Integer) As Boolean
        Try
            ' The worker gets the company, both written row numbers, the shared counters
            ' lIIOrlist, lIIzzatt and lIIzzass, and the bTrattaZZAssDisp flag; a False from it
            ' stops the whole procedure.
            If Not oCldEmrp.TrattaSL5D_1(strDittaCorrente, lRigaScrittaOL, lRigaScrittaDS, lIIOrlist, lIIzzatt, lIIzzass, bTrattaZZAssDisp) Then
                Return False
            End If

            Return True
        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me))
            Else
                ' No Return follows, so after the event is raised the function yields its default
                ' value, False.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Handles one phase of progressive lProgrCorr. bTrattata comes back False when the phase is
    ''' skipped as a duplicate, even though the result is still True. lCodLavo gets the row's
    ''' dd_codlavo only for stopped or subcontracted phases and is otherwise 0.
    ''' </summary>
    Public Overrides Function TrattaFase5(ByVal dtrCicli As DataRow, _
                                ByVal lProgrCorr As Integer, _
                                ByVal dQuantump As Decimal, _
                                ByVal lProgrSucc As Integer, _
                                ByVal lFaseSucc As Integer, _
                                ByVal dtMinima As Date, _
                                ByVal dtMassima As Date, _
                                ByVal lRRFence As Integer, _
                                ByVal dFCorrLT As Decimal, _
                                ByRef lCodLavo As Integer, _
                                ByVal bSuccTMP As Boolean, _
                                ByVal nAnnoSucc As Integer, _
                                ByVal strSerieSucc As String, _
                                ByVal lNumordSucc As Integer, _
                                ByVal lNumrigaSucc As Integer, _
                                ByVal lProgrOlSucc As Integer, _
                                ByRef bTrattata As Boolean, _
                                ByVal bPadreFantasma As Boolean, _
                                ByVal bRaggruppaTaglie As Boolean) As Boolean
        Dim bErrore As Boolean
        Dim oTable As New DataTable
        Dim nLottoCorr As Decimal
        Dim lrowCorr As DataRow
        Dim bFermata As Boolean
        Dim dValCont, dValPaga As Decimal

        Try
            ' The outputs are reset first, so every early Return leaves them defined.
            lCodLavo = 0
            bTrattata = True
            lrowCorr = dtrCicli

            'fermi catena (gestito come una risorsa fittizia)  oppure terzista
            bFermata = NTSCStr(lrowCorr("dd_terzista")) = "S" Or NTSCStr(lrowCorr("dd_terzista")) = "E"

            If bFermata Then
                If bNoTempiSuTerzisti Then 'per quota TCP a partire dall'OL, per tempi di attrzzaggio
                    nLottoCorr = 0
                Else
                    ' The lead-time factor times the quantity is truncated by Int, the fence is
                    ' added, and the sum is multiplied by 8: fence 2, factor 0.5 and quantity 5
                    ' give Int(2.5) = 2, then (2 + 2) * 8 = 32.
                    nLottoCorr = (lRRFence + Int(dFCorrLT * dQuantump)) * 8
                End If

                ' A fictitious resource carries no cost, so both amounts are zero and no hourly
                ' rates are passed to ZZ_ass below.
                dValCont = 0
                dValPaga = 0
            Else
                ' Run time per dd_perqta pieces is scaled to the quantity and rounded to 4
                ' decimals: tempese 10, perqta 4 and quantity 30 give 75.
                nLottoCorr = ArrDbl(NTSCDec(lrowCorr("dd_tempese")) * dQuantump / NTSCDec(lrowCorr("dd_perqta")), 4)
                'risorse vere 
                dValCont = ArrDbl((NTSCDec(lrowCorr("tb_cmacoratt")) * NTSCDec(lrowCorr("dd_tempatt"))) + (NTSCDec(lrowCorr("tb_cmacora")) * nLottoCorr), oCldEmrp.TrovaNdec(0))
                dValPaga = ArrDbl((NTSCDec(lrowCorr("tb_pagaoratt")) * NTSCDec(lrowCorr("dd_tempatt"))) + (NTSCDec(lrowCorr("tb_pagaora")) * nLottoCorr), oCldEmrp.TrovaNdec(0))
            End If

            ' The duplicate check runs for phantom phases that are being reported, and for every
            ' phase under TCP.
            If (bRiportaFasiFantasmi And bPadreFantasma) _
            Or bTCP Then '--> se TCP, sfalso sempre le fasi fantasme
                bErrore = False
                If Not oCldEmrp.TrattaFase5_1(strDittaCorrente, lIIzzatt, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), oTable) Then
                    Return False
                End If
                If oTable.Rows.Count <> 0 Then
                    ' Only the first row's Totale counts; a positive count means this phase is
                    ' already recorded for lProgrCorr.
                    If NTSCInt(oTable.Rows(0).Item("Totale")) > 0 Then
                        bErrore = True
                    End If
                End If
                oTable.Clear()
                oTable.Dispose()
                If bErrore Then
                    If (bRiportaFasiFantasmi And bPadreFantasma) Then
                        'messaggio di errore solo se si stanno riportando le fasi Fantasma e
                        'nel case di TCP bisogna fare il controllo successivo sul saldo Cicli da rilevare
                        'per quel determinato PF
                        'nel case di TCP, quei messaggi di errore potrebbero comunque uscire
                        'nel calcolo del saldo di tale tipo di cicli...
                        LogWrite(oApp.Tr(Me, 130366021334509746, _
                                         "Distinta base fantasma (o legame fantasma) '|" & NTSCStr(lrowCorr("dd_coddb")) & "|'" _
                                         & ": impossibile inserire la fase di lavorazione |" & NTSCInt(lrowCorr("dd_fase")) _
                                         & "| in quanto è già inserita nell'ordine di produzione (causa la rilevazione " _
                                   & "delle fasi anche dalle distinte fantasma o legami fantasma)." & _
                                   "" & " Controllare la distinta base."), True)
                    ElseIf bRaggruppaTaglie Then
                        ' With size grouping, this quantity and lot time go to TrattaFase5_2 for
                        ' the existing phase instead of inserting a second one.
                        If Not oCldEmrp.TrattaFase5_2(strDittaCorrente, lIIzzatt, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), dQuantump, nLottoCorr) Then
                            Return False
                        End If
                    End If
                    ' A duplicate is not fatal: the caller continues, but no ZZ_att or ZZ_ass row
                    ' is written. Under TCP without grouping, the skip leaves no log entry.
                    bTrattata = False
                    Return True
                End If
            End If
            'ZZ_att
            If bSuccTMP Then
                ' A temporary successor is referenced by its progressive lProgrSucc, with the
                ' order year, series, number and row left at zero or blank.
                If Not oCldEmrp.InsertTTZZAtt(strDittaCorrente, lIIzzatt, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), NTSCStr(lrowCorr("dd_coddb")), NTSCInt(lrowCorr("dd_codlavo")), 0, NTSCDec(lrowCorr("dd_tempatt")), nLottoCorr, dtMinima, NTSCInt(IIf(lFaseSucc > 0, lProgrSucc, 0)), lFaseSucc, NTSCStr(lrowCorr("dd_relazsuc")), dQuantump, 0, dtMassima, NTSCStr(lrowCorr("dd_terzista")), 0, " ", 0, 0, NTSCStr(lrowCorr("dd_note"))) Then
                    Return False
                End If
            Else
                ' A real successor is referenced through its order-line progressive and order
                ' keys. Each successor field falls back to zero or blank when lFaseSucc is not
                ' positive.
                If Not oCldEmrp.InsertTTZZAtt(strDittaCorrente, lIIzzatt, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), NTSCStr(lrowCorr("dd_coddb")), NTSCInt(lrowCorr("dd_codlavo")), 0, NTSCDec(lrowCorr("dd_tempatt")), nLottoCorr, dtMinima,
                                              0, lFaseSucc, NTSCStr(lrowCorr("dd_relazsuc")), dQuantump, NTSCInt(IIf(lFaseSucc > 0, lProgrOlSucc, 0)), dtMassima, NTSCStr(lrowCorr("dd_terzista")), NTSCInt(IIf(lFaseSucc > 0, nAnnoSucc, 0)), NTSCStr(IIf(lFaseSucc > 0, strSerieSucc, " ")), NTSCInt(IIf(lFaseSucc > 0, lNumordSucc, 0)), NTSCInt(IIf(lFaseSucc > 0, lNumrigaSucc, 0)), NTSCStr(lrowCorr("dd_note"))) Then
                    Return False
                End If
            End If

            'ZZ_ass
            If bFermata Then
                ' An empty tb_concova is sent as 0.
                If Not oCldEmrp.InsertTTZZAss(strDittaCorrente, lIIzzass, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), NTSCInt(lrowCorr("dd_codcent")), dValCont, dValPaga, NTSCInt(lrowCorr("tb_ccodcontr")), NTSCInt(IIf(NTSCStr(lrowCorr("tb_concova")) = "", 0, lrowCorr("tb_concova"))), NTSCInt(lrowCorr("tb_ccodcena"))) Then
                    Return False
                End If
            Else
                ' Real resources also carry the four hourly rates that the costs above were
                ' computed from.
                If Not oCldEmrp.InsertTTZZAss(strDittaCorrente, lIIzzass, lProgrCorr, NTSCInt(lrowCorr("dd_fase")), NTSCInt(lrowCorr("dd_codcent")), dValCont, dValPaga, NTSCInt(lrowCorr("tb_ccodcontr")), NTSCInt(IIf(NTSCStr(lrowCorr("tb_concova")) = "", 0, lrowCorr("tb_concova"))), NTSCInt(lrowCorr("tb_ccodcena")), NTSCDec(lrowCorr("tb_cmacora")), NTSCDec(lrowCorr("tb_pagaora")), NTSCDec(lrowCorr("tb_pagaoratt")), NTSCDec(lrowCorr("tb_cmacoratt"))) Then
                    Return False
                End If
            End If

            If bFermata Then
                ' Only stopped or subcontracted phases report their dd_codlavo back to the caller.
                lCodLavo = NTSCInt(lrowCorr("dd_codlavo"))
            End If
            lrowCorr = Nothing
            Return True
        Catch Exc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me)))
            End If
        End Try
    End Function


End Class
