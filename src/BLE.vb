Option Compare Text
Imports System
Imports Windows.Storage.Streams

Partial Public Module BLE

End Module
