' Holds a price list name with a from and to price, and clPricelistTracking collects these
' entries.
Option Explicit On

Public Class clPLTrack

    Public Pricelist As String
    Public PriceFrom As Decimal
    Public PriceTo As Decimal

End Class
