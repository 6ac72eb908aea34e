''' <summary>
''' Five choices valued zero to four in declared order; Stride is the default zero.
''' </summary>
Public Enum DecimateMode
    Stride
    Limit
    GeoDistance
    TimeMatch
    PhotoLink
End Enum
