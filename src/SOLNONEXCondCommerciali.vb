''' <summary>
''' The commercial conditions of a purchase: the request (Input) and the price and discounts
''' found (OutputPrezzo, OutputSconti).
''' </summary>
Public Class SOLNONEXCondCommerciali
End Class
