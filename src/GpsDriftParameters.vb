''' <summary>
''' Plain holder of defaults with no checks. Each instance starts with these values and callers may
''' overwrite them, so limits such as BoundaryStraightness in [0..1] or a percentile of 0 to 100 are
''' not enforced here.
''' </summary>
Public Class GpsDriftParameters
    ' Temporaly stationary = clamp/stop/idle with a fixed location
    ' MinDurationSec defines minimum temporaly stationary duration
    Public Property MinDurationSec As Integer = 600
    ''' <summary>
    ''' Radius is in meters. With the defaults, a stop must last at least 600 s (10 minutes) within
    ''' 100 m, and MinPathDistanceM is 200 m, twice this radius. For a 50 m median drift radius, the
    ''' inner ring is 52.5 m (factor 1.05) and the outer ring is 55 m (factor 1.1).
    ''' </summary>
    Public Property MaxRadiusM As Double = 100.0
    Public Property KeepMiddlePoints As Integer = 1

    '  NEW: Path-based movement distance 
    Public Property MinPathDistanceM As Double = 200.0

    '  NEW: End-point vs path distance ratio threshold 
    Public Property MaxEndToPathRatio As Double = 0.15

    ' Percentile for drift radius (e.g., 95 = 95% of core points inside)
    Public Property RadiusPercentile As Double = 95.0

    ' Step for searching core region: 0 = every point
    ' else minimum number of seconds between candidate centers in core search
    Public Property CoreSearchStepSec As Double = 15.0

    ' Number of GPS points in moving window for straightness test
    Public Property BoundaryWindowPoints As Integer = 5
    ' Minimal path distance (meters) inside window to consider "moving"
    Public Property BoundaryMinPathM As Double = 10.0
    ' Straightness threshold [0..1]:
    ' straightness = displacement / path length
    Public Property BoundaryStraightness As Double = 0.9
    ' Number of consecutive true windows required before a drift start boundary is accepted.
    Public Property BoundaryStartMovingRunWindows As Integer = 4
    ' Number of consecutive true windows required before a drift end boundary is accepted at the tail.
    Public Property BoundaryEndMovingRunWindows As Integer = 6
    ' Maximum number of points scanned inside the adjacent drift sub-boundary when
    ' searching for a better nearby moving boundary.
    Public Property BoundarySearchPoints As Integer = 20
    ' Number of original-track points after the found end boundary that are tested
    ' against the drift radius and starting points.
    Public Property BoundaryOutsideWindowPoints As Integer = 10
    ' Minimum number of the boundary-outside original-track points required 
    ' to pass straightness checks before sub-boundary candidate is accepted
    Public Property BoundaryOutsideRequiredPoints As Integer = 8
    ' Factor applied to per-cluster median drift radius for the inner boundary ring
    Public Property BoundaryInnerRadiusFactor As Double = 1.05
    ' Factor applied to per-cluster median drift radius for the outer boundary ring
    Public Property BoundaryOuterRadiusFactor As Double = 1.1
    ' Prefer a stronger stop boundary only if it improves the distance across
    ' the weak radius gap by at least this many points.
    Public Property BoundaryPreferRadiusGapPoints As Integer = 7
    ' Move moving-to-stop start boundaries later by this many points, but never
    ' later than the midpoint between the outer-ring start and inner-ring start.
    Public Property BoundaryMovingEndOffsetPoints As Integer = 2
End Class
