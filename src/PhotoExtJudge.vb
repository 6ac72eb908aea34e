' Decides whether a file extension counts as a target photo, using a fixed JPEG list and a
' replaceable semicolon-separated RAW list. SetTargerExt chooses which families apply and drops
' the cached sets; EnsureInit rebuilds them lazily on the next query, keeping a set only for
' enabled families. Queries and the list parser both reduce extensions to lowercase with a leading
' dot.
Imports System
Imports System.Collections.Generic
Imports System.Linq


Public Module PhotoExtJudge

    ' ===== JPEG (fixed) =====
    Public JPEG_EXTS As String = ".jpg;.jpeg"
    ' ===== RAW (default) =====
    ' DB3 RAW_EXTS -> dotted list
    ' e.g.
    '   ".dng;.nef;.cr2"
    Public RAW_EXTS_DEFAULT As String = ".dng;.nef;.cr2;.cr3;.arw;.rw2;.orf;.raf;.pef;.srw;.x3f"

    ' --- Search sets ---
    Private _jpegSet As HashSet(Of String) = Nothing
    Private _rawSet As HashSet(Of String) = Nothing

    ' Managed DB3 value (RAW_EXTS)
    Private _rawExtText As String = RAW_EXTS_DEFAULT

    ' -------- Target judge --------
    Dim prmJpeg As Boolean = False
    ''' <summary>
    ''' Both flags start False, so every query returns False until SetTargerExt enables a family.
    ''' </summary>
    Dim prmRaw As Boolean = False
    Public Sub SetTargerExt(chkJpeg As Boolean, chkRaw As Boolean)
        prmJpeg = chkJpeg
        prmRaw = chkRaw

        ' drop to rebuild due to change conditions
        _jpegSet = Nothing
        ' Cleared so the next query rebuilds from the current flags and RAW text.
        _rawSet = Nothing
    End Sub


    ''' <summary>
    ''' Runs at the start of every query; a disabled family's set is Nothing, which the queries
    ''' treat as no match.
    ''' </summary>
    Private Sub EnsureInit()
        If prmJpeg Then
            If _jpegSet Is Nothing Then
                _jpegSet = BuildExtSet(JPEG_EXTS)
            End If
        Else
            _jpegSet = Nothing
        End If

        If prmRaw Then
            If _rawSet Is Nothing Then
                _rawSet = BuildExtSet(_rawExtText)
            End If
        Else
            _rawSet = Nothing
        End If
    End Sub

    ' Ext conditions to judge (JPEG / RAW)
    Public Function IsTargetExt(ext As String) As Boolean
        EnsureInit()

        Dim e As String = NormalizeExtText(ext)
        If e = "" Then
            Return False
        End If

        If _jpegSet IsNot Nothing AndAlso _jpegSet.Contains(e) Then
            Return True
        End If

        If _rawSet IsNot Nothing AndAlso _rawSet.Contains(e) Then
            Return True
        End If

        Return False
    End Function

    ' Ext class check between JPEG or RAW
    Public Function IsRawExt(ext As String) As Boolean
        EnsureInit()

        Dim e As String = NormalizeExtText(ext)
        If e = "" Then
            Return False
        End If

        ' A RAW extension still returns False while RAW is not enabled, because the set is then
        ' Nothing.
        If _rawSet Is Nothing Then
            Return False
        End If

        Return _rawSet.Contains(e)
    End Function

    ' ---------- Manage DB3 private item value ----------
    ' RAW_EXTS (semicolon separated)
    Public Sub SetRawExtText(rawExtText As String)
        Dim s As String = (If(rawExtText, "")).Trim()
        ' Blank input keeps the previous list.
        If s = "" Then Return

        ' Validate
        Dim tmp As HashSet(Of String) = BuildExtSet(s)
        ' Text with no usable entries, e.g. ";; ;", builds an empty set and is ignored.
        If tmp.Count = 0 Then Return

        _rawExtText = s

        ' With RAW off the text is only stored; the set is built once RAW is enabled.
        If prmRaw Then
            _rawSet = tmp
        Else
            _rawSet = Nothing
        End If
    End Sub

    ' Normalize: to lowercase + must start with '.'
    Private Function NormalizeExtText(ext As String) As String
        ' Example: "  JPG " becomes ".jpg"; Nothing becomes "", which callers reject.
        Dim s As String = (If(ext, "")).Trim().ToLowerInvariant()
        If s = "" Then Return ""
        If s(0) <> "."c Then
            s = "." & s
        End If
        Return s
    End Function


    ' Build ext set
    '   Input ex: ".jpg;.jpeg" / ".dng;.nef"
    '   Output ex: HashSet(".jpg",".jpeg")
    Private Function BuildExtSet(extText As String) As HashSet(Of String)
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If extText Is Nothing Then Return [set]

        ' Example: "dng; .NEF;;" yields ".dng" and ".nef"; blank parts are skipped and duplicates
        ' collapse.
        Dim parts() As String = extText.Split(";"c)
        For Each p In parts
            Dim x As String = (If(p, "")).Trim()
            If x = "" Then
                Continue For
            End If

            x = x.ToLowerInvariant()
            If x(0) <> "."c Then
                x = "." & x
            End If

            [set].Add(x)
        Next
        Return [set]
    End Function

End Module
