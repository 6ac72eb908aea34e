' =============== [Fascade] GpxBitOps: flags operations & refresh =================================
Public Module GpxBitOps

    ' === Engage points (run via GpxProcessed) ===================================

    Public Sub ClearAnchors()
        ' Each call forwards to GpxProcessed, and each forwarded call bumps the version once.
        GpxProcessed.Anchors_Clear()
    End Sub

    Public Sub ApplyAnchors(startIdx As Integer(), endIdx As Integer())
        GpxProcessed.Anchors_Apply(startIdx, endIdx)
    End Sub

    Public Sub SetSticky(indices As Integer())
        GpxProcessed.Sticky_Set(indices)
    End Sub

    Public Sub ClearSticky(indices As Integer())
        GpxProcessed.Sticky_Clear(indices)
    End Sub

    Public Sub ClearAllSticky()
        GpxProcessed.Sticky_ClearAll()
    End Sub

End Module

' === VisualView =================================================================
'  *Only loading above mask to Reference for output（Returns source array as is (no copying)）
Public Class VisibleView

    ''' <summary>
    ''' This is the same array GpxProcessed writes to, not a copy.
    ''' </summary>
    Private ReadOnly _flagsRef As UInteger()
    Private ReadOnly _mask As UInteger
    Private ReadOnly _version As Long

    Public Sub New(flagsRef As UInteger(), displayMask As UInteger, version As Long)
        ' A null array gives an empty view in which nothing is visible.
        _flagsRef = If(flagsRef, Array.Empty(Of UInteger)())
        _mask = displayMask
        _version = version
    End Sub

    ''' <summary>Version (same as GpxProcessed.FlagsVersion)</summary>
    Public ReadOnly Property Version As Long
        Get
            Return _version
        End Get
    End Property

    ''' <summary>Whether index is visible</summary>
    Public Function Contains(index As Integer) As Boolean
        If index < 0 OrElse index >= _flagsRef.Length Then Return False
        ' An index is visible when any bit in the mask is set. Out-of-range indices are never
        ' visible.
        Return (_flagsRef(index) And _mask) <> 0UI
    End Function

    ''' <summary>Enumerate visible indices in ascending order</summary>
    Public Iterator Function Enumerate() As IEnumerable(Of Integer)
        ' The shared flags are read afresh on each enumeration, and indices come out in
        ' ascending order.
        For i As Integer = 0 To _flagsRef.Length - 1
            If (_flagsRef(i) And _mask) <> 0UI Then
                Yield i
            End If
        Next
    End Function

End Class
