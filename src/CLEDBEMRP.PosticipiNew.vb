' Produces postponement suggestions for supply lines whose needed date is later than their current
' delivery date allows. It reads candidate rows through oCldEmrp.SegnalaPosticipiNew_1. For each
' row it adds the article's ar_ggpost days to tta_dsdatcons and adjusts the result with
' RaggDateEx. Rows where that date still falls before tta_fadatcons get a translated description,
' two lookups (unit, quantity and sub-order, then minimum order) and one "PO" row written by
' InsertZZSuggaz. A False from any of these calls stops the run with False.
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTIDB
Imports System.Math
Imports SytaVan.CLN__DATA


Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    '**************************************************************************************
    ' SEGNALAZIONI POSTICIPI/ANNULLAMENTI CON SUGGERIMENTO AZIONE
    '**************************************************************************************
    Public Overridable Function SegnalaPosticipiNew() As Boolean
        ' Aggiornam. e controllo posticipi /annullamenti e suggerimento azione
        Dim dtRis As New DataTable
        Dim dtSegn As New DataTable
        Dim cRiga As DataRow
        Dim lCnt As Integer, lConta As Integer, lIndice As Integer
        Dim cUmp As String, cSubcomm As String
        Dim dDataIniz As Date, dDataMin As Date
        Dim dQuant As Decimal, dMinord As Decimal

        Try

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366042864371954, "Passo 10 di 12: suggerimenti azione (posticipi)...")))
            LogWrite(DateTime.Now & oApp.Tr(Me, 130366042982496198, " Passo 10 di 12: suggerimenti azione (posticipi)..."), False)

            ' With bNoDataMinimaPosticipi set, the fixed date 01/01/1900 replaces dtMinAntPost as
            ' the minimum date handed to the query.
            If bNoDataMinimaPosticipi Then
                dDataMin = NTSCDate("01/01/1900")
            Else
                dDataMin = dtMinAntPost
            End If

            If Not oCldEmrp.SegnalaPosticipiNew_1(strDittaCorrente, dDataMin, bFiltroArticoli, lIITTstlocs, dtRis) Then
                Return False
            End If

            ' No candidate rows means there is nothing to suggest, which counts as success.
            If dtRis.Rows.Count = 0 Then
                Return True
            End If

            lConta = dtRis.Rows.Count
            lCnt = 0

            For lIndice = 0 To dtRis.Rows.Count - 1
                cRiga = dtRis.Rows(lIndice)
                lCnt = lCnt + 1
                ' The earliest date the line can move to, for example tta_dsdatcons 10/03 plus
                ' ar_ggpost 5 gives 15/03 before adjustment.
                dDataIniz = DateAdd("d", cRiga("ar_ggpost"), cRiga("tta_dsdatcons"))

                ' The date is adjusted per article, phase and warehouse; a False result aborts the
                ' whole run rather than skipping the row.
                If Not RaggDateEx(dDataIniz, False, NTSCStr(cRiga("tta_codart")), NTSCInt(cRiga("tta_fase")),
                                  NTSCInt(cRiga("tta_codmaga")), 1, dDataIniz) Then
                    Return False
                End If

                ' A suggestion is written only when the adjusted date is strictly earlier than
                ' tta_fadatcons: 15/03 against 20/03 qualifies, while 20/03 against 20/03 is
                ' skipped.
                If dDataIniz < NTSCDate(cRiga("tta_fadatcons")) Then
                    ' Suggerimento azione 
                    Dim strSuggerimento As String = ""
                    Dim bOrdinato As Boolean = False

                    ' For any tta_dstipork other than O, H or X, the text stays empty and
                    ' bOrdinato stays False, but the row is still inserted.
                    Select Case NTSCStr(cRiga("tta_dstipork"))
                        Case "O"
                            ' A positive order number marks a real order, described by year,
                            ' number, series and line. Zero marks a proposal, identified only by
                            ' tta_dsprogrol. Only real orders set bOrdinato. A series of a
                            ' single space is left out of the text; any other series is added
                            ' after a backslash.
                            If NTSCInt(cRiga("tta_dsnumord")) > 0 Then
                                bOrdinato = True
                                strSuggerimento = oApp.Tr(Me, 130366043181401175, "Ordine a fornitore (anno |" & NTSCInt(cRiga("tta_dsanno")) & "|) n. |" & NTSCInt(cRiga("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(cRiga("tta_dsserie")) = " ", "", "\" & NTSCStr(cRiga("tta_dsserie")))) & "| riga |" & NTSCInt(cRiga("tta_dsriga")) & "|")
                            Else
                                strSuggerimento = oApp.Tr(Me, 130366043867178036, "Proposta ordine a fornitore n. |" & NTSCInt(cRiga("tta_dsprogrol")) & "|")
                            End If
                        Case "H"
                            If NTSCInt(cRiga("tta_dsnumord")) > 0 Then
                                bOrdinato = True
                                strSuggerimento = oApp.Tr(Me, 130366044106864002, "Ordine di produzione (anno |" & NTSCInt(cRiga("tta_dsanno")) & "|) n. |" & NTSCInt(cRiga("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(cRiga("tta_dsserie")) = " ", "", "\" & NTSCStr(cRiga("tta_dsserie")))) & "| riga |" & NTSCInt(cRiga("tta_dsriga")) & "|")
                            Else
                                strSuggerimento = oApp.Tr(Me, 130366044506236446, "Proposta ordine di produzione n. |" & NTSCInt(cRiga("tta_dsprogrol")) & "|")
                            End If
                        Case "X"
                            If NTSCInt(cRiga("tta_dsnumord")) > 0 Then
                                bOrdinato = True
                                strSuggerimento = oApp.Tr(Me, 130366044800140815, "Impegno di trasferimento (anno |" & NTSCInt(cRiga("tta_dsanno")) & "|) n. |" & NTSCInt(cRiga("tta_dsnumord")) & NTSCStr(IIf(NTSCStr(cRiga("tta_dsserie")) = " ", "", "\" & NTSCStr(cRiga("tta_dsserie")))) & "| riga |" & NTSCInt(cRiga("tta_dsriga")) & "|")
                            Else
                                strSuggerimento = oApp.Tr(Me, 130366045376074629, "Proposta impegno di trasferimento n. |" & NTSCInt(cRiga("tta_dsprogrol")) & "|")
                            End If
                    End Select

                    ' The first lookup is keyed by the document identifiers plus bOrdinato, so
                    ' real orders and proposals with the same numbers are looked up separately.
                    If Not oCldEmrp.SegnalaPosticipi_Annullamenti_1(strDittaCorrente, bOrdinato, _
                    NTSCStr(cRiga("tta_dstipork")), NTSCInt(cRiga("tta_dsanno")), NTSCStr(cRiga("tta_dsserie")), _
                    NTSCInt(cRiga("tta_dsnumord")), NTSCInt(cRiga("tta_dsriga")), NTSCInt(cRiga("tta_dsprogrol")), dtSegn) Then
                        Return False
                    End If

                    ' Only the first returned row is read. With no row, the unit and sub-order
                    ' become a single space and the quantity becomes zero, and the suggestion is
                    ' still written.
                    If dtSegn.Rows.Count <> 0 Then
                        cUmp = NTSCStr(dtSegn.Rows(0)("Ump"))
                        dQuant = NTSCDec(dtSegn.Rows(0)("quant"))
                        cSubcomm = NTSCStr(dtSegn.Rows(0)("subcommeca"))
                    Else
                        cUmp = " "
                        dQuant = 0
                        cSubcomm = " "
                    End If

                    ' The rows are emptied before the same DataTable object is handed to the
                    ' second lookup, so its first row cannot be a leftover from the first lookup.
                    dtSegn.Clear()
                    dtSegn.Dispose()

                    ' The second lookup uses article, phase, size index, order and warehouse to
                    ' find the minimum order quantity, which defaults to zero when nothing is
                    ' found.
                    If Not oCldEmrp.SegnalaPosticipi_Annullamenti_2(strDittaCorrente, _
                    NTSCStr(cRiga("tta_codart")), NTSCInt(cRiga("tta_fase")), NTSCInt(cRiga("tta_tcindtagl")), _
                    NTSCInt(cRiga("tta_commeca")), NTSCInt(cRiga("tta_codmaga")), dtSegn) Then
                        Return False
                    End If

                    If dtSegn.Rows.Count <> 0 Then
                        dMinord = NTSCDec(dtSegn.Rows(0)("ttd_minord"))
                    Else
                        dMinord = 0
                    End If
                    dtSegn.Clear()
                    dtSegn.Dispose()

                    ' Each suggestion stores both the looked-up quantity dQuant and the row's own
                    ' tta_quant, both delivery dates, the built text and the full document key,
                    ' all tagged with kind "PO".
                    If Not oCldEmrp.InsertZZSuggaz(strDittaCorrente, NTSCStr(cRiga("tta_codart")), cUmp, dQuant, _
                        NTSCDec(cRiga("tta_quant")), NTSCDate(cRiga("tta_dsdatcons")), _
                        NTSCDate(cRiga("tta_fadatcons")), NTSCInt(cRiga("tta_codmaga")), _
                        NTSCInt(cRiga("tta_commeca")), cSubcomm, "PO", strSuggerimento, _
                        NTSCStr(cRiga("tta_dstipork")), NTSCInt(cRiga("tta_dsanno")), _
                        NTSCStr(cRiga("tta_dsserie")), NTSCInt(cRiga("tta_dsnumord")), _
                        NTSCInt(cRiga("tta_dsriga")), NTSCInt(cRiga("tta_dsprogrol")), _
                        NTSCStr(cRiga("tta_tctaglia")), NTSCInt(cRiga("tta_tcindtagl")), _
                        NTSCInt(cRiga("tta_fase")), dMinord) Then
                        Return False
                    End If

                End If

                cRiga = Nothing
            Next

            dtRis.Clear()
            dtRis.Dispose()

            Return True

        Catch ex As Exception
            LogWrite(ex.Message, True)
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

End Class
