' Searches the GPX ListView rows by numeric fields read from each row's Tag, not from the cell
' text. A field id maps to a getter in _fieldMap, which is filled lazily with speed, slope,
' distance, elevation and gap and can be extended through RegisterField. FindFirstMatch walks from
' a start row in either direction and returns the first row where the conditions hold, combined by
' AND or OR. A lone MAX or MIN condition is instead handed to FindExtremeIndex, which scans to the
' end of the list in that direction. FindMaxIndex, FindMinIndex and FindFirstCompare wrap one
' condition built by MakeCondition, and every search returns -1 when nothing matches.
Option Strict On
Option Explicit On

Public Module GpxSearch

    'Search Mode & ExtremeMode
    Public Const SCH_EQ As Integer = 0
    Public Const SCH_NE As Integer = 1
    Public Const SCH_GT As Integer = 2
    Public Const SCH_GE As Integer = 3
    Public Const SCH_LT As Integer = 4
    Public Const SCH_LE As Integer = 5
    ''' <summary>
    ''' Cross modes compare a row with the row above it, finding where the field passes through
    ''' target between neighbours.
    ''' </summary>
    Public Const SCH_CROSS_UP As Integer = 6
    Public Const SCH_CROSS_DN As Integer = 7
    ''' <summary>
    ''' MAX and MIN work only as the sole condition; inside ItemMatch they never match.
    ''' </summary>
    Public Const SCH_MAX As Integer = 8
    Public Const SCH_MIN As Integer = 9

    'Conjunction mode
    Public Const SCH_CONJ_AND As Integer = 0
    Public Const SCH_CONJ_OR As Integer = 1

    'Direction
    Public Const SCH_DIR_FWD As Integer = 1
    ''' <summary>
    ''' Any negative direction steps backward; zero or positive steps forward.
    ''' </summary>
    Public Const SCH_DIR_BWD As Integer = -1

    'Search target Field Mapping
    Public Const FLD_SPEED As Integer = LVW_SPED
    ''' <summary>
    ''' Field ids are the ListView column constants, so a column index can be passed directly as the
    ''' field to search.
    ''' </summary>
    Public Const FLD_SLOPE As Integer = LVW_SLOP
    Public Const FLD_DIST As Integer = LVW_DIST
    Public Const FLD_ELEV As Integer = LVW_ELEV
    Public Const FLD_GAP As Integer = LVW_DGAP

    ''' <summary>
    ''' Default zero tolerance when a condition carries none; with excludeZero, a value with |v|
    ''' &lt;= 1e-6 counts as zero.
    ''' </summary>
    Private Const DEF_ZERO_EPS As Double = 0.000001

    ''' <summary>
    ''' Shared across the module; it starts empty, and each getter reads the row's T_GPX_LISTITEM
    ''' directly.
    ''' </summary>
    Private ReadOnly _fieldMap As New Dictionary(Of Integer, Func(Of frmMain.T_GPX_LISTITEM, Double))

    ''' <summary>
    ''' Fills the defaults only while the map is empty, so it runs once; RegisterField calls it
    ''' first so that a field registered early does not stop the defaults from being added.
    ''' </summary>
    Private Sub EnsureDefaultFields()
        If _fieldMap.Count > 0 Then Exit Sub
        _fieldMap(FLD_SPEED) = Function(x) x.Speed
        _fieldMap(FLD_SLOPE) = Function(x) x.Slope
        _fieldMap(FLD_DIST) = Function(x) x.Distance
        _fieldMap(FLD_ELEV) = Function(x) x.Elevation
        _fieldMap(FLD_GAP) = Function(x) x.Gap
    End Sub

    ''' <summary>
    ''' A Nothing getter is ignored; an existing id, including a default one, is replaced.
    ''' </summary>
    Public Sub RegisterField(fieldId As Integer, getter As Func(Of frmMain.T_GPX_LISTITEM, Double))
        EnsureDefaultFields()
        If getter Is Nothing Then Exit Sub
        If _fieldMap.ContainsKey(fieldId) Then
            _fieldMap(fieldId) = getter
        Else
            _fieldMap.Add(fieldId, getter)
        End If
    End Sub


    ''' <summary>
    ''' A zeroEps of zero or less falls back to DEF_ZERO_EPS. target and tol are not read by MAX and
    ''' MIN.
    ''' </summary>
    Public Function MakeCondition(fieldId As Integer, mode As Integer, target As Double, tol As Double, Optional excludeZero As Boolean = False, Optional zeroEps As Double = 0) As SearchCondition

        Return New SearchCondition With {
            .fieldId = fieldId,
            .mode = mode,
            .target = target,
            .tol = tol,
            .excludeZero = excludeZero,
            .zeroEps = If(zeroEps > 0, zeroEps, DEF_ZERO_EPS)
        }

    End Function


    Public Function FindFirstMatch(lv As ListView,
                                  startIndex As Integer,
                                  conditions As List(Of SearchCondition),
                                  conjunction As Integer,
                                  direction As Integer) As Integer

        EnsureDefaultFields()

        If lv Is Nothing OrElse lv.Items.Count = 0 Then Return -1
        If conditions Is Nothing OrElse conditions.Count = 0 Then Return -1

        Dim ln As Integer = lv.Items.Count
        ' The start row is clamped and is itself tested: with 10 rows, startIndex 50 starts at row
        ' 9 and -3 at row 0. To find the next match after the current row, the caller must pass
        ' the neighbouring index.
        Dim i As Integer = Math.Max(0, Math.Min(ln - 1, startIndex))
        Dim stepDir As Integer = If(direction < 0, SCH_DIR_BWD, SCH_DIR_FWD)

        ' Only a lone MAX/MIN condition takes this path; mixed with other conditions, MAX/MIN
        ' never matches, so under AND nothing matches and under OR only the others count.
        If conditions.Count = 1 AndAlso (conditions(0).mode = SCH_MAX OrElse conditions(0).mode = SCH_MIN) Then Return FindExtremeIndex(lv, i, stepDir, conditions(0))

        'Compare と Cross 検索ロジック
        While i >= 0 AndAlso i < ln
            If ItemMatch(lv, i, conditions, conjunction) Then Return i
            i = i + stepDir
        End While
        Return -1

    End Function



    ''' <summary>最大値，最小値検索</summary>
    Private Function FindExtremeIndex(lv As ListView, startIndex As Integer, stepDir As Integer, cond As SearchCondition) As Integer

        ' Scans only from startIndex to the end of the list in stepDir, so a forward scan from row
        ' 5 never considers rows 0 to 4.
        Dim ln As Integer = lv.Items.Count
        Dim getter = GetGetter(cond.fieldId)
        If getter Is Nothing Then Return -1

        Dim bestIdx As Integer = -1
        Dim bestVal As Double = 0.0
        ' isFirst seeds the best value from the first usable row, so negative values need no
        ' sentinel.
        Dim isFirst As Boolean = True
        Dim zeroEps As Double = If(cond.zeroEps > 0, cond.zeroEps, DEF_ZERO_EPS)

        Dim i As Integer = startIndex
        While i >= 0 AndAlso i < ln
            Dim it = lv.Items(i)
            ' Rows without a T_GPX_LISTITEM Tag, NaN values and, when excludeZero is set,
            ' near-zero values are skipped and never become the best.
            Dim domain = TryGetDomain(it)
            If domain IsNot Nothing Then
                Dim v = getter(domain)
                If Double.IsNaN(v) Then GoTo cont 'Nanは有効データではない

                If cond.excludeZero AndAlso IsZero(v, zeroEps) Then GoTo cont 'Zero除外

                If isFirst Then
                    bestIdx = i
                    bestVal = v
                    isFirst = False
                Else
                    ' Strict comparisons keep the first row reached among equal values, so ties go
                    ' to the lowest index on a forward scan and the highest on a backward one; for
                    ' values 3, 5, 5, 2 scanned forward from row 0, MAX returns 1.
                    If cond.mode = SCH_MAX Then
                        If v > bestVal Then
                            bestVal = v
                            bestIdx = i
                        End If
                    Else
                        '同値は先頭を探す
                        If v < bestVal Then
                            bestVal = v
                            bestIdx = i
                        End If
                    End If
                End If
            End If
