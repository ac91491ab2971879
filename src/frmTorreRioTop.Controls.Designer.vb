Namespace TorreRio
Partial Class frmTorreRioTop
    Inherits System.Windows.Forms.Form

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents FileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents picStop As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HelpToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusDriving As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblupdnOrientation As System.Windows.Forms.Label
    Friend WithEvents mnuNewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMapLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLoadSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MapContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLocalizeContext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picDestination As System.Windows.Forms.PictureBox
    Friend WithEvents picBot As System.Windows.Forms.PictureBox
    Friend WithEvents API_Thread As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnuLoadSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveSettingsFileSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents picPause As System.Windows.Forms.PictureBox
    Friend WithEvents timerWatchDog As System.Windows.Forms.Timer
    Friend WithEvents myMap As System.Windows.Forms.PictureBox
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocalize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSLAM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDock As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDockConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuScannerConfigure As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewDebug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenMap As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
