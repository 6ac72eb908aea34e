''' <summary>
''' Hands a non-blank URL to the shell, so the system's default handler opens it.
''' </summary>
Public Module ExternalBrowserModule

    Public Sub OpenInDefaultBrowser(url As String)
        If String.IsNullOrWhiteSpace(url) Then Return

        Dim psi As New ProcessStartInfo(url)
        psi.UseShellExecute = True
        Process.Start(psi)
    End Sub

End Module
