' Forwards the initialise, finalise and load events to CORE under the "TL" plugin id; initialising
' first creates the error XML.
Option Compare Text

Imports System.Net.NetworkInformation

Partial Module TLManager
#Region "CORE EVENTS"
    Public Sub OnInitialize()

        CreateErrorXml()

        Call CORE.PLUGIN_INITIALIZE("TL")
    End Sub

    Public Sub OnFinalize()

        Call CORE.PLUGIN_FINALIZE("TL")
    End Sub

    Public Sub OnLoadPlugin()

        Call CORE.PLUGIN_LOADPLUGIN("TL")
    End Sub
#End Region

End Module
