' Builds primary requirements in three ordered stages delegated to oCldEmrp for the current
' company: clearing the temporary data, processing real articles, and then processing fictitious
' articles, whose rows come back in a DataTable. Each stage must succeed before the next one runs.
' Every returned row is then passed to Trattadb, one call per row. The first False from any stage
' or row stops everything and makes the function return False. Exceptions are logged and then
' either rethrown or raised as a remote event, depending on GestErrorCallThrow.
Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

#Region " Dichiarazione Variabili"
#End Region
    ''' <summary>
    ''' Returns True only when all three stages and every Trattadb call succeed. An exception
    ''' handled without rethrow leaves the default result, which is False.
    ''' </summary>
    Public Overridable Function CreaFabPri8() As Boolean

        'Crea i fabbisogni primari
        Dim dtFabPri As New DataTable
        Dim i As Integer

        Try
            'Passo 5 di 12: creazione fabbisogni primari
            'Passo 5a di 12: cancella fabbisogni primari
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365995904646029, "Passo 5 di 12: creazione fabbisogni primari (1 di 3: cancellazione temporaneo)...")))
            LogWrite(System.DateTime.Now & oApp.Tr(Me, 130365995995270449, " Passo 5 di 12: creazione fabbisogni primari (1 di 3: cancellazione temporaneo)..."), False)
            ' Each stage reports progress on the label and in the log before running, so a failure
            ' is traced to the last message written.
            If Not oCldEmrp.CreaFabPri8_1(strDittaCorrente) Then
                CreaFabPri8 = False
                Exit Function
            End If

            'Passo 5b di 12: creazione fabbisogni primari (articoli reali)
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365996123707127, "Passo 5 di 12: creazione fabbisogni primari (2 di 3: articoli reali)...")))
            LogWrite(System.DateTime.Now & oApp.Tr(Me, 130365996208237836, " Passo 5 di 12: creazione fabbisogni primari (2 di 3: articoli reali)......"), False)
            If Not oCldEmrp.CreaFabPri8_2(strDittaCorrente, bTCP) Then
                CreaFabPri8 = False
                Exit Function
            End If

            'Passo 5c di 12: creazione fabbisogni primari (articoli fittizi)
            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365996338549502, "Passo 5 di 12: creazione fabbisogni primari (3 di 3: articoli fittizi)...")))
            LogWrite(System.DateTime.Now & oApp.Tr(Me, 130365996442298838, " Passo 5 di 12: creazione fabbisogni primari (3 di 3: articoli fittizi)......"), False)
            ' The rows this stage puts into dtFabPri, the fictitious-article requirements, drive
            ' the loop below. An empty table skips straight to success.
            If Not oCldEmrp.CreaFabPri8_3(strDittaCorrente, dtFabPri) Then
                CreaFabPri8 = False
                Exit Function
            End If

            If dtFabPri.Rows.Count > 0 Then
                Dim dRow As DataRow
                For i = 0 To dtFabPri.Rows.Count - 1
                    dRow = dtFabPri.Rows(i)

                    ' Article and warehouse are passed as identical from/to values, with a fixed
                    ' far-future date of 01/01/2099. The row number is tti_riga unless it is zero,
                    ' in which case tti_progrol is used; for example, riga 0 with progrol 5 passes
                    ' 5.
                    If Not Trattadb(NTSCStr(dRow("tti_codart")), NTSCStr(dRow("tti_codart")), NTSCInt(dRow("tti_codmaga")), NTSCInt(dRow("tti_codmaga")), 0, NTSCInt(dRow("tti_codmaga")), 0, NTSCDate(dRow("tti_datord")), NTSCInt(dRow("tti_commeca")), NTSCInt(dRow("tti_codclie")), NTSCInt(dRow("tti_lotto")), NTSCDate(dRow("tti_datcons")), _
                                 NTSCStr(dRow("tti_unmis")), "", NTSCDec(dRow("tti_colli")), NTSCDec(dRow("tti_quant")), NTSCDec(dRow("tti_misura1")), NTSCDec(dRow("tti_misura2")), NTSCDec(dRow("tti_misura3")), 0, nMaxLiv, -2, 0, -1, "", "", True, 1, NTSCStr(dRow("tti_tipork")), NTSCInt(dRow("tti_anno")), _
                                 NTSCStr(dRow("tti_serie")), NTSCInt(dRow("tti_numord")), NTSCInt(IIf(NTSCInt(dRow("tti_riga")) = 0, dRow("tti_progrol"), dRow("tti_riga"))), NTSCInt(dRow("tti_progrlp")), NTSCInt(dRow("tti_progrpv")), _
                                 NTSCStr(dRow("tti_subcommeca")), "M", 0, 0, 0, , " ", " ", "N", , , NTSCDate("01/01/2099"), False, NTSCInt(dRow("tti_taskid")), False, False, NTSCInt(dRow("tti_faseterz")), NTSCStr(dRow("tti_tctaglia")), NTSCStr(dRow("tti_tctaglia")), NTSCInt(dRow("tti_tcindtagl")), NTSCInt(dRow("tti_tcindtagl")), , "") Then
                        ' A failing row ends the loop, so the remaining rows are not processed.
                        CreaFabPri8 = False
                        Exit Function
                    End If
                    dRow = Nothing
                Next
            End If

            dtFabPri.Clear()
            dtFabPri.Dispose()

            CreaFabPri8 = True

        Catch ex As Exception
            LogWrite(ex.Message, True)
            ' When not rethrowing, the error goes to the caller as a remote event and the function
            ' still returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
