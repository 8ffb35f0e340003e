Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents DefineWithNorthsoutheastwestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadOrnamentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertTileStoreAreaToTIFFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromAnotherTIFFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MergeTileStoresToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromAListOfWaypointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewLogFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertChartsToMapsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WithBoundsFromAGPXToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShiftMapCalibrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteRX6ChartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapsAPIKeyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColourMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CoordinateConversionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UserDatumsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WritePersonalNavigatorBMPREFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertLinesToPNChartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WebMercatorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OverlaysToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MergeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromtovFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CoConvertJNZToKMZToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyGEOTIFFDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowDatumShiftsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertMBTILESToBitMap7ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
