'=== [GpxProcessed Layer] : All access queued and routed through here =========================
' - Only returns PointCount / FlagsVersion / GetVisibleView (VisibleView returned by reference, global)
' - May call the decimation engine. Guaranteed entry point for Rendering/Export processes.
Public Module GpxProcessed

    '=== Bits (Candidates for export in the future. Frozen for now) ======
    Public Const VISIBLE As UInteger = 1UI << 0   '1
    Public Const STICKY As UInteger = 1UI << 1    '2
    ''' <summary>
    ''' A point is shown when any bit of the active mask is set. STICKY, START and END therefore
    ''' keep a point on screen after decimation has cleared VISIBLE.
    ''' </summary>
    Public Const START As UInteger = 1UI << 12    '4096
    Public Const [END] As UInteger = 1UI << 13    '8192

    '=== ViewMask candidate =============================
    Public Const DISPLAY_MASK_DEFAULT As UInteger = VISIBLE Or STICKY Or START Or [END]
    ''' <summary>
    ''' STICKY and END are left out, so in photo mode pinned points and end anchors appear only
    ''' if they are also VISIBLE or START.
    ''' </summary>
    Public Const DISPLAY_MASK_PHOTO As UInteger = VISIBLE Or START       ' The photo point is only determined display

    ' Source (reference only; write is also permitted here only)
    '  - Coordinate arrays of [nP] for the Geo condition
    '  - DateTime[] for time band judgment (UTC)
    '  - bool[] Whether the photo link is present (HasLink)
    Private _geoLat As Double() = Nothing
    Private _geoLng As Double() = Nothing
    Private _timeSrc As DateTime() = Nothing
    Private _hasPhotoLink As Boolean() = Nothing

    ' core
    ' [nP] flags → Version → VisibleView and will be modified orthogonally (to multiple processes such as rendering and decimation).
    Private _flags As UInteger() = Array.Empty(Of UInteger)()
    ''' <summary>
    ''' Bumped on every change to flags or mask, so a cached VisibleView whose Version differs
    ''' is out of date.
    ''' </summary>
    Private _version As Long = 0
    Private _viewMask As UInteger = DISPLAY_MASK_DEFAULT

    Private _patHour As String = "**"  ' "**" matches any value
    Private _patMin As String = "**"
    Private _patSec As String = "**"
    ''' <summary>
    ''' While this stays null, every millisecond value matches.
    ''' </summary>
    Private _patMs As String = Nothing                              ' Millisecond string (unspecified state when null)

    Public ReadOnly Property PointCount As Integer
        Get
            ' Returns 0 until EnsureInitialized has sized the array.
            Return If(_flags Is Nothing, 0, _flags.Length)
        End Get
    End Property

    ''' <summary> Version for cache key (same as VisibleView.Version) </summary>
    Public ReadOnly Property FlagsVersion As Long
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property CurrentViewMask As UInteger
        Get
            Return _viewMask
        End Get
    End Property

    ''' <summary> Linking Initial Setup (no display change) </summary>
    ''' <param name="pointCount">Input nP</param>
    Public Sub EnsureInitialized(pointCount As Integer)
        ' The array is only reallocated when the size changes, and a negative count yields an
        ' empty array. Every flag is then overwritten with VISIBLE alone, which drops STICKY,
        ' START and END.
        If _flags Is Nothing OrElse _flags.Length <> pointCount Then
            ReDim _flags(0 To Math.Max(0, pointCount) - 1)
        End If
        For i As Integer = 0 To _flags.Length - 1
            _flags(i) = VISIBLE
        Next
        _viewMask = DISPLAY_MASK_DEFAULT
        BumpVersion()
    End Sub

    ''' <summary> To re-build all Visible（no resemble） </summary>
    Public Sub ResetVisible(Optional resetViewMask As Boolean = True)
        RequireInitialized()
        For i As Integer = 0 To _flags.Length - 1
            ' VISIBLE is ORed in, so STICKY, START and END survive, unlike EnsureInitialized.
            _flags(i) = _flags(i) Or VISIBLE
        Next
        If resetViewMask Then _viewMask = DISPLAY_MASK_DEFAULT
        BumpVersion()
    End Sub

    ''' <summary>Public read-only view（Pass by reference, no allocation）</summary>
    Public Function GetVisibleView(Optional displayMask As UInteger = 0UI) As VisibleView
        RequireInitialized()
        ' 0 stands for "use the current mask", so a caller cannot ask for an empty mask.
        Dim v = If(displayMask = 0UI, _viewMask, displayMask)

        ' The view shares _flags. Later writes show through an existing view while its Version
        ' keeps the old number.
        Return New VisibleView(_flags, v, _version)
    End Function

    '========================================================
    ' Source (referencing) setup

    Public Sub SetGeoSource(lat As Double(), lng As Double())
        ' Stored by reference and indexed by point index, so each array is expected to hold
        ' PointCount entries.
        _geoLat = lat : _geoLng = lng
    End Sub
    Public Sub SetTimeSource(times As DateTime())
        _timeSrc = times
    End Sub

    ''' <summary>
    ''' String of the decimation engine DecimateHHmmss format
    ''' (** designation, ms low priority)
    ''' </summary>   
    Public Sub SetTimeMatchPattern(hour As String, minute As String, second As String, Optional millisecond As String = Nothing)
        ' An empty part becomes "**" (any value). An omitted millisecond keeps whatever
        ' pattern was set before.
        _patHour = If(String.IsNullOrEmpty(hour), "**", hour.Trim())
        _patMin = If(String.IsNullOrEmpty(minute), "**", minute.Trim())
        _patSec = If(String.IsNullOrEmpty(second), "**", second.Trim())
        If Not String.IsNullOrEmpty(millisecond) Then _patMs = millisecond.Trim()
    End Sub

    Public Sub SetPhotoLinkSource(hasLink As Boolean())
        _hasPhotoLink = hasLink
    End Sub


    '===== Decimation (base) ==========================
    ''' <summary>
    ''' Building decimate condition and determines the 
    ''' "remaining child candidate points at the time of selection" which is converted to "finally displayed child point".
    ''' </summary>
    Public Sub ApplyDecimate(policy As DecimatePolicy, prgText As String, Optional applyOnVisible As Boolean = True)
        ' The mask is switched before the early exits, so a mode change takes effect even with
        ' 0 or 1 points.
        RequireInitialized()
        If policy Is Nothing Then Exit Sub

        ' ViewMask exchange（need to be adjusted within GpxProcessed）
        If policy.Mode = DecimateMode.PhotoLink Then
            _viewMask = DISPLAY_MASK_PHOTO
        Else
            _viewMask = DISPLAY_MASK_DEFAULT
        End If


        ' Encapsulate the “mother list” (candidate) once and trust the process from here.
        Dim nP As Integer = _flags.Length
        ' With 0 or 1 points there is nothing to thin. The version is still bumped so that
        ' views pick up the mask change.
        If nP <= 1 Then
            BumpVersion() : Exit Sub
        End If

        Dim mother As New List(Of Integer)(nP)

        ' Candidates are only the currently VISIBLE points, so repeated calls thin the track
        ' further. With false, every point is a candidate and earlier thinning is undone.
        If applyOnVisible Then
            For i As Integer = 0 To nP - 1
                If (_flags(i) And VISIBLE) <> 0UI Then
                    mother.Add(i)
                End If
            Next
        Else

            For i = 0 To nP - 1
                mother.Add(i)
            Next
        End If

        ' One candidate or none would stay as it is, so selection is skipped.
        If mother.Count <= 1 Then
            BumpVersion() : Exit Sub
        End If

        ' Call the decimation engine (on mother)
        Dim selection As HashSet(Of Integer) = SelectByPolicyOnMother(policy, mother)

        ' Branch: Write filter results (mother set and child set have different domains!)
        If applyOnVisible Then
            ' View layer: remaining mother-candidates (true Visible) to those in my selection
            For i = 0 To nP - 1
                ' Only clears VISIBLE and never sets it, so points hidden earlier stay hidden.
                ' STICKY, START and END are untouched.
                If (_flags(i) And VISIBLE) <> 0UI AndAlso Not selection.Contains(i) Then
                    _flags(i) = _flags(i) And Not VISIBLE
                End If
            Next

        Else
            ' FULL Layer : Apply the selection results directly to flags (which exist on the mother side)

            ' Default to "Hide all" → Make visible those in the selection
            For i = 0 To nP - 1
                ' Here the selection replaces visibility outright. Other bits are untouched,
                ' so pinned and anchor points still show through the mask.
                _flags(i) = _flags(i) And Not VISIBLE
            Next
            For Each i In selection
                _flags(i) = _flags(i) Or VISIBLE
            Next

        End If

        BumpVersion()
    End Sub

    '==== Helper (Decimate domain completeness) ===========================================

    ''' <summary>
    ''' ONLY selecting the surviving points from the true candidate (mother list).
    ''' </summary>
    Private Function SelectByPolicyOnMother(policy As DecimatePolicy, mother As List(Of Integer)) As HashSet(Of Integer)
        ' Returns point indices (values taken from mother), not positions in mother. The
        ' caller guarantees at least 2 candidates.
        Dim keep As New HashSet(Of Integer)()
        Dim N As Integer = mother.Count

        Select Case policy.Mode
            Case DecimateMode.Stride
                ' Taking every Nth point, including both ends
                Dim stride As Integer = Math.Max(1, policy.Value)
                Dim k As Integer = 0
                While k < N
                    keep.Add(mother(k))
                    k += stride
                End While
                Dim lastIdx As Integer = mother(N - 1)
                If Not keep.Contains(lastIdx) Then keep.Add(lastIdx)
                Return keep

            Case DecimateMode.Limit
                ' Select a number of points with equal separation (include both ends)
                Dim K As Integer = Math.Max(1, policy.Value)
                If K >= N Then
                    For Each idx In mother : keep.Add(idx) : Next
                    Return keep
                End If
                ' K = 1 would make the step divide by zero.
                If K = 1 Then
                    keep.Add(mother(0)) : Return keep
                End If
                Dim [step] As Double = (N - 1) / CDbl(K - 1)
                For t As Integer = 0 To K - 1
                    Dim p As Integer = CInt(t * [step])
                    p = Math.Max(0, Math.Min(N - 1, p))
                    keep.Add(mother(p))
                Next
                Return keep

            Case DecimateMode.GeoDistance
                ' Sampling with ground distance threshold (prioritizing candidate points)
                ' - Always include the first candidate point (loop starts at 1)
                ' - Guaranteed inclusion of end points
                Dim threshold As Double = Math.Max(1, policy.Value)
                Dim lastKept As Integer = mother(0)
                keep.Add(lastKept)

                For i As Integer = 1 To N - 1
                    Dim j As Integer = mother(i)


                    Dim dM As Double = GetDistanceMeters(_geoLat(lastKept), _geoLng(lastKept), _geoLat(j), _geoLng(j))
                    If dM >= threshold Then
                        keep.Add(j)
                        lastKept = j
                    End If
                Next

                ' The final candidate is kept even when it lies closer than the threshold to
                ' the point kept before it.
                Dim lastIdx As Integer = mother(N - 1)
                If Not keep.Contains(lastIdx) Then keep.Add(lastIdx)
                Return keep

            ' Uses the pattern from SetTimeMatchPattern, not policy.Value.
            Case DecimateMode.TimeMatch
                For Each idx In mother
                    If TimeMatches(idx) Then keep.Add(idx)
                Next
                Return keep

            Case DecimateMode.PhotoLink
                ' To show photo linked points（Contain only mother）
                If _hasPhotoLink Is Nothing Then Return keep
                For Each idx In mother
                    If idx >= 0 AndAlso idx < _hasPhotoLink.Length AndAlso _hasPhotoLink(idx) Then
                        keep.Add(idx)
                    End If
                Next
                Return keep

            Case Else
                ' Default (mother already filtered；source is VISIBLE)
                For Each idx In mother : keep.Add(idx) : Next
                Return keep
        End Select
    End Function

    '=================================================================
    ' ===== GpxBitOps  -A layer that rewrites the relevant bits of flags and performs version up. Does not create VisibleView =====

    ''' <summary>Clear the anchor points (START/END) on the flags</summary>
    Public Sub Anchors_Clear()
        RequireInitialized()
        ' Only START and END are cleared. The STICKY and VISIBLE bits added by Anchors_Apply
        ' remain.
        Dim mask As UInteger = Not (START Or [END])
        For i As Integer = 0 To _flags.Length - 1
            _flags(i) = _flags(i) And mask
        Next
        BumpVersion()
    End Sub

    ''' <summary>Engaged points (Start and End flags) Pushing by index input</summary>
    Public Sub Anchors_Apply(startIdx As Integer(), endIdx As Integer())
        RequireInitialized()
        If startIdx IsNot Nothing Then
            For Each i In startIdx
                ' Anchors are also pinned and made visible. Out-of-range indices are skipped
                ' without error.
                If i >= 0 AndAlso i < _flags.Length Then _flags(i) = _flags(i) Or START Or STICKY Or VISIBLE
            Next
        End If
        If endIdx IsNot Nothing Then
            For Each i In endIdx
                If i >= 0 AndAlso i < _flags.Length Then _flags(i) = _flags(i) Or [END] Or STICKY Or VISIBLE
            Next
        End If
        BumpVersion()
    End Sub

    ''' <summary>Sticky ON (target only)</summary>
    Public Sub Sticky_Set(indices As Integer())
        RequireInitialized()
        If indices Is Nothing Then Exit Sub
        For Each i In indices
            If i >= 0 AndAlso i < _flags.Length Then
                _flags(i) = _flags(i) Or STICKY Or VISIBLE
            End If
        Next : BumpVersion()
    End Sub
    ''' <summary> Sticky OFF(target only) </summary>
    Public Sub Sticky_Clear(indices As Integer())
        RequireInitialized()
        If indices Is Nothing Then Exit Sub
        For Each i In indices
            If i >= 0 AndAlso i < _flags.Length Then
                ' VISIBLE is left set, so the point stays shown until the next decimation.
                _flags(i) = _flags(i) And Not STICKY
            End If
        Next : BumpVersion()
    End Sub
    Public Sub Sticky_ClearAll()
        RequireInitialized()
        For i As Integer = 0 To _flags.Length - 1
            _flags(i) = _flags(i) And Not STICKY
        Next
        BumpVersion()
    End Sub

    ''' <summary>Diagnosis: raw bit reference</summary>
    Public Function GetFlags(index As Integer) As UInteger
        ' An out-of-range index reports no bits set.
        If index < 0 OrElse index >= PointCount Then Return 0UI
        Return _flags(index)
    End Function

    '========================================================
    ' Util

    Private Sub RequireInitialized()
    End Sub

    Private Sub BumpVersion()
        _version += 1
    End Sub


    ''' <summary> HH/MM/SS transcription of index of source </summary>
    Private Function TimeMatches(index As Integer) As Boolean
        ' Hour, minute and second are read from the stored DateTime with no conversion, so the
        ' pattern applies in whatever kind the source holds.
        Dim t As DateTime = _timeSrc(index)
        Dim h As String = Pad2(t.Hour)
        Dim mi As String = Pad2(t.Minute)
        Dim s As String = Pad2(t.Second)
        Dim ms As String = Pad3(t.Millisecond)

        ' Format each S (hours/min/sec) “all by ‘**’ or by any one digit that matches.” The basic policy of DecimateHHmmss
        If Not Match2(h, _patHour) Then Return False
        If Not Match2(mi, _patMin) Then Return False
        If Not Match2(s, _patSec) Then Return False
        If Not Match3(ms, _patMs) Then Return False
        Return True
    End Function


    '--- Math functions -----------------------------------------

    Private Function Deg2Rad(v As Double) As Double
        Return v * Math.PI / 180.0
    End Function
    Private Function GetDistanceMeters(lat1 As Double, lng1 As Double, lat2 As Double, lng2 As Double) As Double
        ' Haversine distance on a sphere of mean Earth radius. 0.001° of latitude gives about
        ' 111 m.
        Const R As Double = GeoDistance.EARTH_RADIUS_M
        Dim φ1 = Deg2Rad(lat1), φ2 = Deg2Rad(lat2)
        Dim dφ = Deg2Rad(lat2 - lat1), dλ = Deg2Rad(lng2 - lng1)
        Dim a = Math.Sin(dφ / 2) * Math.Sin(dφ / 2) + Math.Cos(φ1) * Math.Cos(φ2) * Math.Sin(dλ / 2) * Math.Sin(dλ / 2)
        Dim cF = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        Return R * cF
    End Function

    '--- Conversion functions -------------------------------------------------------------
    Private Function Pad2(v As Integer) As String
        Return v.ToString("00")
    End Function
    Private Function Pad3(v As Integer) As String
        Return v.ToString("000")
    End Function

    '--- Function defined for value matching processing -----------------------------------
    '   Treat pat as max 2 digits; return whether “actual 2 digits” is included.

    Private Function Match2(actual2 As String, pat As String) As Boolean
        If pat Is Nothing OrElse pat = "**" Then Return True
        ' Left-pad to 2 digits
        Dim p = pat
        ' "7" is padded to "07", so it does not match 17. Longer patterns are compared as they
        ' are, so "123" never matches.
        If p.Length = 1 Then p = "0" & p
        Return String.Equals(actual2, p, StringComparison.Ordinal)
    End Function

    Private Function Match3(actual3 As String, pat As String) As Boolean
        If pat Is Nothing OrElse pat = "**" Then Return True
        Dim p = pat
        ' "5" becomes "005" and "50" becomes "050", so both are read as milliseconds.
        If p.Length = 1 Then p = "00" & p
        If p.Length = 2 Then p = "0" & p
        Return String.Equals(actual3, p, StringComparison.Ordinal)
    End Function


End Module
