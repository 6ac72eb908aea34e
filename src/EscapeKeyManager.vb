' Latches the Escape key so that EscapePressed fires once per press: the down notification raises
' it only on the change from up, and the up notification re-arms it. PollEscapeKey reads the live
' key state and feeds those same two methods, so it must be called repeatedly.
Imports System.Runtime.InteropServices

Public Module EscapeKeyManager

    Private Const VK_ESCAPE As Integer = &H1B

    <DllImport("user32.dll", EntryPoint:="GetAsyncKeyState")>
    Private Function GetAsyncKeyState(vKey As Integer) As Short
    End Function

    ' Stato
    Private escapeKeyDown As Boolean = False

    ' Evento pubblico
    Public Event EscapePressed(sender As Object, e As EventArgs)

    '------------------------------------------------------
    ' API PUBBLICA UNIFICATA
    '------------------------------------------------------
    Public Sub NotifyEscapeKeyDown()
        If Not escapeKeyDown Then
            escapeKeyDown = True
            RaiseEvent EscapePressed(Nothing, EventArgs.Empty)
        End If
    End Sub

    Public Sub NotifyEscapeKeyUp()
        escapeKeyDown = False
    End Sub

    Public Sub PollEscapeKey()
        ' Bit &H8000 is set while the key is physically held down.
        If (GetAsyncKeyState(VK_ESCAPE) And &H8000) <> 0 Then
            NotifyEscapeKeyDown()
        Else
            NotifyEscapeKeyUp()
        End If
    End Sub

End Module
