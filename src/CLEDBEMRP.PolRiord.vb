' Works out how much of an article to reorder from its stock and its requirement, following the
' reorder policy set up for the article. The policy and its parameters come first from the
' per-warehouse article tables, or from the article tables when no warehouse row applies, with
' size-specific overrides where present. The policy code is then downgraded by the warehouse
' settings, phase management and job rules. Finally it is dispatched to one of four lot or stock
' rules, or to the pure-requirement fallback. The quantity, the converted counterpart and the
' maximum lot go back through ByRef parameters, with True as the result.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLN__CFG
Imports SytaVan.CLNFEBSH

Partial Public Class CLEDBEMRP
  Inherits CLEDBTRDB

  'NOTA: strErroreConvQuantUM Messaggio di errore emesso in tutti casi in cui ConvQuantUM fallisce

  'Campo per la gestione della commessa

  Public Overridable Function ApplicaPolRiordLLC8(ByVal strCodart As String, _
                                                  ByVal nFase As Integer, _
                                                  ByVal nCodmaga As Integer, _
                                                  ByVal dEsist As Decimal, _
                                                  ByVal dQuantIn As Decimal, _
                                                  ByVal dColliIn As Decimal, _
                                                  ByVal strUMP As String, _
                                                  ByVal strUnmis As String, _
                                                  ByVal dMisura1 As Decimal, _
                                                  ByVal dMisura2 As Decimal, _
                                                  ByVal dMisura3 As Decimal, _
                                                  ByRef dQuantOu As Decimal, _
                                                  ByRef dColliOu As Decimal, _
                                                  ByRef dMaxLotto As Decimal, _
                                                  ByVal nIndiceTaglia As Integer, _
                                                  ByVal lCommessa As Integer) As Boolean
    Dim strRiordino As String
    Dim rowRiordino() As DataRow = Nothing
    Dim rowTabMaga() As DataRow = Nothing
    Dim dtbArtArti As New DataTable

    Dim strGesFasi As String
    Dim strGesComm As String

    Dim nUltFase As Integer
    ' Stays True unless a per-warehouse policy row is found; the phase conversion further down
    ' runs only while it is True.
    Dim bPolVuoto As Boolean
    ' Only adds the "special for warehouse" suffix to the log messages, so a maintainer can tell
    ' which table the faulty setup came from.
    Dim bPoliticaSpecMagaFaseCorrente As Boolean

    Dim dScoMin As Decimal
    Dim dScoMax As Decimal
    Dim dMin As Decimal
    Dim dSublotto As Decimal

    Dim strPoliticaGestitaSpecMaga As String 'pifl001

    Try
      bPoliticaSpecMagaFaseCorrente = False
      ' Upper-cased so the DataTable.Select filters below match codes stored in upper case;
      ' CStrSQL wraps the value as a string literal for the filter expression.
      strCodart = UCase(strCodart)

      ' Both outputs start at zero, so every early exit where stock already covers the need
      ' returns True with nothing to order.
      dColliOu = 0
      dQuantOu = 0
      ' Inputs are rounded to 3 decimals before any comparison, so tiny fractional differences do
      ' not change which branch is taken.
      dEsist = ArrDbl(dEsist, 3)
      dQuantIn = ArrDbl(dQuantIn, 3)
      dColliIn = ArrDbl(dColliIn, 3)
      bPolVuoto = True

      ' When bEscludiArtmaga is set, rowRiordino keeps its initial Nothing and the per-warehouse
      ' lookup is skipped entirely.
      If bEscludiArtmaga = False Then
        'Se il parametro è valorizzato ad N rispetto alla tabella artmaga
        'viene scartata la politica di riordino speciale x magazzino
        If nIndiceTaglia = 0 Then
          '---------------------------------
          'RICERCA DEI DATI SULLA TABELLA DEGLI ARTICOLI X MAGAZZINO
          '---------------------------------
          rowRiordino = dttArtMaga.Select("am_codart = " & CStrSQL(strCodart) & _
                                          " AND am_fase = " & nFase & _
                                          " AND am_codmaga = " & nCodmaga)

        Else
          '---------------------------------
          'RICERCA DEI DATI SULLA TABELLA DEGLI ARTMAGTC
          '---------------------------------
          rowRiordino = dttArtMagaTC.Select("am_codart = " & CStrSQL(strCodart) & _
                                            " AND am_fase = " & nFase & _
                                            " AND am_codmaga = " & nCodmaga)
        End If

        ' An empty match is turned into Nothing so the test below treats "no warehouse row" and
        ' "lookup skipped" alike and falls back to the article-level policy.
        If rowRiordino.Length = 0 Then
          rowRiordino = Nothing
        End If
      End If

      If rowRiordino Is Nothing Then
        '---------------------------------
        'Le politiche di riordino sono prese a livello di articolo posseduto
        '---------------------------------
        If nIndiceTaglia = 0 Then
          ' Size-managed articles (nIndiceTaglia other than 0) are read from the size variant
          ' table, which carries the art_ size columns used further down.
          rowRiordino = dttArtArti.Select("ar_codart = " & CStrSQL(strCodart))
        Else
          rowRiordino = dttArtArtiTC.Select("ar_codart = " & CStrSQL(strCodart))
        End If

        ' A missing article is not an error: it is logged and handled with the pure-requirement
        ' rule. The jump skips all the policy parameters, which the pure rule never reads.
        If rowRiordino.Length = 0 Then
          rowRiordino = Nothing
          LogWrite(oApp.Tr(Me, _
                           130366004890530480, _
                           "Articolo '|" & strCodart & _
                           "|' non trovato nella funzione ApplicaPolRiordLLC8. Verrà utilizzata politica di riordino 'Su fabbisogno puro'."), _
                           True)
          GoTo ApplicaPolStandard
        End If

        '---------------------------------
        'LETTURA DEI DATI DELLA POLITICA DI RIORDINO DELL'ARTICOLO
        '---------------------------------
        strRiordino = UCase(NTSCStr(rowRiordino(0)("ar_polriord")))
        dScoMin = NTSCDec(rowRiordino(0)("ar_scomin"))
        dScoMax = NTSCDec(rowRiordino(0)("ar_scomax"))
        dMin = NTSCDec(rowRiordino(0)("ar_minord"))
        dSublotto = NTSCDec(rowRiordino(0)("ar_sublotto"))
        ' dMaxLotto is a ByRef output and is set here from the policy row. The quantity rules
        ' below do not use it.
        dMaxLotto = NTSCDec(rowRiordino(0)("ar_maxlotto"))

        strGesFasi = UCase(NTSCStr(rowRiordino(0)("ar_gesfasi")))

        strGesComm = UCase(NTSCStr(rowRiordino(0)("ar_gescomm")))

        nUltFase = NTSCInt(rowRiordino(0)("ar_ultfase"))


        ' For size-managed articles the size columns override the general ones. The column name is
        ' built from the size index, e.g. index 3 reads art_sm03, art_sx03 and art_mo03. Only
        ' non-zero overrides replace a value, and art_sm01 being non-empty is the gate that the
        ' size grid is filled in.
        If NTSCInt(rowRiordino(0)("ar_codtagl")) <> 0 Then
          If NTSCStr(rowRiordino(0)("art_sm01")) <> "" Then
            If NTSCDec(rowRiordino(0)("art_sm" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dScoMin = NTSCDec(rowRiordino(0)("art_sm" & Format(nIndiceTaglia, "00")))
            End If
            If NTSCDec(rowRiordino(0)("art_sx" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dScoMax = NTSCDec(rowRiordino(0)("art_sx" & Format(nIndiceTaglia, "00")))
            End If
            If NTSCDec(rowRiordino(0)("art_mo" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dMin = NTSCDec(rowRiordino(0)("art_mo" & Format(nIndiceTaglia, "00")))
            End If
          End If
        End If

        ' The row array is released once its values are copied into locals; nothing below reads it
        ' again.
        rowRiordino = Nothing

        '--------------------------------
        'Riordino Specifico per codmagaz
        '--------------------------------
        If strRiordino = "M" Or strRiordino = "N" Or strRiordino = "F" Or strRiordino = "O" Then
          rowTabMaga = dttTabMaga.Select("tb_codmaga = " & nCodmaga)
          If rowTabMaga.Length > 0 Then
            If NTSCStr(rowTabMaga(0)("tb_appscmin")) = "N" Then
              If strRiordino = "M" Then
                strRiordino = "F"
              ElseIf strRiordino = "N" Then
                strRiordino = "G"
              End If
            End If
            If NTSCStr(rowTabMaga(0)("tb_applotti")) = "N" Then
              If strRiordino = "F" Then
                strRiordino = "G"
              ElseIf strRiordino = "O" Then
                strRiordino = "G"
              ElseIf strRiordino = "M" Then
                strRiordino = "G"
              End If
            End If
          End If
          rowTabMaga = Nothing
        End If

      Else
        '---------------------------------
        'Le politiche di riordino sono prese esclusivamente a livello di articolo x maga
        '---------------------------------
        bPolVuoto = False
        ' These warehouse-level settings are not passed through the tb_appscmin / tb_applotti
        ' downgrade above; they are taken as they stand.
        bPoliticaSpecMagaFaseCorrente = True


        strRiordino = UCase(NTSCStr(rowRiordino(0)("am_polriord")))
        dScoMin = NTSCDec(rowRiordino(0)("am_scomin"))
        dScoMax = NTSCDec(rowRiordino(0)("am_scomax"))
        dMin = NTSCDec(rowRiordino(0)("am_minord"))
        dSublotto = NTSCDec(rowRiordino(0)("am_sublotto"))
        dMaxLotto = NTSCDec(rowRiordino(0)("am_maxlotto"))

        ' The per-warehouse row must also expose the article columns ar_gesfasi, ar_gescomm,
        ' ar_ultfase and ar_codtagl. Reading a column that is not in the row raises an exception,
        ' which lands in the Catch.
        strGesFasi = UCase(NTSCStr(rowRiordino(0)("ar_gesfasi")))

        strGesComm = UCase(NTSCStr(rowRiordino(0)("ar_gescomm")))

        nUltFase = NTSCInt(rowRiordino(0)("ar_ultfase"))

        If NTSCInt(rowRiordino(0)("ar_codtagl")) <> 0 Then
          ' Same size override as the article-level branch, but read from the amt_ columns of the
          ' per-warehouse size table.
          If NTSCStr(rowRiordino(0)("amt_sm01")) <> "" Then
            If NTSCDec(rowRiordino(0)("amt_sm" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dScoMin = NTSCDec(rowRiordino(0)("amt_sm" & Format(nIndiceTaglia, "00")))
            End If
            If NTSCDec(rowRiordino(0)("amt_sx" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dScoMax = NTSCDec(rowRiordino(0)("amt_sx" & Format(nIndiceTaglia, "00")))
            End If
            If NTSCDec(rowRiordino(0)("amt_mo" & Format(nIndiceTaglia, "00"))) <> 0 Then
              dMin = NTSCDec(rowRiordino(0)("amt_mo" & Format(nIndiceTaglia, "00")))
            End If
          End If
        End If

        rowRiordino = Nothing
      End If


      '---------------------------------
      'Se l'articolo gestisce i cicli e non è stata trovata
      'una politica specifica per il magazzino a livello di artmaga si converte
      'la politica di riordino a punto di riordino in quella su fabbisogno
      '---------------------------------
      If strGesFasi = "S" And nFase <> nUltFase And bPolVuoto Then
        If strRiordino = "M" Then
          strRiordino = "F"
        ElseIf strRiordino = "N" Then
          strRiordino = "G"

        End If
      End If

      ' When a default job is in use and reorder-point policies are disabled for real jobs, a
      ' job-managed article requested for a job other than the default loses its reorder-point
      ' policy in the same way, M to F and N to G.
      If bConsideraCommessaPredef And lCommessaPredef > 0 And bNoPolitichePuntoRiordPerArtCommessaReale Then
        If strGesComm = "S" And lCommessa <> lCommessaPredef Then
          If strRiordino = "M" Then
            strRiordino = "F"
          ElseIf strRiordino = "N" Then
            strRiordino = "G"
          End If
        End If
      End If
      '---------------------------------
      Select Case strRiordino
        Case "G"
          GoTo ApplicaPolStandard

        Case "F"
          '---------------------------------
          'POLITICA SU FABBISOGNO CON LOTTO
          '---------------------------------
          '------------------------------------
          'Pif001: Evita il bug che occorre quando non è inserito il valore di 'Minimo puro ordinabile' nel riordino.
          '------------------------------------
          If dMin <= 0 Then
            strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                             oApp.Tr(Me, _
                                                     130366006602914892, _
                                                     " (speciale per magazzino |" & _
                                                     nCodmaga & _
                                                     "|)"), _
                                             ""))
            LogWrite(oApp.Tr(Me, _
                             130366005225418902, _
                             "Articolo '|" & strCodart & _
                             "|'|" & _
                             strPoliticaGestitaSpecMaga & _
                             "|: la politica di riordino è gestita 'Su fabbisogno con lotto' e non è inserita la quantità minima ordinabile." & _
                             " Verrà utilizzato 'Su fabbisogno puro'."), _
                                        True)
            GoTo ApplicaPolStandard
          End If
          'pifl001 - Fine --------------------------------------------
          If dEsist < dQuantIn Then
            dQuantIn = ArrDbl(dQuantIn - dEsist, 3)
          Else
            ApplicaPolRiordLLC8 = True
            Exit Function
          End If

          ' Net need is rounded up to lots. Example with dMin 10 and no sublot: need 37, 37/10 =
          ' 3.7, order (3+1)*10 = 40. A need of 6 orders the minimum, 10. An exact multiple such
          ' as 30 is ordered as is.
          If dQuantIn <= dMin Then
            dQuantOu = dMin
          Else
            If (dQuantIn / dMin) <> Int(dQuantIn / dMin) Then
              ' With a sublot, whole minimum lots cover what they can and the rest is rounded up
              ' to sublots. Example with dMin 10 and dSublotto 4, need 37: 30 from lots leaves 7;
              ' 7/4 = 1.75, so add (1+1)*4 = 8, giving 38.
              If dSublotto = 0 Then
                dQuantOu = (Int(dQuantIn / dMin) + 1) * dMin
              Else
                '-------------------------------------
                'La quantità da ordinare è multipla sia del min sia del lotto
                '-------------------------------------
                dQuantOu = Int(dQuantIn / dMin) * dMin 'Ottiene un valore multiplo del MIN inferiore a quello richiesto
                dQuantIn = ArrDbl(dQuantIn - dQuantOu, 3) 'Rimanenza della quantità non multiplo del min
                If dQuantIn <= dSublotto Then 'Per la rimanenza si applica il sublotto...
                  dQuantOu = dQuantOu + dSublotto
                Else
                  If (dQuantIn / dSublotto) <> Int(dQuantIn / dSublotto) Then
                    dQuantOu = dQuantOu + (Int(dQuantIn / dSublotto) + 1) * dSublotto
                  Else
                    dQuantOu = dQuantOu + dQuantIn
                  End If
                End If
                '-------------------------------------
              End If
            Else
              dQuantOu = dQuantIn
            End If
          End If
          ' The error text is cleared before each conversion so that only a message produced by
          ' this call is raised. A failed conversion is reported as a remote event, not an
          ' exception, and the function still returns True.
          strErroreConvQuantUM = ""
          If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodart, strUMP, dQuantOu, dMisura1, dMisura2, dMisura3, strUnmis, dColliOu, strErroreConvQuantUM, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
            If strErroreConvQuantUM <> "" Then
              ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
            End If
          End If
        ' O orders at least the minimum but does not round to multiples. Example with dMin 10: net
        ' need 6 orders 10, and net need 37 orders 37.
        Case "O"
          '---------------------------------
          'POLITICA SU FABBISOGNO CON LOTTO MINIMO
          '---------------------------------
          '------------------------------------
          'Pif001: Evita il bug che occorre quando non è inserito il valore di 'Minimo puro ordinabile' nel riordino.
          '------------------------------------
          If dMin <= 0 Then
            strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                             oApp.Tr(Me, _
                                                     130366008787380004, _
                                                     " (speciale per magazzino " & _
                                                     nCodmaga & _
                                                     ")"), _
                                             ""))
            LogWrite(oApp.Tr(Me, _
                             130366728315866886, _
                             "Articolo '|" & strCodart & _
                             "|'|" & _
                             strPoliticaGestitaSpecMaga & _
                             "|: la politica di riordino è gestita 'Su fabbisogno con lotto min.' e non è inserita la quantità minima ordinabile." & _
                             " Verrà utilizzato 'Su fabbisogno puro'."), _
                                        True)
            GoTo ApplicaPolStandard
          End If
          'pifl001 - Fine --------------------------------------------

          If dEsist < dQuantIn Then
            dQuantIn = ArrDbl(dQuantIn - dEsist, 3)
          Else
            ApplicaPolRiordLLC8 = True
            Exit Function
          End If

          If dQuantIn <= dMin Then
            dQuantOu = dMin
          Else
            dQuantOu = dQuantIn
          End If
          strErroreConvQuantUM = ""
          If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodart, strUMP, dQuantOu, dMisura1, dMisura2, dMisura3, strUnmis, dColliOu, strErroreConvQuantUM, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
            If strErroreConvQuantUM <> "" Then
              ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
            End If
          End If
        ' M reorders only when the stock left after the requirement falls below the minimum stock.
        ' The shortfall is then rounded to lots exactly as in F.
        Case "M"
          '---------------------------------
          'POLITICA AL PUNTO DI RIORDINO CON LOTTO
          '---------------------------------
          '------------------------------------
          'Pif001: Evita il bug che occorre quando non è inserito il valore di 'Minimo puro ordinabile' nel riordino.
          '------------------------------------
          If dMin <= 0 Then
            strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                             oApp.Tr(Me, _
                                                     130366009728389768, _
                                                     " (speciale per magazzino |" & _
                                                     nCodmaga & _
                                                     "|)"), _
                                             ""))
            LogWrite(oApp.Tr(Me, _
                             130366009307888726, _
                             "Articolo '|" & strCodart & _
                             "|'|" & _
                             strPoliticaGestitaSpecMaga & _
                             "|: la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile." & _
                             " Verrà utilizzato 'Su fabbisogno puro'."), _
                                        True)
            GoTo ApplicaPolStandard
          End If
          'pifl001 - Fine --------------------------------------------
          If (dEsist - dQuantIn) < dScoMin Then 'La quantità al magazzino è minore della scorta minima
            dQuantIn = dScoMin - (dEsist - dQuantIn)
          Else
            ApplicaPolRiordLLC8 = True
            Exit Function
          End If

          If dQuantIn <= dMin Then
            dQuantOu = dMin
          Else
            ' Same lot and sublot rounding as the F branch, applied here to the shortfall against
            ' minimum stock rather than to the net requirement.
            If (dQuantIn / dMin) <> Int(dQuantIn / dMin) Then
              If dSublotto = 0 Then
                dQuantOu = (Int(dQuantIn / dMin) + 1) * dMin
              Else
                '-------------------------------------
                'La quantità da ordinare è multipla sia del min sia del lotto
                '-------------------------------------
                dQuantOu = Int(dQuantIn / dMin) * dMin 'Ottiene un valore multiplo del MIN inferiore a quello richiesto
                dQuantIn = ArrDbl(dQuantIn - dQuantOu, 3) 'Rimanenza della quantità non multiplo del min
                If dQuantIn <= dSublotto Then 'Per la rimanenza si applica il sublotto...
                  dQuantOu = dQuantOu + dSublotto
                Else
                  If (dQuantIn / dSublotto) <> Int(dQuantIn / dSublotto) Then
                    dQuantOu = dQuantOu + (Int(dQuantIn / dSublotto) + 1) * dSublotto
                  Else
                    dQuantOu = dQuantOu + dQuantIn
                  End If
                End If
                '-------------------------------------
              End If
            Else
              dQuantOu = dQuantIn
            End If
          End If
          strErroreConvQuantUM = ""
          If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodart, strUMP, dQuantOu, dMisura1, dMisura2, dMisura3, strUnmis, dColliOu, strErroreConvQuantUM, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
            If strErroreConvQuantUM <> "" Then
              ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
            End If
          End If
        ' N restores stock to the maximum level and does not use lots or the minimum order. It
        ' needs a positive maximum stock that is above the minimum stock, otherwise it falls back
        ' to the pure rule.
        Case "N"
          '---------------------------------
          'POLITICA AL PUNTO DI RIORDINO A RIPRISTINO SCORTE
          '---------------------------------
          '------------------------------------
          'Pif001: Evita il bug che occorre quando non è inserito il valore di 'Scorta massima' nel riordino.
          '------------------------------------
          If dScoMax <= 0 Then
            strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                               oApp.Tr(Me, _
                                                       130366010678306466, _
                                                       " (speciale per magazzino |" & _
                                                       nCodmaga & _
                                                       "|)"), _
                                               ""))
            LogWrite("Articolo '" & strCodart & _
                     "'" & _
                     strPoliticaGestitaSpecMaga & _
                     ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima." & _
                     " Verrà utilizzato 'Su fabbisogno puro'.", _
                     True)
            GoTo ApplicaPolStandard
          End If

          '------------------------------------
          'Pif002: Evita il bug che occorre quando Scorta Max < Scorta Min o Scorta Max = Scorta Min.
          '------------------------------------
          If dScoMax <= dScoMin Then
            strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                               oApp.Tr(Me, _
                                                       130366011572572382, _
                                                       " (speciale per magazzino |" & _
                                                       nCodmaga & _
                                                       "|)"), _
                                               ""))
            LogWrite(oApp.Tr(Me, _
                             130366010248742228, _
                             "Articolo '|" & _
                             strCodart & _
                             "|'|" & _
                             strPoliticaGestitaSpecMaga & _
                             "|: la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima." & _
                             " Verrà utilizzato 'Su fabbisogno puro'."), _
                                         True)
            GoTo ApplicaPolStandard
          End If


          '------------------------------------
          'End Pif001
          '------------------------------------

          If (dEsist - dQuantIn) < dScoMin Then 'La quantità al magazzino è minore della scorta minima
            dQuantOu = dScoMax - (dEsist - dQuantIn)
          Else
            ApplicaPolRiordLLC8 = True
            Exit Function
          End If

          strErroreConvQuantUM = ""
          If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodart, strUMP, dQuantOu, dMisura1, dMisura2, dMisura3, strUnmis, dColliOu, strErroreConvQuantUM, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
            If strErroreConvQuantUM <> "" Then
              ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
            End If
          End If
        ' Any other code, including an empty one, is logged and handled as pure requirement. G is
        ' dispatched before this case, so it never gets here.
        Case Else
          '---------------------------------
          'POLITICA NON GESTITA NE VIENE UTILIZZATA UNA STANDARD (SU FABBISOGNO PURO)
          '---------------------------------
          strPoliticaGestitaSpecMaga = NTSCStr(IIf(bPoliticaSpecMagaFaseCorrente, _
                                           oApp.Tr(Me, _
                                                   130366012306180217, _
                                                   " (speciale per magazzino |" & _
                                                   nCodmaga & _
                                                   "|)"), _
                                           ""))
          LogWrite(oApp.Tr(Me, _
                           130366011873828166, _
                           "Articolo '|" & strCodart & _
                           "|'|" & _
                           strPoliticaGestitaSpecMaga & _
                           "|: è indicata una politica di riordino non gestita  '|" & _
                           strRiordino & _
                           "|'. Verrà utilizzato 'Su fabbisogno puro'."), _
                                        True)
          GoTo ApplicaPolStandard

      End Select

      ' Policy branches reach here to round both outputs to 3 decimals. The pure-requirement path
      ' leaves by its own Exit Function, and its quantity is already rounded there.
      GoTo FineCalcolo

