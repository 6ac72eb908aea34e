''' <summary>
''' Path dialog used for each kind of file, passed as the mode of PathSelectModule.SelectPath.
''' </summary>
Public Enum E_FOLDER_DIALOG_KIND As Integer
    ''' <summary>Colour rule JSON: a file dialog.</summary>
    COLORRULE = PathSelectModule.PATH_MODE_FILE
End Enum
