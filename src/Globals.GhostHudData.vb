' Holds the per-row HUD record that BuildGhostHudData fills: base fields for every row, and ghost
' fields and differences only when the ghost point is valid. Differences are base minus ghost, and
' remaining values run to each track's goal.
Partial Public Module Globals

    Public Structure T_GHOST_HUD_DATA
        Public GhostName As String
        Public IsValid As Boolean
        Public IsExact As Boolean

        Public TimeBase As Date
        Public TimeGhost As Date

        Public LatitudeBase As Double
        Public LatitudeGhost As Double

        Public LongitudeBase As Double
        Public LongitudeGhost As Double

        Public ElevationBase As Double
        Public ElevationGhost As Double

        Public SpeedBase As Double
        Public SpeedGhost As Double

        Public DistanceBase As Double
        Public DistanceGhost As Double

        Public HeadBase As String
        Public HeadGhost As String

        Public DistanceDiff As Double
        Public SpeedDiff As Double
        Public ElevationDiff As Double
        Public PositionDiffMeters As Double

        Public RemainDistanceBase As Double
        Public RemainDistanceGhost As Double

        Public RemainTimeBaseSeconds As Double
        Public RemainTimeGhostSeconds As Double

        ''' <summary>
        ''' TimeGapSeconds is the ghost's remaining time minus the base's; TimeDiffSeconds is the
        ''' equal-distance gap copied from the ghost point.
        ''' </summary>
        Public TimeGapSeconds As Double
        Public TimeDiffSeconds As Double

        Public SourceIndexA As Integer
        Public SourceIndexB As Integer
    End Structure
End Module
