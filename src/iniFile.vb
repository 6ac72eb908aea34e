' Reads and writes key=value settings in one INI file whose path is fixed when the object is
' built. On Windows, reads and writes go through the kernel32 profile functions; elsewhere the
' same section and key lookup runs in managed code over the file's lines. Each typed reader passes
' an invariant-culture default string to one raw string read, then trims and parses the result,
' returning the caller's default when the text is empty or unparsable. Each typed writer formats
' with the invariant culture and hands off to one write routine, which reports a zero result. A
' shared factory checks that the path names an existing file before constructing, and a separate
' method rewrites any file as UTF-16 LE with BOM.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Class iniFile

    Private ReadOnly filePath As String
    Private Const BUF_SIZE As Integer = 1024 ' 初回バッファーは 1024 文字で十分（この後は倍々で拡張）

    ''' <summary>
    ''' Returns the number of characters copied, not counting the terminator; when the value does
    ''' not fit, the text is cut and the count equals nSize - 1, which ReadStringRaw uses to detect
    ''' truncation.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetPrivateProfileString(
        lpAppName As String,
        lpKeyName As String,
        lpDefault As String,
        lpReturnedString As StringBuilder,
        nSize As Integer,
        lpFileName As String
    ) As Int32
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetPrivateProfileInt(
        lpAppName As String,
        lpKeyName As String,
        nDefault As UInt32,
        lpFileName As String
    ) As UInt32
    End Function

    ''' <summary>
    ''' A nonzero return means success and zero means failure; ManagedWrite returns 1 or 0 so that
    ''' WriteValueEx can test both paths the same way.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(
        lpAppName As String,
        lpKeyName As String,
        lpString As String,
        lpFileName As String
    ) As Int32
    End Function

    ''' <summary>
    ''' Nothing is checked on disk here, and a blank path is still stored after being reported. A
    ''' null or empty path only triggers the first call, because VB compares Nothing equal to "",
    ''' while a whitespace-only path triggers both calls.
    ''' </summary>
    Public Sub New(iniFilePath As String)
        If String.IsNullOrWhiteSpace(iniFilePath) Then
            CM.DebOut($"[ERR][INI][File Not Found][{iniFilePath}]", LEVEL.ERR)
            If iniFilePath <> "" Then CM.ErrMsg($"[ERR][INI][File Not Found][{iniFilePath}]", "")
        End If
        filePath = iniFilePath
    End Sub

    Private Function ReadStringRaw(section As String, key As String, defValue As String) As String
        If Not IsWin32 Then Return ManagedRead(section, key, defValue)
        Dim bufferSize As Integer = BUF_SIZE
        Dim sb As New StringBuilder(bufferSize)

        Do
            sb.Clear()
            ' For example, a 1500-character value first returns 1023 with capacity 1024, which is
            ' not below 1023, so capacity doubles to 2048. The second call then returns 1500,
            ' which is below 2047, and the loop exits. A value of exactly 1023 characters costs
            ' one extra call.
            Dim result As Integer = GetPrivateProfileString(section, key, defValue, sb, sb.Capacity, filePath)
            ' 読み取った文字数が sb.Capacity - 1 に達していなければ、全体が返されたと判断する
            If result < sb.Capacity - 1 Then Exit Do
            ' バッファー不足と推定されるため、2倍にして再試行。
            bufferSize *= 2
            sb = New StringBuilder(bufferSize)
        Loop

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The text is returned as read, without the trimming the typed readers apply.
    ''' </summary>
    Public Function ReadValueString(section As String, key As String, Optional defaultValue As String = "") As String
        Return ReadStringRaw(section, key, defaultValue)
    End Function

    Public Function ReadValueInt(section As String, key As String, Optional defaultValue As Integer = 0) As Integer
        ' Passing the default as text means a missing key comes back as a string that parses to
        ' the same number; for example, 5 becomes "5" and then 5.
        Dim defaultString As String = defaultValue.ToString(CultureInfo.InvariantCulture)
        Dim iniValue As String = ReadStringRaw(section, key, defaultString).Trim()

        If String.IsNullOrEmpty(iniValue) Then
            Return defaultValue
        End If

        Dim resultValue As Integer
        ' NumberStyles.Integer accepts a sign and surrounding blanks but no group separators. So
        ' "1,000", or an overflowing value such as "3000000000", returns defaultValue instead of
        ' throwing.
        If Integer.TryParse(iniValue, NumberStyles.Integer, CultureInfo.InvariantCulture, resultValue) Then
            Return resultValue
        Else
            Return defaultValue
        End If
    End Function

    Public Function ReadValueUInt(section As String, key As String, Optional defaultValue As UInteger = 0) As UInteger
        Dim defaultString As String = defaultValue.ToString(CultureInfo.InvariantCulture)
        Dim iniValue As String = ReadStringRaw(section, key, defaultString).Trim()

        If String.IsNullOrEmpty(iniValue) Then
            Return defaultValue
        End If

        Dim resultValue As UInteger
        ' A negative value such as "-1" fails the unsigned parse and yields defaultValue.
        If UInteger.TryParse(iniValue, NumberStyles.Integer, CultureInfo.InvariantCulture, resultValue) Then
            Return resultValue
        Else
            Return defaultValue
        End If
    End Function

    Public Function ReadValueSingle(section As String, key As String, Optional defaultValue As Single = 0) As Single
        Dim defaultString As String = defaultValue.ToString(CultureInfo.InvariantCulture)
        Dim iniValue As String = ReadStringRaw(section, key, defaultString).Trim()

        If String.IsNullOrEmpty(iniValue) Then
            Return defaultValue
        End If

        Dim resultValue As Single
        ' NumberStyles.Float accepts a decimal point and an exponent, so "1.5e3" reads as 1500.
        If [Single].TryParse(iniValue, NumberStyles.Float, CultureInfo.InvariantCulture, resultValue) Then
            ' NaN and infinities, including text too large for Single, end at defaultValue, so
            ' callers only ever receive finite numbers.
            If [Single].IsNaN(resultValue) OrElse [Single].IsInfinity(resultValue) Then
                Return defaultValue
            End If
            Return resultValue
        Else
            Return defaultValue
        End If
    End Function

    Public Function ReadValueBool(section As String, key As String, Optional defaultValue As Boolean = False) As Boolean
        ' The default is written as "True" or "False", which Boolean.TryParse reads back on the
        ' next step.
        Dim defaultString As String = defaultValue.ToString()
        Dim iniValue As String = ReadStringRaw(section, key, defaultString).Trim()

        If String.IsNullOrEmpty(iniValue) Then
            Return defaultValue
        End If

        Dim resultValue As Boolean
        If Boolean.TryParse(iniValue, resultValue) Then
            Return resultValue
        End If

        ' Besides true or false in any letter case, only "1" and "0" are accepted; "yes" falls
        ' through to defaultValue.
        If iniValue = "1" Then Return True
        If iniValue = "0" Then Return False

        Return defaultValue
    End Function

    Public Sub WriteValueEx(section As String, key As String, value As String)
        ' Both branches yield zero on failure, so a failed write is reported identically on either
        ' platform.
        Dim nResult As Integer = If(IsWin32, WritePrivateProfileString(section, key, value, filePath), ManagedWrite(section, key, value))
        If nResult = 0 Then
            Dim msg As String = "[ERR][INI][WRI][" & filePath & "][" & section & "][" & key & "][" & value & "]"
            CM.DebOut(msg, LEVEL.ERR)
            CM.ErrMsg(msg, "")
        End If
    End Sub

    Public Sub WriteValueString(section As String, key As String, value As String)
        WriteValueEx(section, key, value)
    End Sub

    Public Sub WriteValueInt(section As String, key As String, value As Integer)
        ' The invariant culture keeps the text parseable by the matching reader whatever the
        ' current culture is.
        WriteValueEx(section, key, value.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub WriteValueUInt(section As String, key As String, value As UInteger)
        WriteValueEx(section, key, value.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub WriteValueSingle(section As String, key As String, value As Single)
        ' The decimal separator is always '.', matching the invariant parse in ReadValueSingle.
        WriteValueEx(section, key, value.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub WriteValueBool(section As String, key As String, value As Boolean)
        WriteValueEx(section, key, value.ToString())
    End Sub


    ''' <summary>
    ''' The profile API exists only on Windows (kernel32). Elsewhere (Mono) the same UTF-16 file is
    ''' read and written here: [section] and key=value lines, names compared ignoring case.
    ''' </summary>
    Private Shared ReadOnly IsWin32 As Boolean = (Environment.OSVersion.Platform = PlatformID.Win32NT)

    ''' <summary>
    ''' Returns the line of key in section, or -1; secEnd is the line after the section's last
    ''' entry (-1 when the section is missing).
    ''' </summary>
    Private Shared Function FindKey(lines As List(Of String), section As String, key As String, ByRef secEnd As Integer) As Integer
        ' For example, with lines "[A]", "x=1", "" and "[B]" and key y in section A, secEnd
        ' becomes 1, then 2 after x=1, stays 2 on the blank line, and the search stops at "[B]"
        ' returning -1. A new y then goes to index 2.
        Dim inSec As Boolean = False
        secEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim t As String = lines(i).Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                ' The search ends at the first header after the matching section, so only the
                ' first section with that name is ever searched.
                If inSec Then Return -1
                inSec = String.Equals(t.Substring(1, t.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If inSec Then secEnd = i + 1
            ElseIf inSec Then
                Dim p As Integer = t.IndexOf("="c)
                ' Requiring p > 0 skips lines that start with '='. The key is matched on the text
                ' before the first '='.
                If p > 0 AndAlso String.Equals(t.Substring(0, p).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
                ' Blank lines do not move secEnd, so inserted keys land right after the last
                ' non-blank line of the section.
                If t <> "" Then secEnd = i + 1
            End If
        Next
        Return -1
    End Function

    Private Function ManagedRead(section As String, key As String, defValue As String) As String
        If Not File.Exists(filePath) Then Return defValue
        Dim lines As New List(Of String)(File.ReadAllLines(filePath))
        Dim secEnd As Integer
        Dim i As Integer = FindKey(lines, section, key, secEnd)
        If i < 0 Then Return defValue
        ' The value is everything after the first '=', trimmed, so "a = b=c" yields "b=c".
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
    End Function

    Private Function ManagedWrite(section As String, key As String, value As String) As Integer
        Try
            Dim lines As New List(Of String)
            ' A missing file starts as an empty list, so the first write creates the file with a
            ' new section.
            If File.Exists(filePath) Then lines.AddRange(File.ReadAllLines(filePath))
            Dim secEnd As Integer
            Dim i As Integer = FindKey(lines, section, key, secEnd)
            If i >= 0 Then
                ' The whole line is rebuilt, so the key takes the caller's spelling and any
                ' original spacing around '=' is lost.
                lines(i) = key & "=" & value
            ElseIf secEnd >= 0 Then
                lines.Insert(secEnd, key & "=" & value)
            Else
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            End If
            ' The file is always rewritten whole as UTF-16 little-endian with a BOM, the same form
            ' EnsureIniUnicode produces.
            File.WriteAllLines(filePath, lines, New UnicodeEncoding(False, True))
            Return 1
        Catch ex As IOException
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        End Try
    End Function

    ' 実効性の高いパスチェック関数
    ' 呼び出し風景
    '   iniFile.CreateIniFileChecked(_iniFName, errText)
    Public Shared Function CreateIniFileChecked(
    ByVal iniFName As String,
    ByRef errText As String
) As iniFile

        ' errText is cleared first, so an empty errText together with a non-Nothing result means
        ' success.
        errText = ""

        If String.IsNullOrWhiteSpace(iniFName) Then
            errText = "INI path is empty"
            CM.DebOut($"[ERR][INI][Invalid Path][{iniFName}]", LEVEL.ERR)
            Return Nothing
        End If

        Dim fullPath As String = ""

        Try
            ' GetFullPath resolves a relative name against the current directory and throws on
            ' malformed paths. Storing the full path keeps later reads independent of how the
            ' profile API resolves bare file names.
            fullPath = Path.GetFullPath(iniFName)
        Catch ex As Exception
            errText = "Invalid INI path"
            Return Nothing
        End Try

        ' The directory test comes first, so a folder path gets its own message instead of "not
        ' found".
        If Directory.Exists(fullPath) Then
            errText = "INI path is directory"
            Return Nothing
        End If

        If Not File.Exists(fullPath) Then
            errText = "INI file not found"
            Return Nothing
        End If

        Return New iniFile(fullPath)

    End Function



    ' INI を UTF-16 LE + BOM に統一する
    Public Function EnsureIniUnicode(iniPath As String) As Boolean

        ' This method works on its iniPath argument, not on the instance's filePath. It exists
        ' because the Windows profile API only writes Unicode text to files that already start
        ' with a UTF-16 LE BOM.
        If String.IsNullOrWhiteSpace(iniPath) Then Return False

        Try
            Dim uni As Encoding = New UnicodeEncoding(False, True) ' UTF-16 LE + BOM

            ' ファイルが存在しない → 新規作成
            If Not File.Exists(iniPath) Then
                File.WriteAllText(iniPath, "", uni)
                Return True
            End If

            ' 現在のファイル bytes を読む
            Dim bytes = File.ReadAllBytes(iniPath)

            ' すでに UTF-16 LE (BOM: FF FE) なら変換不要
            If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
                Return True
            End If

            ' 書式を検出して文字列に戻す
            Dim text As String = ""

            ' UTF-8 and UTF-16 BE files have their BOM bytes skipped by offset, so the BOM never
            ' enters the text that is rewritten.
            If bytes.Length >= 3 AndAlso
           bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
                ' UTF-8 BOM
                text = Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3)

            ElseIf bytes.Length >= 2 AndAlso
            bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
                ' UTF-16 BE BOM
                text = Encoding.BigEndianUnicode.GetString(bytes, 2, bytes.Length - 2)

            Else
                ' BOM なし → ANSI（日本語 Windows の場合は CP932）
                text = Encoding.Default.GetString(bytes)
            End If

            ' UTF-16 LE + BOM で書き直し
            File.WriteAllText(iniPath, text, uni)
            Return True

        Catch ex As Exception
            ' Any failure is logged and reported as False, and the file is left as it was unless
            ' the rewrite itself failed partway.
            CM.DebOut("INI unicode convert failed: " & ex.Message, LEVEL.WARN)
            Return False
        End Try
    End Function


End Class
