Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ConvertSEAClearCalibrationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertJNXToMobileAtlaasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertKMZToMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ForgetDatumMatchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteBitMapMegaMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CutMapIntoTilesAndSaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteKAPChartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecalibrateMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromCoordinatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Srtm2osmToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LOadSRTMContoursToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadImageFromGPXAndTilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FixIconsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveIconPositionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CreateNumberedMapPinsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CreateWaypointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AddGridCoordinatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DrawGridLinesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents WriteMagellanTritonRMPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteGEOTIFFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AsSimpleSetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AsATRWithSubzoomsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BatchbuilderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapSourcesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckForUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromAFileOfPointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DefineWithGPXToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DefineWithGeonamesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteMapsNTraxForIPhoneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ConvertHugeFielToMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapPropertiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WithMouseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ByLatlongToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
