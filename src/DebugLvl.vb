''' <summary>
''' Debug output levels passed to CM.DebOut (values of CM.LVL_*): Enter traces an entry point.
''' </summary>
Public Enum DebugLvl As UInteger
    Enter = CM.LVL_DEBUG
    Err = CM.LVL_ERR
End Enum
