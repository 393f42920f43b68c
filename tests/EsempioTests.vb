''' <summary>The whole run (Elabora) from the start, on the README's example data.</summary>
Public Class EsempioTests

    Private Shared Function Esempio() As Ambiente
        ' Company DEMO is loaded from esempio.sql, and MRP1.BUB is copied into the environment's
        ' directory, the file that AvvioProgrammaParametri names.
        Dim a As New Ambiente("DEMO")
        a.Sql(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "esempio.sql")))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "MRP1.BUB"), Path.Combine(a.strDir, "MRP1.BUB"))
        a.oApp.Batch = True
        a.oApp.AvvioProgrammaParametri = "\MRP1.BUB"
        Return a
    End Function

    ''' <summary>The start on the example; returns its exit code and what it printed.</summary>
    Private Shared Function Avvia(a As Ambiente, ByRef strOutput As String) As Integer
        ' Console output is captured in a StringWriter. The Finally block restores the previous
        ' writer and fills strOutput even when Esegui throws.
        Dim sw As New StringWriter
        Dim oOut = Console.Out
        Console.SetOut(sw)
        Try
            Return BSDBEMRP.Esegui(a.oApp)
        Finally
            Console.SetOut(oOut)
            strOutput = sw.ToString
        End Try
    End Function

    Private Shared Function Proposte(a As Ambiente) As String
        ' Each ORDLIST row becomes one "kind:article:quantity:price" token in ol_progr order, so
        ' the string also checks the order of the rows.
        Return String.Join(" ", a.Tab("SELECT ol_tipork || ':' || ol_codart || ':' || ol_quant || ':' || ol_prezzo FROM ORDLIST ORDER BY ol_progr").
                           Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Function

    <Fact>
    Public Sub Avvio_EsempioCommerciale_EtichetteProposteSuggerimento()
        Using a = Esempio()
            Dim strOut As String = ""
            Assert.Equal(0, Avvia(a, strOut))
            ' Steps 6 and 12 of 12 are not checked.
            For Each n In {1, 2, 3, 4, 5, 7, 8, 9, 10, 11}
                Assert.Contains("Passo " & n & " di 12", strOut)
            Next
            ' Without the production module (no licence here) the run is commercial: the table is bought.
            Assert.Equal("O:TAVOLO:3:0 O:TAVOLO:3:0", Proposte(a))
            Assert.Contains("Proposte d'ordine scritte: 2", strOut)
            ' VERNICE is expected as a single ZZSUGGAZ suggestion of kind CO for 20.
            Assert.Equal("CO:VERNICE:20", CStr(a.Tab("SELECT tts_tiposug || ':' || tts_codart || ':' || tts_quant FROM ZZSUGGAZ").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Elabora_ConModuloProduzione_ProposteDiProduzioneEAcquisto()
        Using a = Esempio()
            Assert.True(a.oEnt.LeggiRegistro())
            ' The flag is set after LeggiRegistro, so the run uses False whatever that call left
            ' in it.
            a.oEnt.bSoloMrpCommerciale = False
            Assert.True(a.oEnt.Elabora(False), a.Testi())
            ' Each H proposal is followed by its Y rows and then by the purchases, and the whole
            ' pattern appears twice, as O:TAVOLO does in the commercial run.
            Assert.Equal("H:TAVOLO:3:0 Y:PIANO:3:0 Y:GAMBA:12:0 H:TAVOLO:3:0 Y:PIANO:3:0 Y:GAMBA:12:0 O:GAMBA:10:4.2 O:GAMBA:10:4.2 " &
                         "H:PIANO:3:0 Y:LEGNO:6:0 H:PIANO:3:0 Y:LEGNO:6:0 O:LEGNO:6:12.5 O:LEGNO:6:12.5", Proposte(a))
            ' The count of attribute rows equals the number of TAVOLO proposals, which is 2.
            Assert.Equal(2, a.Tab("SELECT * FROM ORDLISTATT WHERE za_progr IN (SELECT ol_progr FROM ORDLIST WHERE ol_codart = 'TAVOLO')").Rows.Count)
            Assert.Equal("CO", CStr(a.Tab("SELECT tts_tiposug FROM ZZSUGGAZ WHERE tts_codart = 'VERNICE'").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Avvio_SecondaElaborazione_CancellaLeProposteGenerate()
        Using a = Esempio()
            Dim strOut As String = ""
            Assert.Equal(0, Avvia(a, strOut))
            ' A second start is expected to give the same two proposals, not four, so the
            ' proposals written by the first start are removed.
            Assert.Equal(0, Avvia(a, strOut))
            Assert.Equal("O:TAVOLO:3:0 O:TAVOLO:3:0", Proposte(a))
        End Using
    End Sub

    <Fact>
    Public Sub Avvio_FileMancanteONessunaDomanda_EsceUno()
        Using a = Esempio()
            Dim strOut As String = ""
            a.oApp.AvvioProgrammaParametri = "\MRP9.BUB"
            Assert.Equal(1, Avvia(a, strOut))
            Assert.Contains("MRP9.BUB' non trovato", strOut)
            ' The parameter is restored, so the second exit code 1 comes only from the deleted
            ' customer rows.
            a.oApp.AvvioProgrammaParametri = "\MRP1.BUB"
            a.Sql("DELETE FROM ORDRIG WHERE or_tipork = 'R'")
            Assert.Equal(1, Avvia(a, strOut))
            Assert.Contains("Nessuna domanda indipendente da elaborare", strOut)
        End Using
    End Sub

    <Fact>
    Public Sub Avvio_ConAlert_RigaDiAvvisoEOpzioniNelLog()
        Using a = Esempio()
            ' This REGISTRO row turns on the alert option, and the test expects an ALERT row for
            ' DEMO.
            a.Sql("INSERT INTO REGISTRO VALUES ('BSDBEMRP', 'OPZIONI', '.', 'Abilita_Alert', '-1')")
            Dim strOut As String = ""
            Assert.Equal(0, Avvia(a, strOut))
            Dim r As DataRow = a.Tab("SELECT * FROM ALERT").Rows(0)
            Assert.Equal("DEMO", CStr(r!codditt))
            Assert.Contains("2 proposte d'ordine generate", CStr(r!alr_messaggio))
            Assert.Contains("Data di elaborazione", CStr(a.Tab("SELECT al_testo FROM ACTLOG WHERE codditt = 'DEMO'").Rows(0)(0)))
        End Using
    End Sub
End Class
