Public Module UrlImportModule
    ''' <summary>
    ''' Core logic for URL import.
    ''' Analyzes the URL and registers a pin.
    ''' </summary>
    Async Function UrlImportCore(mapForm As frmMap, lvw As ListView, sourceUrl As String) As Task(Of Boolean)

        ' /Parse URL
        Dim result As UrlParseResult = MapLocationParser.ParseGoogleMapsUrl(sourceUrl)

        ' /Register pin (unified for map mode 0 and 1)
        Return Await RegisterMapLocation(mapForm, lvw, result)
    End Function

    ''' <summary>
    ''' Core logic for Plus Code import.
    ''' - 0: Details mode (GMap) — not supported
    ''' - 1: Offline mode (MapPoint)
    ''' Parse is handled by MapLocationParser.vb.
    ''' </summary>
    Async Function PlusCodeImportCore(mapForm As frmMap, lvw As ListView, sourceCode As String) As Task(Of Boolean)

        ' /Offline mode only
        If mapForm.MAP_MODE <> MAP_MODE_EDIT Then Return False

        ' Reached only in map mode 1. Other modes return False above without showing any error.
        Dim result As UrlParseResult = MapLocationParser.ParsePlusCode(sourceCode)

        Return Await RegisterMapLocation(mapForm, lvw, result)
    End Function

    ''' <summary>
    ''' Unified function to register an import pin on the map and ListView.
    ''' Used by both Google Maps URL import and Plus Code import.
    ''' ・AddPinOnMap handles in-memory list insertion and marker addition.
    ''' ・ListView row addition is handled by the caller.
    ''' Returns True on success.
    ''' </summary>
    Private Async Function RegisterMapLocation(mapForm As frmMap, lvw As ListView, result As UrlParseResult) As Task(Of Boolean)

        ' /URL or Plus Code parse error
        If result.Ok = False Then
            ' A parse failure shows result.Error and returns before any pin is added, so the map
            ' and list stay unchanged.
            CM.ErrMsg(result.Error, "")
            Return False
        End If

        Dim ptTarget As New GMap.NET.PointLatLng(result.Latitude, result.Longitude)

        ' /Register pin (in-memory list and map marker)
        Dim newIndex As Integer = Await mapForm.AddPinOnMap(lvw, ptTarget, True, Nothing, False)
        ' A negative index means no row was added, so nothing below may index the ListView.
        If newIndex < 0 Then
            CM.ErrMsg("Failed to add pin on map.", "")
            Return False
        End If

        ' /Reflect label in ListView
        Dim ldat As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(newIndex).Tag, frmMain.T_GPX_LISTITEM)
        ' The name goes into both the Tag data and subitem 15 so search and display agree. If the
        ' Tag is another type, only the cell changes.
        If ldat IsNot Nothing Then ldat.Label = result.Name
        lvw.Items(newIndex).SubItems(LVW_LABL).Text = result.Name

        Return True
    End Function

End Module

''' <summary>
''' Return value of URL/Plus Code parse.
''' </summary>
Public Class UrlParseResult
    ''' <summary>
    ''' Name and Error start as "", so readers never see Nothing unless it is set explicitly.
    ''' </summary>
    Public Property Name As String = ""
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Ok As Boolean
    Public Property [Error] As String = ""

End Class
