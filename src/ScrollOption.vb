''' <summary>
''' Wraps an enum naming five scroll choices, numbered 0 to 4.
''' </summary>
Public Class ScrollOption
    Public Enum ScrollOptionEnum
        ScrollExpProduct = 0
        ScrollSaleOutstanding = 1
        ScrollPurchaseOutstanding = 2
        ScrollShortListProducts = 3
        ScrollImportantDate = 4
    End Enum
End Class
