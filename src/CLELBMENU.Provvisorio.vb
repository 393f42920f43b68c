''' <summary>
''' Temporary stand-in for CLELBMENU.ConvQuantUM, which issue 6 writes: it lets CLEDBEMRP.14.vb
''' compile before that lands and is deleted when main is merged. Same unit: the quantity as is.
''' </summary>
Partial Public Class CLELBMENU
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUMP As String, ByVal dQtaUMP As Decimal,
                                            ByVal dMis1 As Decimal, ByVal dMis2 As Decimal, ByVal dMis3 As Decimal, ByVal strUnmis As String,
                                            ByRef dQtaOut As Decimal, ByRef strErr As String, Optional ByVal nDec As Integer = 3,
                                            Optional ByVal s1 As String = ".", Optional ByVal s2 As String = ".", Optional ByVal d1 As Decimal = -1,
                                            Optional ByVal s3 As String = ".", Optional ByVal d2 As Decimal = -1, Optional ByVal s4 As String = ".",
                                            Optional ByVal s5 As String = ".") As Boolean
        dQtaOut = dQtaUMP
        If strUnmis = strUMP OrElse strUnmis.Trim = "" Then Return True
        strErr = "Articolo " & strCodart & ": conversione da " & strUMP & " a " & strUnmis & " non disponibile."
        Return False
    End Function
End Class
