' Configuration bit flags, one per hexadecimal digit, so they can be OR-combined and tested
' independently.
Partial Public Module AppConfigManager

    Public Const CFG_GPS_CLIENT As Integer = &H1
    Public Const CFG_GPS_SERVER As Integer = &H10
    Public Const CFG_BLE_HRM As Integer = &H100
    Public Const CFG_BLE_CSC As Integer = &H1000
    Public Const CFG_BLE_CPW As Integer = &H10000

End Module
