Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ByPixelsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FromWholeMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CropWithLatitudeLongitudeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TrackManagerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PathawayConvertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WRoitePathawayPRCToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DividedIntoPiecesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertESRICacheToMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertORUXDBToMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewSQLITEDBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertQuadMapsToSQLITEDBToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ConvertIMGToMobileAtlasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents WizardModeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents WriteGarminCustomRouteMapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteTwoNavRMAPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertMobileAtlasToQuiltedGEMFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GEOCodePhotographsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExifToolToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadMapAreasAtWaypointsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertMobileATlasToTime2PlaceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LatitudeLongitudeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MercatorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveReprojectionArtefactsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NavikeyConvertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteNavikey7wrToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyRegistrationKeyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
