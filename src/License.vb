Option Explicit On
Option Strict On

Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security
Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module LicenseCore

    ''' <summary>
    ''' Level value for no valid license
    ''' </summary>
    Public Const LIC_LEVEL_NG As Integer = 0

    ''' <summary>
    ''' Minimum level threshold for Normal
    ''' </summary>
    Public Const LIC_LEVEL_NORMAL As Integer = 2

    ''' <summary>
    ''' Minimum level threshold for Pro
    ''' </summary>
    Public Const LIC_LEVEL_PRO As Integer = 3

    ''' <summary>
    ''' Minimum level threshold for ProEX
    ''' </summary>
    Public Const LIC_LEVEL_PROEX As Integer = 4

    ''' <summary>
    ''' Minimum level threshold for Special
    ''' </summary>
    Public Const LIC_LEVEL_SPEC As Integer = 3

    ''' <summary>
    ''' Public Key FileName for Normal
    ''' </summary>
    Public Const FILE_PUB_NORMAL As String = "public_normal.pem"

    ''' <summary>
    ''' Public Key FileName for Pro
    ''' </summary>
    Public Const FILE_PUB_PRO As String = "public_pro.pem"

    ''' <summary>
    ''' Public Key FileName for ProEX
    ''' </summary>
    Public Const FILE_PUB_PROEX As String = "public_proex.pem"

    ''' <summary>
    ''' Verify the contents of the license key
    ''' </summary>
    ''' <param name="licenseKey">The content of the license key</param>
    ''' <param name="userId">User ID</param>
    ''' <param name="expectLevel">Expected level</param>
    ''' <param name="baseDir">Folder containing Public Key files</param>
    ''' <returns>LicenseResult (Success/failure, maximum level)</returns>
    Public Function VerifyLicenseKey(licenseKey As String, userId As String, expectLevel As Integer, baseDir As String) As LicenseResult

        ' A missing or unreadable key file keeps ContinueFallback True, so the caller may try
        ' another level. A key that can't be decoded sets it False, since no level can accept it.
        Dim rc As New LicenseResult(False, expectLevel, True)
        Dim sPubFileName As String
        Dim sPubFile As String
        Dim rkey As RSA
        Dim byData As Byte()
        Dim bySig As Byte()

        If expectLevel > LIC_LEVEL_PRO Then
            Return rc
        End If

        Select Case expectLevel
            Case LIC_LEVEL_PROEX
                sPubFileName = $"{baseDir}\{FILE_PUB_PROEX}"

            Case LIC_LEVEL_PRO
                sPubFileName = $"{baseDir}\{FILE_PUB_PRO}"

            Case LIC_LEVEL_NORMAL
                sPubFileName = $"{baseDir}\{FILE_PUB_NORMAL}"

            Case Else
                Return rc
        End Select

        sPubFile = LoadPemFile(sPubFileName)
        If sPubFile = "" Then
            CM.ErrMsg($"Public key not found.{vbCrLf}[{sPubFileName}]", "")
            Return rc
        End If

        rkey = LoadRsaPublicKeyFromPem(sPubFile)
        If rkey Is Nothing Then
            CM.ErrMsg("Failed to load public key.", "")
            Return rc
        End If

        ' The signature covers the UTF-8 bytes of userId, so the signer must encode the ID the
        ' same way. userId must not be Nothing, because GetBytes runs outside the Try.
        byData = Encoding.UTF8.GetBytes(userId)
        Try
            bySig = Convert.FromBase64String(licenseKey)
        Catch ex As ArgumentNullException
            CM.ErrMsg("License key is empty.", "")
            rc.ContinueFallback = False
            Return rc
        Catch ex As FormatException
            CM.ErrMsg("Invalid license key format.", "")
            rc.ContinueFallback = False
            Return rc
        End Try

        Try
            ' The signer must use SHA-256 with PKCS#1 v1.5 padding, or every key fails. A False
            ' result leaves fallback on.
            If rkey.VerifyData(byData, bySig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                rc.IsValid = True
                rc.ContinueFallback = False
            End If
        Catch ex As Exception
            ' An exception is treated like a mismatch: IsValid stays False and fallback stays on.
            CM.ErrMsg("License key verification failed.", "")
        End Try

        Return rc
    End Function

    Private Function LoadPemFile(path As String) As String

        ' An empty result is how the caller detects a missing or unreadable key, so errors here
        ' are only logged, never thrown.
        If String.IsNullOrEmpty(path) Then Return ""
        If Not File.Exists(path) Then
            CM.DebOut($"[ERR][LIC][PEM]Key file not found: {path}", CM.LVL_DEBUG)
            Return ""
        End If
        Try
            Return File.ReadAllText(path, Encoding.UTF8)
        Catch ex As Exception
            CM.DebOut($"[ERR][LIC][PEM]{ex.GetType().Name}: {ex.Message}", CM.LVL_ERR)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Load the public key from the PEM content
    ''' </summary>
    ''' <param name="pemText">PEM content</param>
    ''' <returns>The public key read.(Returns Nothing if reading fails.)</returns>
    Public Function LoadRsaPublicKeyFromPem(pemText As String) As RSA
        If String.IsNullOrWhiteSpace(pemText) Then Return Nothing

        Try
            ' PEM Read(PUBLIC KEY / RSA PUBLIC KEY)
            Dim reader = New PemReader(New StringReader(pemText))
            ' Only the first PEM object is read. Anything but an RSA public key, such as a key
            ' pair or an EC key, ends in Nothing.
            Dim obj = reader.ReadObject()

            ' BC The public key comes out in this format
            If TypeOf obj Is RsaKeyParameters Then
                Return DotNetUtilities.ToRSA(DirectCast(obj, RsaKeyParameters))
            End If

        Catch
            ' Reading failure: fall through and return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Extract Base64 text from PEM text
    ''' </summary>
    ''' <param name="pem">PEM content</param>
    ''' <returns>Base64 string</returns>
    Private Function ExtractBase64(pem As String) As String

        ' PEM内容からBase64部分のみ抽出
        Dim sb As New StringBuilder()
        ' Removing CR first makes CRLF and LF files split into the same lines.
        Dim lines As String() = pem.Replace(vbCr, "").Split(CChar(vbLf))

        For Each line As String In lines
            Dim trimmed As String = line.Trim()
            ' Blank lines and the BEGIN/END armor lines are dropped, leaving only the Base64 body.
            If trimmed.Length = 0 OrElse trimmed.StartsWith("-----") Then
                Continue For
            End If
            sb.Append(trimmed)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Parsing X.509 SubjectPublicKeyInfo (DER) to obtain RSAParameters
    ''' </summary>
    ''' <param name="x509Key">DER encoding data of X.509 SubjectPublicKeyInfo</param>
    ''' <returns>RSAParameters structure containing the Modulus and Exponent extracted from the public key.</returns>
    Private Function DecodeX509PublicKey(x509Key As Byte()) As RSAParameters

        ' Simple DER parser for RSA public key in X.509 SubjectPublicKeyInfo format
        Dim ms As New MemoryStream(x509Key)
        Dim br As New BinaryReader(ms)

        ' ---- Outer SEQUENCE ----
        Dim header As UInt16 = br.ReadUInt16()
        ' Bytes 30 81 read as a little-endian UInt16 give &H8130: a SEQUENCE with one length byte
        ' to skip. 30 82 gives &H8230, with two length bytes. A short-form length under 128 is
        ' rejected.
        If header = &H8130 Then
            br.ReadByte() ' Long length
        ElseIf header = &H8230 Then
            br.ReadInt16()
        Else
            Throw New CryptographicException("Invalid X509 header.")
        End If

        ' AlgorithmIdentifier
        header = br.ReadUInt16()
        If header <> &H300D Then
            Throw New CryptographicException("Invalid AlgorithmIdentifier.")
        End If
        ' 30 0D opens a 13-byte AlgorithmIdentifier: the OID tag, length and 9 content bytes (11
        ' bytes) plus NULL 05 00 (2 bytes), all skipped unchecked.
        br.ReadBytes(13) ' skip rsaEncryption OID and NULL

        ' BIT STRING
        If br.ReadByte() <> &H3 Then
            Throw New CryptographicException("Invalid BIT STRING tag.")
        End If
        ReadDerLength(br)
        ' The first BIT STRING content byte is the unused-bit count, which is not part of the key.
        br.ReadByte() ' unused bits

        ' ---- RSA public key sequence ----
        header = br.ReadUInt16()
        If header = &H8130 Then
            br.ReadByte()
        ElseIf header = &H8230 Then
            br.ReadInt16()
        Else
            Throw New CryptographicException("Invalid RSA sequence.")
        End If

        ' Modulus
        If br.ReadByte() <> &H2 Then
            Throw New CryptographicException("Invalid INTEGER tag for Modulus.")
        End If
        Dim modulusLength As Integer = ReadDerLength(br)
        Dim modulus As Byte() = br.ReadBytes(modulusLength)
        ' DER prefixes a 00 byte when the top bit is set, but RSAParameters wants unsigned
        ' big-endian. A 2048-bit modulus stored as 257 bytes becomes 256.
        If modulus.Length > 0 AndAlso modulus(0) = 0 Then
            ' The VB array bound is the upper index, so this allocates Length - 1 bytes.
            Dim tmp As Byte() = New Byte(modulus.Length - 2) {}
            Array.Copy(modulus, 1, tmp, 0, tmp.Length)
            modulus = tmp
        End If

        ' Exponent
        If br.ReadByte() <> &H2 Then
            Throw New CryptographicException("Invalid INTEGER tag for Exponent.")
        End If

        Dim exponentLength As Integer = ReadDerLength(br)
        Dim exponent As Byte() = br.ReadBytes(exponentLength)

        Return New RSAParameters() With {
            .Modulus = modulus,
            .Exponent = exponent
        }
    End Function

    ''' <summary>
    ''' Parsing DER length fields
    ''' </summary>
    ''' <param name="br">A BinaryReader object positioned at the beginning of the length field in the data stream</param>
    ''' <returns>Integer value indicating the length</returns>
    Private Function ReadDerLength(br As BinaryReader) As Integer

        Dim first As Byte = br.ReadByte()
        If (first And &H80) = 0 Then
            Return first
        End If

        ' Long form: the low 7 bits give how many big-endian length bytes follow. 82 01 0F gives
        ' 271, and 80 gives 0.
        Dim byteCount As Integer = first And &H7F
        Dim len As Integer = 0
        For i As Integer = 0 To byteCount - 1
            len = (len << 8) Or br.ReadByte()
        Next
        Return len
    End Function

    ''' <summary>
    ''' Applied to license validation results
    ''' </summary>
    Public Class LicenseResult
        ''' <summary>
        ''' Level carries the requested level whether or not verification succeeded.
        ''' </summary>
        Public Property IsValid As Boolean
        Public Property Level As Integer    ' Maximum level of license
        ''' <summary>
        ''' True means the caller may go on to try the next level.
        ''' </summary>
        Public Property ContinueFallback As Boolean


        ''' <summary>
        ''' Default constructor (Invalid State / Level 0 / Fallback Continues)
        ''' </summary>
        Public Sub New()
            IsValid = False
            Level = 0
            ContinueFallback = True
        End Sub

        ''' <summary>
        ''' Constructor (Verification result/level specified)
        ''' </summary>
        ''' <param name="ok">Verification result (True = Success / False = Failure)</param>
        ''' <param name="lvl">License level</param>
        Public Sub New(ok As Boolean, lvl As Integer)
            IsValid = ok
            Level = lvl
            ContinueFallback = True
        End Sub

        ''' <summary>
        ''' Constructor (Verification result / level / whether to continue fallback)
        ''' </summary>
        ''' <param name="ok">Verification result (True = Success / False = Failure)</param>
        ''' <param name="lvl">License level</param>
        ''' <param name="cont">Whether to continuing processing of the next Level</param>
        Public Sub New(ok As Boolean, lvl As Integer, cont As Boolean)
            IsValid = ok
            Level = lvl
            ContinueFallback = cont
        End Sub
    End Class

End Module

''' <summary>
''' Provides functionality to temporarily block keyboard and mouse input.
''' </summary>
Public Module AppInputBlocker

    ''' <summary>
    ''' filter is non-Nothing exactly while input is blocked. refCount counts nested Block calls.
    ''' </summary>
    Private filter As InputFilter = Nothing
    Private refCount As Integer = 0

    ''' <summary>
    ''' Blocks keyboard and mouse input.
    ''' </summary>
    ''' <param name="msg">Describe the purpose of the message</param>
    ''' <param name="timeoutMs">Timeout (milliseconds). 0 to disable. </param>
    Public Sub Block(msg As String, Optional timeoutMs As Integer = 0)

        ' Only the first Block installs the filter and the wait cursor. Nested calls just raise
        ' the count.
        If filter Is Nothing Then
            filter = New InputFilter()
            Application.AddMessageFilter(filter)
            Application.UseWaitCursor = True
            CM.DebOut($"[BLK][IN ][{msg}][CNT:{refCount}->1]", CM.LVL_DEBUG)
        Else
            CM.DebOut($"[BLK][IN ][{msg}][CNT:{refCount}->{refCount + 1}]", CM.LVL_DEBUG)
        End If

        refCount += 1

        ' One timer is shared, so each timed Block replaces the earlier deadline. When it expires,
        ' all nesting levels are released, not only this call's.
        If timeoutMs > 0 Then
            filter.StartTimeout(timeoutMs)
        End If

    End Sub

    ''' <summary>
    ''' Unblock keyboard and mouse input
    ''' </summary>
    ''' <param name="msg">Reason for unblocking</param>
    Public Sub Unblock(msg As String)

        If filter IsNot Nothing Then

            ' An extra Unblock clamps the count at 0 and leaves the filter in place instead of
            ' going negative.
            If refCount <= 0 Then
                refCount = 0
                CM.DebOut($"[BLK][OUT][{msg}][CNT:0][WARN:AlreadyReleased]", CM.LVL_DEBUG)
                Exit Sub
            End If
            CM.DebOut($"[BLK][OUT][{msg}][CNT:{refCount}->{refCount - 1}]", CM.LVL_DEBUG)

            refCount -= 1

            ' Only the Unblock that balances the last Block removes the filter.
            If refCount <= 0 Then
                ReleaseCore("FINAL:" & msg)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Force release regardless of reference count
    ''' </summary>
    ''' <param name="msg">Reason for release</param>
    Public Sub UnblockAll(msg As String)

        If filter IsNot Nothing Then
            CM.DebOut($"[BLK][UNA][{msg}][CNT:{refCount}->0]", CM.LVL_DEBUG)
            refCount = 0
            ReleaseCore("ALL:" & msg)
        End If

    End Sub

    ''' <summary>
    ''' Returns whether keyboard and mouse input is currently blocked.
    ''' </summary>
    ''' <returns>True if blocked, False if not blocked</returns>
    Public Function IsBlocked() As Boolean
        Return (filter IsNot Nothing)
    End Function

    Private Sub ReleaseCore(msg As String)

        ' Setting filter to Nothing makes IsBlocked False and lets the next Block install a fresh
        ' filter.
        If filter IsNot Nothing Then
            Application.RemoveMessageFilter(filter)
            filter.Dispose()
            filter = Nothing
            Application.UseWaitCursor = False
            CM.DebOut($"[BLK][REL][{msg}][CUR:OFF]", CM.LVL_DEBUG)
        End If

    End Sub

    ''' <summary>
    ''' Filter class that blocks internal mouse and keyboard operations
    ''' </summary>
    Private Class InputFilter
        Implements IMessageFilter

        ''' <summary>
        ''' A Tick-based timer raises its event on the UI thread through the message loop. WM_TIMER
        ''' is outside the blocked ranges, so the timeout still fires while input is blocked.
        ''' </summary>
        Private tmr As Timer = Nothing

        '--- Windows message constants (only those we want to block are described) ---
        Private Const WM_MOUSE_FIRST As Integer = &H200
        ''' <summary>
        ''' This covers client-area mouse messages up to the horizontal wheel. Non-client mouse
        ''' messages lie below &amp;H200 and pass, so title-bar drag and close stay usable.
        ''' </summary>
        Private Const WM_MOUSE_LAST As Integer = &H20E
        Private Const WM_KEYFIRST As Integer = &H100
        ''' <summary>
        ''' This range includes WM_CHAR and the system-key messages, so Alt combinations are
        ''' swallowed too.
        ''' </summary>
        Private Const WM_KEYLAST As Integer = &H109
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONUP As Integer = &H202

        '--- Exclusion (allowing) messages ---
        Private Const WM_COMMAND As Integer = &H111
        Private Const WM_SYSCOMMAND As Integer = &H112
        Private Const WM_MENUCOMMAND As Integer = &H126

        ''' <summary>
        ''' Restart the timeout timer
        ''' </summary>
        ''' <param name="timeoutMs">Timeout duration in ms</param>
        Public Sub StartTimeout(timeoutMs As Integer)

            ' A zero or negative timeout is ignored and any running timer is left as it is.
            If timeoutMs > 0 Then
                ' stop and dispose only when timer non-null (avoid NullReferenceException)
                If tmr IsNot Nothing Then
                    ' The old timer is stopped before it is replaced, so only the newest deadline
                    ' can fire.
                    tmr.Stop()
                    tmr.Dispose()
                    tmr = Nothing
                End If

                tmr = New Timer()
                tmr.Interval = timeoutMs
                AddHandler tmr.Tick, AddressOf OnTimeout
                tmr.Start()
            End If
        End Sub

        ''' <summary>
        ''' Timeout timing release processing
        ''' </summary>
        ''' <param name="sender">Event source</param>
        ''' <param name="e">Event parameters</param>
        Private Sub OnTimeout(sender As Object, e As EventArgs)

            ' A timeout ignores the reference count and fully releases the block.
            UnblockAll("TIMEOUT")

        End Sub

        ''' <summary>
        ''' Message filter by PreFilterMessage
        ''' </summary>
        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

            ' The control lookup only feeds the log. Windows that aren't Forms controls log blank
            ' names.
            Dim ctrl As Control = Control.FromHandle(m.HWnd)
            Dim name As String = ""
            Dim typeName As String = ""
            If ctrl IsNot Nothing Then
                name = ctrl.Name
                typeName = ctrl.GetType().Name
            End If

            '--- Keyboard message ---
            If m.Msg >= WM_KEYFIRST AndAlso m.Msg <= WM_KEYLAST Then
                CM.DebOut($"[BLK][MSG][0x{m.Msg:X}][{typeName}:{name}][HWND:0x{m.HWnd.ToInt64():X}][FILTER:YES]", CM.LVL_DEBUG)
                Return True
            End If

            '--- Mouse message ---
            If m.Msg >= WM_MOUSE_FIRST AndAlso m.Msg <= WM_MOUSE_LAST Then
                ' Only button down/up are logged, to keep mouse moves from flooding the log. All
                ' mouse messages in range are still blocked.
                If m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONUP Then
                    CM.DebOut($"[BLK][MSG][0x{m.Msg:X}][{typeName}:{name}][HWND:0x{m.HWnd.ToInt64():X}][FILTER:YES]", CM.LVL_DEBUG)
                End If
                Return True
            End If

            '--- Exceptions (allowed to go through) ---
            If m.Msg = WM_COMMAND OrElse m.Msg = WM_SYSCOMMAND OrElse m.Msg = WM_MENUCOMMAND Then
                CM.DebOut($"[BLK][MSG][0x{m.Msg:X}][{typeName}:{name}][HWND:0x{m.HWnd.ToInt64():X}][FILTER:NO]", CM.LVL_DEBUG)
            End If

            Return False

        End Function

        ''' <summary>
        ''' Completely releases resources associated with this filter.
        ''' </summary>
        ''' <remarks>
        ''' Releases resources when unnecessary.
        ''' </remarks>
        Public Sub Dispose()
            If tmr IsNot Nothing Then
                tmr.Stop()
                ' Detaching the handler ensures no later tick can call UnblockAll after this
                ' filter is released.
                RemoveHandler tmr.Tick, AddressOf OnTimeout
                tmr.Dispose()
                tmr = Nothing
            End If
        End Sub

    End Class

End Module
