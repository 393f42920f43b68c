' Reads the settings for a batch MRP run from a text file of "key;value" lines and stores each
' value in a field of the class, where other code of the class can use it. In batch mode the file
' name comes from the launch parameters, with any folder part removed. Otherwise the fixed name
' BBDBEMRP.BUB is used. Either way the file is opened from oApp.AscDir. Keys are matched without
' regard to case, keys that are not recognised are skipped, and a key that appears again
' overwrites the earlier value. A missing file gives False. Other errors are logged and then
' either thrown or sent as a remote event.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN_BATCH
Imports SytaVan.CLN_MESSAGE
Imports System.Math
Imports RKLib.ExportData
Imports SytaVan.CLE__CLASS
Imports SytaVan.CLE__CLASS.CLMSG__STD
Imports SytaVan.CLSSTAMPADUPL


Partial Public Class CLEDBEMRP
    Inherits CLEDBTRDB

#Region "Variabili della Maschera"

#End Region

#Region "Classi Interne"

#Region "Eventi della Maschera"

#Region "Load maschera & Init"


#End Region

#Region "Dispose & Close"


#End Region

#End Region

#Region "Gestione Toolbar Maschera"

#End Region

#Region "Funzioni Interne"

#Region "CheckChange"

#End Region

#Region "Generazione Dataset"

#End Region

#Region "Gestione Aree Automatismo"

#End Region

#Region "Zoom"

#End Region

#Region "Stampe"

#End Region

#End Region

#Region "Fasi Batch"

