''' <summary>
''' Range-checks single GPX field values (time, latitude, longitude, elevation and text length)
''' against the inclusive bounds held in the constants below. Each function first clears the ByRef
''' message. It then returns False with a message quoting the allowed range, or True when the value
''' passes. Time and elevation also take a flag saying whether a value is present at all.
''' </summary>
Friend Module GpxValueValidator
    Public Const GPX_SOURCE_LAT_MIN As Double = -90.0
    Public Const GPX_SOURCE_LAT_MAX As Double = 90.0
    Public Const GPX_SOURCE_LONG_MIN As Double = -180.0
    Public Const GPX_SOURCE_LONG_MAX As Double = 180.0
    Public Const GPX_SOURCE_ELEV_MIN As Double = -10000.0
    Public Const GPX_SOURCE_ELEV_MAX As Double = 10000.0
    Public Const GPX_SOURCE_TEXT_MAX_LENGTH As Integer = 1024
    Public ReadOnly GPX_SOURCE_TIME_MIN As Date = New Date(1900, 1, 1, 0, 0, 0, 0)
    ''' <summary>
    ''' The upper bound carries 999 milliseconds, so any time up to the last millisecond of the
    ''' final day passes.
    ''' </summary>
    Public ReadOnly GPX_SOURCE_TIME_MAX As Date = New Date(2100, 12, 31, 23, 59, 59, 999)

    Public Function ValidateGpxSourceTime(ByVal value As Date, ByVal hasValue As Boolean, ByRef errorMessage As String) As Boolean
        errorMessage = ""

        ' A missing value, or one left at Date.MinValue, counts as unset and is accepted without a
        ' range check.
        If Not hasValue Then Return True
        If value = Date.MinValue Then Return True
        If value < GPX_SOURCE_TIME_MIN OrElse value > GPX_SOURCE_TIME_MAX Then
            ' Invariant culture keeps the message format the same whatever the user's locale is.
            errorMessage = "Time must be between " + GPX_SOURCE_TIME_MIN.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) + " and " + GPX_SOURCE_TIME_MAX.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) + "."
            Return False
        End If
        Return True
    End Function

    Public Function ValidateGpxSourceLatitude(ByVal value As Double, ByRef errorMessage As String) As Boolean
        errorMessage = ""

        ' NaN compares False against every bound, so the range test alone would let it through;
        ' this check has to come first.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            errorMessage = "Latitude must be a number."
            Return False
        End If
        If value < GPX_SOURCE_LAT_MIN OrElse value > GPX_SOURCE_LAT_MAX Then
            ' The bounds are formatted in the current culture, for example "-90" and "90".
            errorMessage = "Latitude must be between " + GPX_SOURCE_LAT_MIN.ToString() + " and " + GPX_SOURCE_LAT_MAX.ToString() + "."
            Return False
        End If
        Return True
    End Function

    Public Function ValidateGpxSourceLongitude(ByVal value As Double, ByRef errorMessage As String) As Boolean
        errorMessage = ""

        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            errorMessage = "Longitude must be a number."
            Return False
        End If
        If value < GPX_SOURCE_LONG_MIN OrElse value > GPX_SOURCE_LONG_MAX Then
            errorMessage = "Longitude must be between " + GPX_SOURCE_LONG_MIN.ToString() + " and " + GPX_SOURCE_LONG_MAX.ToString() + "."
            Return False
        End If
        Return True
    End Function

    Public Function ValidateGpxSourceElevation(ByVal value As Double, ByVal hasValue As Boolean, ByRef errorMessage As String) As Boolean
        errorMessage = ""

        ' When hasValue is False the value is ignored, so even NaN is accepted.
        If Not hasValue Then Return True
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            errorMessage = "Elevation must be a number."
            Return False
        End If
        If value < GPX_SOURCE_ELEV_MIN OrElse value > GPX_SOURCE_ELEV_MAX Then
            errorMessage = "Elevation must be between " + GPX_SOURCE_ELEV_MIN.ToString() + " and " + GPX_SOURCE_ELEV_MAX.ToString() + "."
            Return False
        End If
        Return True
    End Function

    Public Function ValidateGpxSourceText(ByVal value As String, ByVal fieldName As String, ByRef errorMessage As String) As Boolean
        errorMessage = ""

        ' Nothing is treated as an empty string and passes. Exactly 1024 characters passes, while
        ' 1025 fails.
        If If(value, "").Length > GPX_SOURCE_TEXT_MAX_LENGTH Then
            errorMessage = fieldName + " must be " + GPX_SOURCE_TEXT_MAX_LENGTH.ToString() + " characters or less."
            Return False
        End If
        Return True
    End Function

End Module
