''' <summary>The script engine handed to Init; the batch run has none.</summary>
Public Class INT__SCRIPT
End Class
