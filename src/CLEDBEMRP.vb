' Extends the CLEDBTRDB entity with the settings and filters of an MRP run, held as public fields
' for callers to fill, plus thin wrappers over the CLDDBEMRP data layer. Init must run first: it
' points the data access name at BDDBEMRP, runs the base initialization and binds oCldEmrp, which
' every other method uses. Each wrapper follows one error pattern: GestError formats the
' exception, then GestErrorCallThrow decides whether it is rethrown as SOLNONEXException or sent
' as a remote event. On the event path the method returns its type's default, False or Nothing.
' Validation failures raise a translated event message and return False rather than throwing.
Imports SytaVan.CLN__STD
Imports SytaVan.CLDDBEMRP

Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

    ''' <summary>
    ''' Typed reference to the data object created by the base class, assigned in Init; stays
    ''' Nothing until Init has run.
    ''' </summary>
    Public oCldEmrp As CLDDBEMRP
    ''' <summary>
    ''' Instance ids of the temporary tables TTZZATT, TTZZASS, TTORLIST, TTORLISTTC and TTSTLOCS,
    ''' filled together by LeggiInstid.
    ''' </summary>
    Public lIIzzatt As Integer
    Public lIIzzass As Integer
    Public lIIOrlist As Integer
    Public lIIOrlisttc As Integer
    Public lIITTstlocs As Integer

    ''' <summary>
    ''' Run options with declared defaults start False, 0 or empty; fields with no initializer start
    ''' at the language default (False, 0, Nothing, or Date.MinValue for dtUlap).
    ''' </summary>
    Public bUsaMotoreNet As Boolean = False
    Public bLowLevelCode As Boolean = False
    Public bCompat70 As Boolean = False
    Public nMaxLiv As Integer
    Public nMesiAggAntPost As Integer = 0
    Public nMesiAggAnnul As Integer = 0
    Public bTrattaZZAssDisp As Boolean = False
    Public bCompattaPOP As Boolean
    Public strMsgReg As String = ""
    Public dtUlap As Date
    Public nListcstd As Integer
    Public strTipovalveboll As String
    Public nListinoPOF As Integer
    Public nListpersccomp As Integer
    Public bNoTempiSuTerzisti As Boolean
    Public bFabsecPerData As Boolean
    Public nMagazInternoTransitoSL As Integer
    Public bSC_RaggruppaOP As Boolean
    Public nSC_GGRagg As Integer
    Public bEscludiArtmaga As Boolean
    Public bConsideraMisureNeiRaggrupp As Boolean
    Public bNonRaggSeSubCommDiv As Boolean
    Public bCumulaRRfence As Boolean
    Public bUsaMagTransitoSuMagInterni As Boolean
    Public lCommessaPredef As Integer
    Public bDatOrdICAElab As Boolean
    Public bConsideraCommessaPredef As Boolean
    Public bRaggShift As Boolean
    Public bMagazInternoTransitoStock As Boolean
    Public bGestionePrezzi As Boolean
    Public bUsaUMCarico As Boolean
    Public bUsaUMCaricoSuMP As Boolean
    Public bSoloTaskDiPrevConfermati As Boolean
    Public bRiportaNoteDb As Boolean
    Public bNuovaGestROP As Boolean
    Public bNonConsidDataOrdiniROP As Boolean
    Public bEreditaCommessaDaPadre As Boolean
    Public bGeneraSuggerimenti As Boolean
    Public bNoDataMinimaAnnullamenti As Boolean
    Public bNoDataMinimaPosticipi As Boolean
    Public bIncludiArtNoInventario As Boolean
    Public strMagAbilitatiStab1 As String
    Public strMagAbilitatiStab2 As String
    Public strMagAbilitatiStab3 As String
    Public strMagAbilitatiStab4 As String
    Public strMagAbilitatiStab5 As String
    Public nMagIntTransitoStab1 As Integer
    Public nMagIntTransitoStab2 As Integer
    Public nMagIntTransitoStab3 As Integer
    Public nMagIntTransitoStab4 As Integer
    Public nMagIntTransitoStab5 As Integer
    Public nCodStabilimento As Integer
    Public bNonPreassegnareArticoliCommOrdImp As Boolean
    Public bAnticipaDatconsSuICDiFpFence As Boolean
    Public bNoPolitichePuntoRiordPerArtCommessaReale As Boolean
    Public bFiltroCommessaSuFabSec As Boolean
    Public bGestAlert As Boolean
    Public strCartellaPDF As String
    Public bNewFiltriOrdImp As Boolean
    Public bNonRaggSLLottoMax As Boolean
    ''' <summary>
    ''' The five per-site warehouse strings and transit warehouse numbers above are separate fields
    ''' rather than an array, so code handling a site must pick the matching numbered field.
    ''' </summary>
    Public bLEX As Boolean = False
    '---------- flag per pianificazione master o commerciale
    Public bTCO As Boolean = False
    Public bTCP As Boolean = False
    Public bPI As Boolean = False
    Public bSoloMrpCommerciale As Boolean = False
    '----------
    '---- Codice artico coinvolto nell'errore durante la conversione delle quantità in UM pianificazione
    Public strErroreConvQuantUM As String
    '----
    '------------  TABELLE TEMPORANEE TankMan   ------------------
    Public dttTabMaga As New DataTable
    Public dttArtArti As New DataTable
    Public dttArtArtiTC As New DataTable
    Public dttArtMaga As New DataTable
    Public dttArtMagaTC As New DataTable
    '--------------------------------------------------------------
    Public nOpzione As Integer
    Public bOPSel As Boolean
    Public strSQLWHEREOP As String
    Public strSQLWHERE As String
    Public strSQLWHEREIP As String
    Public strSQLWHEREICA As String
    Public strSQLWHEREFiltIC As String
    Public strSQLWHEREFiltICODBC As String
    Public bImpegniSel As Boolean
    Public bICASel As Boolean
    Public bImpegniFilt As Boolean
    Public nckRaggArtico As Integer
    Public bRaggArtico As Boolean
    Public bConvDatord As Boolean
    Public nckGestAnt As Integer
    Public boptLLCDaDistbas As Boolean
    Public boptLLCDaArtico As Boolean
    Public nckNoMakeLLC As Integer
    Public nckConvDatord As Integer
    Public nckRaggOP As Integer
    Public nckRaggOF As Integer
    Public nckDelPropIT As Integer
    Public nckDelPropOP As Integer
    Public nckDelPropOF As Integer
    Public nchkConsMagAss As Integer
    Public nFasLiv As Integer
    Public strDatadisp As String
    Public strDatMinAntPost As String
    Public strDatelab As String
    Public strDatMinAnnul As String
    Public nchkGeneraOrdlist As Integer
    Public nchkEliminaOrdlist As Integer
    ''' <summary>
    ''' A VB array declared with (20) has 21 elements, indices 0 to 20, and the same holds for every
    ''' (20) array in this block.
    ''' </summary>
    Public nchkStampa(20) As Integer
    Public boptSoloCriticiCoinvolti As Boolean
    Public boptSoloCritici As Boolean
    Public boptTuttiCoinvolti As Boolean
    Public boptTutti As Boolean
    Public boptMagazCoinv As Boolean
    Public boptSoloMagCoinv As Boolean
    Public nckOLArMag As Integer
    Public nckOLForn As Integer
    Public nckSoloArtFilt As Integer
    Public nckSugType(20) As Integer
    Public boptFILTTutti As Boolean
    Public boptFILTAlcuni As Boolean
    Public nckFiltcosa(20) As Integer
    Public lFiltALista As Integer
    Public lFiltDaLista As Integer
    Public nckValDisp As Integer
    Public nchkNonconsDatImp As Integer
    Public nchkNonApplicaRRFence As Integer
    Public nchkNonconsdatord As Integer
    Public nchkPrenotDisp As Integer
    Public nchkConsidera(20) As Integer
    Public nchkImptra(20) As Integer
    Public nchkProptra(20) As Integer
    Public nchkPropslpf(20) As Integer
    Public nchkOrdslpf(20) As Integer
    Public nchkOrdmp(20) As Integer
    Public nchkPropmp(20) As Integer
    Public nckPosticipaDateAnte As Integer
    Public nckNonConsidDateDomInd As Integer
    Public nchkPrenotfabb As Integer
    Public lCommecain As Integer
    Public lCommecafi As Integer
    Public nchkDomande(20) As Integer
    Public lDacodlpro As Integer
    Public lAcodlpro As Integer
    Public boptTipofabimp(20) As Boolean
    Public nchkNetfabpri(20) As Integer
    Public ncheck3 As Integer
    Public ncheck4 As Integer
    Public ncheck5 As Integer
    Public ncheck6 As Integer
    Public nckSoloTaskRilasciati As Integer
    Public boptFiltTCP As Boolean
    Public nAnnoTCO As Integer
    Public nCodStag As Integer
    Public strCodvar1 As String
    Public strValvar1 As String
    Public bNoMakeLLC As Boolean
    Public bFiltroArticoli As Boolean

    ''' <summary>
    ''' Counters and working values of the run in progress, with no initializer and no code in this
    ''' file that resets them.
    ''' </summary>
    Public lContaOrList As Integer
    Public lOrdlistDel As Integer
    Public lLLCCorrente As Integer
    Public dtMinAntPost As Date

    'constanti sulle strategie di pianificazione
    Public Const ESPF As Integer = 8 'espl. professionale 
    Public Const ESSL As Integer = 0
    Public Const ESMP As Integer = 1
    'modi di pianificazione
    Public Const OLSLPF As Integer = 2
    Public Const OFMP As Integer = 3
    Public Const POLSLPF As Integer = 4
    Public Const POFMP As Integer = 5
    Public Const OTRASF As Integer = 6
    Public Const PTRASF As Integer = 7
    Public Const OFMPAP As Integer = 9
    'costanti per lo stato OL 
    Public Const CONFERMATI As Integer = 0
    Public Const PIANIFICATI As Integer = 1
    '------------------------------------
    Public Const GENERATI As Integer = 1
    Public Const IMPCLI As Integer = 0
    Public Const LISTPROD As Integer = 1
    Public Const PREVVEND As Integer = 2
    Public Const FABBIMPL As Integer = 3
    Public Const IMPCLIAP As Integer = 4
    Public Const PMTASK As Integer = 5
    Public Const IMPCOMM As Integer = 6
    ''' <summary>
    ''' FILTIC and FILTLP reuse the values of IMPCLI and LISTPROD (0 and 1).
    ''' </summary>
    Public Const FILTIC As Integer = 0
    Public Const FILTLP As Integer = 1

    'strategie filtri
    Private Const DOMANDEIND As Integer = 0
    Private Const PROPORDINE As Integer = 3
    Private Const SUGGERAZIONE As Integer = 4
    Private Const DISP As Integer = 7
    Private Const PIAMRP As Integer = 8
    Private Const ASSDISP As Integer = 9
    Public bPropOrdineGen As Boolean
    Public bPropOrdineTemp As Boolean
    Public bDomind As Boolean
    Public bPianoMRP As Boolean
    Public bDisp As Boolean
    Public bSuggAz As Boolean
    Public bAssDisp As Boolean
    '-------------------------------------------

    Public lPrimoRk As Integer

    Public bPdf As Boolean

    ''' <summary>
    ''' Values fixed when the object is built: Moduli_P starts at 8224 and the others at 0. Nothing
    ''' in this file changes them, and they are exposed only through the read-only properties below.
    ''' </summary>
    Private Moduli_P As Integer = 8224
    Private ModuliExt_P As Integer = 0
    Private ModuliSup_P As Integer = 0
    Private ModuliSupExt_P As Integer = 0
    Private ModuliPtn_P As Integer = 0
    Private ModuliPtnExt_P As Integer = 0


#Region "Initialization"
    ''' <summary>
    ''' Does no work of its own beyond the base constructor; all setup needed by the other methods
    ''' happens in Init.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Read-only properties simply return the private module values above, so callers cannot change
    ''' them.
    ''' </summary>
    Public ReadOnly Property Moduli() As Integer
        Get
            Return Moduli_P
        End Get
    End Property
    Public ReadOnly Property ModuliExt() As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliSup() As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property
    Public ReadOnly Property ModuliSupExt() As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtn() As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtnExt() As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property
    Public Overrides Function Init(ByRef App As CLE__APP, _
                                    ByRef oScriptEngine As INT__SCRIPT, _
                                    ByRef oCleLbmenu As Object, _
                                    ByVal strTabella As String, _
                                    ByVal bRemoting As Boolean, _
                                    ByVal strRemoteServer As String, _
                                    ByVal strRemotePort As String) As Boolean
        '---
        Init = False
        ' Done before MyBase.Init so the base initialization sees the module-specific name; if the
        ' name was already set to something other than "BD__BASE", it is kept.
        If (strNomeDal = "BD__BASE") Then
            strNomeDal = "BDDBEMRP"
        End If
        ' The base result is not used; Init reports True only once both this call and
        ' oCldEmrp.Init have returned without throwing, since no Try block here catches their
        ' exceptions.
        Call MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)
        '---
        oCldEmrp = ocldBase
        '---
        Call oCldEmrp.Init(oApp)
        '---
        Init = True
    End Function
