Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MergeMapsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RegisterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dlgFileOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LocateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZipToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreferencesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RescaleMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DlgFileSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenCalibrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadImageForCalibrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FroemAFileOfPointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromMapCoordinatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FourCornersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NorthSoutEastWestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteCalibrationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteGarminCustomMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteTrekbuddyMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CropMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FitCoordinatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WarpMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadTrackOverlayToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents DarkenlightenImageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteJNXFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GDALTranslateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OpenViaGDALToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SharpenMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteOpendataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteANDROZICMAPOZF2ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UtilitiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
