' Scans the rows marked for cancellation and, for each one, records a "CO" suggestion for every
' linked proposal or order instead of cancelling it. oCldEmrp.SegnalaAnnullamenti_1 fills dtsw
' with the rows to scan. For each of those rows, SegnalaAnnullamentiNew_1_1 fills dts with its
' proposals. For each proposal, SegnalaPosticipi_Annullamenti_1 and
' SegnalaPosticipi_Annullamenti_2 fill dtsdettord with the document detail and the minimum order
' quantity before InsertZZSuggaz writes the suggestion. If any of these data calls returns False,
' the whole function stops and returns False, and no further rows are processed.
Imports SytaVan.CLN__STD
Imports System.Data
Imports System.Data.SqlClient
Imports SytaVan.CLDUTIDB
Imports SytaVan.CLDDBTRDB
Imports SytaVan.CLDDBEMRP

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Returns True when every row was processed or there was nothing to process. Returns False
    ''' when a data call fails or an exception is handled without being rethrown.
    ''' </summary>
    Public Overridable Function SegnalaAnnullamentiNew() As Boolean

        Dim datDatMin As String

        Dim dtsw As New DataTable
        Dim dts As New DataTable
        Dim dtsdettord As New DataTable
        Dim iCont As Integer
        Dim iConta As Integer
        Dim iScdRecno As Integer
        Dim iRiga As Integer
        Dim bordinato As Boolean

        Dim lngQuantita As Decimal
        Dim decBuffer As Decimal
        Dim lngQuantitaMinOrd As Decimal
        Dim decQtaPropOrdine As Decimal
        Dim strUnimis As String
        Dim strCodComm As String

        Dim strtipodoc As String

        Try
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366048819333842, "Passo 10 di 12: suggerimenti azione (annullamenti)...")))
            LogWrite(CStr(Now) & oApp.Tr(Me, 130366048960114191, " Passo 10 di 12: suggerimenti azione (annullamenti)..."), False)

            ' When bNoDataMinimaAnnullamenti is set, the fixed date "01/01/1900" is passed as the
            ' lower date bound instead of strDatMinAnnul.
            If bNoDataMinimaAnnullamenti Then
                datDatMin = "01/01/1900"
            Else
                datDatMin = strDatMinAnnul
            End If

            'Ricerco i lanci da annullare
            If Not oCldEmrp.SegnalaAnnullamenti_1(strDittaCorrente, datDatMin, bFiltroArticoli, lIITTstlocs, dtsw) Then
                SegnalaAnnullamentiNew = False
                Exit Function
            End If

            ' An empty result counts as success, so no suggestions are written and True is
            ' returned.
            If dtsw.Rows.Count = 0 Then
                SegnalaAnnullamentiNew = True
                Exit Function
            End If
            iConta = dtsw.Rows.Count
            iCont = 0

            'Scansione dei lanci da annullare
            For iScdRecno = 0 To dtsw.Rows.Count - 1

                Dim dtrw As DataRow = dtsw.Rows(iScdRecno)

                iCont = iCont + 1

                ' The buffer restarts for every row, so a quantity left over from one row never
                ' carries into the next.
                decBuffer = 0

                'Inizio Nuova Gestione Annullamenti
                Select Case NTSCStr(dtrw.Item("polriord"))
                    Case "G", "F", "O"
                    Case "M"
                        decBuffer = ArrDbl(NTSCDec(dtrw.Item("scomin")), 3)
                    Case "N"
                        decBuffer = ArrDbl(NTSCDec(dtrw.Item("scomax")), 3)
                End Select
                'Fine Nuova Gestione Annullamenti

                'Ricerco le proposte da annullare relative ai lanci di annullamento
                If Not oCldEmrp.SegnalaAnnullamentiNew_1_1(strDittaCorrente, datDatMin, NTSCStr(dtrw.Item("ttd_codart")), NTSCInt(dtrw.Item("ttd_faseterz")), NTSCInt(dtrw.Item("ttd_tcindtagl")), NTSCInt(dtrw.Item("ttd_codmaga")), NTSCInt(dtrw.Item("ttd_commeca")), dts) Then
                    SegnalaAnnullamentiNew = False
                    Exit Function
                End If

                ' Jumping to NextTlavaNEW skips the Clear/Dispose after the inner loop, so the
                ' table is released here instead.
                If dts.Rows.Count = 0 Then
                    dts.Clear()
                    dts.Dispose()
                    GoTo NextTlavaNEW
                End If

                'Trovate le proposte da annullare scandisco le proposte da annullare
                ' Varato messaggio al posto dell'annullamento automatico delle proposte relative ad ordini e lanci impegnati
                For iRiga = 0 To dts.Rows.Count - 1

                    '-------------------------------------------------------------------------------------------
                    'posticipa sugg. magaz terzista e tutte quelle collegate per commessa (FASE E MAGAZZINO)
                    strtipodoc = ""
                    ' Both values are reset for each proposal row. A dstipork other than O, H or X
                    ' leaves strtipodoc empty and bordinato False.
                    bordinato = False
                    Select Case NTSCStr(dts.Rows(iRiga).Item("tta_dstipork"))
                        Case "O"
                            ' A positive dsnumord means the row is tied to an existing document.
                            ' The text then shows year, number, series and row, and bordinato
                            ' becomes True. Otherwise the text shows the proposal number taken
                            ' from dsprogrol.
                            If NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) > 0 Then
                                bordinato = True
                                ' A series equal to a single space is left out of the text. Any
                                ' other series is appended after a backslash, e.g. series "A" on
                                ' number 15 gives "15\A".
                                strtipodoc = oApp.Tr(Me, 130366049130738099, "Ordine a fornitore (anno |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsanno")) & "|) n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")) = " ", "", "\" & NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")))) & "| riga |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsriga")) & "|")
                            Else
                                strtipodoc = oApp.Tr(Me, 130366049836046085, "Proposta ordine a fornitore n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsprogrol")) & "|")
                            End If
                        Case "H"
                            If NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) > 0 Then
                                bordinato = True
                                strtipodoc = oApp.Tr(Me, 130366050030107343, "Ordine di produzione (anno |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsanno")) & "|) n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")) = " ", "", "\" & NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")))) & "| riga |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsriga")) & "|")
                            Else
                                strtipodoc = oApp.Tr(Me, 130366050501979323, "Proposta ordine di produzione n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsprogrol")) & "|")
                            End If
                        Case "X"
                            If NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) > 0 Then
                                bordinato = True
                                strtipodoc = oApp.Tr(Me, 130366050772915089, "Impegno di trasferimento (anno |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsanno")) & "|) n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")) = " ", "", "\" & NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")))) & "| riga |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsriga")) & "|")
                            Else
                                strtipodoc = oApp.Tr(Me, 130366051186037445, "Proposta impegno di trasferimento n. |" & NTSCInt(dts.Rows(iRiga).Item("tta_dsprogrol")) & "|")
                            End If
                    End Select
                    ' bordinato is passed along, so the detail lookup can tell a real document row
                    ' from a proposal identified only by its progressive number.
                    If Not oCldEmrp.SegnalaPosticipi_Annullamenti_1(strDittaCorrente, bordinato, NTSCStr(dts.Rows(iRiga).Item("tta_dstipork")), NTSCInt(dts.Rows(iRiga).Item("tta_dsanno")), NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")), NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")), NTSCInt(dts.Rows(iRiga).Item("tta_dsriga")), NTSCInt(dts.Rows(iRiga).Item("tta_dsprogrol")), dtsdettord) Then
                        SegnalaAnnullamentiNew = False
                        Exit Function
                    End If
                    '-------------------------------------------------------------------------------------------

                    'Reperisco dati relativi al dettaglio del doc o lancio
                    'Se la proposta è collegata ed è un doc o lancio generato allora visualizzo le qtà da consegnare
                    If Not dtsdettord.Rows.Count = 0 Then
                        strUnimis = NTSCStr(dtsdettord.Rows(0).Item("Ump"))
                        decQtaPropOrdine = NTSCDec(dtsdettord.Rows(0).Item("quant"))
                        strCodComm = NTSCStr(dtsdettord.Rows(0).Item("subcommeca"))
                    Else
                        strUnimis = " "
                        decQtaPropOrdine = 0
                        strCodComm = " "
                    End If
                    ' dtsdettord is emptied here so the next lookup can refill the same table.
                    dtsdettord.Clear()
                    dtsdettord.Dispose()

                    ' This lookup is keyed on the proposal's article, phase, size index, commessa
                    ' and warehouse, and it supplies only the minimum order quantity.
                    If Not oCldEmrp.SegnalaPosticipi_Annullamenti_2(strDittaCorrente, NTSCStr(dts.Rows(iRiga).Item("tta_codart")), NTSCInt(dts.Rows(iRiga).Item("tta_fase")), NTSCInt(dts.Rows(iRiga).Item("tta_tcindtagl")), NTSCInt(dts.Rows(iRiga).Item("tta_commeca")), NTSCInt(dts.Rows(iRiga).Item("tta_codmaga")), dtsdettord) Then
                        SegnalaAnnullamentiNew = False
                        Exit Function
                    End If

                    If Not dtsdettord.Rows.Count = 0 Then
                        lngQuantitaMinOrd = NTSCDec(dtsdettord.Rows(0).Item("ttd_minord"))
                    Else
                        lngQuantitaMinOrd = 0
                    End If
                    dtsdettord.Clear()
                    dtsdettord.Dispose()

                    'Blocco qta suggerita
                    If decBuffer > 0 Then
                        If decBuffer >= NTSCDec(dts.Rows(iRiga).Item("tta_quant")) Then
                            decBuffer = ArrDbl(decBuffer - NTSCDec(dts.Rows(iRiga).Item("tta_quant")), 3)
                            ' A proposal fully covered by the buffer gets no suggestion. The jump
                            ' goes straight to the next proposal row.
                            GoTo NextTdtaliaNEW
                        Else
                            ' Only the part above the remaining buffer is suggested, and the
                            ' buffer is then used up for this row.
                            lngQuantita = ArrDbl(NTSCDec(dts.Rows(iRiga).Item("tta_quant")) - decBuffer, 3)
                            decBuffer = 0
                        End If
                    Else
                        lngQuantita = ArrDbl(NTSCDec(dts.Rows(iRiga).Item("tta_quant")), 3)
                    End If
                    'Fine Blocco qta suggerita

                    'inserimento suggerimento di anomalia di tipo CO
                    If Not oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(dts.Rows(iRiga).Item("tta_codart")), strUnimis, decQtaPropOrdine, lngQuantita, NTSCDate(dts.Rows(iRiga).Item("tta_dsdatcons")), NTSCDate(""), NTSCInt(dts.Rows(iRiga).Item("tta_codmaga")), NTSCInt(dts.Rows(iRiga).Item("tta_commeca")), strCodComm, "CO", strtipodoc, NTSCStr(dts.Rows(iRiga).Item("tta_dstipork")), NTSCInt(dts.Rows(iRiga).Item("tta_dsanno")), NTSCStr(dts.Rows(iRiga).Item("tta_dsserie")), NTSCInt(dts.Rows(iRiga).Item("tta_dsnumord")), NTSCInt(dts.Rows(iRiga).Item("tta_dsriga")), NTSCInt(dts.Rows(iRiga).Item("tta_dsprogrol")), NTSCStr(dts.Rows(iRiga).Item("tta_tctaglia")), NTSCInt(dts.Rows(iRiga).Item("tta_tcindtagl")), NTSCInt(dts.Rows(iRiga).Item("tta_fase")), lngQuantitaMinOrd) Then
                        SegnalaAnnullamentiNew = False
                        Exit Function
                    End If

' Target for proposals absorbed entirely by the buffer, so they skip the insert without leaving
' the inner loop.
NextTdtaliaNEW:
                Next
                dts.Clear()
                dts.Dispose()

NextTlavaNEW:
                ' The label lets rows with no proposals skip the inner loop while still reaching
                ' the next outer iteration.
                dtrw = Nothing
            Next
            dtsw.Clear()
            dtsw.Dispose()

            ' Set only after every row is done. An early exit or an exception leaves the function
            ' at its default value, False.
            SegnalaAnnullamentiNew = True

            'Chiudo il processo di annullamento
        Catch ex As Exception
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function


End Class