' Reached by G, by any policy whose parameters are unusable, and when the article is missing. Here
' the order is exactly the shortfall of stock against requirement, e.g. stock 10 and requirement
' 47 order 37. When stock covers the requirement, the quantity stays zero.
ApplicaPolStandard:
      '---------------------------------
      'applica le politiche standard di riordino
      ' la politica standard è sul fabbisogno puro
      '---------------------------------

      If dEsist < dQuantIn Then  'La quantità al magazzino è minore del fabbisogno
        dQuantOu = ArrDbl(dQuantIn - dEsist, 3)
        strErroreConvQuantUM = ""
        If Not CType(oCleComm, CLELBMENU).ConvQuantUM(strDittaCorrente, strCodart, strUMP, dQuantOu, dMisura1, dMisura2, dMisura3, strUnmis, dColliOu, strErroreConvQuantUM, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
          If strErroreConvQuantUM <> "" Then
            ThrowRemoteEvent(New NTSEventArgs("", strErroreConvQuantUM))
          End If
        End If
      End If

      ' This path returns without passing through the rounding at FineCalcolo.
      ApplicaPolRiordLLC8 = True
      Exit Function

      '---------------------------------
FineCalcolo:
      ' Final rounding for the F, O, M and N branches. The N branch does no rounding of its own,
      ' so its result is rounded only here.
      dQuantOu = ArrDbl(dQuantOu, 3)
      dColliOu = ArrDbl(dColliOu, 3)
      Return True

    Catch ex As Exception
      ' GestErrorCallThrow decides whether the formatted error is rethrown or only sent as a
      ' remote event. In the second case nothing assigns the result, so the function returns False
      ' and the ByRef outputs keep whatever they held when the exception occurred.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Function
End Class
