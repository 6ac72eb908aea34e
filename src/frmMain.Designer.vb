Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Windows フォーム デザイナーで必要です。
    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuMain = New System.Windows.Forms.MenuStrip() With {.Name = "mnuMain"}
        Me.ctxLvwGpx = New System.Windows.Forms.ContextMenuStrip(Me.components) With {.Name = "ctxLvwGpx"}
        Me.stp = New System.Windows.Forms.StatusStrip() With {.Name = "stp"}
        Me.stpSlope = New System.Windows.Forms.ToolStripStatusLabel() With {.Name = "stpSlope"}
        Me.stpInterpolation = New System.Windows.Forms.ToolStripStatusLabel() With {.Name = "stpInterpolation"}
        Me.stpCount = New System.Windows.Forms.ToolStripStatusLabel() With {.Name = "stpCount"}
        Me.stpMsg = New System.Windows.Forms.ToolStripStatusLabel() With {.Name = "stpMsg"}
        Me.stpDmy = New System.Windows.Forms.ToolStripStatusLabel() With {.Name = "stpDmy", .Spring = True}
        Me.stpBar = New System.Windows.Forms.ToolStripProgressBar() With {.Name = "stpBar", .Size = New System.Drawing.Size(200, 32)}
        Me.lvwGpx = New System.Windows.Forms.ListView()
        Me.timLvwSel = New System.Windows.Forms.Timer(Me.components) With {.Interval = TIMER_SELECT_AGGREGATE}
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFile", .Text = "File"}
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileOpen", .Text = "Open"}
        Me.mnuFileOpenNew = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileOpenNew", .Text = "New..."}
        Me.mnuFileOpenAdd = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileOpenAdd", .Text = "Add..."}
        Me.ToolStripMenuItem17 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem17"}
        Me.mnuFileOpenText = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileOpenText", .Text = "Text..."}
        Me.NMEAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "NMEAToolStripMenuItem", .Text = "NMEA..."}
        Me.ToolStripMenuItem25 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem25"}
        Me.mnuFileRecent = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileRecent", .Text = "Recent"}
        Me.ToolStripMenuItem26 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem26"}
        Me.mnuFileSave = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileSave", .Text = "Save"}
        Me.mnuFileSaveAll = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileSaveAll", .Text = "All..."}
        Me.mnuFileSaveSelect = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileSaveSelect", .Text = "Selected..."}
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem2"}
        Me.mnuGpxInfo = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuGpxInfo", .Text = "GPX Info..."}
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem3"}
        Me.mnuFileOption = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileOption", .Text = "Option..."}
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem1"}
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuFileExit", .Text = "Exit"}
        Me.mnEdit = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnEdit", .Text = "Edit"}
        Me.mnuEditCopy = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditCopy", .Text = "Copy"}
        Me.mnuEditDelete = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditDelete", .Text = "Delete"}
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem4"}
        Me.mnuEditClear = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditClear", .Text = "Clear"}
        Me.mnuEditNoslect = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditNoslect", .Text = "No Select"}
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem5"}
        Me.mnuEditJump = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditJump", .Text = "Jump"}
        Me.mnuEditJumpIndex = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditJumpIndex", .Text = "Index..."}
        Me.ToolStripMenuItem24 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem24"}
        Me.mnuEditJumpDistStart = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditJumpDistStart", .Text = "Distance from Start..."}
        Me.mnuEditJumpDistEnd = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditJumpDistEnd", .Text = "Distance to End..."}
        Me.menuEditFind = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "menuEditFind", .Text = "Find..."}
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem6"}
        Me.mnuEditReCalc = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuEditReCalc", .Text = "Recalc"}
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuView", .Text = "View"}
        Me.mnuViewHR = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuViewHR", .Text = "Heart Rate"}
        Me.mnuViewCadence = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuViewCadence", .Text = "Cadence"}
        Me.mnuViewPower = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuViewPower", .Text = "Power"}
        Me.mnuViewAirTemp = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuViewAirTemp", .Text = "Air Temp"}
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMap", .Text = "Map"}
        Me.mnuMapView = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapView", .Text = "View"}
        Me.mnuMapEdit = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapEdit", .Text = "Edit"}
        Me.ToolStripMenuItem9 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem9"}
        Me.mnuMapWalk = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapWalk", .Text = "Walk"}
        Me._2 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "_2"}
        Me.mnuMapStats = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapStats", .Text = "Statistics"}
        Me.ToolStripMenuItem10 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem10"}
        Me.mnuMapRace = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapRace", .Text = "Race"}
        Me.ToolStripMenuItem11 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem11"}
        Me.mnuMapUpdate = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapUpdate", .Text = "Update"}
        Me.mnuMapUpdateNo = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapUpdateNo", .Text = "No"}
        Me.mnuMapUpdateHeadimg = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapUpdateHeadimg", .Text = "Heading"}
        Me.mnuMapUpdateSlope = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapUpdateSlope", .Text = "Slope"}
        Me.ToolStripMenuItem15 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem15"}
        Me.mnuMapAds = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuMapAds", .Text = "Adjust"}
        Me.mnuTool = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuTool", .Text = "Tool"}
        Me.mnuToolGpxfromPhoto = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolGpxfromPhoto", .Text = "GPX from Photo..."}
        Me.ToolStripMenuItem18 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem18"}
        Me.mnuToolVI = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVI", .Text = "View Interpolation"}
        Me.mnuToolVIOff = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVIOff", .Text = "Off"}
        Me.ToolStripMenuItem23 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem23"}
        Me.mnuToolVIx2 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVIx2", .Text = "x2"}
        Me.mnuToolVIx4 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVIx4", .Text = "x4"}
        Me.mnuToolVIx8 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVIx8", .Text = "x8"}
        Me.mnuToolVIx16 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolVIx16", .Text = "x16"}
        Me.ToolStripMenuItem27 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem27"}
        Me.SegmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "SegmentToolStripMenuItem", .Text = "Segment"}
        Me.mnuToolSP = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuToolSP", .Text = "Slope Profile..."}
        Me.mnuOther = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuOther", .Text = "Other"}
        Me.mnuOherVer = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuOherVer", .Text = "Version..."}
        Me.ToolStripMenuItem19 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem19"}
        Me.mnuOtherRegist = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuOtherRegist", .Text = "Register..."}
        Me.mnuDebug = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "mnuDebug", .Text = "Debug"}
        Me.InputToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "InputToolStripMenuItem", .Text = "Input"}
        Me.ToolStripMenuItem20 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem20"}
        Me.補間ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "補間ToolStripMenuItem", .Text = "Interpolation"}
        Me.ONToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "ONToolStripMenuItem1", .Text = "ON"}
        Me.OFFToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "OFFToolStripMenuItem1", .Text = "OFF"}
        Me.ToolStripMenuItem21 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem21"}
        Me.ToolStripMenuItem28 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem28"}
        Me.tsmEditNow = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmEditNow", .Text = "Edit Now"}
        Me.tsmEdit = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmEdit", .Text = "Edit"}
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem7"}
        Me.tsmCopy = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmCopy", .Text = "Copy"}
        Me.tsmDelete = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmDelete", .Text = "Delete"}
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem8"}
        Me.tsmStrretView = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmStrretView", .Text = "Street View"}
        Me.ToolStripMenuItem12 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem12"}
        Me.tsmRace = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmRace", .Text = "Race"}
        Me.tsmRaceStart = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmRaceStart", .Text = "Start"}
        Me.tsmRaceFinish = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmRaceFinish", .Text = "Finish"}
        Me.ToolStripMenuItem13 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem13"}
        Me.tsmStart = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmStart", .Text = "Start"}
        Me.tsmStartSet = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmStartSet", .Text = "Set"}
        Me.tsmStartReset = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmStartReset", .Text = "Reset"}
        Me.tsmEnd = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmEnd", .Text = "End"}
        Me.tsmEndSet = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmEndSet", .Text = "Set"}
        Me.tsmEndReset = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmEndReset", .Text = "Reset"}
        Me.ToolStripMenuItem14 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem14"}
        Me.tsmStatistics = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmStatistics", .Text = "Statistics"}
        Me.ToolStripMenuItem16 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem16"}
        Me.tsmSel = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSel", .Text = "Select"}
        Me.tsmSelDist = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSelDist", .Text = "By Distance"}
        Me.tsmSelDistFo = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSelDistFo", .Text = "Forward..."}
        Me.tsmSelDistBa = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSelDistBa", .Text = "Backward..."}
        Me.ToolStripMenuItem22 = New System.Windows.Forms.ToolStripSeparator() With {.Name = "ToolStripMenuItem22"}
        Me.tsmSelInvert = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSelInvert", .Text = "Invert"}
        Me.tsmSelectClear = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSelectClear", .Text = "Clear Selection"}
        Me.tsmSearchBar = New System.Windows.Forms.ToolStripSeparator() With {.Name = "tsmSearchBar"}
        Me.tsmSearch = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSearch", .Text = "Search"}
        Me.tsmSearchMin = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSearchMin", .Text = "Min"}
        Me.tsmSearchMax = New System.Windows.Forms.ToolStripMenuItem() With {.Name = "tsmSearchMax", .Text = "Max"}
        Me.mnuMain.SuspendLayout()
        Me.ctxLvwGpx.SuspendLayout()
        Me.stp.SuspendLayout()
        Me.SuspendLayout()
        '
        'menus
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnEdit, Me.mnuView, Me.mnuMap, Me.mnuTool, Me.mnuOther, Me.mnuDebug})
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileOpen, Me.ToolStripMenuItem25, Me.mnuFileRecent, Me.ToolStripMenuItem26, Me.mnuFileSave, Me.ToolStripMenuItem2, Me.mnuGpxInfo, Me.ToolStripMenuItem3, Me.mnuFileOption, Me.ToolStripMenuItem1, Me.mnuFileExit})
        Me.mnuFileOpen.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileOpenNew, Me.mnuFileOpenAdd, Me.ToolStripMenuItem17, Me.mnuFileOpenText, Me.NMEAToolStripMenuItem})
        Me.mnuFileSave.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileSaveAll, Me.mnuFileSaveSelect})
        Me.mnEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditCopy, Me.mnuEditDelete, Me.ToolStripMenuItem4, Me.mnuEditClear, Me.mnuEditNoslect, Me.ToolStripMenuItem5, Me.mnuEditJump, Me.menuEditFind, Me.ToolStripMenuItem6, Me.mnuEditReCalc})
        Me.mnuEditJump.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditJumpIndex, Me.ToolStripMenuItem24, Me.mnuEditJumpDistStart, Me.mnuEditJumpDistEnd})
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewHR, Me.mnuViewCadence, Me.mnuViewPower, Me.mnuViewAirTemp})
        Me.mnuMap.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapView, Me.mnuMapEdit, Me.ToolStripMenuItem9, Me.mnuMapWalk, Me._2, Me.mnuMapStats, Me.ToolStripMenuItem10, Me.mnuMapRace, Me.ToolStripMenuItem11, Me.mnuMapUpdate, Me.ToolStripMenuItem15, Me.mnuMapAds})
        Me.mnuMapUpdate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMapUpdateNo, Me.mnuMapUpdateHeadimg, Me.mnuMapUpdateSlope})
        Me.mnuTool.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolGpxfromPhoto, Me.ToolStripMenuItem18, Me.mnuToolVI, Me.ToolStripMenuItem27, Me.SegmentToolStripMenuItem})
        Me.mnuToolVI.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolVIOff, Me.ToolStripMenuItem23, Me.mnuToolVIx2, Me.mnuToolVIx4, Me.mnuToolVIx8, Me.mnuToolVIx16})
        Me.SegmentToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolSP})
        Me.mnuOther.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOherVer, Me.ToolStripMenuItem19, Me.mnuOtherRegist})
        Me.mnuDebug.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InputToolStripMenuItem, Me.ToolStripMenuItem20, Me.補間ToolStripMenuItem, Me.ToolStripMenuItem21, Me.ToolStripMenuItem28})
        Me.補間ToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ONToolStripMenuItem1, Me.OFFToolStripMenuItem1})
        Me.ctxLvwGpx.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmEditNow, Me.tsmEdit, Me.ToolStripMenuItem7, Me.tsmCopy, Me.tsmDelete, Me.ToolStripMenuItem8, Me.tsmStrretView, Me.ToolStripMenuItem12, Me.tsmRace, Me.ToolStripMenuItem13, Me.tsmStart, Me.tsmEnd, Me.ToolStripMenuItem14, Me.tsmStatistics, Me.ToolStripMenuItem16, Me.tsmSel, Me.tsmSelectClear, Me.tsmSearchBar, Me.tsmSearch})
        Me.tsmRace.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmRaceStart, Me.tsmRaceFinish})
        Me.tsmStart.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmStartSet, Me.tsmStartReset})
        Me.tsmEnd.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmEndSet, Me.tsmEndReset})
        Me.tsmSel.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmSelDist, Me.ToolStripMenuItem22, Me.tsmSelInvert})
        Me.tsmSelDist.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmSelDistFo, Me.tsmSelDistBa})
        Me.tsmSearch.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmSearchMin, Me.tsmSearchMax})
        Me.stp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stpSlope, Me.stpInterpolation, Me.stpCount, Me.stpMsg, Me.stpDmy, Me.stpBar})
        Me.mnuEditReCalc.CheckOnClick = True
        Me.mnuEditReCalc.Checked = True
        Me.mnuViewHR.CheckOnClick = True
        Me.mnuViewCadence.CheckOnClick = True
        Me.mnuViewPower.CheckOnClick = True
        Me.mnuViewAirTemp.CheckOnClick = True
        AddHandler Me.InputToolStripMenuItem.Click, AddressOf Me.InputToolStripMenuItem_Click
        '
        'lvwGpx
        '
        Me.lvwGpx.Name = "lvwGpx"
        Me.lvwGpx.View = System.Windows.Forms.View.Details
        Me.lvwGpx.FullRowSelect = True
        Me.lvwGpx.MultiSelect = True
        Me.lvwGpx.AllowDrop = True
        Me.lvwGpx.HideSelection = False
        Me.lvwGpx.ContextMenuStrip = Me.ctxLvwGpx
        Me.lvwGpx.Dock = System.Windows.Forms.DockStyle.Fill
        AddHandler Me.lvwGpx.ColumnWidthChanging, AddressOf Me.lvwGpx_ColumnWidthChanging
        AddHandler Me.lvwGpx.ColumnWidthChanged, AddressOf Me.lvwGpx_ColumnWidthChanged
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(2400, 1200)
        Me.Controls.Add(Me.lvwGpx)
        Me.Controls.Add(Me.stp)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "frmMain"
        Me.Text = "Turbo GPX"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ctxLvwGpx.ResumeLayout(False)
        Me.stp.ResumeLayout(False)
        Me.stp.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewHR As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewCadence As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewPower As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewAirTemp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stp As System.Windows.Forms.StatusStrip
    Friend WithEvents stpSlope As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents stpInterpolation As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents stpMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents stpBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents mnuDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMapEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lvwGpx As System.Windows.Forms.ListView
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileOption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditNoslect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpenNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpenAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditReCalc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOther As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditClear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditJump As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSaveAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSaveSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuEditFind As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ctxLvwGpx As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmEditNow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMapWalk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMapStats As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmStrretView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator

End Class
