' Reports whether a file exists, resolving a relative path against the application's base
' directory; a null, empty or whitespace-only path returns False without touching the disk.
Option Strict On
Option Explicit On

Imports System.IO

Friend Module RuntimeCheckModule
    Public Function CheckRuntimeFile(ByVal filePath As String) As Boolean
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim resolvedPath As String = filePath
        If String.IsNullOrWhiteSpace(filePath) Then Return False
        If Not Path.IsPathRooted(resolvedPath) Then
            resolvedPath = Path.Combine(baseDir, resolvedPath)
        End If
        Return File.Exists(resolvedPath)
    End Function
End Module