cont:
            i = i + stepDir
        End While

        ' When no row qualified, -1 is logged with a bestVal of 0.
        CM.DebOut($"[LVW][FND][IDX:{bestIdx}][{bestVal:F10}]")

        Return bestIdx

    End Function


    ''' <summary>
    ''' Tests one row against every condition. AND returns false at the first failing condition; OR
    ''' checks all of them and returns whether any passed.
    ''' </summary>
    Private Function ItemMatch(lv As ListView, rowIndex As Integer, conditions As List(Of SearchCondition), conjunction As Integer) As Boolean

        Dim ln As Integer = lv.Items.Count
        Dim anyOk As Boolean = False

        For Each condition In conditions

            Dim ok As Boolean = False
            Dim zeroEps As Double = If(condition.zeroEps > 0, condition.zeroEps, DEF_ZERO_EPS)

            If condition.mode = SCH_MAX OrElse condition.mode = SCH_MIN Then
                ok = False 'MAX/MINモードはItemMatchでは使わない

            ElseIf condition.mode = SCH_CROSS_UP OrElse condition.mode = SCH_CROSS_DN Then
                '--- Cross 検索: 行間で判定 ---
                If rowIndex <= 0 OrElse rowIndex >= ln Then
                    ' Row 0 has no predecessor, so a cross never matches there.
                    ok = False
                Else
                    Dim prv As frmMain.T_GPX_LISTITEM = TryGetDomain(lv.Items(rowIndex - 1))
                    Dim cur As frmMain.T_GPX_LISTITEM = TryGetDomain(lv.Items(rowIndex))
                    Dim getter = GetGetter(condition.fieldId)
                    If prv IsNot Nothing AndAlso cur IsNot Nothing AndAlso getter IsNot Nothing Then
                        Dim pv As Double = getter(prv)
                        Dim cv As Double = getter(cur)
                        ' With excludeZero, a cross that touches a near-zero value on either side
                        ' is rejected.
                        If condition.excludeZero AndAlso (IsZero(pv, zeroEps) OrElse IsZero(cv, zeroEps)) Then
                            ok = False
                            GoTo next_cond
                        End If
                        If condition.mode = SCH_CROSS_UP Then
                            ' UP needs the previous value strictly below target and the current
                            ' one at or above it: with target 10, 9.5 then 10 matches, but 10 then
                            ' 11 does not. DN mirrors this. The previous row is always the one
                            ' above, whatever the search direction.
                            ok = (pv < condition.target AndAlso cv >= condition.target)
                        Else
                            ok = (pv > condition.target AndAlso cv <= condition.target)
                        End If
                    End If
                End If
            Else
                '--- Compare 検索: 1 行で判定 ---
                Dim domain As frmMain.T_GPX_LISTITEM = TryGetDomain(lv.Items(rowIndex))
                Dim getter = GetGetter(condition.fieldId) '好きなfunctionを選択
                ' A row with no usable Tag or an unknown field id leaves ok false.
                If domain IsNot Nothing AndAlso getter IsNot Nothing Then
                    Dim v As Double = getter(domain)
                    If condition.excludeZero AndAlso IsZero(v, zeroEps) Then
                        ok = False
                    Else
                        Select Case condition.mode
                            ' EQ and NE use tol as an absolute band: with target 10 and tol 0.5,
                            ' EQ accepts 9.6 but not 10.6. A NaN value fails every comparison
                            ' here, NE included.
                            Case SCH_EQ : ok = (Math.Abs(v - condition.target) <= condition.tol)
                            Case SCH_NE : ok = (Math.Abs(v - condition.target) > condition.tol)
                            Case SCH_GT : ok = (v > condition.target)
                            Case SCH_GE : ok = (v >= condition.target)
                            Case SCH_LT : ok = (v < condition.target)
                            Case SCH_LE : ok = (v <= condition.target)
                            Case Else : ok = False
                        End Select
                        CM.DebOut($"[IDX:{rowIndex}][{v:F10}][{condition.target:F10}]")
                    End If
                End If
            End If

