Namespace Common5
''' <summary>The currency whose coin image is shown for adverts (see CurrencyImageConverter).</summary>
Public Enum CurrencyEnum
    None = 0
    Dollar = 1
    Pounds = 2
End Enum
End Namespace
