''' <summary>Net requirements by low-level code, reorder policies, availability reading and assignment.</summary>
Public Class NettoTests

    ''' <summary>Loads the cached master tables as step 2 does (ARTMAGA rows carry the article columns).</summary>
    Private Sub CaricaAnagrafiche(ByVal a As Ambiente)
        a.oEnt.dttArtArti = a.Tab("SELECT * FROM ARTICO")
        a.oEnt.dttArtMaga = a.Tab("SELECT am.*, ar_gesfasi, ar_gescomm, ar_ultfase, ar_codtagl FROM ARTMAGA am " &
                                  "JOIN ARTICO ON ar_codart = am_codart AND ARTICO.codditt = am.codditt")
        a.oEnt.dttTabMaga = a.Tab("SELECT * FROM TABMAGA")
    End Sub

    Private Function Politica(ByVal a As Ambiente, ByVal strCodart As String, ByVal nMaga As Integer, ByVal dEsist As Decimal,
                              ByVal dFabb As Decimal, Optional ByRef dMaxLotto As Decimal = 0) As Decimal
        Dim dQuant, dColli As Decimal
        Assert.True(a.oEnt.ApplicaPolRiordLLC8(strCodart, 0, nMaga, dEsist, dFabb, dFabb, "PZ", "PZ", 0, 0, 0, dQuant, dColli, dMaxLotto, 0, 0))
        Assert.Equal(dQuant, dColli)
        Return dQuant
    End Function

    <Fact>
    Public Sub ApplicaPolRiordLLC8_PoliticheDiRiordino()
        Using a As New Ambiente
            a.Sql("INSERT INTO ARTICO (codditt, ar_codart, ar_unmis, ar_polriord, ar_scomin, ar_scomax, ar_minord, ar_sublotto, ar_maxlotto) VALUES " &
                  "('PROVA', 'G', 'PZ', 'G', 0, 0, 0, 0, 0), ('PROVA', 'F', 'PZ', 'F', 0, 0, 10, 0, 0), ('PROVA', 'FS', 'PZ', 'F', 0, 0, 10, 4, 0), " &
                  "('PROVA', 'O', 'PZ', 'O', 0, 0, 10, 0, 0), ('PROVA', 'M', 'PZ', 'M', 20, 0, 10, 0, 0), ('PROVA', 'N', 'PZ', 'N', 20, 100, 0, 0, 0), " &
                  "('PROVA', 'AM', 'PZ', 'G', 0, 0, 0, 0, 0)")
            a.Sql("INSERT INTO ARTMAGA (codditt, am_codart, am_codmaga, am_fase, am_polriord, am_minord, am_maxlotto) VALUES ('PROVA', 'AM', 1, 0, 'O', 50, 200)")
            a.Sql("INSERT INTO TABMAGA (codditt, tb_codmaga, tb_applotti) VALUES ('PROVA', 1, 'S'), ('PROVA', 2, 'N')")
            CaricaAnagrafiche(a)
            Assert.Equal(70D, Politica(a, "G", 1, 30, 100))        ' pure requirement: the shortfall
            Assert.Equal(0D, Politica(a, "G", 1, 120, 100))        ' covered by stock: nothing
            Assert.Equal(30D, Politica(a, "F", 1, 0, 25))          ' lot: multiples of the minimum
            Assert.Equal(28D, Politica(a, "FS", 1, 0, 25))         ' 20 + the rest in sublots of 4
            Assert.Equal(10D, Politica(a, "O", 1, 0, 7))           ' minimum lot: a floor only
            Assert.Equal(25D, Politica(a, "O", 1, 0, 25))
            Assert.Equal(10D, Politica(a, "M", 1, 30, 15))         ' below the reorder point (15 < 20): 5, raised to the lot
            Assert.Equal(0D, Politica(a, "M", 1, 50, 15))          ' above it: nothing
            Assert.Equal(95D, Politica(a, "N", 1, 50, 45))         ' restore the stock to its maximum: 100 - 5
            Assert.Equal(25D, Politica(a, "F", 2, 0, 25))          ' warehouse without lots: F becomes G
            Dim dMaxLotto As Decimal
            Assert.Equal(50D, Politica(a, "AM", 1, 0, 10, dMaxLotto)) ' ARTMAGA's policy wins over ARTICO's
            Assert.Equal(200D, dMaxLotto)
            Assert.Equal(10D, Politica(a, "AM", 2, 0, 10))         ' no ARTMAGA row for warehouse 2: ARTICO's G
        End Using
    End Sub
End Class