#Region "Fase 3: Carica Controlli"

    ''' <summary>
    ''' Returns True only when every line of the file has been read without an exception. It returns
    ''' False when the file does not exist, and also when an exception is reported as a remote event
    ''' instead of thrown, because the function result is never assigned on that path and keeps its
    ''' default.
    ''' </summary>
    Overridable Function CaricaControlli() As Boolean
        Dim strControlli As String = ""
        ' The leading backslash makes the name ready to append to oApp.AscDir. Outside batch mode
        ' this default is the file that gets read.
        Dim strNomeFileLista As String = "\BBDBEMRP.BUB"
        Dim srControlliStream As StreamReader = Nothing

        Try
            ' Only a batch launch takes the list file from the program parameters; an interactive
            ' run keeps the default name.
            If oApp.Batch Then
                strControlli = oApp.AvvioProgrammaParametri
                Dim nCont As Integer
                Dim nPosSlash As Integer
                ' InStr is 1-based and returns 0 when there is no match, so nPosSlash is 0 for a
                ' parameter with no backslash.
                nPosSlash = InStr(1, strControlli, "\")
                nCont = nPosSlash
                ' Each pass searches just after the last backslash found, so the loop ends holding
                ' the position of the final one. For "D:\run\MRP1.BUB" the searches return 3, 7
                ' and 0, which leaves nPosSlash at 7. For "MRP1.BUB" the loop does not run and
                ' nPosSlash stays 0, so the Mid below takes the whole string.
                While nCont <> 0
                    nCont = InStr(nPosSlash + 1, strControlli, "\")
                    If nCont <> 0 Then
                        nPosSlash = nCont
                    End If
                End While
                ' Mid drops any folder and a backslash goes in front, so the file is always looked
                ' up in oApp.AscDir. For example, "D:\run\MRP1.BUB" and "MRP1.BUB" give "\MRP1.BUB",
                ' which is then read as AscDir & "\MRP1.BUB".
                strNomeFileLista = "\" & Mid(strControlli, nPosSlash + 1)
            End If

            ' The name is built with backslashes. Here they become the platform's directory
            ' separator, so the path still resolves where that separator is "/". On Windows this
            ' replacement changes nothing.
            strNomeFileLista = strNomeFileLista.Replace("\"c, Path.DirectorySeparatorChar)
            ' The existence check runs before the reader is opened, so a missing file is reported
            ' with its full path and does not surface as an open error in the catch block below.
            If Not File.Exists(oApp.AscDir & strNomeFileLista) Then
                ' The message goes to the remote listener here and to the log on the next line,
                ' each through its own translation entry.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467204612744141, "Elaborazione MRP interrotta: file '|" & oApp.AscDir & strNomeFileLista & "|' non trovato.")))
                LogWrite(oApp.Tr(Me, 130365904538980773, "Elaborazione MRP interrotta: file '|" & oApp.AscDir & strNomeFileLista & "|' non trovato."), True)
                ' Leaving at this point is safe for the Finally block, because the reader has not
                ' been created yet and is still Nothing.
                CaricaControlli = False
                Exit Function
            End If

            ' StreamReader detects a byte-order mark and otherwise reads the file as UTF-8.
            srControlliStream = New StreamReader(oApp.AscDir & strNomeFileLista)

            Dim strLinea As String
            Dim lsplit() As String = Nothing

            ' Lines are handled strictly in file order, so when a key repeats, the last occurrence
            ' wins.
            While Not srControlliStream.EndOfStream
                strLinea = srControlliStream.ReadLine()
                ' Only elements 0 and 1 are used, so text after a second semicolon is dropped. A
                ' value such as "a;b" is stored as "a". An empty line splits into one empty
                ' element, which matches no key and is skipped. A recognised key with no semicolon
                ' has no element 1, so the indexing throws and the catch block ends the load.
                lsplit = strLinea.Split(New Char() {CChar(";")})

                ' Keys are lowercased before matching, so "XXOPZIONE" and "xxOpzione" both match.
                ' Values are not trimmed, so a space around the value stays in it.
                Select Case lsplit(0).ToLower()
                    Case "xxopzione"
                        ' Numeric settings go through NTSCInt, while flag settings use the
                        ' True/False word matching seen in the cases below.
                        nOpzione = NTSCInt(lsplit(1))

                    Case "xxsqlwhere"
                        ' The SQL filter fragments are stored exactly as read, with no conversion
                        ' or check. Because the split is on ";", a fragment cannot itself contain
                        ' a semicolon.
                        strSQLWHERE = lsplit(1)

                    Case "xxsqlwhereop"
                        strSQLWHEREOP = lsplit(1)

                    Case "xxsqlwhereip"
                        strSQLWHEREIP = lsplit(1)

                    Case "xxsqlwhereica"
                        strSQLWHEREICA = lsplit(1)

                    Case "xxsqlwherefiltic"
                        strSQLWHEREFiltIC = lsplit(1)

                    Case "xxsqlwherefilticodbc"
                        strSQLWHEREFiltICODBC = lsplit(1)

                    Case "xxiizzatt"
                        lIIzzatt = NTSCInt(lsplit(1))

                    Case "xxiizzass"
                        lIIzzass = NTSCInt(lsplit(1))

                    Case "xxiiorlist"
                        lIIOrlist = NTSCInt(lsplit(1))

                    Case "xxiittstlocs"
                        lIITTstlocs = NTSCInt(lsplit(1))

                    Case "xxiiorlisttc"
                        lIIOrlisttc = NTSCInt(lsplit(1))


                    Case "xximpegnisel"
                        ' UCase makes the check case-insensitive, so "true", "Vero", "1" and "-1"
                        ' all give True. Any other text, including an empty value, gives False.
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                bImpegniSel = True
                            Case Else
                                bImpegniSel = False
                        End Select

                    Case "xxopsel"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                bOPSel = True
                            Case Else
                                bOPSel = False
                        End Select

                    Case "xxicasel"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                bICASel = True
                            Case Else
                                bICASel = False
                        End Select

                    Case "xximpegnifilt"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                bImpegniFilt = True
                            Case Else
                                bImpegniFilt = False
                        End Select

                    Case "ckraggartico"
                        ' The ck/chk settings are kept as integers, not converted to Boolean, so
                        ' whatever number NTSCInt returns is stored unchanged.
                        nckRaggArtico = NTSCInt(lsplit(1))

                    Case "ckgestant"
                        nckGestAnt = NTSCInt(lsplit(1))

                    Case "optllcdadistbas"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptLLCDaDistbas = True
                            Case Else
                                boptLLCDaDistbas = False
                        End Select

                    Case "optllcdaartico"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptLLCDaArtico = True
                            Case Else
                                boptLLCDaArtico = False
                        End Select

                    Case "cknomakellc"
                        nckNoMakeLLC = NTSCInt(lsplit(1))

                    Case "ckconvdatord"
                        nckConvDatord = NTSCInt(lsplit(1))

                    Case "ckraggop"
                        nckRaggOP = NTSCInt(lsplit(1))

                    Case "ckraggof"
                        nckRaggOF = NTSCInt(lsplit(1))

                    Case "ckdelpropit"
                        nckDelPropIT = NTSCInt(lsplit(1))

                    Case "ckdelpropop"
                        nckDelPropOP = NTSCInt(lsplit(1))

                    Case "ckdelpropof"
                        nckDelPropOF = NTSCInt(lsplit(1))

                    Case "chkconsmagass"
                        nchkConsMagAss = NTSCInt(lsplit(1))

                    Case "edfasliv"
                        nFasLiv = NTSCInt(lsplit(1))

                    Case "eddatadisp"
                        ' The four date settings, unlike the other strings, pass through
                        ' ResolveCTRL before they are stored.
                        strDatadisp = ResolveCTRL(lsplit(1))

                    Case "eddatminantpost"
                        strDatMinAntPost = ResolveCTRL(lsplit(1))

                    Case "eddatelab"
                        strDatelab = ResolveCTRL(lsplit(1))

                    Case "eddatminannul"
                        strDatMinAnnul = ResolveCTRL(lsplit(1))

                    Case "chkgeneraordlist"
                        nchkGeneraOrdlist = NTSCInt(lsplit(1))

                    Case "chkeliminaordlist"
                        nchkEliminaOrdlist = NTSCInt(lsplit(1))

                    Case "chkstampa0"
                        ' Each chkstampaN key sets slot N of nchkStampa, so keys chkstampa0 to
                        ' chkstampa9 fill slots 0 to 9. A slot whose key is absent keeps whatever
                        ' value it held before this call.
                        nchkStampa(0) = NTSCInt(lsplit(1))

                    Case "chkstampa1"
                        nchkStampa(1) = NTSCInt(lsplit(1))

                    Case "chkstampa2"
                        nchkStampa(2) = NTSCInt(lsplit(1))

                    Case "chkstampa3"
                        nchkStampa(3) = NTSCInt(lsplit(1))

                    Case "chkstampa4"
                        nchkStampa(4) = NTSCInt(lsplit(1))

                    Case "chkstampa5"
                        nchkStampa(5) = NTSCInt(lsplit(1))

                    Case "chkstampa6"
                        nchkStampa(6) = NTSCInt(lsplit(1))
                        ' bPdf becomes True only when the stored value equals 1. The "-1", "TRUE"
                        ' and "VERO" forms accepted by the Boolean keys do not set it.
                        If nchkStampa(6) = 1 Then
                            bPdf = True
                        Else
                            bPdf = False
                        End If

                    Case "chkstampa7"
                        nchkStampa(7) = NTSCInt(lsplit(1))

                    Case "chkstampa8"
                        nchkStampa(8) = NTSCInt(lsplit(1))

                    Case "chkstampa9"
                        nchkStampa(9) = NTSCInt(lsplit(1))

                    Case "optsolocriticicoinvolti"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                ' The four display options (only critical involved, only critical,
                                ' all involved, all) are each set from their own line. Nothing
                                ' here checks that just one of them is True.
                                boptSoloCriticiCoinvolti = True
                            Case Else
                                boptSoloCriticiCoinvolti = False
                        End Select

                    Case "optsolocritici"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptSoloCritici = True
                            Case Else
                                boptSoloCritici = False
                        End Select

                    Case "opttutticoinvolti"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptTuttiCoinvolti = True
                            Case Else
                                boptTuttiCoinvolti = False
                        End Select

                    Case "opttutti"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptTutti = True
                            Case Else
                                boptTutti = False
                        End Select

                    Case "optmagazcoinv"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                ' The two warehouse options are read independently, so the file
                                ' decides whether both, one or neither is True.
                                boptMagazCoinv = True
                            Case Else
                                boptMagazCoinv = False
                        End Select

                    Case "optsolomagcoinv"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptSoloMagCoinv = True
                            Case Else
                                boptSoloMagCoinv = False
                        End Select

                    Case "ckolarmag"
                        nckOLArMag = NTSCInt(lsplit(1))

                    Case "ckolforn"
                        nckOLForn = NTSCInt(lsplit(1))

                    Case "cksoloartfilt"
                        nckSoloArtFilt = NTSCInt(lsplit(1))

                    Case "cksugtype0"
                        ' Slots 0 to 2 of nckSugType each come from their own key. Slots with no
                        ' line in the file keep their prior values.
                        nckSugType(0) = NTSCInt(lsplit(1))

                    Case "cksugtype1"
                        nckSugType(1) = NTSCInt(lsplit(1))

                    Case "cksugtype2"
                        nckSugType(2) = NTSCInt(lsplit(1))

                    Case "optfilttutti"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                ' Like the display options, the all/some filter pair is not
                                ' reconciled here, so the file must keep them consistent.
                                boptFILTTutti = True
                            Case Else
                                boptFILTTutti = False
                        End Select

                    Case "optfiltalcuni"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptFILTAlcuni = True
                            Case Else
                                boptFILTAlcuni = False
                        End Select

                    Case "ckfiltcosa0"
                        nckFiltcosa(0) = NTSCInt(lsplit(1))

                    Case "ckfiltcosa1"
                        nckFiltcosa(1) = NTSCInt(lsplit(1))

                    Case "edfiltalista"
                        ' The list range bounds are stored separately, and nothing here checks
                        ' that the lower bound is not above the upper one.
                        lFiltALista = NTSCInt(lsplit(1))

                    Case "edfiltdalista"
                        lFiltDaLista = NTSCInt(lsplit(1))

                    Case "ckvaldisp"
                        nckValDisp = NTSCInt(lsplit(1))

                    Case "chknonconsdatimp"
                        nchkNonconsDatImp = NTSCInt(lsplit(1))

                    Case "chknonapplicarrfence"
                        nchkNonApplicaRRFence = NTSCInt(lsplit(1))

                    Case "chknonconsdatord"
                        nchkNonconsdatord = NTSCInt(lsplit(1))

                    Case "chkprenotdisp"
                        nchkPrenotDisp = NTSCInt(lsplit(1))

                    Case "chkconsidera0"
                        ' The chkconsiderN keys fill slots 0 to 9 of nchkConsidera, following the
                        ' same one-key-per-slot pattern as nchkStampa.
                        nchkConsidera(0) = NTSCInt(lsplit(1))

                    Case "chkconsidera1"
                        nchkConsidera(1) = NTSCInt(lsplit(1))

                    Case "chkconsidera2"
                        nchkConsidera(2) = NTSCInt(lsplit(1))

                    Case "chkconsidera3"
                        nchkConsidera(3) = NTSCInt(lsplit(1))

                    Case "chkconsidera4"
                        nchkConsidera(4) = NTSCInt(lsplit(1))

                    Case "chkconsidera5"
                        nchkConsidera(5) = NTSCInt(lsplit(1))

                    Case "chkconsidera6"
                        nchkConsidera(6) = NTSCInt(lsplit(1))

                    Case "chkconsidera7"
                        nchkConsidera(7) = NTSCInt(lsplit(1))

                    Case "chkconsidera8"
                        nchkConsidera(8) = NTSCInt(lsplit(1))

                    Case "chkconsidera9"
                        nchkConsidera(9) = NTSCInt(lsplit(1))

                    Case "chkimptra0"
                        ' Each of these two-slot settings (imptra, proptra, propslpf, ordslpf,
                        ' ordmp, propmp) uses a key ending in 0 or 1 to choose the slot.
                        nchkImptra(0) = NTSCInt(lsplit(1))

                    Case "chkimptra1"
                        nchkImptra(1) = NTSCInt(lsplit(1))

                    Case "chkproptra0"
                        nchkProptra(0) = NTSCInt(lsplit(1))

                    Case "chkproptra1"
                        nchkProptra(1) = NTSCInt(lsplit(1))

                    Case "chkpropslpf0"
                        nchkPropslpf(0) = NTSCInt(lsplit(1))

                    Case "chkpropslpf1"
                        nchkPropslpf(1) = NTSCInt(lsplit(1))

                    Case "chkordslpf0"
                        nchkOrdslpf(0) = NTSCInt(lsplit(1))

                    Case "chkordslpf1"
                        nchkOrdslpf(1) = NTSCInt(lsplit(1))

                    Case "chkordmp0"
                        nchkOrdmp(0) = NTSCInt(lsplit(1))

                    Case "chkordmp1"
                        nchkOrdmp(1) = NTSCInt(lsplit(1))

                    Case "chkpropmp0"
                        nchkPropmp(0) = NTSCInt(lsplit(1))

                    Case "chkpropmp1"
                        nchkPropmp(1) = NTSCInt(lsplit(1))

                    Case "ckposticipadateante"
                        nckPosticipaDateAnte = NTSCInt(lsplit(1))

                    Case "cknonconsiddatedomind"
                        nckNonConsidDateDomInd = NTSCInt(lsplit(1))

                    Case "chkprenotfabb"
                        nchkPrenotfabb = NTSCInt(lsplit(1))

                    Case "edcommecain"
                        ' The range bounds for commecain/commecafi and later for
                        ' dacodlpro/acodlpro are parsed like any other number, with no order
                        ' check.
                        lCommecain = NTSCInt(lsplit(1))

                    Case "edcommecafi"
                        lCommecafi = NTSCInt(lsplit(1))

                    Case "chkdomande0"
                        nchkDomande(0) = NTSCInt(lsplit(1))

                    Case "chkdomande1"
                        nchkDomande(1) = NTSCInt(lsplit(1))

                    Case "chkdomande2"
                        nchkDomande(2) = NTSCInt(lsplit(1))

                    Case "chkdomande3"
                        nchkDomande(3) = NTSCInt(lsplit(1))

                    Case "chkdomande4"
                        nchkDomande(4) = NTSCInt(lsplit(1))

                    Case "chkdomande5"
                        nchkDomande(5) = NTSCInt(lsplit(1))

                    Case "chkdomande6"
                        nchkDomande(6) = NTSCInt(lsplit(1))

                    Case "eddacodlpro"
                        lDacodlpro = NTSCInt(lsplit(1))

                    Case "edacodlpro"
                        lAcodlpro = NTSCInt(lsplit(1))

                    Case "opttipofabimp0"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                ' The three boptTipofabimp slots are set one line at a time, so
                                ' more than one can be True if the file says so.
                                boptTipofabimp(0) = True
                            Case Else
                                boptTipofabimp(0) = False
                        End Select

                    Case "opttipofabimp1"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptTipofabimp(1) = True
                            Case Else
                                boptTipofabimp(1) = False
                        End Select

                    Case "opttipofabimp2"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptTipofabimp(2) = True
                            Case Else
                                boptTipofabimp(2) = False
                        End Select

                    Case "chknetfabpri0"
                        ' The chknetfabpriN keys fill slots 0 to 6 of nchkNetfabpri.
                        nchkNetfabpri(0) = NTSCInt(lsplit(1))

                    Case "chknetfabpri1"
                        nchkNetfabpri(1) = NTSCInt(lsplit(1))

                    Case "chknetfabpri2"
                        nchkNetfabpri(2) = NTSCInt(lsplit(1))

                    Case "chknetfabpri3"
                        nchkNetfabpri(3) = NTSCInt(lsplit(1))

                    Case "chknetfabpri4"
                        nchkNetfabpri(4) = NTSCInt(lsplit(1))

                    Case "chknetfabpri5"
                        nchkNetfabpri(5) = NTSCInt(lsplit(1))

                    Case "chknetfabpri6"
                        nchkNetfabpri(6) = NTSCInt(lsplit(1))

                    Case "check3"
                        ' The check3 to check6 keys fill separate integer fields, not an array.
                        ncheck3 = NTSCInt(lsplit(1))

                    Case "check4"
                        ncheck4 = NTSCInt(lsplit(1))

                    Case "check5"
                        ncheck5 = NTSCInt(lsplit(1))

                    Case "check6"
                        ncheck6 = NTSCInt(lsplit(1))

                    Case "cksolotaskrilasciati"
                        nckSoloTaskRilasciati = NTSCInt(lsplit(1))

                    Case "optfilttcp"
                        Select Case UCase(lsplit(1))
                            Case "TRUE", "VERO", "1", "-1"
                                boptFiltTCP = True
                            Case Else
                                boptFiltTCP = False
                        End Select

                    Case "edannotco"
                        nAnnoTCO = NTSCInt(lsplit(1))

                    Case "edcodstag"
                        ' nAnnoTCO and nCodStag are integers parsed like the other numeric keys.
                        nCodStag = NTSCInt(lsplit(1))

                    Case "edcodvar1"
                        ' The variant code and value are kept as raw text, including any
                        ' surrounding spaces.
                        strCodvar1 = lsplit(1)

                    Case "edvalvar1"
                        strValvar1 = lsplit(1)

                End Select
            End While

            ' This is reached only after the end of the stream, so a parse error on any line means
            ' True is never set.
            CaricaControlli = True

        Catch ex As System.Exception
            ' The exception is logged before deciding how to report it, so it reaches the log in
            ' both branches.
            Me.LogWrite(ex.Message, True)
            ' GestErrorCallThrow chooses between throwing an NTSException to the caller and
            ' sending the same GestError text to the remote listener. In the second case the
            ' caller only sees the False result.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' The Nothing check covers the early exit when the file is missing and any exception
            ' thrown before the reader was created.
            If Not srControlliStream Is Nothing Then
                ' Close already releases the file handle, and calling Dispose afterward has no
                ' further effect, so the pair is harmless.
                srControlliStream.Close()
                srControlliStream.Dispose()
            End If
        End Try
    End Function

#End Region

#End Region

#Region "Funzioni di utilit"

#End Region

#End Region

End Class
