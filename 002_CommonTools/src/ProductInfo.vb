''' <summary>
''' Product variants; NOLICENSE, listed first, is the enum's zero default value.
''' </summary>
Public Enum ProductInfo
    NOLICENSE
    BASIC
    ADVANCED
    URBAIN
    FULL
    HYDRAULIC_ONLY
    VELLARIO
    OBDATRO
End Enum
