#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports Statements"

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

#Region "Constants"


    Private tt As String   ' temp store for tooltip constructions

    Private decdeg As Boolean  ' using DMS or decdegs?
    Private doing_esri As Boolean
    ''' <summary>
    ''' Arrays declared without bounds start as Nothing. Reading an element or Length before the
    ''' first ReDim throws NullReferenceException, and a ReDim without Preserve discards what was
    ''' there. This holds for every bare array field in this class.
    ''' </summary>
    Private trlx() As Integer
    Private trly() As Integer
    Private trlz() As Integer
    Private ntr As Integer

    Private inw As Integer
    Private inh As Integer

    Private mapath As String  ' path to the map to be loaded
    Private ldn As String ' the dir name of the currentmap map
    Friend btrack As String

    Private state As Integer
    Private gft As Integer
    Private mazmin As Integer
    Private mazmax As Integer


    Private mgmpath As String
    Private mgmx As Integer
    Private mgmy As Integer
    Private oatilex As Integer
    Private oatiley As Integer
    Private kmzfname As String
    Private kmzfstem As String
    Private zgfile As String

    Private gbline() As Byte
    Private gbpos As Integer
    Private gblpos As Integer
  
    Private nowt As Boolean
    Private zzip As Boolean
    Private huge As Boolean
    Private la1 As Integer
    Private la2 As Integer
    Private k As Integer
    Private kmlk As Integer

    Private progver As String
    ''' <summary>
    ''' A FreeImage.NET metadata model is built over one FIBITMAP, so this is only meaningful while
    ''' that bitmap stays loaded. After the bitmap is unloaded the model must be rebuilt, not
    ''' reused.
    ''' </summary>
    Private geo As FreeImageAPI.Metadata.MDM_GEOTIFF
    Private newver As String
    Private klein As String   ' download link for garmin's mapsourcefiles.dll

    Private chart_comments As String
    Private sonar As Boolean

   
#End Region


#Region "Dimensions & Datatypes"


    ''' <summary>
    ''' Under Option Strict On, an Integer needs an explicit CUInt to go into a UInt32, and
    ''' CUInt(-1) throws OverflowException. UInt32 arithmetic that passes 4294967295 also throws
    ''' while integer overflow checks are on, which is the VB default.
    ''' </summary>
    Private gj As UInt32
    Private u32 As UInt32
    ' Tile ranges per zoom level, 0 to 32 as for the sqs* scan arrays.
    Private atilex(32) As Integer
    Private atiley(32) As Integer
    Private btilex(32) As Integer
    Private btiley(32) As Integer


    Private zl As Integer
    Private ofileno As Integer


    Private zlc As String

    ''' <summary>
    ''' RGBQUAD components are bytes, so a colour taken from an Integer must lie in 0 to 255;
    ''' CByte(256) throws OverflowException. Because the field is Friend, other types in the
    ''' assembly can also change it.
    ''' </summary>
    Friend ee As FreeImageAPI.RGBQUAD
    ''' <summary>
    ''' In VB.NET one As clause applies to every name in the list, so all four of these are Integer.
    ''' The same holds for vlat and vlon, and for mt_px and mt_py.
    ''' </summary>
    Friend tp0r, tp0g, tp0b, tp0x As Integer

#End Region

#Region "Variables"
    ''' <summary>
    ''' BinaryWriter writes multi-byte values little-endian: Write(CInt(1)) emits the bytes 01 00 00
    ''' 00. A field that must be big-endian has to be byte-swapped before it is written.
    ''' </summary>
    Private gemfFS As System.IO.FileStream  '  as filestream
    ''' <summary>
    ''' A BinaryWriter created over a stream without the leaveOpen flag closes that stream when it
    ''' is closed or disposed, and it may hold buffered bytes until then.
    ''' </summary>
    Private gemfBW As System.IO.BinaryWriter  ' as binarywriter

    Private anquet_corners As Boolean  ' for anquet must we step out the corner tiles? If true then we must first determine the number of tiles

    ' for mobile atlas creator:
    Private cachfiles As Integer  ' number of files in a cache folder
    Private cachold As Integer  ' number of files that are older than cache time limit


    Private cachdays(10) As Integer
    Private jnxcrop As Boolean
    Private dirs() As String
    Private mpath As String
    Private gjoffi As Integer
    Private gjoffr As Integer


    Private vlat, vlon As Double  ' lat and long of centre of viewpoint
    Private vpath As String   ' path to current map repository
    Private vzoom As Integer   ' current zoom level
    Private vn As Integer   ' current width available for display
    Private qmaptile As String   ' quad map tile name to be loaded


    Private croptrans As Boolean
    Private menu_button(100) As String
    Private menu_tip(100) As String
    Private menustate As Integer

#End Region


    ' data for using sqlite to write TP and OSMAND sqlitedb maps


    Private nvptr As UInt32
    Private nvindx As UInt32
    Private nnv As Integer
    Private nvname() As String
    Private nvpng() As UInt32
    Private nvlen() As Integer

    ''' <summary>
    ''' These fields and btrack are Friend rather than Private, so other types in the assembly can
    ''' read and write them, and a change in their meaning reaches beyond this form.
    ''' </summary>
    Friend cpath As String
    Friend sqlcount As Integer


#Region "Megamap Writer"
    ''' <summary>
    ''' FIBITMAP is a handle to native memory that the garbage collector does not free; it has to be
    ''' released with FreeImage.Unload. An unset value reports IsNull.
    ''' </summary>
    Private mt_tdib As FreeImageAPI.FIBITMAP
    Private mt_px, mt_py As Integer
    Private mt_spath As String
    Private mt_started As Boolean
#End Region

    Private unj As Integer
    Private unngw As Integer
    Private undati As Integer
    Private unlat(200) As Double
    Private unlon(200) As Double
    ' make pairs of locations (a,b) and (a,a)
    ' one data set is the location coords of a, another the location coords of b
    ' the other set is the pixelcoords of a and a.

    Private unplat(200) As Double

    Private unplon(200) As Double
    Private unpix(200) As Integer
    Private unpiy(200) As Integer
    Private unll As geofunctions.world


#Region "Menu Strip definitions"


    Private components As System.ComponentModel.IContainer

#End Region


#Region "Windows Form designer generated code "

    ''' <summary>
    ''' Because of the DllImport attribute the empty body below never runs; calls go straight to the
    ''' user32 export named in EntryPoint. VB requires such a method to be Shared with an empty
    ''' body. The export is looked up on the first call, so on a Windows build that lacks it the
    ''' call throws EntryPointNotFoundException instead of failing at load time.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetProcessDpiAwarenessInternal")>
    Public Shared Function SetProcessDpiAwarenessInternal(ByVal Awareness As Integer) As Integer

    End Function

    ''' <summary>
    ''' This Declare is bound the same late way: the user32 entry point is looked up on the first
    ''' call, and a missing export throws EntryPointNotFoundException. DPI awareness applies to the
    ''' whole process and has to be set before the first window is created, or windows already made
    ''' keep system scaling.
    ''' </summary>
    Public Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

#End Region


End Class
