''' <summary>
''' Two integer range helpers that accept bounds in either order.
''' </summary>
Public Module ClampModule
    ''' <summary>
    ''' Returns outValue, not a bound, when value lies outside the inclusive range: (15, 0, 10, -1)
    ''' gives -1, and (5, 10, 0, -1) gives 5.
    ''' </summary>
    Public Function ClampInt(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer, ByVal outValue As Integer) As Integer
        Dim tmp As Integer

        If minValue > maxValue Then
            tmp = minValue : minValue = maxValue : maxValue = tmp
        End If

        If value < minValue OrElse value > maxValue Then
            ClampInt = outValue
        Else
            ClampInt = value
        End If
    End Function

    Public Function ClampIntToRange(value As Integer, minValue As Integer, maxValue As Integer) As Integer
        Dim lo As Integer = minValue
        Dim hi As Integer = maxValue

        If lo > hi Then
            Dim tmp As Integer = lo
            lo = hi
            hi = tmp
        End If

        ' Saturates instead: (15, 10, 0) swaps to 0..10 and returns 10.
        ClampIntToRange = Math.Max(lo, Math.Min(value, hi))
    End Function
End Module
