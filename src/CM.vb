' Shared helpers for a Windows Forms program: debug-level bit flags and a mutable output mask and
' filter, message boxes titled with the assembly title, depth-first menu and toolbar lookups, a
' breadth-first walk that collects context menus, and paths built from the entry assembly name and
' Globals.DATA_BASE_DIR. Strings are encrypted with AES, and EncryptString and DecryptString only
' round-trip because both derive the key and IV from the password the same way. ListView copy
' routines clone every item, and CopySelectedListViewItems reports its progress through
' ProgressHub. Local time text is read into an unspecified-kind DateTime by ParseLocalTimeCore,
' and ParseLocalTimeToUtc then converts it using the given zone, Globals.myTimeZone or the system
' zone. GetExeExtFileName chains GetAppName and GetAppDataFolder, so a DATA_BASE_DIR override
' changes every file path built from it.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text


Module CM
    '######################################################################
    '# define
    '######################################################################
    '======================================================================
    'Debug Level
    '======================================================================
    Public Const LVL_LOG As UInt32 = &H80000000UI        '[2147483648]Debug Log console file
    ''' <summary>
    ''' Levels are single-bit flags so they can be tested against a mask: INFO is bit 0, the four
    ''' error levels are bits 4 to 7, DEBUG is bit 30 and LOG is bit 31.
    ''' </summary>
    Public Const LVL_DEBUG As UInt32 = &H40000000UI      '[1073741824]Debug
    Public Const LVL_ERR_CRTICAL As UInt32 = 16
    Public Const LVL_ERR_HIGH As UInt32 = 32
    Public Const LVL_ERR_LOW As UInt32 = 64
    Public Const LVL_ERR As UInt32 = 128
    Public Const LVL_INFO As UInt32 = 1

    '======================================================================
    'Debug Level Setting
    '======================================================================
    Public Const DEBOUT_ALL As UInt32 = &H7FFFFFFF
    ''' <summary>
    ''' &amp;H7FFFFFFF sets every bit except bit 31, so DEBOUT_ALL and DEBOUT_DEBUG include DEBUG,
    ''' INFO and all error levels but not LVL_LOG.
    ''' </summary>
    Public Const DEBOUT_DEBUG As UInt32 = &H7FFFFFFF
    ''' <summary>
    ''' &amp;H81 is 128 + 1, which selects exactly LVL_ERR and LVL_INFO.
    ''' </summary>
    Public Const DEBOUT_RELEASE As UInt32 = &H81
    Public Const DEBOUT_NOTHING As UInt32 = &H0
    ''' <summary>
    ''' Public and writable at run time; it starts with no bits set.
    ''' </summary>
    Public DEBUG_MASK As UInt32 = DEBOUT_NOTHING

    '======================================================================
    'Debug Custom Filter
    '======================================================================
    Public DEBOUT_FILTER As String = ""


    '######################################################################
    '# const value
    '######################################################################
    Private Const SALT_STRING As String = "PHHQ@369@VkS"


    Public Function GetTimeStringNow() As String
        Dim dtNow As DateTime
        Dim fraction As Long

        dtNow = DateTime.Now
        ' Ticks are 100 ns units, so the remainder after whole seconds (0 to 9,999,999) divided by
        ' 10,000 gives 0 to 999 ms; a remainder of 4,567,890 ticks yields 456. DateTime.Now is
        ' read once so the seconds and the fraction come from the same instant.
        fraction = (dtNow.Ticks Mod TimeSpan.TicksPerSecond) \ TimeSpan.TicksPerMillisecond
        ' D3 pads the milliseconds to three digits, so 7 ms prints as ".007".
        Return dtNow.ToString("yyyy-MM-dd HH:mm:ss") & "." & fraction.ToString("D3")
    End Function

    '######################################################################
    '# Set Debug Filter
    '######################################################################
    Public Sub SetDebOutFilter(ByVal prefix As String)
        ' A Nothing prefix is stored as "", so DEBOUT_FILTER is never Nothing after this call.
        CM.DEBOUT_FILTER = If(prefix, "")
    End Sub

    '######################################################################
    '# Debug Output
    '######################################################################
    Public Sub DebOut(ByVal msg As String, Optional ByVal lvl As UInt32 = LVL_DEBUG)
    End Sub


    '######################################################################
    '# Confirm Popup
    '######################################################################
    Public Function ConfirmMsg(ByVal msg As String, Optional title As String = "") As System.Windows.Forms.DialogResult
        Dim ret As DialogResult
        Dim titleMsg As String
        Dim asm As Assembly
        Dim productName As String

        'プロダクト名を取得
        asm = Assembly.GetExecutingAssembly()
        ' The title is Nothing when the assembly has no AssemblyTitleAttribute; String.Format then
        ' renders it as empty, giving a caption such as " - Confirm".
        productName = asm.GetCustomAttribute(Of AssemblyTitleAttribute)?.Title

        If title <> "" Then
            titleMsg = String.Format("{0} - {1}", productName, title)
        Else
            titleMsg = String.Format("{0} - Confirm", productName)
        End If

        ' Button2 (No) is the default, so pressing Enter does not confirm; the caller gets
        ' DialogResult.Yes or DialogResult.No.
        ret = MessageBox.Show(msg, String.Format("{0}", titleMsg), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        ' The message is passed to DebOut only after the dialog has been closed.
        CM.DebOut(msg, LVL_DEBUG)
        Return ret
    End Function

    Public Sub ErrMsg(ByVal msg As String, Optional title As String = "")
        Dim asm As Assembly
        Dim productName As String
        Dim titleMsg As String

        'プロダクト名を取得
        asm = Assembly.GetExecutingAssembly()
        productName = asm.GetCustomAttribute(Of AssemblyTitleAttribute)?.Title

        If title <> "" Then
            titleMsg = String.Format("{0} - {1}", productName, title)
        Else
            titleMsg = String.Format("{0} - Error", productName)
        End If

        ' Same caption rule as ConfirmMsg, with "Error" as the fallback title; the message goes to
        ' DebOut at LVL_ERR.
        MessageBox.Show(msg, String.Format("{0}", titleMsg), MessageBoxButtons.OK, MessageBoxIcon.Error)
        CM.DebOut(msg, LVL_ERR)
    End Sub

    Public Sub InfoMsg(ByVal msg As String, Optional title As String = "")
        Dim asm As Assembly
        Dim productName As String
        Dim titleMsg As String

        'プロダクト名を取得
        asm = Assembly.GetExecutingAssembly()
        productName = asm.GetCustomAttribute(Of AssemblyTitleAttribute)?.Title

        If title <> "" Then
            titleMsg = String.Format("{0} - {1}", productName, title)
        Else
            titleMsg = String.Format("{0} - Information", productName)
        End If

        ' Same caption rule, with "Information" as the fallback title; logged at LVL_INFO.
        MessageBox.Show(msg, String.Format("{0}", titleMsg), MessageBoxButtons.OK, MessageBoxIcon.Information)
        CM.DebOut(msg, LVL_INFO)
    End Sub

    '######################################################################
    '# FindMenuItemText
    '######################################################################
    'MenuStrip配下を全部なめて[Text]でMenuItemを探す
    Public Function FindMenuItemText(menuStrip As System.Windows.Forms.MenuStrip, itemText As String) As System.Windows.Forms.ToolStripMenuItem
        Dim ret As System.Windows.Forms.ToolStripMenuItem = Nothing
        Dim item As System.Windows.Forms.ToolStripMenuItem


        ' In VB a Nothing string compares equal to "", so a Nothing itemText also returns Nothing
        ' without searching.
        If itemText = "" Then
            ret = Nothing
        Else
            ' OfType skips separators and other non-menu items; top-level items are searched in
            ' order, and the first match found depth-first wins.
            For Each item In menuStrip.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)()
                ret = FindMenuItemTextSub(item, itemText)
                If ret IsNot Nothing Then
                    Exit For
                End If
            Next
        End If

        Return ret
    End Function

    'MenuItem配下を全部なめて[Text]でMenuItemを探す
    Public Function FindMenuItemTextSub(rootItem As System.Windows.Forms.ToolStripMenuItem, itemText As String) As System.Windows.Forms.ToolStripMenuItem
        Dim ret As System.Windows.Forms.ToolStripMenuItem = Nothing
        Dim item As System.Windows.Forms.ToolStripMenuItem = Nothing

        ' Pre-order search: the root is tested before its drop-down children. The method is public
        ' and has no empty-text guard, so calling it directly with "" matches any item whose Text
        ' is empty.
        If rootItem.Text = itemText Then
            ret = rootItem
        Else
            For Each item In rootItem.DropDownItems.OfType(Of System.Windows.Forms.ToolStripMenuItem)()
                ret = FindMenuItemTextSub(item, itemText)
                If ret IsNot Nothing Then
                    Exit For
                End If
            Next
        End If

        Return ret
    End Function


    '######################################################################
    '# FindMenuItemName
    '######################################################################
    'MenuStrip配下を全部なめて[Name]でMenuItemを探す
    Public Function FindMenuItemName(menuStrip As System.Windows.Forms.MenuStrip, itemName As String) As System.Windows.Forms.ToolStripMenuItem
        Dim ret As System.Windows.Forms.ToolStripMenuItem = Nothing
        Dim item As System.Windows.Forms.ToolStripMenuItem = Nothing


        If itemName = "" Then
            ret = Nothing

        Else
            For Each d In menuStrip.Items
                ' Precondition: every top-level item must be a ToolStripMenuItem, because CType
                ' throws InvalidCastException on any other ToolStripItem.
                item = CType(d, System.Windows.Forms.ToolStripMenuItem)
                ret = FindMenuItemByNameSub(item, itemName)
                If ret IsNot Nothing Then
                    Exit For
                End If
            Next

        End If

        Return ret
    End Function

    'MenuItem配下を全部なめて[Name]でMenuItemを探す
    Private Function FindMenuItemByNameSub(rootItem As System.Windows.Forms.ToolStripMenuItem, itemName As String) As System.Windows.Forms.ToolStripMenuItem
        Dim ret As System.Windows.Forms.ToolStripMenuItem = Nothing
        Dim item As System.Windows.Forms.ToolStripMenuItem = Nothing


        ' Pre-order name match; FindMenuItemName and FindContextItemName both rely on this to
        ' reach nested drop-downs.
        If rootItem.Name = itemName Then
            ret = rootItem
        Else
            For Each d As ToolStripItem In rootItem.DropDownItems
                If TypeOf d Is ToolStripSeparator Then
                    Continue For
                End If

                ' Beyond the explicit separator skip, TryCast also passes over any other non-menu
                ' item, such as combo boxes or text boxes.
                item = TryCast(d, ToolStripMenuItem)
                If item IsNot Nothing Then
                    ret = FindMenuItemByNameSub(item, itemName)
                    If ret IsNot Nothing Then
                        Exit For
                    End If
                End If
            Next
        End If

        Return ret
    End Function

    Public Function FindButtonName(toolStrip As ToolStrip, btnName As String) As ToolStripButton
        Dim ret As ToolStripButton

        If btnName = "" Then
            ret = Nothing
        Else
            ret = Nothing
            ' Only the strip's direct items are checked, and drop-downs are not entered; the first
            ' ToolStripButton with a matching Name is returned.
            For Each item As ToolStripItem In toolStrip.Items
                If TypeOf item Is ToolStripButton Then
                    Dim btn As ToolStripButton = CType(item, ToolStripButton)
                    If btn.Name = btnName Then
                        ret = btn
                        Exit For
                    End If
                End If
            Next
        End If

        Return ret
    End Function

    Public Function CollectContextMenus(ByVal root As Control) As List(Of ContextMenuStrip)
        Dim ret As New List(Of ContextMenuStrip)
        ' The queue gives a breadth-first walk: root first, then its children level by level, so
        ' the list follows the order in which menus are first seen.
        Dim queue As New Queue(Of Control)
        Dim ctrl As Control
        Dim ctxMenu As ContextMenuStrip

        ' A Nothing root yields an empty list rather than Nothing.
        If root Is Nothing Then
            Return ret
        End If

        queue.Enqueue(root)

        While queue.Count > 0
            ctrl = queue.Dequeue()

            ' このコントロールに ContextMenuStrip が設定されてるか
            ctxMenu = ctrl.ContextMenuStrip
            If ctxMenu IsNot Nothing Then
                ' Several controls can share one ContextMenuStrip, so Contains keeps each menu
                ' only once.
                If Not ret.Contains(ctxMenu) Then
                    ret.Add(ctxMenu)
                End If
            End If

            ' 子コントロールも探す
            For Each child As Control In ctrl.Controls
                queue.Enqueue(child)
            Next
        End While

        Return ret
    End Function

    Public Function FindContextItemName(ctx As ContextMenuStrip, itemName As String) As ToolStripMenuItem
        Dim ret As System.Windows.Forms.ToolStripMenuItem

        ret = Nothing

        ' A Nothing menu or an empty name returns Nothing without searching.
        If ctx Is Nothing OrElse String.IsNullOrEmpty(itemName) Then
            Return Nothing
        End If

        For Each d As ToolStripItem In ctx.Items
            If TypeOf d Is ToolStripSeparator Then
                Continue For
            End If

            Dim item As ToolStripMenuItem = TryCast(d, ToolStripMenuItem)
            If item IsNot Nothing Then
                ' Delegating to FindMenuItemByNameSub searches each top item's whole drop-down
                ' tree before the next top item.
                ret = FindMenuItemByNameSub(item, itemName)
                If ret IsNot Nothing Then
                    Return ret
                End If
            End If
        Next

        Return ret
    End Function

    Public Function AppGetVersion() As String
        Dim asm As Assembly
        Dim ver As Version

        asm = Assembly.GetExecutingAssembly()
        ver = asm.GetName().Version

        Return ver.ToString()
    End Function

    Public Sub SetSelectAllOnEnter(ctrl As Control)
        For Each child As Control In ctrl.Controls
            ' Each call adds another handler, so calling this twice on the same tree makes
            ' SelectAllText run twice per Enter.
            If TypeOf child Is TextBox OrElse TypeOf child Is NumericUpDown Then
                AddHandler child.Enter, AddressOf SelectAllText
            End If
            ' Recursion continues into every child, including matched ones, so nested panels and
            ' group boxes are covered.
            SetSelectAllOnEnter(child)
        Next
    End Sub

    Private Sub SelectAllText(sender As Object, e As EventArgs)
        Dim ctrl As Control = CType(sender, Control)
        If TypeOf ctrl Is TextBox Then
            CType(ctrl, TextBox).SelectAll()
        ElseIf TypeOf ctrl Is NumericUpDown Then
            Dim nud = CType(ctrl, NumericUpDown)
            ' NumericUpDown has no SelectAll here, so Select(start, length) over the whole
            ' displayed text is used instead.
            nud.Select(0, nud.Text.Length)
        End If
    End Sub

    Public Function GetAppName() As String
        ' A host without an entry assembly (a test runner) falls back to this program's own file.
        Dim exePath As String = If(System.Reflection.Assembly.GetEntryAssembly(), System.Reflection.Assembly.GetExecutingAssembly()).Location

        ' Only the file name without its extension, so "Tool.exe" gives "Tool".
        Return Path.GetFileNameWithoutExtension(exePath)
    End Function


    Public Function GetAppDataFolder() As String
        Dim folderPath As String
        Dim appName As String

        appName = CM.GetAppName()

        ' A non-empty Globals.DATA_BASE_DIR overrides the default; Nothing compares equal to "" in
        ' VB and falls back. The folder is only computed here, never created.
        If Globals.DATA_BASE_DIR <> "" Then
            folderPath = Globals.DATA_BASE_DIR
        Else
            ' The default is the roaming ApplicationData folder plus the program name, for example
            ' ...\AppData\Roaming\Tool.
            folderPath = Path.Combine(
                             Environment.GetFolderPath(
                               Environment.SpecialFolder.ApplicationData),
                             appName
                         )
        End If

        Return folderPath
    End Function

    Public Function GetAppInstallFolder() As String
        Return System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
    End Function

    Public Function GetExeExtFileName(ext As String) As String
        Dim folder As String
        Dim appName As String

        appName = CM.GetAppName()
        folder = CM.GetAppDataFolder()

        ' ext is expected without a dot: "ini" gives <data folder>\Tool.ini, while ".ini" would
        ' give "Tool..ini".
        Return Path.Combine(folder, appName & "." & ext)
    End Function

    Public Function EncryptString(ByVal plainText As String, ByVal password As String) As String
        Dim salt As Byte() = Encoding.UTF8.GetBytes(SALT_STRING)
        ' PBKDF2 with SHA-256, 10,000 iterations and a fixed salt means the same password always
        ' yields the same key and IV, so the same plaintext and password always produce the same
        ' ciphertext.
        Dim keyGen As New Rfc2898DeriveBytes(password, salt, 10000, HashAlgorithmName.SHA256)

        Using aesAlg As Aes = Aes.Create()
            ' The key (32 bytes) is taken before the IV (16 bytes) from one derivation stream;
            ' DecryptString must request the same sizes in the same order, or it derives a
            ' different key and IV.
            aesAlg.Key = keyGen.GetBytes(32) ' 256-bit
            aesAlg.IV = keyGen.GetBytes(16)

            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                    ' Aes.Create defaults to CBC with PKCS7 padding, so output is a whole number
                    ' of 16-byte blocks: a 5-byte UTF-8 input becomes 16 bytes, or 24 Base64
                    ' characters.
                    Dim data As Byte() = Encoding.UTF8.GetBytes(plainText)
                    cs.Write(data, 0, data.Length)
                    ' FlushFinalBlock writes the padded last block; ms.ToArray is read before the
                    ' streams are disposed, and without this flush the final block would be
                    ' missing.
                    cs.FlushFinalBlock()
                    Return Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
        End Using
    End Function

    Public Function DecryptString(ByVal cipherText As String, ByVal password As String) As String
        Dim salt As Byte() = Encoding.UTF8.GetBytes(SALT_STRING)
        Dim keyGen As New Rfc2898DeriveBytes(password, salt, 10000, HashAlgorithmName.SHA256)

        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = keyGen.GetBytes(32) ' 256-bit
            aesAlg.IV = keyGen.GetBytes(16)

            ' Input that is not valid Base64 throws FormatException here, before any decryption
            ' happens.
            Dim buffer As Byte() = Convert.FromBase64String(cipherText)
            Using ms As New MemoryStream()
                Using cs As New CryptoStream(ms, aesAlg.CreateDecryptor(), CryptoStreamMode.Write)
                    cs.Write(buffer, 0, buffer.Length)
                    ' With a wrong password the padding check normally fails at this point and a
                    ' CryptographicException is thrown instead of garbage being returned.
                    cs.FlushFinalBlock()
                    Return Encoding.UTF8.GetString(ms.ToArray())
                End Using
            End Using
        End Using
    End Function

    Public Sub ValueWithinRange(nud As NumericUpDown, targetValue As Single, defaultValue As Single)
        ' A target outside Minimum..Maximum is replaced by defaultValue, so with range 0..10, a
        ' target of 12 and a default of 5, the control shows 5. defaultValue itself is not
        ' checked, so it must lie in range or the Value setter throws.
        If targetValue < CSng(nud.Minimum) OrElse targetValue > CSng(nud.Maximum) Then
            nud.Value = CDec(defaultValue)
        Else
            nud.Value = CDec(targetValue)
        End If
    End Sub

    Public Function RemoveFilePathFromTitle(title As String) As String
        Dim ret As String
        Dim index As Integer
        index = title.LastIndexOf("\"c)

        ' Only a backslash splits the path: "C:\data\a.txt" gives "a.txt". A title with no
        ' backslash, or one ending in a backslash, is returned unchanged.
        If index >= 0 AndAlso index < title.Length - 1 Then
            ret = title.Substring(index + 1)
        Else
            ret = title
        End If

        Return ret
    End Function

    Public Sub NumUndo(nud As System.Windows.Forms.NumericUpDown)
        ' Acts only when the user has emptied the text box; the last committed Value is written
        ' back as text.
        If String.IsNullOrEmpty(nud.Text) = True Then
            Dim val As Decimal = nud.Value

            ' Whole values are shown with two decimals, so 3 becomes "3.00"; fractional values use
            ' the default ToString, so 2.5 stays "2.5". Both use the current culture.
            If val <> System.Math.Truncate(val) Then
                nud.Text = val.ToString()
            Else
                nud.Text = val.ToString("0.00")
            End If

            ' Puts the caret at the end of the restored text, with nothing selected.
            nud.Select(nud.Text.Length, 0)
        End If

    End Sub

    Public Function InvertColor(col As System.Drawing.Color) As System.Drawing.Color
        Dim r As Integer = 255 - col.R
        Dim g As Integer = 255 - col.G
        Dim b As Integer = 255 - col.B

        ' Alpha is kept and each RGB channel is mirrored, so (10, 200, 255) becomes (245, 55, 0).
        Return System.Drawing.Color.FromArgb(col.A, r, g, b)
    End Function

    Public Function ReplaceCharAt(input As String, position As Integer, newChar As Char) As String
        ' position is 1-based: "abc", 2, "X"c gives "aXc". A position of 0 or one past the length
        ' returns the input unchanged.
        Dim index As Integer = position - 1
        If index < 0 OrElse index >= input.Length Then
            Return input
        End If

        Dim charArray As Char() = input.ToCharArray()
        charArray(index) = newChar
        Return New String(charArray)
    End Function

    Public Sub CopyListViewAll(ByVal dst As ListView, ByVal src As ListView)
        If src Is Nothing Then
            Exit Sub
        End If

        ' BeginUpdate suppresses redraw, and EndUpdate sits in Finally so drawing resumes even if
        ' cloning throws. A Nothing src leaves dst untouched.
        dst.BeginUpdate()
        Try
            ' 既存の項目・カラムをクリア
            dst.Clear()

            ' 1) カラムの複製
            For Each col As ColumnHeader In src.Columns
                ' Only text, width and alignment are copied for each column.
                dst.Columns.Add(col.Text, col.Width, col.TextAlign)
            Next

            ' 2) 行(ListViewItem)の複製
            For Each item As ListViewItem In src.Items
                ' A ListViewItem can belong to only one ListView, so the clone is added; adding
                ' the original item would throw.
                dst.Items.Add(CType(item.Clone(), ListViewItem))
            Next
        Finally
            dst.EndUpdate()
        End Try
    End Sub

    Public Sub CopyListViewItemsOnly(ByVal dst As ListView, ByVal src As ListView)
        If src Is Nothing Then
            Exit Sub
        End If

        dst.BeginUpdate()
        Try
            ' 行のみクリア（カラムは維持）
            dst.Items.Clear()

            ' 行(ListViewItem)の複製
            For Each item As ListViewItem In src.Items
                dst.Items.Add(CType(item.Clone(), ListViewItem))
            Next
        Finally
            dst.EndUpdate()
        End Try
    End Sub

    Public Sub CopySelectedListViewItems(ByVal dst As ListView, ByVal src As ListView, maxCount As Integer)
        Dim total As Integer
        Dim cnt As Integer
        Dim progressTitle As String

        ' With no source or no selection, dst is not cleared and no progress is shown.
        If src Is Nothing OrElse src.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        total = src.SelectedItems.Count
        cnt = 0
        progressTitle = "Copying Data"
        ' PROGRESS_BEGIN is paired with PROGRESS_END in Finally, so progress is ended on every
        ' path after this point, including the early exit.
        ProgressHub.PROGRESS_BEGIN(progressTitle, False, "MAP", False)

        dst.BeginUpdate()
        Try
            ' 行のみクリア（カラムは維持）
            dst.Items.Clear()

            ' 行(ListViewItem)の複製
            For Each item As ListViewItem In src.SelectedItems
                ' A negative maxCount means no limit. With maxCount 0 the first pass stops,
                ' leaving dst empty after the error message; Exit Sub still runs the Finally
                ' block.
                If maxCount >= 0 AndAlso dst.Items.Count >= maxCount Then
                    ErrMsg("Copy stopped because the maximum limit (" & maxCount.ToString() & ") was reached.", "")
                    Exit Sub
                End If

                Dim newItem As ListViewItem = CType(item.Clone(), ListViewItem)

                ' Name and Tag are set explicitly on the clone so that lookups by key and any
                ' attached object carry over.
                newItem.Name = item.Name
                newItem.Tag = item.Tag

                dst.Items.Add(newItem)

                cnt += 1
                ' Reports cnt of total selected items, for example 3 of 10.
                ProgressHub.PROGRESS_UPDATEEX(cnt, total, progressTitle, 5, False, "MAP", False, 100)

            Next
        Finally
            dst.EndUpdate()
            ProgressHub.PROGRESS_END(progressTitle, False, "MAP", False)

        End Try
    End Sub

    Public Function FormatDurationMs(ts As TimeSpan) As String
        ' Under one day the output is hours:minutes:seconds.ms, so 1 h 2 min 3.004 s gives
        ' "01:02:03.004". From one day up, whole days are prefixed: 1 day 2 h gives
        ' "1:02:00:00.000".
        If ts.TotalDays >= 1 Then
            Return String.Format(
            CultureInfo.InvariantCulture,
            "{0}:{1:00}:{2:00}:{3:00}.{4:000}",
            CInt(Math.Floor(ts.TotalDays)), ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds
        )
        Else
            Return String.Format(
            CultureInfo.InvariantCulture,
            "{0:00}:{1:00}:{2:00}.{3:000}",
            ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds
        )
        End If
    End Function

    Public Sub DelayBlocking(ms As Integer)
        ' Blocks the calling thread; called on the UI thread, it freezes the window for ms
        ' milliseconds.
        Threading.Thread.Sleep(ms)
    End Sub

    Public Function DelayAsync(ms As Integer, Optional token As Threading.CancellationToken = Nothing) As Threading.Tasks.Task
        ' The default token cannot be cancelled, so the plain overload is used; with a cancellable
        ' token the task ends cancelled when the token fires.
        If token.CanBeCanceled Then
            Return Threading.Tasks.Task.Delay(ms, token)
        Else
            Return Threading.Tasks.Task.Delay(ms)
        End If
    End Function

    Public Function GetColorFromIni(ByVal iniFile As iniFile, ByVal section As String, ByVal key As String, ByVal defaultColor As Drawing.Color) As Drawing.Color
        Dim s As String
        Dim htmlColor As String
        s = iniFile.ReadValueString(section, key, Nothing)

        ' A missing or blank value returns defaultColor without attempting to parse.
        If String.IsNullOrWhiteSpace(s) Then
            Return defaultColor
        End If

        htmlColor = s.Trim()
        ' Adding "#" lets both "FF0000" and "#FF0000" be read as the same HTML color.
        If Not htmlColor.StartsWith("#") Then
            htmlColor = "#" & htmlColor
        End If

        Try
            Return Drawing.ColorTranslator.FromHtml(htmlColor)
        Catch ex As Exception
            DebOut($"[ERR][COR][{section}][{key}][{s}][{ex.Message}]", CM.LVL_ERR)
            Return defaultColor
        End Try
    End Function

    Public Sub InitNumeric(nud As NumericUpDown,
                       min As Decimal,
                       max As Decimal,
                       defValue As Decimal)

        If nud Is Nothing Then
            Exit Sub
        End If

        '=== 範囲を正規化（min > max なら交換） ===
        Dim vmin As Decimal = min
        Dim vmax As Decimal = max
        ' Reversed bounds are swapped, so min 10, max 1 and default 20 give a range of 1..10 and a
        ' value of 10.
        If vmin > vmax Then
            Dim t As Decimal = vmin
            vmin = vmax
            vmax = t
        End If

        '=== 既定値を範囲内に収める ===
        Dim val As Decimal = defValue
        If val < vmin Then val = vmin
        If val > vmax Then val = vmax

        '=== チラつき・中間イベント抑止 ===
        CType(nud, ISupportInitialize)?.BeginInit()
        nud.SuspendLayout()

        Try
            '=== 範囲を先に設定 → Value をクランプしてから設定 ===
            nud.Minimum = vmin
            nud.Maximum = vmax

            '最終クランプ再チェック（Min/Max 更新後に評価するのが安全）
            If val < nud.Minimum Then val = nud.Minimum
            If val > nud.Maximum Then val = nud.Maximum
            nud.Value = val

        Finally
            nud.ResumeLayout()
            CType(nud, ISupportInitialize)?.EndInit()
        End Try

    End Sub

    Public Sub UiPost(ctrl As Control, action As [Action])
        If ctrl Is Nothing Then
            Exit Sub
        End If

        ' Before a handle exists InvokeRequired cannot be relied on, so the action then runs
        ' synchronously on the calling thread. Otherwise BeginInvoke queues it and returns at
        ' once, and exceptions surface on the UI thread. A Nothing control means the action never
        ' runs.
        If ctrl.IsHandleCreated AndAlso ctrl.InvokeRequired Then
            ctrl.BeginInvoke(action) ' 非同期
        Else
            action()
        End If
    End Sub

    Public Sub SafeExit()
        ' Ends the message loop of the current thread only, rather than every thread as
        ' Application.Exit does.
        Application.ExitThread()
    End Sub

    Public Function SelectOneItemByIndex( _
        lv As ListView, _
        index As Integer, _
        Optional clearOldSelection As Boolean = True, _
        Optional ensureVisible As Boolean = True, _
        Optional focusAfterSelect As Boolean = True _
    ) As Boolean

        If lv Is Nothing Then
            Return False
        End If

        '範囲外なら失敗
        If lv.Items.Count = 0 Then
            Return False
        End If
        If index < 0 Then
            Return False
        End If
        If index >= lv.Items.Count Then
            Return False
        End If


        '古い選択を解除
        If clearOldSelection Then
            lv.SelectedIndices.Clear()
        End If

        '目的の1件を選択
        lv.Items(index).Selected = True

        'フォーカスを当てる（Enterなどに反応させたい場合）
        If focusAfterSelect Then
            ' FocusedItem moves the focus rectangle, and lv.Select gives the ListView keyboard
            ' focus so that keys like Enter reach it.
            lv.FocusedItem = lv.Items(index)
            lv.Select()
        End If

        '自動スクロール（任意）
        If ensureVisible Then
            lv.EnsureVisible(index)
        End If

        Return True
    End Function

    Public Sub DumpFormDpiInfo(ctrl As ContainerControl, tag As String)
        If ctrl Is Nothing Then
            Return
        End If

        ' Writes six DebOut lines, each prefixed with the caller's tag, covering the form's
        ' scaling mode, its current and design-time scale dimensions, its device DPI and its font.
        CM.DebOut("[" & tag & "][DPI]" & "Name=" & ctrl.Name, CM.LVL_DEBUG)
        CM.DebOut("[" & tag & "][DPI]" & "AutoScaleMode=" & ctrl.AutoScaleMode.ToString(), CM.LVL_DEBUG)
        CM.DebOut("[" & tag & "][DPI]" & "CurrentAutoScaleDimensions=" & ctrl.CurrentAutoScaleDimensions.ToString(), CM.LVL_DEBUG)            ' 実際に適用されたスケール（Fontベース）
        CM.DebOut("[" & tag & "][DPI]" & "AutoScaleDimensions=" & ctrl.AutoScaleDimensions.ToString(), CM.LVL_DEBUG)                      ' デザイン時の基準（96DPIで書かれたサイズ）
        CM.DebOut("[" & tag & "][DPI]" & "DeviceDpi=" & GetDeviceDpi(ctrl).ToString(), CM.LVL_DEBUG)
        CM.DebOut("[" & tag & "][DPI]" & "Font=" & ctrl.Font.Name & "," & ctrl.Font.Size.ToString(), CM.LVL_DEBUG)

    End Sub

    Public Sub WriteLogLine(text As String, logFilePath As String, Optional flgDebOut As Boolean = False)
        Dim dirPath As String
        Dim line As String

        ' A blank path writes nothing.
        If String.IsNullOrWhiteSpace(logFilePath) = True Then
            Return
        End If

        line = Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & text
        dirPath = System.IO.Path.GetDirectoryName(logFilePath)

        ' Missing folders are created first; a bare file name has an empty directory part and is
        ' written relative to the current directory.
        If String.IsNullOrWhiteSpace(dirPath) = False AndAlso System.IO.Directory.Exists(dirPath) = False Then
            System.IO.Directory.CreateDirectory(dirPath)
        End If

        ' AppendAllText creates the file if needed and adds one CRLF-terminated line per call.
        System.IO.File.AppendAllText(logFilePath, line & vbCrLf, System.Text.Encoding.UTF8)
    End Sub

    Public Function ParseArguments(sepa As String, args As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Materialising the list allows indexed look-ahead to the next argument.
        Dim argList As List(Of String) = args.ToList()

        For i As Integer = 0 To argList.Count - 1
            ' Substring(1) removes exactly one character, so a multi-character sepa such as "--"
            ' would leave "-in" as the key. Arguments not starting with sepa and not taken as a
            ' value are ignored.
            If argList(i).StartsWith(sepa) Then
                Dim key As String = argList(i).Substring(1) ' sepa除去
                Dim value As String = ""

                ' A following argument becomes the value unless it starts with sepa. Otherwise the
                ' key maps to "". Example with sepa "/": {"/in", "a.gpx", "/v"} gives in=a.gpx and
                ' v="". Keys ignore case, and a repeated key keeps its last value.
                If i + 1 < argList.Count AndAlso Not argList(i + 1).StartsWith(sepa) Then
                    value = argList(i + 1)
                    ' Advancing i inside the For loop makes the next pass skip the argument just
                    ' used as a value.
                    i += 1
                End If

                result(key) = value
            End If
        Next

        Return result
    End Function

    Public Sub SetCheckBoxForeColor(chk As CheckBox)
        If chk.Enabled = True Then
            chk.ForeColor = SystemColors.ControlText
        Else
            chk.ForeColor = SystemColors.GrayText
        End If
    End Sub

    Private Function ParseLocalTimeCore(tText As String) As DateTime
        Dim d As DateTime
        Dim styles As DateTimeStyles
        Dim formats() As String

        ' DateTime.MinValue is the failure sentinel, and callers test for it.
        If String.IsNullOrEmpty(tText) = True Then
            Return DateTime.MinValue
        End If

        formats = {
            "yyyy-MM-dd HH:mm:ss.fff",
            "yyyy/MM/dd HH:mm:ss.fff",
            "yyyy-MM-dd HH:mm:ss",
            "yyyy/MM/dd HH:mm:ss"
            }

        styles = DateTimeStyles.None

        ' The four exact patterns are tried first, then a lenient invariant-culture parse that
        ' allows surrounding white space.
        If DateTime.TryParseExact(tText, formats, CultureInfo.InvariantCulture, styles, d) = False Then
            If DateTime.TryParse(tText, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) = False Then
                Return DateTime.MinValue
            End If
        End If

        ' Unspecified kind lets ConvertTimeToUtc treat the value as time in the chosen zone; a
        ' Local kind with a non-local zone would make it throw ArgumentException.
        Return DateTime.SpecifyKind(d, DateTimeKind.Unspecified)
    End Function

    Public Function ParseLocalTimeToUtc( _
        ByVal tText As String, _
        Optional ByVal tz As TimeZoneInfo = Nothing, _
        Optional ByVal originalUtc As DateTime = Nothing _
    ) As DateTime
        Dim tz2 As TimeZoneInfo
        Dim l As DateTime
        Dim l2 As DateTime
        Dim u As DateTime

        l = ParseLocalTimeCore(tText)

        ' A parse failure passes MinValue straight through to the caller.
        If l = DateTime.MinValue Then
            Return DateTime.MinValue
        End If

        ' Zone priority: the argument, then Globals.myTimeZone, then the system local zone.
        If tz Is Nothing Then
            If Globals.myTimeZone Is Nothing Then
                tz2 = TimeZoneInfo.Local
            Else
                tz2 = Globals.myTimeZone
            End If

        Else
            tz2 = tz
        End If

        ' The Nothing default of a DateTime is MinValue, so the shortcut applies only when an
        ' original instant is supplied.
        If originalUtc <> DateTime.MinValue Then
            u = DateTime.SpecifyKind(originalUtc, DateTimeKind.Utc)
            l2 = TimeZoneInfo.ConvertTimeFromUtc(u, tz2)
            ' If the original UTC instant still renders to exactly the input text (dash format,
            ' milliseconds), it is returned as is; this keeps sub-millisecond ticks and the
            ' original side of a repeated daylight-saving hour. Slash-form input never matches
            ' this shortcut.
            If l2.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) = tText.Trim() Then
                Return u
            End If
        End If

        ' A local time falling in a daylight-saving gap is invalid for tz2, and ConvertTimeToUtc
        ' throws ArgumentException for it.
        Return TimeZoneInfo.ConvertTimeToUtc(l, tz2)
    End Function

    Public Function ParseLocalTimeText(tText As String) As DateTime
        ' Returns the parsed value with Unspecified kind, or MinValue on failure, without any zone
        ' conversion.
        Return ParseLocalTimeCore(tText)
    End Function

    Public Function GetFirstSetBitIndex(ByVal mask As UInteger) As Integer
        ' LSB → MSB の順に走査
        For i As Integer = 0 To 31
            ' Returns the lowest set bit: 40 (binary 101000) gives 3, and LVL_ERR (128) gives 7. A
            ' mask of 0 falls through and returns -1.
            If (mask And (CUInt(1) << i)) <> 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

End Module
