Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadImageForCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FroemAFileOfPointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromMapCoordinatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FourCornersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NorthSoutEastWestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromAnotherTIFFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromAListOfWaypointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WithBoundsFromAGPXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenViaGDALToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadImageFromGPXAndTilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DefineWithGPXToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DefineWithGeonamesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DefineWithNorthsoutheastwestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteCalibrationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteGarminCustomMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteGarminCustomRouteMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteTrekbuddyMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AsSimpleSetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AsATRWithSubzoomsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteJNXFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromWholeMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CropWithLatitudeLongitudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DividedIntoPiecesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteANDROZICMAPOZF2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteMapsNTraxForIPhoneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteBitMapMegaMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteMagellanTritonRMPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteKAPChartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WritePersonalNavigatorBMPREFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteTwoNavRMAPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteGEOTIFFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LatitudeLongitudeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MercatorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WebMercatorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WRoitePathawayPRCToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteNavikey7wrToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CutMapIntoTilesAndSaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteOpendataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WriteRX6ChartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WizardModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapPropertiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LocateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZipToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GDALTranslateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Srtm2osmToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PathawayConvertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExifToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NavikeyConvertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreferencesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RescaleMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CropMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WithMouseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ByLatlongToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ByPixelsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveReprojectionArtefactsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FitCoordinatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WarpMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadTrackOverlayToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DarkenlightenImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SharpenMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ForgetDatumMatchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecalibrateMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromCoordinatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromAFileOfPointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LOadSRTMContoursToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FixIconsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveIconPositionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateWaypointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DrawGridLinesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddGridCoordinatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapSourcesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TrackManagerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadOrnamentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShiftMapCalibrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapsAPIKeyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColourMapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserDatumsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowDatumShiftsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MergeMapsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UtilitiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertSEAClearCalibrationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertJNXToMobileAtlaasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertKMZToMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateNumberedMapPinsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertHugeFielToMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertESRICacheToMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertORUXDBToMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertQuadMapsToSQLITEDBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertMobileATlasToTime2PlaceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewSQLITEDBToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertIMGToMobileAtlasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GEOCodePhotographsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadMapAreasAtWaypointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertTileStoreAreaToTIFFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MergeTileStoresToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertChartsToMapsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CoordinateConversionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertLinesToPNChartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CoConvertJNZToKMZToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyGEOTIFFDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConvertMBTILESToBitMap7ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyRegistrationKeyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewLogFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegisterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BatchbuilderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OverlaysToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FromtovFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MergeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.dlgFileOpen = New System.Windows.Forms.OpenFileDialog()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.DlgFileSave = New System.Windows.Forms.SaveFileDialog()
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(15, 43)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(760, 468)
        Me.TextBox1.TabIndex = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.PrintToolStripMenuItem, Me.MergeMapsToolStripMenuItem, Me.UtilitiesToolStripMenuItem, Me.HelpToolStripMenuItem, Me.RegisterToolStripMenuItem, Me.BatchbuilderToolStripMenuItem, Me.OverlaysToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(799, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenCalibrationToolStripMenuItem, Me.LoadImageForCalibrationToolStripMenuItem, Me.OpenViaGDALToolStripMenuItem, Me.LoadImageFromGPXAndTilesToolStripMenuItem, Me.WriteCalibrationsToolStripMenuItem, Me.WriteGarminCustomMapToolStripMenuItem, Me.WriteGarminCustomRouteMapToolStripMenuItem, Me.WriteMobileAtlasToolStripMenuItem, Me.WriteTrekbuddyMapToolStripMenuItem, Me.WriteJNXFileToolStripMenuItem, Me.WriteANDROZICMAPOZF2ToolStripMenuItem, Me.WriteMapsNTraxForIPhoneToolStripMenuItem, Me.WriteBitMapMegaMapToolStripMenuItem, Me.WriteMagellanTritonRMPToolStripMenuItem, Me.WriteKAPChartToolStripMenuItem, Me.WritePersonalNavigatorBMPREFToolStripMenuItem, Me.WriteTwoNavRMAPToolStripMenuItem, Me.WriteGEOTIFFToolStripMenuItem, Me.WRoitePathawayPRCToolStripMenuItem, Me.WriteNavikey7wrToolStripMenuItem, Me.CutMapIntoTilesAndSaveToolStripMenuItem, Me.WriteOpendataToolStripMenuItem, Me.WriteRX6ChartToolStripMenuItem, Me.WizardModeToolStripMenuItem, Me.ExitToolStripMenuItem, Me.MapPropertiesToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(37, 20)
        Me.ToolStripMenuItem1.Text = "File"
        '
        'OpenCalibrationToolStripMenuItem
        '
        Me.OpenCalibrationToolStripMenuItem.Name = "OpenCalibrationToolStripMenuItem"
        Me.OpenCalibrationToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.OpenCalibrationToolStripMenuItem.Text = "Load Calibrated Map"
        '
        'LoadImageForCalibrationToolStripMenuItem
        '
        Me.LoadImageForCalibrationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FroemAFileOfPointsToolStripMenuItem, Me.FromMapCoordinatesToolStripMenuItem, Me.FourCornersToolStripMenuItem, Me.NorthSoutEastWestToolStripMenuItem, Me.FromAnotherTIFFileToolStripMenuItem, Me.FromAListOfWaypointsToolStripMenuItem, Me.WithBoundsFromAGPXToolStripMenuItem})
        Me.LoadImageForCalibrationToolStripMenuItem.Name = "LoadImageForCalibrationToolStripMenuItem"
        Me.LoadImageForCalibrationToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.LoadImageForCalibrationToolStripMenuItem.Text = "Load image for calibration"
        '
        'FroemAFileOfPointsToolStripMenuItem
        '
        Me.FroemAFileOfPointsToolStripMenuItem.Name = "FroemAFileOfPointsToolStripMenuItem"
        Me.FroemAFileOfPointsToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FroemAFileOfPointsToolStripMenuItem.Text = "From a file of points (KML/GPX)"
        '
        'FromMapCoordinatesToolStripMenuItem
        '
        Me.FromMapCoordinatesToolStripMenuItem.Name = "FromMapCoordinatesToolStripMenuItem"
        Me.FromMapCoordinatesToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FromMapCoordinatesToolStripMenuItem.Text = "From Map Coordinates"
        '
        'FourCornersToolStripMenuItem
        '
        Me.FourCornersToolStripMenuItem.Name = "FourCornersToolStripMenuItem"
        Me.FourCornersToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FourCornersToolStripMenuItem.Text = "Four corners"
        '
        'NorthSoutEastWestToolStripMenuItem
        '
        Me.NorthSoutEastWestToolStripMenuItem.Name = "NorthSoutEastWestToolStripMenuItem"
        Me.NorthSoutEastWestToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.NorthSoutEastWestToolStripMenuItem.Text = "North/South/East/West"
        '
        'FromAnotherTIFFileToolStripMenuItem
        '
        Me.FromAnotherTIFFileToolStripMenuItem.Name = "FromAnotherTIFFileToolStripMenuItem"
        Me.FromAnotherTIFFileToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FromAnotherTIFFileToolStripMenuItem.Text = "From another TIF file"
        '
        'FromAListOfWaypointsToolStripMenuItem
        '
        Me.FromAListOfWaypointsToolStripMenuItem.Name = "FromAListOfWaypointsToolStripMenuItem"
        Me.FromAListOfWaypointsToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FromAListOfWaypointsToolStripMenuItem.Text = "From a list of Waypoints"
        '
        'WithBoundsFromAGPXToolStripMenuItem
        '
        Me.WithBoundsFromAGPXToolStripMenuItem.Name = "WithBoundsFromAGPXToolStripMenuItem"
        Me.WithBoundsFromAGPXToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.WithBoundsFromAGPXToolStripMenuItem.Text = "With bounds from a GPX"
        '
        'OpenViaGDALToolStripMenuItem
        '
        Me.OpenViaGDALToolStripMenuItem.Name = "OpenViaGDALToolStripMenuItem"
        Me.OpenViaGDALToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.OpenViaGDALToolStripMenuItem.Text = "Open via GDAL"
        Me.OpenViaGDALToolStripMenuItem.ToolTipText = "Includes ECW files"
        '
        'LoadImageFromGPXAndTilesToolStripMenuItem
        '
        Me.LoadImageFromGPXAndTilesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DefineWithGPXToolStripMenuItem, Me.DefineWithGeonamesToolStripMenuItem, Me.DefineWithNorthsoutheastwestToolStripMenuItem})
        Me.LoadImageFromGPXAndTilesToolStripMenuItem.Name = "LoadImageFromGPXAndTilesToolStripMenuItem"
        Me.LoadImageFromGPXAndTilesToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.LoadImageFromGPXAndTilesToolStripMenuItem.Text = "Build MAP from Map Source"
        '
        'DefineWithGPXToolStripMenuItem
        '
        Me.DefineWithGPXToolStripMenuItem.Name = "DefineWithGPXToolStripMenuItem"
        Me.DefineWithGPXToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.DefineWithGPXToolStripMenuItem.Text = "Define with KML/GPX Route"
        '
        'DefineWithGeonamesToolStripMenuItem
        '
        Me.DefineWithGeonamesToolStripMenuItem.Name = "DefineWithGeonamesToolStripMenuItem"
        Me.DefineWithGeonamesToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.DefineWithGeonamesToolStripMenuItem.Text = "Define with Geonames"
        '
        'DefineWithNorthsoutheastwestToolStripMenuItem
        '
        Me.DefineWithNorthsoutheastwestToolStripMenuItem.Name = "DefineWithNorthsoutheastwestToolStripMenuItem"
        Me.DefineWithNorthsoutheastwestToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.DefineWithNorthsoutheastwestToolStripMenuItem.Text = "Define with North/south/east/west"
        '
        'WriteCalibrationsToolStripMenuItem
        '
        Me.WriteCalibrationsToolStripMenuItem.Name = "WriteCalibrationsToolStripMenuItem"
        Me.WriteCalibrationsToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteCalibrationsToolStripMenuItem.Text = "Write Calibrations"
        '
        'WriteGarminCustomMapToolStripMenuItem
        '
        Me.WriteGarminCustomMapToolStripMenuItem.Name = "WriteGarminCustomMapToolStripMenuItem"
        Me.WriteGarminCustomMapToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteGarminCustomMapToolStripMenuItem.Text = "Write Garmin Custom Map (KMZ)"
        '
        'WriteGarminCustomRouteMapToolStripMenuItem
        '
        Me.WriteGarminCustomRouteMapToolStripMenuItem.Name = "WriteGarminCustomRouteMapToolStripMenuItem"
        Me.WriteGarminCustomRouteMapToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteGarminCustomRouteMapToolStripMenuItem.Text = "Write Garmin Custom Route Map"
        '
        'WriteMobileAtlasToolStripMenuItem
        '
        Me.WriteMobileAtlasToolStripMenuItem.AutoToolTip = True
        Me.WriteMobileAtlasToolStripMenuItem.Name = "WriteMobileAtlasToolStripMenuItem"
        Me.WriteMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteMobileAtlasToolStripMenuItem.Text = "Write Map for Mobile device"
        Me.WriteMobileAtlasToolStripMenuItem.ToolTipText = "Offers a choice of " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Mobile Atlas formats :" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Locus, Alpinequest, " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "MyTrails, BackCountry" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Navigator, Orux" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " and others"
        '
        'WriteTrekbuddyMapToolStripMenuItem
        '
        Me.WriteTrekbuddyMapToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AsSimpleSetToolStripMenuItem, Me.AsATRWithSubzoomsToolStripMenuItem})
        Me.WriteTrekbuddyMapToolStripMenuItem.Name = "WriteTrekbuddyMapToolStripMenuItem"
        Me.WriteTrekbuddyMapToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteTrekbuddyMapToolStripMenuItem.Text = "Write Trekbuddy Map"
        '
        'AsSimpleSetToolStripMenuItem
        '
        Me.AsSimpleSetToolStripMenuItem.Name = "AsSimpleSetToolStripMenuItem"
        Me.AsSimpleSetToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.AsSimpleSetToolStripMenuItem.Text = "As simple set"
        '
        'AsATRWithSubzoomsToolStripMenuItem
        '
        Me.AsATRWithSubzoomsToolStripMenuItem.Name = "AsATRWithSubzoomsToolStripMenuItem"
        Me.AsATRWithSubzoomsToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.AsATRWithSubzoomsToolStripMenuItem.Text = "As TAR with sub-zooms"
        '
        'WriteJNXFileToolStripMenuItem
        '
        Me.WriteJNXFileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FromWholeMapToolStripMenuItem, Me.CropWithLatitudeLongitudeToolStripMenuItem, Me.DividedIntoPiecesToolStripMenuItem})
        Me.WriteJNXFileToolStripMenuItem.Name = "WriteJNXFileToolStripMenuItem"
        Me.WriteJNXFileToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteJNXFileToolStripMenuItem.Text = "Write JNX file"
        '
        'FromWholeMapToolStripMenuItem
        '
        Me.FromWholeMapToolStripMenuItem.Name = "FromWholeMapToolStripMenuItem"
        Me.FromWholeMapToolStripMenuItem.Size = New System.Drawing.Size(231, 22)
        Me.FromWholeMapToolStripMenuItem.Text = "From whole Map"
        '
        'CropWithLatitudeLongitudeToolStripMenuItem
        '
        Me.CropWithLatitudeLongitudeToolStripMenuItem.Name = "CropWithLatitudeLongitudeToolStripMenuItem"
        Me.CropWithLatitudeLongitudeToolStripMenuItem.Size = New System.Drawing.Size(231, 22)
        Me.CropWithLatitudeLongitudeToolStripMenuItem.Text = "Crop with Latitude/Longitude"
        '
        'DividedIntoPiecesToolStripMenuItem
        '
        Me.DividedIntoPiecesToolStripMenuItem.Name = "DividedIntoPiecesToolStripMenuItem"
        Me.DividedIntoPiecesToolStripMenuItem.Size = New System.Drawing.Size(231, 22)
        Me.DividedIntoPiecesToolStripMenuItem.Text = "Divided into Pieces"
        '
        'WriteANDROZICMAPOZF2ToolStripMenuItem
        '
        Me.WriteANDROZICMAPOZF2ToolStripMenuItem.Name = "WriteANDROZICMAPOZF2ToolStripMenuItem"
        Me.WriteANDROZICMAPOZF2ToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteANDROZICMAPOZF2ToolStripMenuItem.Text = "Write ANDROZIC/OZI MAP+OZF2 "
        '
        'WriteMapsNTraxForIPhoneToolStripMenuItem
        '
        Me.WriteMapsNTraxForIPhoneToolStripMenuItem.Name = "WriteMapsNTraxForIPhoneToolStripMenuItem"
        Me.WriteMapsNTraxForIPhoneToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteMapsNTraxForIPhoneToolStripMenuItem.Text = "Write Maps n Trax for iPhone"
        '
        'WriteBitMapMegaMapToolStripMenuItem
        '
        Me.WriteBitMapMegaMapToolStripMenuItem.Name = "WriteBitMapMegaMapToolStripMenuItem"
        Me.WriteBitMapMegaMapToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteBitMapMegaMapToolStripMenuItem.Text = "Write Bit Map 7 for iPhone"
        '
        'WriteMagellanTritonRMPToolStripMenuItem
        '
        Me.WriteMagellanTritonRMPToolStripMenuItem.Name = "WriteMagellanTritonRMPToolStripMenuItem"
        Me.WriteMagellanTritonRMPToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteMagellanTritonRMPToolStripMenuItem.Text = "Write Magellan/Triton RMP"
        '
        'WriteKAPChartToolStripMenuItem
        '
        Me.WriteKAPChartToolStripMenuItem.Name = "WriteKAPChartToolStripMenuItem"
        Me.WriteKAPChartToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteKAPChartToolStripMenuItem.Text = "Write KAP/BSB compatible chart"
        '
        'WritePersonalNavigatorBMPREFToolStripMenuItem
        '
        Me.WritePersonalNavigatorBMPREFToolStripMenuItem.Name = "WritePersonalNavigatorBMPREFToolStripMenuItem"
        Me.WritePersonalNavigatorBMPREFToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WritePersonalNavigatorBMPREFToolStripMenuItem.Text = "Write Portable Navigator BMP+REF"
        '
        'WriteTwoNavRMAPToolStripMenuItem
        '
        Me.WriteTwoNavRMAPToolStripMenuItem.Name = "WriteTwoNavRMAPToolStripMenuItem"
        Me.WriteTwoNavRMAPToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteTwoNavRMAPToolStripMenuItem.Text = "Write TwoNav RMAP"
        '
        'WriteGEOTIFFToolStripMenuItem
        '
        Me.WriteGEOTIFFToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LatitudeLongitudeToolStripMenuItem, Me.MercatorToolStripMenuItem, Me.WebMercatorToolStripMenuItem})
        Me.WriteGEOTIFFToolStripMenuItem.Name = "WriteGEOTIFFToolStripMenuItem"
        Me.WriteGEOTIFFToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteGEOTIFFToolStripMenuItem.Text = "Write GEOTIFF"
        '
        'LatitudeLongitudeToolStripMenuItem
        '
        Me.LatitudeLongitudeToolStripMenuItem.Name = "LatitudeLongitudeToolStripMenuItem"
        Me.LatitudeLongitudeToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.LatitudeLongitudeToolStripMenuItem.Text = "Latitude/Longitude"
        '
        'MercatorToolStripMenuItem
        '
        Me.MercatorToolStripMenuItem.Name = "MercatorToolStripMenuItem"
        Me.MercatorToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.MercatorToolStripMenuItem.Text = "Mercator"
        '
        'WebMercatorToolStripMenuItem
        '
        Me.WebMercatorToolStripMenuItem.Name = "WebMercatorToolStripMenuItem"
        Me.WebMercatorToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.WebMercatorToolStripMenuItem.Text = "Web Mercator"
        '
        'WRoitePathawayPRCToolStripMenuItem
        '
        Me.WRoitePathawayPRCToolStripMenuItem.Name = "WRoitePathawayPRCToolStripMenuItem"
        Me.WRoitePathawayPRCToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WRoitePathawayPRCToolStripMenuItem.Text = "Write Pathaway (PRC)"
        '
        'WriteNavikey7wrToolStripMenuItem
        '
        Me.WriteNavikey7wrToolStripMenuItem.Name = "WriteNavikey7wrToolStripMenuItem"
        Me.WriteNavikey7wrToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteNavikey7wrToolStripMenuItem.Text = "Write Navikey 7 Ways"
        '
        'CutMapIntoTilesAndSaveToolStripMenuItem
        '
        Me.CutMapIntoTilesAndSaveToolStripMenuItem.Name = "CutMapIntoTilesAndSaveToolStripMenuItem"
        Me.CutMapIntoTilesAndSaveToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.CutMapIntoTilesAndSaveToolStripMenuItem.Text = "Cut map into tiles and save"
        '
        'WriteOpendataToolStripMenuItem
        '
        Me.WriteOpendataToolStripMenuItem.Name = "WriteOpendataToolStripMenuItem"
        Me.WriteOpendataToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteOpendataToolStripMenuItem.Text = "Write Opendata"
        Me.WriteOpendataToolStripMenuItem.Visible = False
        '
        'WriteRX6ChartToolStripMenuItem
        '
        Me.WriteRX6ChartToolStripMenuItem.Name = "WriteRX6ChartToolStripMenuItem"
        Me.WriteRX6ChartToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WriteRX6ChartToolStripMenuItem.Text = "Write RX6 Chart"
        '
        'WizardModeToolStripMenuItem
        '
        Me.WizardModeToolStripMenuItem.Name = "WizardModeToolStripMenuItem"
        Me.WizardModeToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.WizardModeToolStripMenuItem.Text = "Wizard Mode"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'MapPropertiesToolStripMenuItem
        '
        Me.MapPropertiesToolStripMenuItem.Name = "MapPropertiesToolStripMenuItem"
        Me.MapPropertiesToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.MapPropertiesToolStripMenuItem.Text = "Map Properties"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LocateToolStripMenuItem, Me.PreferencesToolStripMenuItem, Me.RescaleMapToolStripMenuItem, Me.CropMapToolStripMenuItem, Me.FitCoordinatesToolStripMenuItem, Me.WarpMapToolStripMenuItem, Me.LoadTrackOverlayToolStripMenuItem, Me.DarkenlightenImageToolStripMenuItem, Me.SharpenMapToolStripMenuItem, Me.UndoToolStripMenuItem, Me.ForgetDatumMatchToolStripMenuItem, Me.RecalibrateMapToolStripMenuItem, Me.LOadSRTMContoursToolStripMenuItem, Me.FixIconsToolStripMenuItem, Me.SaveIconPositionsToolStripMenuItem, Me.CreateWaypointsToolStripMenuItem, Me.DrawGridLinesToolStripMenuItem, Me.AddGridCoordinatesToolStripMenuItem, Me.MapSourcesToolStripMenuItem, Me.TrackManagerToolStripMenuItem, Me.LoadOrnamentsToolStripMenuItem, Me.ShiftMapCalibrationToolStripMenuItem, Me.MapsAPIKeyToolStripMenuItem, Me.ColourMapToolStripMenuItem, Me.UserDatumsToolStripMenuItem, Me.ShowDatumShiftsToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'LocateToolStripMenuItem
        '
        Me.LocateToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZipToolStripMenuItem, Me.GDALTranslateToolStripMenuItem, Me.Srtm2osmToolStripMenuItem, Me.PathawayConvertToolStripMenuItem, Me.ExifToolToolStripMenuItem, Me.NavikeyConvertToolStripMenuItem})
        Me.LocateToolStripMenuItem.Name = "LocateToolStripMenuItem"
        Me.LocateToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.LocateToolStripMenuItem.Text = "Locate"
        '
        'ZipToolStripMenuItem
        '
        Me.ZipToolStripMenuItem.Name = "ZipToolStripMenuItem"
        Me.ZipToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.ZipToolStripMenuItem.Text = "7-zip"
        '
        'GDALTranslateToolStripMenuItem
        '
        Me.GDALTranslateToolStripMenuItem.Name = "GDALTranslateToolStripMenuItem"
        Me.GDALTranslateToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.GDALTranslateToolStripMenuItem.Text = "GDAL_Translate"
        '
        'Srtm2osmToolStripMenuItem
        '
        Me.Srtm2osmToolStripMenuItem.Name = "Srtm2osmToolStripMenuItem"
        Me.Srtm2osmToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.Srtm2osmToolStripMenuItem.Text = "Srtm2osm"
        '
        'PathawayConvertToolStripMenuItem
        '
        Me.PathawayConvertToolStripMenuItem.Name = "PathawayConvertToolStripMenuItem"
        Me.PathawayConvertToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.PathawayConvertToolStripMenuItem.Text = "PWMapConvert"
        '
        'ExifToolToolStripMenuItem
        '
        Me.ExifToolToolStripMenuItem.Name = "ExifToolToolStripMenuItem"
        Me.ExifToolToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.ExifToolToolStripMenuItem.Text = "ExifTool"
        '
        'NavikeyConvertToolStripMenuItem
        '
        Me.NavikeyConvertToolStripMenuItem.Name = "NavikeyConvertToolStripMenuItem"
        Me.NavikeyConvertToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.NavikeyConvertToolStripMenuItem.Text = "7 Ways Convert"
        '
        'PreferencesToolStripMenuItem
        '
        Me.PreferencesToolStripMenuItem.Name = "PreferencesToolStripMenuItem"
        Me.PreferencesToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.PreferencesToolStripMenuItem.Text = "Preferences and Settings"
        '
        'RescaleMapToolStripMenuItem
        '
        Me.RescaleMapToolStripMenuItem.Name = "RescaleMapToolStripMenuItem"
        Me.RescaleMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.RescaleMapToolStripMenuItem.Text = "Rescale Map"
        '
        'CropMapToolStripMenuItem
        '
        Me.CropMapToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WithMouseToolStripMenuItem, Me.ByLatlongToolStripMenuItem, Me.ByPixelsToolStripMenuItem, Me.RemoveReprojectionArtefactsToolStripMenuItem})
        Me.CropMapToolStripMenuItem.Name = "CropMapToolStripMenuItem"
        Me.CropMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.CropMapToolStripMenuItem.Text = "Crop Map"
        '
        'WithMouseToolStripMenuItem
        '
        Me.WithMouseToolStripMenuItem.Name = "WithMouseToolStripMenuItem"
        Me.WithMouseToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.WithMouseToolStripMenuItem.Text = "with Mouse"
        '
        'ByLatlongToolStripMenuItem
        '
        Me.ByLatlongToolStripMenuItem.Name = "ByLatlongToolStripMenuItem"
        Me.ByLatlongToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.ByLatlongToolStripMenuItem.Text = "by Latitude/Longitude"
        '
        'ByPixelsToolStripMenuItem
        '
        Me.ByPixelsToolStripMenuItem.Name = "ByPixelsToolStripMenuItem"
        Me.ByPixelsToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.ByPixelsToolStripMenuItem.Text = "by Pixels"
        '
        'RemoveReprojectionArtefactsToolStripMenuItem
        '
        Me.RemoveReprojectionArtefactsToolStripMenuItem.Name = "RemoveReprojectionArtefactsToolStripMenuItem"
        Me.RemoveReprojectionArtefactsToolStripMenuItem.Size = New System.Drawing.Size(234, 22)
        Me.RemoveReprojectionArtefactsToolStripMenuItem.Text = "remove Reprojection Artefacts"
        '
        'FitCoordinatesToolStripMenuItem
        '
        Me.FitCoordinatesToolStripMenuItem.Name = "FitCoordinatesToolStripMenuItem"
        Me.FitCoordinatesToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.FitCoordinatesToolStripMenuItem.Text = "Fit coordinates"
        '
        'WarpMapToolStripMenuItem
        '
        Me.WarpMapToolStripMenuItem.Name = "WarpMapToolStripMenuItem"
        Me.WarpMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.WarpMapToolStripMenuItem.Text = "Warp/Reproject/Orthorectify Map"
        '
        'LoadTrackOverlayToolStripMenuItem
        '
        Me.LoadTrackOverlayToolStripMenuItem.Name = "LoadTrackOverlayToolStripMenuItem"
        Me.LoadTrackOverlayToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.LoadTrackOverlayToolStripMenuItem.Text = "Load Track/Waypoints Overlay"
        '
        'DarkenlightenImageToolStripMenuItem
        '
        Me.DarkenlightenImageToolStripMenuItem.Name = "DarkenlightenImageToolStripMenuItem"
        Me.DarkenlightenImageToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.DarkenlightenImageToolStripMenuItem.Text = "Darken/lighten/brighten image"
        '
        'SharpenMapToolStripMenuItem
        '
        Me.SharpenMapToolStripMenuItem.Name = "SharpenMapToolStripMenuItem"
        Me.SharpenMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.SharpenMapToolStripMenuItem.Text = "Sharpen map"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.UndoToolStripMenuItem.Text = "Undo"
        '
        'ForgetDatumMatchToolStripMenuItem
        '
        Me.ForgetDatumMatchToolStripMenuItem.Name = "ForgetDatumMatchToolStripMenuItem"
        Me.ForgetDatumMatchToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.ForgetDatumMatchToolStripMenuItem.Text = "Forget Datum Match"
        Me.ForgetDatumMatchToolStripMenuItem.ToolTipText = "Use this if Datums are being matched wrongly"
        '
        'RecalibrateMapToolStripMenuItem
        '
        Me.RecalibrateMapToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FromCoordinatesToolStripMenuItem, Me.FromAFileOfPointsToolStripMenuItem})
        Me.RecalibrateMapToolStripMenuItem.Name = "RecalibrateMapToolStripMenuItem"
        Me.RecalibrateMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.RecalibrateMapToolStripMenuItem.Text = "Recalibrate map"
        '
        'FromCoordinatesToolStripMenuItem
        '
        Me.FromCoordinatesToolStripMenuItem.Name = "FromCoordinatesToolStripMenuItem"
        Me.FromCoordinatesToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FromCoordinatesToolStripMenuItem.Text = "From coordinates"
        '
        'FromAFileOfPointsToolStripMenuItem
        '
        Me.FromAFileOfPointsToolStripMenuItem.Name = "FromAFileOfPointsToolStripMenuItem"
        Me.FromAFileOfPointsToolStripMenuItem.Size = New System.Drawing.Size(242, 22)
        Me.FromAFileOfPointsToolStripMenuItem.Text = "From a file of points (KML/GPX)"
        '
        'LOadSRTMContoursToolStripMenuItem
        '
        Me.LOadSRTMContoursToolStripMenuItem.Name = "LOadSRTMContoursToolStripMenuItem"
        Me.LOadSRTMContoursToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.LOadSRTMContoursToolStripMenuItem.Text = "Load SRTM Contours"
        '
        'FixIconsToolStripMenuItem
        '
        Me.FixIconsToolStripMenuItem.Name = "FixIconsToolStripMenuItem"
        Me.FixIconsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.FixIconsToolStripMenuItem.Text = "Fix Icons"
        '
        'SaveIconPositionsToolStripMenuItem
        '
        Me.SaveIconPositionsToolStripMenuItem.Name = "SaveIconPositionsToolStripMenuItem"
        Me.SaveIconPositionsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.SaveIconPositionsToolStripMenuItem.Text = "Save Icon positions"
        '
        'CreateWaypointsToolStripMenuItem
        '
        Me.CreateWaypointsToolStripMenuItem.Name = "CreateWaypointsToolStripMenuItem"
        Me.CreateWaypointsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.CreateWaypointsToolStripMenuItem.Text = "Create Waypoint Icons"
        '
        'DrawGridLinesToolStripMenuItem
        '
        Me.DrawGridLinesToolStripMenuItem.Name = "DrawGridLinesToolStripMenuItem"
        Me.DrawGridLinesToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.DrawGridLinesToolStripMenuItem.Text = "Draw grid lines"
        '
        'AddGridCoordinatesToolStripMenuItem
        '
        Me.AddGridCoordinatesToolStripMenuItem.Name = "AddGridCoordinatesToolStripMenuItem"
        Me.AddGridCoordinatesToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.AddGridCoordinatesToolStripMenuItem.Text = "Add grid coordinates"
        '
        'MapSourcesToolStripMenuItem
        '
        Me.MapSourcesToolStripMenuItem.Name = "MapSourcesToolStripMenuItem"
        Me.MapSourcesToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.MapSourcesToolStripMenuItem.Text = "Map sources"
        '
        'TrackManagerToolStripMenuItem
        '
        Me.TrackManagerToolStripMenuItem.Name = "TrackManagerToolStripMenuItem"
        Me.TrackManagerToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.TrackManagerToolStripMenuItem.Text = "TrackManager"
        '
        'LoadOrnamentsToolStripMenuItem
        '
        Me.LoadOrnamentsToolStripMenuItem.Name = "LoadOrnamentsToolStripMenuItem"
        Me.LoadOrnamentsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.LoadOrnamentsToolStripMenuItem.Text = "Load Ornaments"
        '
        'ShiftMapCalibrationToolStripMenuItem
        '
        Me.ShiftMapCalibrationToolStripMenuItem.Name = "ShiftMapCalibrationToolStripMenuItem"
        Me.ShiftMapCalibrationToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.ShiftMapCalibrationToolStripMenuItem.Text = "Shift map calibration"
        '
        'MapsAPIKeyToolStripMenuItem
        '
        Me.MapsAPIKeyToolStripMenuItem.Name = "MapsAPIKeyToolStripMenuItem"
        Me.MapsAPIKeyToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.MapsAPIKeyToolStripMenuItem.Text = "Maps API Key"
        '
        'ColourMapToolStripMenuItem
        '
        Me.ColourMapToolStripMenuItem.Name = "ColourMapToolStripMenuItem"
        Me.ColourMapToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.ColourMapToolStripMenuItem.Text = "Colour map"
        '
        'UserDatumsToolStripMenuItem
        '
        Me.UserDatumsToolStripMenuItem.Name = "UserDatumsToolStripMenuItem"
        Me.UserDatumsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.UserDatumsToolStripMenuItem.Text = "User Datums"
        '
        'ShowDatumShiftsToolStripMenuItem
        '
        Me.ShowDatumShiftsToolStripMenuItem.Name = "ShowDatumShiftsToolStripMenuItem"
        Me.ShowDatumShiftsToolStripMenuItem.Size = New System.Drawing.Size(253, 22)
        Me.ShowDatumShiftsToolStripMenuItem.Text = "Show Datum Shifts"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'PrintToolStripMenuItem
        '
        Me.PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        Me.PrintToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.PrintToolStripMenuItem.Text = "Print"
        '
        'MergeMapsToolStripMenuItem
        '
        Me.MergeMapsToolStripMenuItem.Name = "MergeMapsToolStripMenuItem"
        Me.MergeMapsToolStripMenuItem.Size = New System.Drawing.Size(82, 20)
        Me.MergeMapsToolStripMenuItem.Text = "MergeMaps"
        '
        'UtilitiesToolStripMenuItem
        '
        Me.UtilitiesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConvertSEAClearCalibrationsToolStripMenuItem, Me.ConvertJNXToMobileAtlaasToolStripMenuItem, Me.ConvertKMZToMobileAtlasToolStripMenuItem, Me.CreateNumberedMapPinsToolStripMenuItem, Me.ConvertHugeFielToMobileAtlasToolStripMenuItem, Me.ConvertESRICacheToMobileAtlasToolStripMenuItem, Me.ConvertORUXDBToMobileAtlasToolStripMenuItem, Me.ConvertQuadMapsToSQLITEDBToolStripMenuItem, Me.ConvertMobileATlasToTime2PlaceToolStripMenuItem, Me.ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem, Me.ViewSQLITEDBToolStripMenuItem, Me.ConvertIMGToMobileAtlasToolStripMenuItem, Me.GEOCodePhotographsToolStripMenuItem, Me.LoadMapAreasAtWaypointsToolStripMenuItem, Me.ConvertTileStoreAreaToTIFFToolStripMenuItem, Me.MergeTileStoresToolStripMenuItem, Me.ConvertChartsToMapsToolStripMenuItem, Me.CoordinateConversionToolStripMenuItem, Me.ConvertLinesToPNChartToolStripMenuItem, Me.CoConvertJNZToKMZToolStripMenuItem, Me.CopyGEOTIFFDataToolStripMenuItem, Me.ConvertMBTILESToBitMap7ToolStripMenuItem})
        Me.UtilitiesToolStripMenuItem.Name = "UtilitiesToolStripMenuItem"
        Me.UtilitiesToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.UtilitiesToolStripMenuItem.Text = "Utilities"
        '
        'ConvertSEAClearCalibrationsToolStripMenuItem
        '
        Me.ConvertSEAClearCalibrationsToolStripMenuItem.Name = "ConvertSEAClearCalibrationsToolStripMenuItem"
        Me.ConvertSEAClearCalibrationsToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertSEAClearCalibrationsToolStripMenuItem.Text = "Convert SEAClear Calibrations"
        '
        'ConvertJNXToMobileAtlaasToolStripMenuItem
        '
        Me.ConvertJNXToMobileAtlaasToolStripMenuItem.Name = "ConvertJNXToMobileAtlaasToolStripMenuItem"
        Me.ConvertJNXToMobileAtlaasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertJNXToMobileAtlaasToolStripMenuItem.Text = "Convert JNX to Mobile Atlas"
        '
        'ConvertKMZToMobileAtlasToolStripMenuItem
        '
        Me.ConvertKMZToMobileAtlasToolStripMenuItem.Name = "ConvertKMZToMobileAtlasToolStripMenuItem"
        Me.ConvertKMZToMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertKMZToMobileAtlasToolStripMenuItem.Text = "Convert KMZ to Mobile Atlas"
        '
        'CreateNumberedMapPinsToolStripMenuItem
        '
        Me.CreateNumberedMapPinsToolStripMenuItem.Name = "CreateNumberedMapPinsToolStripMenuItem"
        Me.CreateNumberedMapPinsToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.CreateNumberedMapPinsToolStripMenuItem.Text = "Create numbered map pins"
        '
        'ConvertHugeFielToMobileAtlasToolStripMenuItem
        '
        Me.ConvertHugeFielToMobileAtlasToolStripMenuItem.Name = "ConvertHugeFielToMobileAtlasToolStripMenuItem"
        Me.ConvertHugeFielToMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertHugeFielToMobileAtlasToolStripMenuItem.Text = "Convert huge file to Mobile Atlas"
        '
        'ConvertESRICacheToMobileAtlasToolStripMenuItem
        '
        Me.ConvertESRICacheToMobileAtlasToolStripMenuItem.Name = "ConvertESRICacheToMobileAtlasToolStripMenuItem"
        Me.ConvertESRICacheToMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertESRICacheToMobileAtlasToolStripMenuItem.Text = "Convert ESRI cache to Mobile Atlas"
        '
        'ConvertORUXDBToMobileAtlasToolStripMenuItem
        '
        Me.ConvertORUXDBToMobileAtlasToolStripMenuItem.Name = "ConvertORUXDBToMobileAtlasToolStripMenuItem"
        Me.ConvertORUXDBToMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertORUXDBToMobileAtlasToolStripMenuItem.Text = "Convert ORUX.DB to MAP+OZF2"
        '
        'ConvertQuadMapsToSQLITEDBToolStripMenuItem
        '
        Me.ConvertQuadMapsToSQLITEDBToolStripMenuItem.Name = "ConvertQuadMapsToSQLITEDBToolStripMenuItem"
        Me.ConvertQuadMapsToSQLITEDBToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertQuadMapsToSQLITEDBToolStripMenuItem.Text = "Convert Quad maps to SQLITEDB"
        '
        'ConvertMobileATlasToTime2PlaceToolStripMenuItem
        '
        Me.ConvertMobileATlasToTime2PlaceToolStripMenuItem.Name = "ConvertMobileATlasToTime2PlaceToolStripMenuItem"
        Me.ConvertMobileATlasToTime2PlaceToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertMobileATlasToTime2PlaceToolStripMenuItem.Text = "Convert Mobile Atlas to Time2Place"
        '
        'ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem
        '
        Me.ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem.Name = "ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem"
        Me.ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem.Text = "Convert Mobile Atlas to Quilted GEMF Chart"
        '
        'ViewSQLITEDBToolStripMenuItem
        '
        Me.ViewSQLITEDBToolStripMenuItem.Name = "ViewSQLITEDBToolStripMenuItem"
        Me.ViewSQLITEDBToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ViewSQLITEDBToolStripMenuItem.Text = "View SQLITEDB, MBTiles Map or Tile Store"
        '
        'ConvertIMGToMobileAtlasToolStripMenuItem
        '
        Me.ConvertIMGToMobileAtlasToolStripMenuItem.Enabled = False
        Me.ConvertIMGToMobileAtlasToolStripMenuItem.Name = "ConvertIMGToMobileAtlasToolStripMenuItem"
        Me.ConvertIMGToMobileAtlasToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertIMGToMobileAtlasToolStripMenuItem.Text = "Convert IMG to Mobile Atlas"
        '
        'GEOCodePhotographsToolStripMenuItem
        '
        Me.GEOCodePhotographsToolStripMenuItem.Name = "GEOCodePhotographsToolStripMenuItem"
        Me.GEOCodePhotographsToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.GEOCodePhotographsToolStripMenuItem.Text = "GEOCode Photographs"
        '
        'LoadMapAreasAtWaypointsToolStripMenuItem
        '
        Me.LoadMapAreasAtWaypointsToolStripMenuItem.Name = "LoadMapAreasAtWaypointsToolStripMenuItem"
        Me.LoadMapAreasAtWaypointsToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.LoadMapAreasAtWaypointsToolStripMenuItem.Text = "Load map areas at waypoints"
        '
        'ConvertTileStoreAreaToTIFFToolStripMenuItem
        '
        Me.ConvertTileStoreAreaToTIFFToolStripMenuItem.Name = "ConvertTileStoreAreaToTIFFToolStripMenuItem"
        Me.ConvertTileStoreAreaToTIFFToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertTileStoreAreaToTIFFToolStripMenuItem.Text = "Convert Tile Store area to TIFF"
        '
        'MergeTileStoresToolStripMenuItem
        '
        Me.MergeTileStoresToolStripMenuItem.Name = "MergeTileStoresToolStripMenuItem"
        Me.MergeTileStoresToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.MergeTileStoresToolStripMenuItem.Text = "Merge/Convert Tile Stores"
        '
        'ConvertChartsToMapsToolStripMenuItem
        '
        Me.ConvertChartsToMapsToolStripMenuItem.Name = "ConvertChartsToMapsToolStripMenuItem"
        Me.ConvertChartsToMapsToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertChartsToMapsToolStripMenuItem.Text = "Convert charts to Maps"
        '
        'CoordinateConversionToolStripMenuItem
        '
        Me.CoordinateConversionToolStripMenuItem.Name = "CoordinateConversionToolStripMenuItem"
        Me.CoordinateConversionToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.CoordinateConversionToolStripMenuItem.Text = "Coordinate Conversion"
        '
        'ConvertLinesToPNChartToolStripMenuItem
        '
        Me.ConvertLinesToPNChartToolStripMenuItem.Name = "ConvertLinesToPNChartToolStripMenuItem"
        Me.ConvertLinesToPNChartToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertLinesToPNChartToolStripMenuItem.Text = "Convert lines to Portable Navigator chart"
        '
        'CoConvertJNZToKMZToolStripMenuItem
        '
        Me.CoConvertJNZToKMZToolStripMenuItem.Name = "CoConvertJNZToKMZToolStripMenuItem"
        Me.CoConvertJNZToKMZToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.CoConvertJNZToKMZToolStripMenuItem.Text = "Convert JNX to KMZ"
        '
        'CopyGEOTIFFDataToolStripMenuItem
        '
        Me.CopyGEOTIFFDataToolStripMenuItem.Name = "CopyGEOTIFFDataToolStripMenuItem"
        Me.CopyGEOTIFFDataToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.CopyGEOTIFFDataToolStripMenuItem.Text = "Copy GEOTIFF data"
        '
        'ConvertMBTILESToBitMap7ToolStripMenuItem
        '
        Me.ConvertMBTILESToBitMap7ToolStripMenuItem.Name = "ConvertMBTILESToBitMap7ToolStripMenuItem"
        Me.ConvertMBTILESToBitMap7ToolStripMenuItem.Size = New System.Drawing.Size(307, 22)
        Me.ConvertMBTILESToBitMap7ToolStripMenuItem.Text = "Convert MBTILES to BitMap7"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem, Me.CheckForUpdatesToolStripMenuItem, Me.CopyRegistrationKeyToolStripMenuItem, Me.ViewLogFileToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'CheckForUpdatesToolStripMenuItem
        '
        Me.CheckForUpdatesToolStripMenuItem.Name = "CheckForUpdatesToolStripMenuItem"
        Me.CheckForUpdatesToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.CheckForUpdatesToolStripMenuItem.Text = "Check for updates"
        '
        'CopyRegistrationKeyToolStripMenuItem
        '
        Me.CopyRegistrationKeyToolStripMenuItem.Name = "CopyRegistrationKeyToolStripMenuItem"
        Me.CopyRegistrationKeyToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.CopyRegistrationKeyToolStripMenuItem.Text = "Copy Registration key"
        '
        'ViewLogFileToolStripMenuItem
        '
        Me.ViewLogFileToolStripMenuItem.Name = "ViewLogFileToolStripMenuItem"
        Me.ViewLogFileToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.ViewLogFileToolStripMenuItem.Text = "View Log File"
        '
        'RegisterToolStripMenuItem
        '
        Me.RegisterToolStripMenuItem.Name = "RegisterToolStripMenuItem"
        Me.RegisterToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.RegisterToolStripMenuItem.Text = "Register"
        '
        'BatchbuilderToolStripMenuItem
        '
        Me.BatchbuilderToolStripMenuItem.Name = "BatchbuilderToolStripMenuItem"
        Me.BatchbuilderToolStripMenuItem.Size = New System.Drawing.Size(86, 20)
        Me.BatchbuilderToolStripMenuItem.Text = "Batchbuilder"
        '
        'OverlaysToolStripMenuItem
        '
        Me.OverlaysToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadToolStripMenuItem, Me.SaveToolStripMenuItem, Me.MergeToolStripMenuItem, Me.RemoveToolStripMenuItem})
        Me.OverlaysToolStripMenuItem.Name = "OverlaysToolStripMenuItem"
        Me.OverlaysToolStripMenuItem.Size = New System.Drawing.Size(88, 20)
        Me.OverlaysToolStripMenuItem.Text = "Text Overlays"
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FromFolderToolStripMenuItem, Me.FromtovFileToolStripMenuItem})
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.LoadToolStripMenuItem.Text = "load"
        '
        'FromFolderToolStripMenuItem
        '
        Me.FromFolderToolStripMenuItem.Name = "FromFolderToolStripMenuItem"
        Me.FromFolderToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.FromFolderToolStripMenuItem.Text = "From Folder"
        '
        'FromtovFileToolStripMenuItem
        '
        Me.FromtovFileToolStripMenuItem.Name = "FromtovFileToolStripMenuItem"
        Me.FromtovFileToolStripMenuItem.Size = New System.Drawing.Size(144, 22)
        Me.FromtovFileToolStripMenuItem.Text = "From .tov file"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.SaveToolStripMenuItem.Text = "save"
        '
        'MergeToolStripMenuItem
        '
        Me.MergeToolStripMenuItem.Name = "MergeToolStripMenuItem"
        Me.MergeToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.MergeToolStripMenuItem.Text = "merge"
        '
        'RemoveToolStripMenuItem
        '
        Me.RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        Me.RemoveToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.RemoveToolStripMenuItem.Text = "remove"
        '
        'dlgFileOpen
        '
        Me.dlgFileOpen.FileName = "OpenFileDialog1"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(423, 517)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(318, 18)
        Me.ProgressBar1.TabIndex = 2
        Me.ProgressBar1.Visible = False
        '
        'HelpProvider1
        '
        Me.HelpProvider1.HelpNamespace = "http://www.maphelp.example/mapping/help/over.html"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(513, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "F1 for Help on any screen"
        '
        'PictureBox7
        '
        Me.PictureBox7.Image = CType(resources.GetObject("PictureBox7.Image"), System.Drawing.Image)
        Me.PictureBox7.Location = New System.Drawing.Point(714, 43)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(38, 31)
        Me.PictureBox7.TabIndex = 16
        Me.PictureBox7.TabStop = False
        Me.ToolTip1.SetToolTip(Me.PictureBox7, "Click here to enter expert mode" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(165, 126)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(338, 47)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Button1"
        Me.ToolTip1.SetToolTip(Me.Button1, "the quick brown fox")
        Me.Button1.UseVisualStyleBackColor = True
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(15, 43)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(63, 39)
        Me.PictureBox5.TabIndex = 14
        Me.PictureBox5.TabStop = False
        Me.ToolTip1.SetToolTip(Me.PictureBox5, "Go back to previous stage, when possible")
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(608, 53)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(100, 29)
        Me.PictureBox6.TabIndex = 15
        Me.PictureBox6.TabStop = False
        Me.ToolTip1.SetToolTip(Me.PictureBox6, "Options to control how the program behaves")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 522)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(10, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = " "
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(165, 179)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(338, 49)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Button2"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(165, 234)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(338, 56)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "Button3"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(165, 296)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(338, 52)
        Me.Button4.TabIndex = 8
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(141, 79)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(63, 20)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Label3"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(513, 57)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(61, 17)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Register"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(165, 354)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(338, 54)
        Me.Button5.TabIndex = 18
        Me.Button5.Text = "Button5"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(799, 541)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.PictureBox7)
        Me.Controls.Add(Me.PictureBox6)
        Me.Controls.Add(Me.PictureBox5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.HelpProvider1.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.HelpProvider1.SetShowHelp(Me, True)
        Me.Text = "Form1"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
