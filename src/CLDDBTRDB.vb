''' <summary>
''' The data class of the entity base: the reads of the bill-of-materials explosion and the
''' warehouse mapping.
''' </summary>
Public Class CLDDBTRDB
    Inherits CLD__BASE

    ''' <summary>
    ''' The warehouse that absorbs nMagaz (TABMAGA tb_magass) when bConsMagAss is on; nMagaz itself
    ''' otherwise, or when it has no assimilated warehouse.
    ''' </summary>
    Public Overridable Function ConvMagToMagAss(ByVal strDitta As String, ByVal nMagaz As Integer, ByVal bConsMagAss As Boolean) As Integer
        If Not bConsMagAss Then Return nMagaz
        Dim nMagAss As Integer = NTSCInt(EseguiScalare("SELECT tb_magass FROM TABMAGA WHERE codditt = @ditta AND tb_codmaga = @maga",
                                                       "@ditta", strDitta, "@maga", nMagaz))
        If nMagAss > 0 Then Return nMagAss
        Return nMagaz
    End Function
End Class
