''' <summary>Bill-of-materials explosion, primary requirements, purchase and production proposals, unit conversion.</summary>
Public Class EsplosioneTests

    <Fact>
    Public Sub ConvQuantUM_FattoreDellArticolo_SenzaFattoreErrore()
        Using a As New Ambiente
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_unmis2, ar_conver, ar_confez2) VALUES ('PROVA', 'V', 'PZ', 'CF', 12, 'SC')")
            Dim dQta As Decimal
            Dim strErr As String = ""
            Assert.True(a.oMenu.ConvQuantUM("PROVA", "V", "PZ", 30, 0, 0, 0, "CF", dQta, strErr))
            Assert.Equal(2.5D, dQta)
            Assert.False(a.oMenu.ConvQuantUM("PROVA", "V", "PZ", 30, 0, 0, 0, "SC", dQta, strErr))
            Assert.Contains("manca il fattore di conversione da 'PZ' a 'SC'", strErr)
        End Using
    End Sub
End Class
