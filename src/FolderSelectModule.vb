''' <summary>
''' Lets the user pick a folder and returns its path, or an empty string when nothing is chosen.
''' SelectFolder shows the WinForms FolderBrowserDialog. SelectFolderModern creates the Windows API
''' Code Pack folder picker through reflection, so no compile-time reference to that library is
''' needed.
''' </summary>
Public Module FolderSelectModule
    Public Function SelectFolder(msg As String) As String
        Using dlg As New FolderBrowserDialog()
            dlg.Description = msg
            dlg.ShowNewFolderButton = True
            If dlg.ShowDialog() = DialogResult.OK Then
                Return dlg.SelectedPath
            End If
        End Using
        Return ""
    End Function
    Public Function SelectFolderModern(msg As String) As String
        Try
            ' If the type can't be resolved, the result is Nothing; if loading throws instead, the
            ' outer Catch turns that into an empty string.
            Dim tCofd As Type = Type.GetType("Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog, Microsoft.WindowsAPICodePack.Shell")
            If tCofd Is Nothing Then Return ""

            Dim oCofd As Object = Activator.CreateInstance(tCofd)
            If oCofd Is Nothing Then Return ""

            Try
                tCofd.GetProperty("Title").SetValue(oCofd, msg, Nothing)
                tCofd.GetProperty("IsFolderPicker").SetValue(oCofd, True, Nothing)

                Dim oResult As Object = tCofd.GetMethod("ShowDialog", Type.EmptyTypes).Invoke(oCofd, Nothing)
                If oResult Is Nothing Then Return ""

                ' The dialog result is an enum, compared here by its name.
                If oResult.ToString() = "Ok" Then
                    Dim pFileName As Reflection.PropertyInfo = tCofd.GetProperty("FileName")
                    If pFileName IsNot Nothing Then
                        Dim v As Object = pFileName.GetValue(oCofd, Nothing)
                        If v IsNot Nothing Then Return v.ToString()
                    End If
                End If
            Finally
                Dim d As IDisposable = TryCast(oCofd, IDisposable)
                If d IsNot Nothing Then d.Dispose()
            End Try

        Catch
            Return ""
        End Try

        Return ""
    End Function
End Module
