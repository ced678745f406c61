''' <summary>
''' How the selling prices of a category are worked out. The calculation whose Name matches a
''' row's category code is used; the one with an empty Name serves every other code.
''' </summary>
Public Class SellingPriceCalculation

    ''' <summary>
    ''' The price a selling price is calculated on.
    ''' </summary>
    Public Enum enumSyriRioPrice
        NULL
        EndUserListPrice
        StdCost
        CostAtSupplier
        LandedRRP
    End Enum

    Public Property Name As String = ""
    Public Property Freight As Decimal
    Public Property StdCostMarkupAmount As Decimal
    Public Property StdCostMarkupPerc As Decimal

    Public Property SP1CalculatedOn As enumSyriRioPrice
    Public Property SellingPrice1MarkupPerc As Decimal
    Public Property SellingPrice1MarkupAmount As Decimal
    Public Property SellingPrice1AddFreight As Boolean
    Public Property SellingPrice1UpdateOnlyOnInsert As Boolean

    Public Property SP2CalculatedOn As enumSyriRioPrice
    Public Property SellingPrice2MarkupPerc As Decimal
    Public Property SellingPrice2MarkupAmount As Decimal
    Public Property SellingPrice2AddFreight As Boolean
    Public Property SellingPrice2UpdateOnlyOnInsert As Boolean

    Public Property SP3CalculatedOn As enumSyriRioPrice
    Public Property SellingPrice3MarkupPerc As Decimal
    Public Property SellingPrice3MarkupAmount As Decimal
    Public Property SellingPrice3AddFreight As Boolean
    Public Property SellingPrice3UpdateOnlyOnInsert As Boolean

    Public Property SP4CalculatedOn As enumSyriRioPrice
    Public Property SellingPrice4MarkupPerc As Decimal
    Public Property SellingPrice4MarkupAmount As Decimal
    Public Property SellingPrice4AddFreight As Boolean
    Public Property SellingPrice4UpdateOnlyOnInsert As Boolean

End Class
