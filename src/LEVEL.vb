''' <summary>
''' Debug output levels passed to CM.DebOut (values of CM.LVL_*).
''' </summary>
Public Enum LEVEL As UInteger
    WARN = CM.LVL_ERR_LOW
    ERR = CM.LVL_ERR
End Enum
