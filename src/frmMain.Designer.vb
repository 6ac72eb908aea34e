Partial Class frmMain
    Inherits System.Windows.Forms.Form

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
