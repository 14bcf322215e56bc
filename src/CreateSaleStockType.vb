''' <summary>
''' Enumerates three choices, numbered from zero, for creating sale stock.
''' </summary>
Public Enum CreateSaleStockType
    FromNormalDocument = 0
    FromSaleDocument
    NotCreate
End Enum
