' Computes low-level codes for the articles of the current company one level at a time, then
' finishes with a terminal update step. The first call of MRPCreaLLCArticoli opens the pass and,
' when not only codes are wanted, builds the child-article filter through CreaListaArticoliFigli.
' It then calls itself with growing levels until a level reports codes found, and only that first
' call closes the pass. RaggDateEx resolves an article's grouping settings from the per-warehouse
' table or else the article table, then hands them to RaggDate.
Imports System.Data

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Returns False on any failed step and sets bRicorsione only when the level limit stops the
    ''' recursion. Progress labels are always raised, but log lines are written only when bSoloLLC
    ''' is False.
    ''' </summary>
    Public Overridable Function MRPCreaLLCArticoli(ByVal bPrimaVolta As Boolean, ByVal nLLC As Integer, ByVal nBARCur As Integer, ByVal nBARMax As Integer, ByVal bFiltroArticolo As Boolean, ByVal bSoloLLC As Boolean, ByRef bRicorsione As Boolean) As Boolean
        Dim bRetval As Boolean
        Dim bLLCTrovati As Boolean = False
        Try

            If bPrimaVolta Then

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366700805417954, "Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte...")))
                If Not bSoloLLC Then LogWrite(Now & oApp.Tr(Me, 130366701277758681, " Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte..."), False)

                If Not oCldEmrp.CalcolaLLCPrimoGiroInizio(strDittaCorrente) Then Return False

                If Not bSoloLLC Then
                    If Not CreaListaArticoliFigli(nBARCur, nBARMax, bFiltroArticolo) Then Return False
                End If

                ' The first call always starts at level 0, whatever nLLC the caller passed.
                nLLC = 0

            Else

                'se ho superato la massima ricorsione esco
                If nLLC = nMaxLiv Then
                    If Not bSoloLLC Then LogWrite(oApp.Tr(Me, 130366701882129813, "Superato il numero massimo di ricorsioni nella determinazione del LowLevelCode degli articoli!"), True)
                    bRicorsione = True
                    Return False
                End If

            End If

            ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366702088534742, "Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte (livello |" & nLLC & "|)...")))
            If Not bSoloLLC Then LogWrite(Now & oApp.Tr(Me, 130366702978997793, " Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte (livello |" & nLLC & "|)..."), False)

            bLLCTrovati = False
            ' The flag is reset before each call because CalcolaLLC reports through it by
            ' reference, and a stale True would stop the descent early.
            If Not oCldEmrp.CalcolaLLC(strDittaCorrente, nLLC, bLLCTrovati) Then Return False

            If bLLCTrovati Then

                ' Example: level 0 and level 1 report none and level 2 reports codes. The level 2
                ' call returns True, level 1 returns True, and the first call goes on to the
                ' closing step.
                If bPrimaVolta Then
                    'ok. non faccio nulla. continuo
                Else
                    'Ritorno al livello sopra
                    Return True
                End If
            Else
                'passo al livello successivo
                If Not MRPCreaLLCArticoli(False, nLLC + 1, nBARCur, nBARMax, bFiltroArticolo, bSoloLLC, bRicorsione) Then Return False
            End If

            If bPrimaVolta Then
                ' When only codes are computed, the label shows the last step number instead of
                ' the current one.
                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366703302276974, "Passo |" & NTSCStr(IIf(bSoloLLC, nBARMax, nBARCur)) & "| di |" & nBARMax & "|: determinazione L.L.C. articoli (aggiornamento terminale)...")))
                If Not oCldEmrp.CalcolaLLCPrimoGiroFine(strDittaCorrente, bModLEX) Then Return False
            End If
            bRetval = True

        Catch ex As Exception

            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or only
            ' raised as an event. In the event case the function returns False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRetval
    End Function

    Public Overridable Function CreaListaArticoliFigli(ByVal nBARCur As Integer, ByVal nBARMax As Integer, ByVal bFiltroArticolo As Boolean) As Boolean
        Dim bRetval As Boolean
        Dim nLivello As Integer = 0
        Dim bNoFigli As Boolean = False

        Try

            ' Without the filter flag nothing is built and the function still returns True.
            If bFiltroArticolo Then

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366703664462156, "Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte (creazione filtro articoli) ...")))

                If Not oCldEmrp.CreazioneFiltroArticoli0(strDittaCorrente, lIITTstlocs) Then Return False

                ' Each pass adds one more level of children. The loop stops early once a pass
                ' reports none, and it runs at most nMaxLiv times. If the limit is reached first,
                ' the final step still runs.
                For nLivello = 1 To nMaxLiv

                    ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366703985866349, "Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte (creazione filtro articoli, livello |" & nLivello & "|) ...")))

                    bNoFigli = False
                    If Not oCldEmrp.CreazioneFiltroArticoli1(strDittaCorrente, lIITTstlocs, bNoFigli) Then Return False
                    If bNoFigli Then Exit For
                Next

                ThrowRemoteEvent(New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130366704381176319, "Passo |" & nBARCur & "| di |" & nBARMax & "|: determinazione L.L.C. distinte (creazione filtro articoli finale) ...")))

                If Not oCldEmrp.CreazioneFiltroArticoli2(strDittaCorrente, lIITTstlocs) Then Return False

            End If
            bRetval = True

        Catch ex As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRetval
    End Function

    ''' <summary>
    ''' Returns True on success. The adjusted date comes back through dtData.
    ''' </summary>
    Public Overridable Function RaggDateEx(ByVal dtIn As Date, ByVal bEsclFestivi As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByVal nCarscar As Integer, ByRef dtData As Date) As Boolean
        Dim bRetval As Boolean
        Dim bFound As Boolean
        Dim drwArticoli() As DataRow = Nothing
        Dim strPerRagg As String = ""
        Dim nGgRagg As Integer = 0
        Try

            bFound = False
            If Not bEscludiArtmaga Then

                ' The per-warehouse row, keyed by article, phase and warehouse, takes priority
                ' over the article row. Only the first match is read.
                drwArticoli = dttArtMaga.Select("am_codart = " & CStrSQL(strCodart) & " AND am_fase = " & nFase & " AND am_codmaga = " & nMagaz)
                If drwArticoli.Length <> 0 Then

                    bFound = True
                    strPerRagg = NTSCStr(drwArticoli(0)("am_perragg"))
                    nGgRagg = NTSCInt(drwArticoli(0)("am_ggragg"))
                End If
                drwArticoli = Nothing
            End If

            ' The article table is consulted only when no warehouse row was found or that table is
            ' excluded.
            If Not bFound Then

                drwArticoli = dttArtArti.Select("ar_codart = " & CStrSQL(strCodart))
                If drwArticoli.Length <> 0 Then

                    bFound = True
                    strPerRagg = NTSCStr(drwArticoli(0)("ar_perragg"))
                    nGgRagg = NTSCInt(drwArticoli(0)("ar_ggragg"))
                End If
                drwArticoli = Nothing
            End If

            ' If neither table has the article, RaggDate receives an empty period and zero days.
            dtData = RaggDate(bRaggShift, dtIn, strPerRagg, nGgRagg, bEsclFestivi, strCodart, nFase, nMagaz, nCarscar)

            bRetval = True

        Catch ex As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
        Return bRetval
    End Function

End Class
