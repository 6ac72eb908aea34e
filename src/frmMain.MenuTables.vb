Partial Class frmMain

#Region "Menu tables (licence)"
    ''' <summary>
    ''' One row for every item of the main menu, at TRIAL (no item states a higher level). mnuDebug
    ''' stays hidden (use NO), as Shown leaves it. The recent-file entries are made at run time and
    ''' get no row.
    ''' </summary>
    Private Function CreateMenuTableMain() As List(Of MenuTable.T_MENU_CTRL)
        Dim table As New List(Of MenuTable.T_MENU_CTRL)()
        AddMenuRows(table, mnuMain.Items)
        Return table
    End Function

    ''' <summary>
    ''' One row for every item of the list's context menu, at TRIAL.
    ''' </summary>
    Private Function CreateMenuTableMainCtx() As List(Of MenuTable.T_MENU_CTRL)
        Dim table As New List(Of MenuTable.T_MENU_CTRL)()
        AddMenuRows(table, ctxLvwGpx.Items)
        Return table
    End Function

    ''' <summary>
    ''' Map edit under a trial licence (EditToolStripMenuItem1_Click): open to TRIAL.
    ''' </summary>
    Private Function CreateMenuTableTrialSp() As List(Of MenuTable.T_MENU_CTRL)
        Return New List(Of MenuTable.T_MENU_CTRL) From {
            New MenuTable.T_MENU_CTRL(0, MenuTable.USE_YES, mnuMapEdit.Name, mnuMapEdit.Text, MenuTable.MENU_LVL_TRIAL, MenuTable.TAG_YES)
        }
    End Function

    Private Sub AddMenuRows(table As List(Of MenuTable.T_MENU_CTRL), items As ToolStripItemCollection)
        For Each it As ToolStripItem In items
            If TypeOf it Is ToolStripSeparator Then Continue For
            Dim use As Boolean = (it IsNot mnuDebug)
            table.Add(New MenuTable.T_MENU_CTRL(table.Count, use, it.Name, it.Text, MenuTable.MENU_LVL_TRIAL, MenuTable.TAG_YES))
            Dim dd As ToolStripDropDownItem = TryCast(it, ToolStripDropDownItem)
            If dd IsNot Nothing AndAlso it IsNot mnuFileRecent Then AddMenuRows(table, dd.DropDownItems)
        Next
    End Sub

    ''' <summary>
    ''' Applies the licence level to the main and context menus and the licence text of the title
    ''' (at start and after a registration).
    ''' </summary>
    Public Sub ApplyLicenseMenus()
        MenuTable.MenuMode(LicenseManager.LICENSE_MODE, mnuMain, ctxLvwGpx, MENU_TABLE_MAIN, True, True)
        MenuTable.MenuMode(LicenseManager.LICENSE_MODE, mnuMain, ctxLvwGpx, MENU_TABLE_MAIN_CTX, True, True)
        If TITLEMSG IsNot Nothing Then TITLEMSG.SetFixedTitles(TITLEMSG.Current.AppTitle, LicenseManager.LicenseTitle())
    End Sub

    ''' <summary>
    ''' Licence check for a main-menu item used outside its Click (command line, WM_COPYDATA);
    ''' map edit under TRIAL uses its own table as its handler does.
    ''' </summary>
    Private Function AllowMainMenu(item As ToolStripItem) As Boolean
        If item Is mnuMapEdit AndAlso LicenseManager.LICENSE_MODE = MenuTable.MENU_LVL_TRIAL Then
            Return MenuTable.AllowMenu(MENU_TABLE_TRIALSP, item, LicenseManager.LICENSE_MODE)
        End If
        Return MenuTable.AllowMenu(MENU_TABLE_MAIN, item, LicenseManager.LICENSE_MODE)
    End Function
#End Region

    Private Sub mnuOtherRegist_Click(sender As Object, e As EventArgs) Handles mnuOtherRegist.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        If LicenseManager.RegistPrompt() Then ApplyLicenseMenus()
    End Sub

    Private Sub mnuOherVer_Click(sender As Object, e As EventArgs) Handles mnuOherVer.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        Using frm As New frmVersion()
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
