''' <summary>Options, parameter file, options log, saved option sets, code checks, instance ids.</summary>
Public Class OpzioniTests

    ''' <summary>
    ''' With registry rows for program BSDBEMRP, section OPZIONI, each key overrides its default.
    ''' Setting CompattaPOP to -1 turns bCompattaPOP on, turns bTrattaZZAssDisp off, and puts a
    ''' message naming CompattaPOP in strMsgReg. The second, empty environment shows the defaults
    ''' instead: nMaxLiv 50, bTrattaZZAssDisp True and no message.
    ''' </summary>
    <Fact>
    Public Sub LeggiRegistro_LeggeOpzioniDefaultEConflitto()
        Using a As New Ambiente
            a.Sql("INSERT INTO REGISTRO VALUES ('BSDBEMRP', 'OPZIONI', '.', 'maxliv', '7')")
            a.Sql("INSERT INTO REGISTRO VALUES ('BSDBEMRP', 'OPZIONI', '.', 'CompattaPOP', '-1')")
            ' Only the PROVA row of TABANAZ may reach dtUlap, so the 2020 date of company ALTRA
            ' must be ignored.
            a.Sql("INSERT INTO TABANAZ VALUES ('PROVA', '2026-06-30'), ('ALTRA', '2020-01-01')")
            Assert.True(a.oEnt.LeggiRegistro())
            Assert.Equal(7, a.oEnt.nMaxLiv)
            ' No registry row sets nMesiAggAnnul, bTCP or bSoloMrpCommerciale, so the values
            ' asserted for them below are what LeggiRegistro yields when their keys are absent.
            Assert.Equal(3, a.oEnt.nMesiAggAnnul)
            Assert.True(a.oEnt.bCompattaPOP)
            Assert.False(a.oEnt.bTrattaZZAssDisp)
            Assert.Contains("CompattaPOP", a.oEnt.strMsgReg)
            Assert.Equal(#6/30/2026#, a.oEnt.dtUlap)
            Assert.False(a.oEnt.bTCP)
            Assert.True(a.oEnt.bSoloMrpCommerciale)
        End Using
        ' A new Ambiente starts with an empty REGISTRO, so nothing set in the first block carries
        ' over.
        Using a As New Ambiente
            Assert.True(a.oEnt.LeggiRegistro())
            Assert.Equal(50, a.oEnt.nMaxLiv)
            Assert.True(a.oEnt.bTrattaZZAssDisp)
            Assert.Equal("", a.oEnt.strMsgReg)
        End Using
    End Sub

    <Fact>
    Public Sub CaricaControlli_LeggeIlFileDeiParametri()
        Using a As New Ambiente
            ' Each parameter line is "control;value". The token [#DATA ODIERNA] becomes today's
            ' short date, VERO reads as True, cksugtype1 fills index 1 of nckSugType, and the
            ' non-numeric "xx" for edfasliv gives 0.
            a.FileParametri("MRP1.BUB", "xxopzione;3", "xxsqlwhereop;AND ol_codart = 'A'", "eddatelab;[#DATA ODIERNA]",
                            "eddatadisp;31/12/2030", "chkeliminaordlist;1", "optsolocritici;VERO", "cksugtype1;1", "edfasliv;xx")
            a.oApp.Batch = True
            ' In batch mode the parameter file named here is read instead of the default one.
            a.oApp.AvvioProgrammaParametri = "\MRP1.BUB"
            Assert.True(a.oEnt.CaricaControlli())
            Assert.Equal(3, a.oEnt.nOpzione)
            Assert.Equal("AND ol_codart = 'A'", a.oEnt.strSQLWHEREOP)
            Assert.Equal(Date.Now.ToShortDateString(), a.oEnt.strDatelab)
            Assert.Equal("31/12/2030", a.oEnt.strDatadisp)
            Assert.Equal(1, a.oEnt.nchkEliminaOrdlist)
            Assert.True(a.oEnt.boptSoloCritici)
            Assert.Equal(1, a.oEnt.nckSugType(1))
            Assert.Equal(0, a.oEnt.nFasLiv)
            ' a bare file name is looked up in AscDir too
            a.oApp.AvvioProgrammaParametri = "MRP1.BUB"
            ' Passing a.Testi() as the message shows the collected texts if the call fails.
            Assert.True(a.oEnt.CaricaControlli(), a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub CaricaControlli_SenzaParametriLeggeIlFileDiDefault_FileMancante()
        ' With no parameter file named, CaricaControlli looks for BBDBEMRP.BUB. When that file is
        ' missing it returns False and writes "non trovato" both to the messages and to the log
        ' file. Once the file exists, the same call succeeds.
        Using a As New Ambiente
            Assert.False(a.oEnt.CaricaControlli())
            Assert.Contains("BBDBEMRP.BUB' non trovato", a.Testi())
            Assert.Contains("non trovato", File.ReadAllText(a.oEnt.FileLog))
            a.FileParametri("BBDBEMRP.BUB", "xxopzione;2")
            Assert.True(a.oEnt.CaricaControlli())
            Assert.Equal(2, a.oEnt.nOpzione)
        End Using
    End Sub

    <Fact>
    Public Sub ScriviActLog_UnaRigaConLeOpzioni()
        ' ScriviActLog adds exactly one ACTLOG row for company PROVA and program BSDBEMRP, and its
        ' text carries the elaboration date set here.
        Using a As New Ambiente
            a.oEnt.strDatelab = "15/12/2026"
            Assert.True(a.oEnt.ScriviActLog())
            Dim dtt = a.Tab("SELECT * FROM ACTLOG")
            Assert.Single(dtt.Rows)
            Assert.Equal("PROVA", CStr(dtt.Rows(0)!codditt))
            Assert.Equal("BSDBEMRP", CStr(dtt.Rows(0)!al_programma))
            Assert.Contains("Data di elaborazione", CStr(dtt.Rows(0)!al_testo))
            Assert.Contains("15/12/2026", CStr(dtt.Rows(0)!al_testo))
        End Using
    End Sub

    <Fact>
    Public Sub Impostazioni_Salvate()
        Using a As New Ambiente
            ' EsistonoImpostazioni is False while IMPOSTAZIONI is empty.
            Assert.False(a.oEnt.EsistonoImpostazioni())
            a.Sql("INSERT INTO IMPOSTAZIONI VALUES ('BSDBEMRP', 'Settimanale', 'xxopzione', '1'), ('BSDBEMRP', 'Settimanale', 'ckraggop', '1'), ('BSDBEMRP', 'Mensile', 'xxopzione', '2')")
            Dim dtt As DataTable = Nothing
            Assert.True(a.oEnt.CaricaImpostazione(dtt))
            ' The three inserted rows hold two set names, Settimanale and Mensile, and
            ' CaricaImpostazione returns two rows.
            Assert.Equal(2, dtt.Rows.Count)
            Assert.True(a.oEnt.EsistonoImpostazioni())
            Assert.True(a.oEnt.ImpostazioneGiaEsistente("Mensile"))
            Assert.False(a.oEnt.ImpostazioneGiaEsistente("Annuale"))
        End Using
    End Sub

    <Fact>
    Public Sub ControlliCodici()
        Using a As New Ambiente
            ' Season 4 exists only for company ALTRA, so for PROVA code 4 is reported as
            ' inexistent.
            a.Sql("INSERT INTO TABSTAG VALUES ('PROVA', 3, 'Estate'), ('ALTRA', 4, 'Inverno')")
            a.Sql("INSERT INTO TABVARI VALUES ('PROVA', 'COL', 'Colore')")
            a.Sql("INSERT INTO TABVALV VALUES ('PROVA', 'COL', 'R', 'Rosso')")
            ' strDes starts as "x" so each call is seen to overwrite it.
            Dim strDes As String = "x"
            Assert.True(a.oEnt.edCodstag_Validated(3, strDes))
            Assert.Equal("Estate", strDes)
            ' Code 0 is accepted and clears the description; a blank variant code is accepted in
            ' the same way.
            Assert.True(a.oEnt.edCodstag_Validated(0, strDes))
            Assert.Equal("", strDes)
            Assert.False(a.oEnt.edCodstag_Validated(4, strDes))
            Assert.Contains("Codice stagione: '4' inesistente", a.Testi())
            Assert.True(a.oEnt.edCodvar1_Validated("COL", strDes))
            Assert.Equal("Colore", strDes)
            Assert.True(a.oEnt.edCodvar1_Validated("  ", strDes))
            Assert.False(a.oEnt.edCodvar1_Validated("TAG", strDes))
            ' CheckValvari looks the value up under its variant, so 'R' of COL gives Rosso and 'V'
            ' is rejected.
            Assert.True(a.oEnt.CheckValvari("COL", "R", strDes))
            Assert.Equal("Rosso", strDes)
            Assert.False(a.oEnt.CheckValvari("COL", "V", strDes))
            Assert.Contains("Valore variante: 'V' inesistente", a.Testi())
        End Using
    End Sub

    <Fact>
    Public Sub LeggiInstid_IdNuoviAOgniChiamata()
        Using a As New Ambiente
            ' Each call gets a new id: the second lIIOrlist is the first plus 1.
            Assert.True(a.oEnt.LeggiInstid())
            Dim n1 = a.oEnt.lIIOrlist
            Assert.True(a.oEnt.LeggiInstid())
            Assert.Equal(n1 + 1, a.oEnt.lIIOrlist)
            Assert.NotEqual(0, a.oEnt.lIITTstlocs)
        End Using
    End Sub

    <Fact>
    Public Sub IstanziaCondCommerciali()
        Using a As New Ambiente
            ' IsType checks the exact type, not a derived one.
            Assert.IsType(Of SOLNONEXCondCommerciali)(a.oEnt.IstanziaSOLNONEXCondCommerciali())
        End Using
    End Sub
End Class
