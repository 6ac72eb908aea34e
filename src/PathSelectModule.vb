' Wraps the standard file and folder dialogs behind one mode switch and can write the chosen path
' into a TextBox. SelectPath dispatches on the mode to a private dialog routine; the TextBox
' helpers call it and change the box only when a path was accepted, the Ex variant starting from
' the folder of the box's current text.
Imports System.Windows.Forms
Imports System
Imports System.IO


Public Module PathSelectModule

    ' -------------------- Path Mode --------------------
    Public Const PATH_MODE_FILE As Integer = 0
    ''' <summary>
    ''' These two values are the only modes SelectPath accepts; any other returns False with an
    ''' empty path.
    ''' </summary>
    Public Const PATH_MODE_FOLDER As Integer = 1

    ' -------------------- Dialog Type (SelectPath mode) --------------------
    Public Enum E_DIALOG_TYPE As Integer
        OPEN_FILE = PATH_MODE_FILE
    End Enum


    ' Path entry and selection common routine
    Public Function SelectPath(mode As Integer, ByRef selectedPath As String, initialDirectory As String, Optional title As String = "", Optional filter As String = "All Files (*.*)|*.*") As Boolean
        ' Cleared first, so cancel or an unknown mode leaves selectedPath as "".
        selectedPath = ""
        Select Case mode
            Case PATH_MODE_FILE
                Return SelectFilePath(selectedPath, initialDirectory, title, filter)
            Case PATH_MODE_FOLDER
                Return SelectFolderPath(selectedPath, initialDirectory, title)
            Case Else
                Return False
        End Select
    End Function

    ' Path Selet (TextBox ext)
    Public Function SetPathToTextBoxEx(txt As TextBox, mode As Integer, Optional title As String = "", Optional filter As String = "All Files (*.*)|*.*") As Boolean
        Dim initialDirectory As String = ""
        If Not String.IsNullOrWhiteSpace(txt.Text) Then
            ' GetDirectoryName drops the last segment: "C:\data\a.jpg" gives "C:\data", and a
            ' folder path "C:\data\photos" also gives its parent "C:\data".
            initialDirectory = Path.GetDirectoryName(txt.Text)
        End If
        Return SetPathToTextBox(txt, mode, initialDirectory, title, filter)
    End Function

    ' Path Selet (TextBox) + Initial Select Dir
    Public Function SetPathToTextBox(txt As TextBox, mode As Integer, initialDirectory As String, Optional title As String = "", Optional filter As String = "All Files (*.*)|*.*") As Boolean
        Dim selectedPath As String = ""
        If txt Is Nothing Then
            Return False
        End If
        If Not SelectPath(mode, selectedPath, initialDirectory, title, filter) Then
            Return False
        End If
        ' Reached only on OK, so a cancelled dialog leaves the box unchanged.
        txt.Text = selectedPath
        Return True
    End Function

    ' Path Selet (File)
    Private Function SelectFilePath(ByRef selectedPath As String, initialDirectory As String, title As String, ByVal filter As String) As Boolean
        Using dlg As New OpenFileDialog()
            If title <> "" Then
                dlg.Title = title
            End If
            dlg.Filter = filter
            dlg.CheckFileExists = True
            dlg.CheckPathExists = True
            ' RestoreDirectory puts the process current directory back after the dialog closes.
            dlg.RestoreDirectory = True
            dlg.Multiselect = False

            ' A start folder that does not exist is ignored and the dialog opens at its default
            ' location.
            If initialDirectory <> "" AndAlso Directory.Exists(initialDirectory) Then
                dlg.InitialDirectory = initialDirectory
            End If

            If dlg.ShowDialog() <> DialogResult.OK Then
                Return False
            End If
            selectedPath = dlg.FileName
            Return True
        End Using
    End Function

    ' Path Selet (Folder)
    Private Function SelectFolderPath(ByRef selectedPath As String, initialDirectory As String, title As String) As Boolean
        Using dlg As New FolderBrowserDialog()
            If title <> "" Then
                dlg.Description = title
            End If

            ' Preselects this folder in the tree; nonexistent paths are skipped the same way as
            ' for files.
            If initialDirectory <> "" AndAlso Directory.Exists(initialDirectory) Then
                dlg.SelectedPath = initialDirectory
            End If

            If dlg.ShowDialog() <> DialogResult.OK Then
                Return False
            End If
            selectedPath = dlg.SelectedPath
            Return True
        End Using
    End Function

End Module
