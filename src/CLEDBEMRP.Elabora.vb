Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__APP
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE
Imports SytaVan.CLDDBEMRP


Partial Public Class CLEDBEMRP
  Inherits CLEDBTRDB

  '#Region " Declarations "

  'gestione flag stampe 

  'primo rk

  '#End Region ' Declarations

  '#Region " Elabora "
  '-----------------------------------------------------------------------------
  Public Overridable Function Elabora(ByRef bRicorsione As Boolean) As Boolean

    ' Runs the MRP pass in a fixed order: clear proposals, read tables, build structures and
    ' levels, apply reorder policy, suggest, create proposals, set print flags. Any step returning
    ' False stops the pass and returns False, leaving later steps unrun.
    Dim bRet As Boolean
    Dim strMessage As String
    Dim bRes As Boolean
    Dim nMagIntTransito As Integer
    Dim oEventArgs As NTSEventArgs

    Try
      ' + log
      Me.LogStart(oApp.Tr(Me, 130365900515725272, "Elaborazione MRP"))

      ' Carica Campi
      bRes = CaricaControlli()
      If bRes = False Then
        Return False
      End If

      ' LOG
      If strMsgReg <> "" Then
        Me.LogWrite(strMsgReg, True)
      End If

      ' estrae la data 
      dtDataElab = NTSCDate(strDatelab)

      ' If the minimum advance/postpone date is empty or not a valid date, it falls back to the
      ' processing date.
      If IsDate(strDatMinAntPost) = True Then
        dtMinAntPost = NTSCDate(strDatMinAntPost)
      Else
        dtMinAntPost = dtDataElab
      End If

      ' Carica Flags
      If nchkNonApplicaRRFence = 1 Then bNonConsideraTempi = True Else bNonConsideraTempi = False
      If nchkConsMagAss = 1 Then bConsMagAss = True Else bConsMagAss = False
      bIgnoraIntAlb = False
      bNoFiltroDataVal = False
      bEscludiFornitoDaTerz = True
      If nckRaggArtico = 1 Then bRaggArtico = True Else bRaggArtico = False
      If nckConvDatord = 1 Then bConvDatord = True Else bConvDatord = False
      If nckNoMakeLLC = 1 Then bNoMakeLLC = True Else bNoMakeLLC = False
      ' The "all items" option means no item filter; every other choice filters.
      If boptFILTTutti = True Then bFiltroArticoli = False Else bFiltroArticoli = True

      'nuova gestione ROP temp attiva solo per tutti gli articoli AF/FA su magazzino interno e se non e' filtrata l'elaborazione
      If bNuovaGestROP = True Then
        '28/04/11 la dom azz x definire il rifor ha la precedenza sul calc
        If nchkDomande(FABBIMPL) = 0 Then
          ' This block can only switch the new ROP handling off, never on, so it must run before
          ' any step that reads bNuovaGestROP.
          bNuovaGestROP = False
        ElseIf boptTipofabimp(1) = True Then
          bNuovaGestROP = False
        End If
      End If

      ' Plants 1 to 5 pick their own internal transit warehouse. Plant 0, any other code, or a
      ' plant whose warehouse is 0 keeps the current nMagazInternoTransitoSL.
      If Not nCodStabilimento = 0 Then
        Select Case nCodStabilimento
          Case 1
            nMagIntTransito = nMagIntTransitoStab1
          Case 2
            nMagIntTransito = nMagIntTransitoStab2
          Case 3
            nMagIntTransito = nMagIntTransitoStab3
          Case 4
            nMagIntTransito = nMagIntTransitoStab4
          Case 5
            nMagIntTransito = nMagIntTransitoStab5
        End Select
        If Not nMagIntTransito = 0 Then nMagazInternoTransitoSL = nMagIntTransito
      End If

      ' cancellazione ORDLIST e temporanei
      oEventArgs = New NTSEventArgs("AGGLABEL_:", "Passo 1 di 12: cancellazione proposte d'ordine temporanee...")
      MyBase.ThrowRemoteEvent(oEventArgs)
      Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365903138520986, " Passo 1 di 12: cancellazione proposte d'ordine temporanee..."), False)

      ' Cancellazione proposte d'ordine temporanee
      bRet = oCldEmrp.CancellaOrdlistX(Me.strDittaCorrente, bTCP)
      If bRet = False Then
        Return False
      End If

      ' cancellazione proposte d'ordine generate
      If nchkEliminaOrdlist = 1 Then
        oEventArgs = New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365903282738813, "Passo 1 di 12: cancellazione proposte d'ordine generate..."))
        MyBase.ThrowRemoteEvent(oEventArgs)
        Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365903523518522, " Passo 1 di 12: cancellazione proposte d'ordine generate..."), False)

        bRet = oCldEmrp.CancellaOrdlist(Me.strDittaCorrente, bTCP, nckDelPropOP, nckDelPropOF, nckDelPropIT, nCodStabilimento)
        If bRet = False Then
          Return False
        End If
      End If

      ' lettura tabelle di supporto
      oEventArgs = New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365903734142174, "Passo 2 di 12: lettura tabelle anagrafiche..."))
      MyBase.ThrowRemoteEvent(oEventArgs)
      Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365903887891190, " Passo 2 di 12: lettura tabelle anagrafiche..."), False)


      ' lettura tabella TAB_MAGA
      bRet = oCldEmrp.Leggi_TABMAGA(Me.strDittaCorrente, dttTabMaga)
      If bRet = False Then
        Return False
      End If

      'Leggi UM
      If bEscludiArtmaga = False Then
        bRet = oCldEmrp.Leggi_ARTMAGA_ARTICO(Me.strDittaCorrente, dttArtMaga)
        If bRet = False Then
          Return False
        End If
        'leggi UM TC
        If bTCP Then
          bRet = oCldEmrp.Leggi_ARTMAGA_ARTICO_ARTMATC(Me.strDittaCorrente, dttArtMagaTC)
          If bRet = False Then
            Return False
          End If
        End If
      End If

      ' Ciclo di lettura di tutti gli articoli per creare la struttura di processo
      bRet = oCldEmrp.Leggi_ARTICO(Me.strDittaCorrente, dttArtArti)
      If bRet = False Then
        Return False
      End If
      'articoTC
      If bTCP Then
        bRet = oCldEmrp.Leggi_ARTICO_ARTICOTC(Me.strDittaCorrente, dttArtArtiTC)
        If bRet = False Then
          Return False
        End If
      End If

      ' Struttura di processo definita: DispSca (tutto substructure serve al solo dispsca)
      bRet = CreaDispSca8()
      If bRet = False Then
        Return False
      End If

      ' Struttura di processo definita: Domind
      bRet = CreaDomind8()
      If bRet = False Then
        Return False
      End If

      ' Struttura di processo definita: FabPri
      bRet = CreaFabPri8()
      If bRet = False Then
        Return False
      End If

      ' 06-11-2006: cablato no make su LLC FAS E LIV
      '1707-2007 la election criteria della proposta d'ordine x FA e AF
      ' verra' rimossa e imposta indipendentemente dal crit di riordino dei componenti si alimentano sempre i
      ' CODICI FA E AF
      If bNoMakeLLC = True And bFiltroArticoli = False Then
        '12/12/2005 Introdotto nuovo segmento che dovrebbe funzionare con ogno tipo di 
        'range di selezione e senza rallentamenti di processo (speriamo)
        bRet = CreaLLCDaFasLiv8(boptLLCDaArtico)
        If bRet = False Then
          Return False
        End If
      Else

        bRet = CreaListaArticoli()
        If bRet = False Then
          Return False
        End If
        'MRPCreaLLCArticoli bFiltro, nLivelloLLCDa, nDimLLCDa, nDimLLCa, bDistinctRow, bConsIncrFiltro, bRicorsione
        bRet = MRPCreaLLCArticoli(True, 0, 7, 12, bFiltroArticoli, False, bRicorsione)
        If bRet = False Then
          Return False
        End If
        'aggiunge articoli LLC 
        bRet = CreaListaArticoliAddLLC()
        If bRet = False Then
          Return False
        End If
      End If


      '11/5/04 costruzione sottochiave netfab per lowlevel code
      bRet = CreaNetFabSecLowLevelCode8()
      If bRet = False Then
        Return False
      End If

      ' Gestione roedltqt
      oEventArgs = New NTSEventArgs("AGGLABEL_:", oApp.Tr(Me, 130365904189295511, "Passo 9 di 12: politica di riordino x articolo magazzino..."))
      MyBase.ThrowRemoteEvent(oEventArgs)
      Me.LogWrite(DateTime.Now & oApp.Tr(Me, 130365904321638414, " Passo 9 di 12: politica di riordino x articolo magazzino..."), False)

      ' The reorder policy runs only after the level codes and sub-keys exist.
      bRet = oCldEmrp.AddPolRiordDispsca(Me.strDittaCorrente, bEscludiArtmaga, bTCP)
      If bRet = False Then
        Return False
      End If


      ' suggerimenti
      ' anticipi
      If nckSugType(0) = 1 Or bGeneraSuggerimenti = True Then
        bRet = SegnalaAnticipi()
        If bRet = False Then
          Return False
        End If
      End If

      ' posticipi
      If nckSugType(1) = 1 Or bGeneraSuggerimenti = True Then
        ' bTrattaZZAssDisp picks the ZZ-based version for both postponements and cancellations.
        If bTrattaZZAssDisp = True Then
          'Versione nuova (con ZZ) SegnalaPosticipi() su supporto file
          bRet = SegnalaPosticipiNew()
          If bRet = False Then
            Return False
          End If
        Else
          bRet = SegnalaPosticipi()
          If bRet = False Then
            Return False
          End If
        End If

      End If

      ' annullamenti
      If nckSugType(2) = 1 Or bGeneraSuggerimenti = True Then
        If bTrattaZZAssDisp = True Then
          'Versione nuova (con ZZ) SegnalaAnnullamenti() su supporto file
          bRet = SegnalaAnnullamentiNew()
          If bRet = False Then
            Return False
          End If
        Else
          bRet = SegnalaAnnullamenti()
          If bRet = False Then
            Return False
          End If
        End If
      End If

      'generazione proposta d'ordine TEMP
      bPropOrdineGen = False 'x la stampa
      bPropOrdineTemp = False 'x la stampa
      lPrimoRk = 0
      If nchkGeneraOrdlist = 1 Or nchkStampa(PROPORDINE) = 1 Then
        If nchkStampa(PROPORDINE) = 1 Then
          If nchkGeneraOrdlist = 1 Then
            'GENERA PROPOSTA ORD
            If CreaOrdListLLC8(" ", lPrimoRk) = False Then Return False
            bPropOrdineGen = True 'x la stampa
          Else
            If CreaOrdListLLC8("X", lPrimoRk) = False Then Return False
            bPropOrdineTemp = True 'x la stampa
          End If
        Else
          If nchkGeneraOrdlist = 1 Then
            If CreaOrdListLLC8(" ", lPrimoRk) = False Then Return False
          End If
        End If
      End If

      'x la stampa
      bDomind = False
      ' The report flags are recomputed on every run. The allocated-availability report is set
      ' only when ZZ handling is also active.
      If nchkStampa(DOMANDEIND) = 1 Then bDomind = True
      bDisp = False
      If nchkStampa(DISP) = 1 Then bDisp = True
      bPianoMRP = False
      If nchkStampa(PIAMRP) = 1 Then bPianoMRP = True 'RIATTIVATO ELABORA LA STAMPA
      bSuggAz = False
      If nchkStampa(SUGGERAZIONE) = 1 Then bSuggAz = True
      bAssDisp = False
      If nchkStampa(ASSDISP) = 1 Then
        If bTrattaZZAssDisp = True Then bAssDisp = True
      End If

      Return True

    Catch ex As Exception
      ' Log
      Me.LogWrite(ex.Message, True)
      ' The error is either rethrown or raised as a remote event. In the second case the function
      ' ends without a Return and so yields False.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      oEventArgs = New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(oEventArgs)
    Finally
    End Try

  End Function

  '#End Region ' Elabora

End Class