#End Region
#Region "Getters entities"
    Public Overridable Function IstanziaSOLNONEXCondCommerciali() As SOLNONEXCondCommerciali
        Try
            Dim strErr As String = ""
            Dim objGenerico As Object = Nothing
            ' The entity is loaded by name from the BEDBEMRP library, searched under the server
            ' and network directories; on success objGenerico holds the instance, on failure
            ' strErr holds the reason.
            If Not SOLNONEXIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEDBEMRP", "BN__STD.SOLNONEXCondCommerciali", objGenerico, strErr, False, "", "") Then
                ' This Throw lands in the Catch below, so a creation failure goes through
                ' GestError like any other error. On the event path the function then falls
                ' through and returns Nothing at the end.
                Throw New SOLNONEXException(oApp.Tr(Me, 127791222114531250, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strErr & "|"))
            Else
                Return objGenerico
            End If
        Catch ex As Exception
            ' GestErrorCallThrow chooses the error path: True rethrows a SOLNONEXException
            ' carrying the GestError text. False raises it as a remote event, and execution then
            ' leaves the function with its default return value.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
        Return Nothing
    End Function
#End Region
#Region "croce sistema impostazione"
    ''' <summary>
    ''' dttImpostazione is passed ByRef to the data layer, which fills it. If an exception takes the
    ''' event path, the function returns False and the table may be left partly filled.
    ''' </summary>
    Public Overridable Function CaricaImpostazione(ByRef dttImpostazione As DataTable) As Boolean

        Try
            CaricaImpostazione = oCldEmrp.CaricaImpostazioni(dttImpostazione)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' strDesvari is filled by the data layer for the current company. An unknown value is reported
    ''' as a translated event quoting strValvari and returns False, without going through GestError.
    ''' </summary>
    Public Overridable Function CheckValvari(ByVal strCodvari As String, ByVal strValvari As String, ByRef strDesvari As String) As Boolean
        '---
        Try
            If Not oCldEmrp.CheckValvari(strDittaCorrente, strCodvari, strValvari, strDesvari) Then
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128789884124974215, "Valore variante: |'" & strValvari & "'| inesistente.")))
                CheckValvari = False
                Exit Function
            End If
            CheckValvari = True
            '---
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's answer unchanged; False can mean either that no settings exist or
    ''' that an error was sent as an event.
    ''' </summary>
    Public Overridable Function EsistonoImpostazioni() As Boolean

        Try
            EsistonoImpostazioni = oCldEmrp.EsistonoImpostazioni()

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' strLiv2 is handed to the data layer unchanged. As with the other wrappers, a False result
    ''' does not tell a missing setting apart from an error reported by event.
    ''' </summary>
    Public Overridable Function ImpostazioneGiaEsistente(ByVal strLiv2 As String) As Boolean

        Try
            ImpostazioneGiaEsistente = oCldEmrp.ImpostazioneGiaEsistente(strLiv2)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' A code of 0 means no season: the description is blanked and the field counts as valid
    ''' without a database lookup. Any other number is looked up as text, so 12 is checked as "12"
    ''' in TABSTAG.
    ''' </summary>
    Public Overridable Function edCodstag_Validated(ByVal nCod As Integer, ByRef strDescr As String) As Boolean
        Try
            If nCod = 0 Then
                strDescr = ""
                Return True
            End If
            ' On success ValCodiceDb fills strDescr. On failure the user gets the translated
            ' "inexistent" message by event and the method returns False.
            If Not oCldEmrp.ValCodiceDb(nCod.ToString, strDittaCorrente, "TABSTAG", "N", strDescr, Nothing, "", "", "") Then
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128789862048365670, "Codice stagione: |'" & nCod.ToString & "'| inesistente.")))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function edCodvar1_Validated(ByVal strCod As String, ByRef strDescr As String) As Boolean
        Try
            ' Trimming makes a code made only of spaces count as empty, so "  " is accepted with a
            ' blank description, just as "" is.
            If strCod.Trim = "" Then
                strDescr = ""
                Return True
            End If
            ' The code is passed untrimmed, so surrounding spaces in a non-empty code reach the
            ' TABVARI lookup as typed.
            If Not oCldEmrp.ValCodiceDb(strCod, strDittaCorrente, "TABVARI", "S", strDescr, Nothing, "", "", "") Then
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128789872813598580, "Codice variante 1: |'" & strCod & "'| inesistente.")))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads the five instance ids in a fixed order. If one call throws, the fields set before it
    ''' keep their new ids and the later ones keep their previous values.
    ''' </summary>
    Public Overridable Function LeggiInstid() As Boolean

        Try
            lIIzzatt = oCldEmrp.GetTblInstId("TTZZATT", False)
            lIIzzass = oCldEmrp.GetTblInstId("TTZZASS", False)
            lIIOrlist = oCldEmrp.GetTblInstId("TTORLIST", False)
            lIIOrlisttc = oCldEmrp.GetTblInstId("TTORLISTTC", False)
            lIITTstlocs = oCldEmrp.GetTblInstId("TTSTLOCS", False)

            ' True only when all five lookups returned; on the event error path the function
            ' returns False.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Call ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
#End Region
End Class