next_cond:
            If conjunction = SCH_CONJ_AND Then ' AND: 1 つでも外れたら即 false
                If Not ok Then Return False
            Else ' OR: 1 つでも true 出れば true
                If ok Then anyOk = True
            End If
        Next

        If conjunction = SCH_CONJ_AND Then
            Return True
        Else
            Return anyOk
        End If

    End Function


    ''' <summary>
    ''' Returns Nothing for an id that is neither a default nor registered, and the searches treat
    ''' that as no match.
    ''' </summary>
    Private Function GetGetter(fieldId As Integer) As Func(Of frmMain.T_GPX_LISTITEM, Double)
        EnsureDefaultFields()
        If _fieldMap.ContainsKey(fieldId) Then Return _fieldMap(fieldId)
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns Nothing for rows with no Tag or a Tag of another type, and the searches skip those
    ''' rows.
    ''' </summary>
    Private Function TryGetDomain(it As ListViewItem) As frmMain.T_GPX_LISTITEM
        If it Is Nothing Then Return Nothing
        If it.Tag Is Nothing Then Return Nothing

        Return TryCast(it.Tag, frmMain.T_GPX_LISTITEM)

    End Function


    ''' <summary>最大値，最小値の検索</summary>
    Public Function FindMaxIndex(lv As ListView, fieldId As Integer, startIndex As Integer, direction As Integer, Optional excludeZero As Boolean = False) As Integer
        ' target and tol are placeholders that the extreme search never reads.
        Dim conditions As New List(Of SearchCondition)
        conditions.Add(MakeCondition(fieldId, SCH_MAX, 0, 0, excludeZero))
        Return FindFirstMatch(lv, startIndex, conditions, SCH_CONJ_AND, direction)
    End Function
    Public Function FindMinIndex(lv As ListView, fieldId As Integer, startIndex As Integer, direction As Integer, Optional excludeZero As Boolean = False) As Integer
        Dim conditions As New List(Of SearchCondition)
        conditions.Add(MakeCondition(fieldId, SCH_MIN, 0, 0, excludeZero))
        Return FindFirstMatch(lv, startIndex, conditions, SCH_CONJ_AND, direction)
    End Function

    ''' <summary>
    ''' mode takes the compare or cross constants; a MAX or MIN mode here also routes to the extreme
    ''' search.
    ''' </summary>
    Public Function FindFirstCompare(lv As ListView, fieldId As Integer, mode As Integer, target As Double, tol As Double,
                                     startIndex As Integer, direction As Integer, Optional excludeZero As Boolean = False) As Integer
        Dim conditions As New List(Of SearchCondition)
        conditions.Add(MakeCondition(fieldId, mode, target, tol, excludeZero))
        Return FindFirstMatch(lv, startIndex, conditions, SCH_CONJ_AND, direction)
    End Function


    ''' <summary>
    ''' Returns false with v set to NaN when the row has no T_GPX_LISTITEM Tag or the field is
    ''' unknown. A true result can still carry NaN when the stored value is missing.
    ''' </summary>
    Public Function GetValue(it As ListViewItem, fieldId As Integer, ByRef v As Double) As Boolean

        v = Double.NaN
        If it Is Nothing OrElse it.Tag Is Nothing Then Return False

        Dim domain As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If domain Is Nothing Then Return False

        EnsureDefaultFields()

        If _fieldMap.ContainsKey(fieldId) = False Then Return False
        Dim getter = _fieldMap(fieldId)

        v = getter(domain)

        Return True

    End Function

    ''' <summary>
    ''' True for the default fields and for any id added through RegisterField.
    ''' </summary>
    Public Function CanSearchField(fieldId As Integer) As Boolean
        EnsureDefaultFields()
        Return _fieldMap.ContainsKey(fieldId)
    End Function

    ''' <summary>
    ''' The bound is inclusive: with eps 1e-6, exactly 0.000001 counts as zero.
    ''' </summary>
    Private Function IsZero(v As Double, eps As Double) As Boolean
        Return Math.Abs(v) <= eps
    End Function

    ''' <summary>検索条件構造体</summary>
    Public Structure SearchCondition
        Public fieldId As Integer
        ''' <summary>
        ''' One of the SCH_ mode constants; other values never match.
        ''' </summary>
        Public mode As Integer
        ''' <summary>
        ''' Threshold for compare and cross modes; unused by MAX and MIN.
        ''' </summary>
        Public target As Double
        ''' <summary>
        ''' Absolute band read only by EQ and NE.
        ''' </summary>
        Public tol As Double
        Public excludeZero As Boolean 'Zero除外
        Public zeroEps As Double 'Zero判定eps
    End Structure

End Module
