''' <summary>
''' The data class of the entity base: the reads of the bill-of-materials explosion and the
''' warehouse mapping.
''' </summary>
Public Class CLDDBTRDB
    Inherits CLD__BASE
End Class
