Imports System.IO

''' <summary>
''' File ▸ Recent: the files opened last, newest first, kept in the program's INI file (section
''' RECENT). Kinds are those of frmMain.OpenRecentFileCore: 1 = GPX, 3 = text.
''' </summary>
Public Module RecentFileModule

    Private Const INI_SECTION As String = "RECENT"

    Private Structure T_RECENT_FILE
        Public Kind As Integer
        Public Path As String
    End Structure

    Private ReadOnly m_List As New List(Of T_RECENT_FILE)
    Private m_Menu As ToolStripMenuItem
    Private m_IniFile As String = ""
    Private m_Open As Func(Of Integer, String, Boolean)
    Private m_Missing As Action(Of Integer, String)

    ''' <summary>
    ''' Called once at start-up (frmMain Load, after INI_FileName is set): reads the list from the
    ''' INI and fills the menu. open is frmMain.OpenRecentFileCore, missing ShowRecentFileMissing.
    ''' </summary>
    Public Sub InitRecentFiles(menu As ToolStripMenuItem, iniFName As String,
                               open As Func(Of Integer, String, Boolean),
                               missing As Action(Of Integer, String))
        m_Menu = menu
        m_IniFile = iniFName
        m_Open = open
        m_Missing = missing
        m_List.Clear()

        If m_IniFile <> "" Then
            Dim ini As New iniFile(m_IniFile)
            Dim n As Integer = Math.Min(ini.ReadValueInt(INI_SECTION, "Count", 0), MAX_RECENT_FILES)
            For i As Integer = 1 To n
                Dim p As String = ini.ReadValueString(INI_SECTION, "Path" & i.ToString(), "")
                If p = "" Then Continue For
                m_List.Add(New T_RECENT_FILE With {.Kind = ini.ReadValueInt(INI_SECTION, "Kind" & i.ToString(), 1), .Path = p})
            Next
        End If

        RefreshRecentMenu()
    End Sub

    ''' <summary>
    ''' Puts an opened file at the top of the list (moving it if already listed), keeps at most
    ''' MAX_RECENT_FILES entries, saves the list and rebuilds the menu.
    ''' </summary>
    Public Sub NotifyRecentFileOpened(kind As Integer, path As String)
        If String.IsNullOrWhiteSpace(path) Then Exit Sub
        Dim full As String = IO.Path.GetFullPath(path)

        RemoveEntry(full)
        m_List.Insert(0, New T_RECENT_FILE With {.Kind = kind, .Path = full})
        If m_List.Count > MAX_RECENT_FILES Then m_List.RemoveRange(MAX_RECENT_FILES, m_List.Count - MAX_RECENT_FILES)

        SaveRecentFiles()
        RefreshRecentMenu()
    End Sub

    Private Sub RemoveEntry(path As String)
        m_List.RemoveAll(Function(x) String.Equals(x.Path, path, StringComparison.OrdinalIgnoreCase))
    End Sub

    Private Sub SaveRecentFiles()
        ' Before InitRecentFiles there is no INI to write to.
        If m_IniFile = "" Then Exit Sub
        Dim ini As New iniFile(m_IniFile)
        ini.WriteValueInt(INI_SECTION, "Count", m_List.Count)
        For i As Integer = 1 To m_List.Count
            ini.WriteValueInt(INI_SECTION, "Kind" & i.ToString(), m_List(i - 1).Kind)
            ini.WriteValueString(INI_SECTION, "Path" & i.ToString(), m_List(i - 1).Path)
        Next
    End Sub

    Private Sub RefreshRecentMenu()
        If m_Menu Is Nothing Then Exit Sub
        m_Menu.DropDownItems.Clear()
        For i As Integer = 0 To m_List.Count - 1
            ' "&1".."&9" give the first nine entries an access key.
            Dim prefix As String = If(i < 9, "&" & (i + 1).ToString() & " ", "")
            Dim item As New ToolStripMenuItem(prefix & m_List(i).Path.Replace("&", "&&")) With {.Tag = m_List(i)}
            AddHandler item.Click, AddressOf RecentItem_Click
            m_Menu.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Opens the entry through frmMain. An entry it cannot open (file gone) is removed and
    ''' reported.
    ''' </summary>
    Private Sub RecentItem_Click(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse Not TypeOf item.Tag Is T_RECENT_FILE OrElse m_Open Is Nothing Then Exit Sub
        Dim rf As T_RECENT_FILE = DirectCast(item.Tag, T_RECENT_FILE)

        If m_Open(rf.Kind, rf.Path) Then Exit Sub

        RemoveEntry(rf.Path)
        SaveRecentFiles()
        RefreshRecentMenu()
        If m_Missing IsNot Nothing Then m_Missing(rf.Kind, rf.Path)
    End Sub

End Module
