''' <summary>
''' Shared view helpers for modules that have no form reference of their own.
''' </summary>
Public Module GpxViewExtension

    ''' <summary>
    ''' The map window of the open main form, or Nothing (no main form yet, or no map window).
    ''' </summary>
    Public ReadOnly Property MapHost As frmMap
        Get
            Dim main As frmMain = Application.OpenForms.OfType(Of frmMain)().FirstOrDefault()
            Return If(main Is Nothing, Nothing, main.mapForm)
        End Get
    End Property

End Module
