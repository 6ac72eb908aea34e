Imports System.Xml.Linq
Imports GMap.NET
Imports System.Globalization

'=== [Model] GpxPoint : 1 point = 1 data class =====
Public Class GpxPoint
    Public Property No As Integer = 0

    Public Property Time As DateTime = DateTime.MinValue
    Public Property Latitude As Double = 0.0
    Public Property Longitude As Double = 0.0
    Public Property Elevation As Double = 0.0
    Public Property Speed As Double = 0.0
    Public Property Distance As Double = 0.0
    Public Property Gap As Double = 0.0
    Public Property Slope As Double = 0.0
    Public Property Heading As String = ""          '16wind
    ''' <summary>
    ''' NaN here and on Cadence, Power and AirTemp lets an absent value be told apart from a
    ''' measured zero.
    ''' </summary>
    Public Property HeadingDeg As Double = Double.NaN '0-360[deg]
    '/*** for GarminPowerExtension ***
    Public Property HR As Integer = 0
    Public Property Cadence As Double = Double.NaN
    Public Property Power As Double = Double.NaN
    Public Property AirTemp As Double = Double.NaN

    Public Property Label As String = ""
    Public Property Description As String = ""

    Public Property IsDecimated As Boolean = False

    ' Store the raw time string for robustness and high-precision recovery in the future.
    Public Property TimeRaw As String = ""

    ' Extensions can accommodate unknown information without disrupting the model structure.
    Public Property Extensions As New Dictionary(Of String, String)()

    ' Track/Segment/Point Index (For Round Trip; Use Index Primarily, UID Secondary)
    Public Property TrackIndex As Integer = -1
    Public Property SegmentIndex As Integer = -1
    Public Property PointIndex As Integer = -1
    Public Property Uid As String = ""

    '  UTC
    Public Sub EnsureUtcFromRaw()
        If String.IsNullOrWhiteSpace(TimeRaw) Then Return
        Dim dto As DateTimeOffset
        If DateTimeOffset.TryParse(
               TimeRaw, Globalization.CultureInfo.InvariantCulture,
               Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal,
               dto) Then
            ' Marks the result as Utc so later comparisons and formatting do not treat it as
            ' local time.
            Me.Time = DateTime.SpecifyKind(dto.UtcDateTime, DateTimeKind.Utc)
        End If
    End Sub

    ' Converting to a GMap helper (not intended for use in the model itself)
    Public Function ToPointLatLng() As PointLatLng
        Return New PointLatLng(Latitude, Longitude)
    End Function

    ' **** Minimal conversion with existing structures → avoid having to write all the code at once ***
    Public Shared Function FromDomain(g As frmMain.T_GPX_LISTITEM, no As Integer) As GpxPoint
        ' The index fields are set to -1 because this item carries no track, segment or point
        ' position. Each point gets its own Extensions dictionary, so edits to one never show
        ' up in another.
        Return New GpxPoint With {
            .No = no,
            .Time = g.TimeUtc,
            .Latitude = g.Latitude, .Longitude = g.Longitude, .Elevation = g.Elevation,
            .Speed = g.Speed, .Distance = g.Distance, .Gap = g.Gap, .Slope = g.Slope,
            .Heading = g.Heading, .HeadingDeg = g.HeadingDeg,
            .HR = g.HR, .Cadence = g.Cadence, .Power = g.Power, .AirTemp = g.AirTemp,
            .Label = g.Label, .Description = g.Description,
            .IsDecimated = False, .TimeRaw = "",    ' Undefined temporarily (can be set once I/O is implemented).
            .Extensions = New Dictionary(Of String, String)(),  ' Prepare an empty dictionary.
            .TrackIndex = -1, .SegmentIndex = -1, .PointIndex = -1
        }
    End Function

    ''' <summary>
    ''' No, TimeRaw, Extensions, IsDecimated and the index fields are not carried over. A round
    ''' trip through FromDomain therefore resets them.
    ''' </summary>
    Public Function ToDomain() As frmMain.T_GPX_LISTITEM
        Return New frmMain.T_GPX_LISTITEM With {
            .TimeUtc = Me.Time,
            .Latitude = Me.Latitude, .Longitude = Me.Longitude, .Elevation = Me.Elevation,
            .Speed = Me.Speed, .Distance = Me.Distance, .Gap = Me.Gap, .Slope = Me.Slope,
            .Heading = Me.Heading, .HeadingDeg = Me.HeadingDeg,
            .HR = Me.HR, .Cadence = Me.Cadence, .Power = Me.Power, .AirTemp = Me.AirTemp,
            .Label = Me.Label, .Description = Me.Description
        }
    End Function
End Class

' ==== Decimation policy unified type =========================
''' <summary>
''' Decimation policy: mode and its value
''' </summary>
Public Class DecimatePolicy
    ''' <summary>
    ''' Value is read by Stride as a step, by Limit as a point count and by GeoDistance as
    ''' meters, and values below 1 count as 1. TimeMatch and PhotoLink ignore it.
    ''' </summary>
    Public Sub New(mode As DecimateMode, value As Integer)
        Me.Mode = mode
        Me.Value = value
    End Sub
    Public Property Mode As DecimateMode
    Public Property Value As Integer
End Class
