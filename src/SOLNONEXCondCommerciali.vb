''' <summary>
''' The commercial conditions of a purchase: the request (Input) and the price and discounts
''' found (OutputPrezzo, OutputSconti). CLELBMENU.CercaCondCommerciali fills the outputs of what
''' bCalcolaPrezzo / bCalcolaSconti ask for.
''' </summary>
Public Class SOLNONEXCondCommerciali
    Public bCalcolaPrezzo As Boolean
    Public bCalcolaSconti As Boolean
    Public Input As New DatiInput
    Public OutputPrezzo As New DatiPrezzo
    Public OutputSconti As New DatiSconti

    ''' <summary>The request: article, supplier, price list, unit, date, quantity, currency, discount classes.</summary>
    Public Class DatiInput
        Public strDitta As String = ""
        Public strCodart As String = ""
        Public nCodlavo As Integer
        Public lConto As Integer
        Public nListino As Integer
        Public strUnmis As String = ""
        Public strUmp As String = ""
        Public nFase As Integer
        Public strTipoval As String = ""
        Public bConspromo As Boolean
        Public dtDatdoc As Date
        Public nCodvalu As Integer
        Public dColli As Decimal
        Public dQuant As Decimal
        ''' <summary>True: the price is given per the line's unit (strUnmis) and quantity dColli.</summary>
        Public bPrezziPerUnmis As Boolean
        Public bConsideraPrezziUnmis As Boolean
        ''' <summary>Discount class of the supplier (an_clascon) and of the article (ar_clascon).</summary>
        Public nClscan As Integer
        Public nClscar As Integer
        ''' <summary>"S": the price is net, no discounts apply.</summary>
        Public strPrzNet As String = ""
    End Class

    Public Class DatiPrezzo
        Public dPrezzo As Decimal
        Public dPrelist As Decimal
        Public nCodpromo As Integer
        Public strPrzNet As String = "N"
    End Class

    Public Class DatiSconti
        Public dSconto1 As Decimal
        Public dSconto2 As Decimal
        Public dSconto3 As Decimal
        Public dSconto4 As Decimal
        Public dSconto5 As Decimal
        Public dSconto6 As Decimal
        Public nPromo As Integer
    End Class

    ''' <summary>Clears the request, the results and both flags, before the object is reused.</summary>
    Public Sub SvuotaDati()
        bCalcolaPrezzo = False
        bCalcolaSconti = False
        Input = New DatiInput
        OutputPrezzo = New DatiPrezzo
        OutputSconti = New DatiSconti
    End Sub
End Class
