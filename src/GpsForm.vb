Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Net.Mail
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each control field is Friend, so code elsewhere in the same assembly can reach it.
    ''' WithEvents lets methods bind to its events with Handles clauses, and assigning a new object
    ''' to such a field unhooks those handlers from the old object and hooks them to the new one.
    ''' Setting a field to Nothing therefore silences its handlers rather than only dropping the
    ''' reference.
    ''' </summary>
    Friend WithEvents bmenu As System.Windows.Forms.PictureBox
    Friend WithEvents saytxt As System.Windows.Forms.Label
    Friend WithEvents desti As System.Windows.Forms.PictureBox
    Friend WithEvents RgiButton As System.Windows.Forms.PictureBox
    Friend WithEvents trace As System.Windows.Forms.Label
    Friend WithEvents ZoomOutButton As System.Windows.Forms.PictureBox
    Friend WithEvents ZoomInButton As System.Windows.Forms.PictureBox
    Friend WithEvents TalkMenuButton As System.Windows.Forms.PictureBox
    Friend WithEvents DestinationButton As System.Windows.Forms.PictureBox
    Friend WithEvents butsearch As System.Windows.Forms.PictureBox
    Friend WithEvents butcat As System.Windows.Forms.PictureBox
    Friend WithEvents MapPicture As System.Windows.Forms.PictureBox
    Friend WithEvents dtropt As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' A SerialPort raises DataReceived on a secondary thread, not the UI thread. A handler bound
    ''' to that event has to go through Invoke or BeginInvoke before it touches any control on this
    ''' form, and it shares every field below with the UI thread without any locking shown here.
    ''' </summary>
    Friend WithEvents comm1 As System.IO.Ports.SerialPort
    Friend WithEvents dialbut As System.Windows.Forms.Button
    Friend WithEvents dialbut2 As System.Windows.Forms.Button
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread through the message loop. Its handlers
    ''' may touch controls directly, but a slow handler stalls painting and input, and ticks never
    ''' overlap, because the next one waits until the current handler returns.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents bbusy As System.Windows.Forms.Button
    Friend WithEvents dsize As System.Windows.Forms.Label
    Friend WithEvents comrate As System.Windows.Forms.TextBox
    Friend WithEvents recftxt As System.Windows.Forms.TextBox
    Friend WithEvents compars As System.Windows.Forms.TextBox
    Friend WithEvents sendcmd As System.Windows.Forms.Button
    Friend WithEvents sendtxt As System.Windows.Forms.TextBox
    Friend WithEvents inbox As System.Windows.Forms.TextBox
    Friend WithEvents poscmd As System.Windows.Forms.Button
    Friend WithEvents LatLonButton As System.Windows.Forms.Button
    Friend WithEvents MinimizeBoxButton As System.Windows.Forms.Button
    Friend WithEvents comcmd As System.Windows.Forms.Button
    Friend WithEvents hangupbut As System.Windows.Forms.Button
    ''' <summary>
    ''' This timer has the same UI-thread behaviour as Timer1. Its Tick can only run between other
    ''' UI-thread work, including handlers of the other two timers, so none of them can interrupt
    ''' another mid-way.
    ''' </summary>
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents compars2 As System.Windows.Forms.TextBox
    Friend WithEvents comcmd2 As System.Windows.Forms.Button
    ''' <summary>
    ''' This second port has the same threading rule as comm1, so its DataReceived handler also runs
    ''' off the UI thread. The two ports are separate objects, so their events can arrive
    ''' concurrently with each other.
    ''' </summary>
    Friend WithEvents comm2 As System.IO.Ports.SerialPort
    Friend WithEvents CarPicture As System.Windows.Forms.PictureBox
    Friend WithEvents instru As System.Windows.Forms.PictureBox
    Friend WithEvents butmaint As System.Windows.Forms.PictureBox
    Friend WithEvents butunits As System.Windows.Forms.PictureBox
    Friend WithEvents butdials As System.Windows.Forms.PictureBox
    Friend WithEvents butlang As System.Windows.Forms.PictureBox
    Friend WithEvents buthome As System.Windows.Forms.PictureBox
    Friend WithEvents brecordi As System.Windows.Forms.PictureBox
    Friend WithEvents PlatformButton As System.Windows.Forms.Button
    Friend WithEvents CopyrightBox As System.Windows.Forms.PictureBox
    Friend WithEvents gps2myplacesnam As System.Windows.Forms.TextBox
    Friend WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Friend WithEvents helpptr As System.Windows.Forms.Button
    Friend WithEvents lastkey As System.Windows.Forms.Label
    Friend WithEvents regtext As System.Windows.Forms.TextBox
    Friend WithEvents keycodet As System.Windows.Forms.TextBox
    Friend WithEvents RegisterButton As System.Windows.Forms.Button
    Friend WithEvents bhomeg As System.Windows.Forms.PictureBox
    Friend WithEvents bhomed As System.Windows.Forms.PictureBox
    Friend WithEvents butmypg As System.Windows.Forms.PictureBox
    Friend WithEvents butmypd As System.Windows.Forms.PictureBox
    Friend WithEvents snoopy As System.Windows.Forms.PictureBox
    Friend WithEvents whatmenu As System.Windows.Forms.PictureBox
    Friend WithEvents curpos As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' This third form timer follows the same UI-thread rules, so state it shares with Timer1 and
    ''' Timer2 is only ever touched by one Tick handler at a time.
    ''' </summary>
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents bdeson As System.Windows.Forms.PictureBox
    Friend WithEvents bdesoff As System.Windows.Forms.PictureBox
    Friend WithEvents findspot As System.Windows.Forms.PictureBox
    Friend WithEvents BUTMAP As System.Windows.Forms.PictureBox
    Friend WithEvents MapGpsButton As System.Windows.Forms.PictureBox
    Friend WithEvents BMAPDES As System.Windows.Forms.PictureBox
    Friend WithEvents MapGpsDesButton As System.Windows.Forms.PictureBox
    Friend WithEvents BMAPFIND As System.Windows.Forms.PictureBox
    Friend WithEvents mapmodeptr As System.Windows.Forms.Button
    Friend WithEvents zoomptr As System.Windows.Forms.Button
    Friend WithEvents DeleteMyPlacePicture As System.Windows.Forms.PictureBox
    Friend WithEvents bwhatpage As System.Windows.Forms.Button
    Friend WithEvents dialstat As System.Windows.Forms.Button
    Friend WithEvents GpsFindCommand As System.Windows.Forms.Button
    Friend WithEvents moreinfo As System.Windows.Forms.PictureBox
    Friend WithEvents moreinfobgd As System.Windows.Forms.PictureBox
    Friend WithEvents bhome1 As System.Windows.Forms.PictureBox
    Friend WithEvents bhome2 As System.Windows.Forms.PictureBox
    Friend WithEvents bhome3 As System.Windows.Forms.PictureBox
    Friend WithEvents bhome4 As System.Windows.Forms.PictureBox
    Friend WithEvents bhome5 As System.Windows.Forms.PictureBox
    Friend WithEvents bhome6 As System.Windows.Forms.PictureBox
    Friend WithEvents talkmenu As System.Windows.Forms.PictureBox
    Friend WithEvents TalkWawButton As System.Windows.Forms.PictureBox
    Friend WithEvents btalkvel As System.Windows.Forms.PictureBox
    Friend WithEvents btalktod As System.Windows.Forms.PictureBox
    Friend WithEvents btalketa As System.Windows.Forms.PictureBox
    Friend WithEvents btalkalt As System.Windows.Forms.PictureBox
    Friend WithEvents TalkGeoButton As System.Windows.Forms.PictureBox
    Friend WithEvents resetcmd As System.Windows.Forms.Button
    Friend WithEvents butmyph As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' ShowDialog on this dialog returns a DialogResult, and FileName holds the chosen path only
    ''' when the result is OK. A cancelled dialog leaves FileName unchanged.
    ''' </summary>
    Friend WithEvents opennmefile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents filecmd As System.Windows.Forms.Button
    ''' <summary>
    ''' A MainMenu appears only while it is assigned to the form's Menu property. The MenuItem
    ''' fields below raise Click when chosen, so they reach handler code the same way the buttons
    ''' do.
    ''' </summary>
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents BUTREC As System.Windows.Forms.PictureBox
    Friend WithEvents butstop As System.Windows.Forms.PictureBox
    Friend WithEvents BUTPLAY As System.Windows.Forms.PictureBox
    Friend WithEvents BUTPAUSE As System.Windows.Forms.PictureBox
    Friend WithEvents BUTRWD As System.Windows.Forms.PictureBox
    Friend WithEvents BUTFWD As System.Windows.Forms.PictureBox
    Friend WithEvents AutopilotButton As System.Windows.Forms.Button
    Friend WithEvents apwindt As System.Windows.Forms.TextBox
    Friend WithEvents lplate As System.Windows.Forms.PictureBox
    Friend WithEvents YesButton As System.Windows.Forms.Button
    Friend WithEvents NoButton As System.Windows.Forms.Button

#Region "Common part"
    ''' <summary>
    ''' These action codes go into the uAction argument of SystemParametersInfo. Each Set code is
    ''' one below its matching Get code, so 251 pairs with 252 and 253 pairs with 254.
    ''' </summary>
    Public Const SPI_SETBATTERYIDLETIMEOUT As Integer = 251
    Public Const SPI_GETBATTERYIDLETIMEOUT As Integer = 252
    Public Const SPI_SETEXTERNALIDLETIMEOUT As Integer = 253
    Public Const SPI_GETEXTERNALIDLETIMEOUT As Integer = 254
    ''' <summary>
    ''' Declare members of a class are implicitly Shared, so this is called without a form instance.
    ''' The Alias binds it to the Unicode export in Coredll.dll. lpvParam is ByRef, so the native
    ''' side receives the address of the caller's Integer, and a Get action writes its result
    ''' straight into that variable. The function's Integer return reports whether the call
    ''' succeeded.
    ''' </summary>
    Public Declare Function SystemParametersInfo Lib "Coredll.dll" Alias "SystemParametersInfoW" (ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer

    ''' <summary>
    ''' These are bit flags meant to be combined with Or and passed as the dword argument of
    ''' PlaySound. Because SND_SYNC is zero, adding it changes nothing: leaving out SND_ASYNC
    ''' already means the call blocks the calling thread until the sound finishes.
    ''' </summary>
    Public Const SND_SYNC = &H0 ' play synchronously (default)
    Public Const SND_ASYNC = &H1 ' play asynchronously
    Public Const SND_NODEFAULT = &H2 ' silence (!default) if sound not found
    Public Const SND_MEMORY = &H4 ' pszSound points to a memory file
    ''' <summary>
    ''' SND_LOOP only makes sense together with SND_ASYNC. A looping sound keeps playing until
    ''' another PlaySound call replaces or stops it, so a synchronous looping call would never
    ''' return.
    ''' </summary>
    Public Const SND_LOOP = &H8 ' loop the sound until next sndPlaySound
    Public Const SND_NOSTOP = &H10 ' don't stop any currently playing sound
    Public Const SND_ALIAS = &H10000 ' name is a Win.ini [sounds] entry
    ''' <summary>
    ''' This value already contains the SND_ALIAS bit: &amp;H110000 is &amp;H10000 Or &amp;H100000.
    ''' Testing dword And SND_ALIAS is therefore non-zero for both alias flags.
    ''' </summary>
    Public Const SND_ALIAS_ID = &H110000 ' name is a WIN.INI [sounds] entry identifier
    Public Const SND_FILENAME = &H20000 ' name is a file name
    ''' <summary>
    ''' This value includes the SND_MEMORY bit: &amp;H40004 is &amp;H40000 Or &amp;H4. Testing dword
    ''' And SND_MEMORY is therefore also non-zero whenever SND_RESOURCE is set.
    ''' </summary>
    Public Const SND_RESOURCE = &H40004
    ''' <summary>
    ''' With SND_FILENAME the first argument is read as a path. hmodule only matters for resource
    ''' sounds, and IntPtr.Zero is passed otherwise. The Boolean result is False when the sound
    ''' could not be played. With SND_ASYNC the call returns at once, and a later call cuts off a
    ''' sound still playing unless SND_NOSTOP is given.
    ''' </summary>
    Public Declare Function PlaySound Lib "coredll.dll" (ByVal filename As String, ByVal hmodule As IntPtr, ByVal dword As Integer) As Boolean

    ''' <summary>
    ''' Each call injects one key transition. Pressing and releasing a key takes two calls with the
    ''' same bVK, the second carrying the key-up flag in dwFlags, otherwise the system sees the key
    ''' as still held. No access modifier is given, so this Declare is Public and implicitly Shared.
    ''' </summary>
    Declare Sub keybd_event Lib "coredll.dll" (ByVal bVK As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
    Private mextras As String
    Private skip22 As Integer
    Private _dataPath As String
    Private dwidth As Integer
    Private lastdwidth As Integer
    Private dheight As Integer
    Private gotdispsize As Integer
    Private _vgaFactor As Single
    Private bsize As Single
    Private chafac As Single
    Private dmode As Integer
    Private dmodewas As Integer
    Private lastdmode As Integer
    Private lastdmodemore As Integer
    Private _bitmapWidth As Integer
    Private _bitmapHeight As Integer
    Private mapdw As Integer
    Private mapdh As Integer
    Private _originalBitmapWidth As Integer
    Private _originalBitmapHeight As Integer
    Private nmea As String
    Private nmea2 As String
    Private mapmode As Integer
    Private hasbeenoff As Integer
    Private regtxt As String
    Private pcidt As String
    Private unreg As Integer
    Private pcid As Long
    Private tversion As String

    Private gpsfindon As Integer

    Private _gpsLogFilter As String
    Private altavail As Integer
    Private altm As Integer
    Private altft As Integer
    Private nsats As Integer

    Private onmetrica As Integer
    Private climbrate As Single
    ''' <summary>
    ''' Unlike the Public declarations above, this one and BitBlt are Private, so they are callable
    ''' only inside GpsForm. GetDC returns a device-context handle for the window whose handle is
    ''' passed, or for the whole screen when IntPtr.Zero is passed.
    ''' </summary>
    Private Declare Function GetDC Lib "coredll.dll" (ByVal hWnd As IntPtr) As IntPtr
    ''' <summary>
    ''' BitBlt copies an nWidth by nHeight block starting at (xSrc, ySrc) in the source context to
    ''' (x, y) in the destination context. dwRop picks how source and destination pixels are
    ''' combined, and a zero return means the copy failed.
    ''' </summary>
    Private Declare Function BitBlt Lib "coredll.dll" (ByVal hDestDC As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Private searchtxt As String
    Private _hasSensitiveAreaFile As Integer
    Private Lmtest As Integer
    Private whatdonebefore As Integer
    Private nwhat As Integer
    Private nwhatpages As Integer
    Private nwhatpage As Integer
    Private nwhatperpage As Integer

    Private gpstimet As String
    Private autopanon As Integer


    Private xpan As Single
    Private ypan As Single
    Private xpanlast As Single
    Private ypanlast As Single
    Private _minMapWidth As Single
    Private latpos As Single
    Private lonpos As Single
    Private nampos As String

    Private latfind As Single
    Private lonfind As Single
    Private namfind As String
    Private wavfind As String
    Private gfind As String
    Private refmorefind As String
    Private doingmore As Integer
    Private gotmoreinfo As Integer

    Private ghome As String
    Private gpscomport As String
    Private comport2 As String
    Private comratet As String
    Private comratet2 As String

    Private mapbmp As String
    Private maplat1 As Single
    Private maplat2 As Single
    Private maplon1 As Single
    Private maplon2 As Single
    Private _kmToDisplayUnits As Single
    Private mapcpr As String
    Private wawfile As String
    Private mapcprt As String
    Private bigplace As Single

    Private _mapCount As Integer
    Private mapn As Integer

    Private automapsel As Integer
    Private _yesNoAnswer As Integer
    Private _yesNoText As String

    Private nhomes As Integer

    Private nexthomeg As String

    Private gotnodes As Integer
    Private nnodes As Long
    Private nodeneargps As Long
    Private lastnodesn As Long

    Private _dfbCount As Integer

    Private lmode As Integer
    Private _expertYesCount As Integer

    Private autopon As Integer
    Private tautop As Single
    Private tdautop As Single
    Private tdtide As Single
    Private ttide As Single
    Private _maxSwingFactor As Single
    Private latautop As Single
    Private lonautop As Single
    Private dautop As Single
    Private dtautop As Single
    Private bautop As Single
    Private bwind As Single
    Private vautop As Single
    Private autoptide As Integer
    Private dlattide As Single
    Private dlontide As Single
    Private aptack As Integer
    Private taplast As Single
    Private kwind As Single

    Private nowp As Integer
    ''' <summary>
    ''' Unlike maxwarn and maxncc further down, this constant is Private, so it is visible only
    ''' inside GpsForm. The same holds for MAXGTX and _maxRgiCount.
    ''' </summary>
    Private Const maxnowp = 200
    Private apdirect As Single

    Private _gpsSeconds As Single

    Private mapedges As Single
    Private mapmargin As Single

    Private _gotGpsData As Integer
    Private _gotGpsDataLast As Integer
    Private badgps As Integer
    ''' <summary>
    ''' Coordinates here are Single, which keeps about seven significant digits. For magnitudes from
    ''' 64 up to 128 the gap between neighbouring values is 2^-17, about 7.6e-6, and from 128 up to
    ''' 256 it doubles to about 1.5e-5. Differences between nearby positions therefore lose digits,
    ''' and that loss grows with magnitude.
    ''' </summary>
    Private latgps As Single
    Private longps As Single
    Private speed As Single
    Private _ownHeading As Single
    Private _lastGpsTime As Single

    Private avspeed As Single
    Private tavspeed As Single
    Private tavspeedlast As Single
    Private avspeedtotal As Single
    Private navspeed As Single

    Private _gpsTimerPrevious As Single
    Private latgpsp As Single
    Private longpsp As Single
    Private speedp As Single
    Private _lastOwnHeading As Single
    Private ownhdgrate As Single
    Private speedrate As Single

    Private lattgt As Single
    Private lontgt As Single
    Private speedtgt As Single
    Private hdgtgt As Single

    Private chaseon As Integer

    Private latgpslast As Single
    Private longpslast As Single
    Private latgpslastgood As Single
    Private longpslastgood As Single

    Private _speedThreshold As Single
    Private owng As String
    Private tavlast As String

    Private SquareCount As Integer
    Private lasten As String
    Private lastxccc As Single
    Private lastyccc As Single

    Private _hpCount As Integer
    Private maxnohp As Integer
    Private hpin As Integer

    Private tdroph As Single
    Private tcopyright As Single
    Private tkeyboard As Single
    Private ttap As Single
    Private texplore As Single
    Private tdeson As Single

    Private xmode As Integer
    Private latx As Single
    Private lonx As Single
    Private hdgx As Single
    Private speedx As Single
    Private startingup As Integer
    Private tstartup As Single
    Private hidecar As Integer
    Private searching As Integer

    Private maxnsounds As Integer
    Private nsounds As Integer
    Private phrase As String

    Private ninq As Integer
    Private qpin As Integer
    Private qpout As Integer
    Private usesoundq As Integer
    Private talkwaw As Integer
    Private talkvel As Integer
    Private talktod As Integer
    Private talketa As Integer
    Private talkalt As Integer
    Private talkgeo As Integer
    Private t1waw As String
    Private t1vel As String
    Private t1tod As String
    Private t1eta As String
    Private t1alt As String
    Private t1geo As String
    Private t2waw As String
    Private t2vel As String
    Private t2tod As String
    Private t2eta As String
    Private t2alt As String
    Private t2geo As String

    Private noexperi As Integer
    Private lastbutton As Integer
    Private tranphrase As String

    Private platform As Integer
    ''' <summary>
    ''' These are ordinary Integer fields, not constants, and like every numeric field here they
    ''' start at zero. Until code assigns them distinct values, any comparison of platform against
    ''' them matches all of them at once.
    ''' </summary>
    Private LANDVEHICLE As Integer
    Private BOAT As Integer
    Private AIRCRAFT As Integer
    Private BALLOON As Integer
    Private MAN As Integer
    Private onmetric As Integer
    Private onnautical As Integer
    Private unitsym As String
    Private unitsmkn As String
    Private unitsymwav As String
    Private unitsmknwav As String
    Private unitswav As String
    Private onspeak As Integer
    Private abortspeak As Integer
    Private gpssdialon As Integer

    Private usecomma As Integer
    Private timeta As String
    Private timetil As String
    ''' <summary>
    ''' A Date field starts at the minimum Date value until it is first assigned. Arithmetic or
    ''' display before that point works on that value rather than failing.
    ''' </summary>
    Private timefuture As Date
    Private speedtext As String
    Private showloading As Integer
    Private pcload As Single
    Private t1moni As Single
    Private t2moni As Single
    Private ttotidle As Single
    Private ttotbusy As Single
    Private tlagt As String
    Private _gpsClock As Single
    Private tpoweron As Single

    Private tleft As String
    Private tright As String
    Private tahead As String
    Private tbehind As String
    Private tsaynear As Single
    Private tshowsay As Single
    Private tlastwaw As Single
    Private tlastdest As Single
    Private tsaydirmov As Single
    Private tlasteta As Single
    Private tgooutside As Single
    Private t5secmon As Single
    Private t3secmon As Single

    Private latdest As Single
    Private londest As Single
    Private namdest As String
    Private wavdest As String
    Private gdest As String
    Private destion As Integer
    Private ndtaps As Integer
    Private wasfind As Integer
    Private helpinprogress As Integer
    Private stophelp As Integer
    Private wawinprogress As Integer
    Private stopwaw As Integer
    Private kmdest As Single
    Private kmdestlast As Single
    Private disbox As String
    Private dirbox As String
    Private disboxv As String
    Private disboxu As String
    Private disboxbig As String
    Private disboxubig As String
    Private destinatwav As String
    Private ocdest As Integer
    Private speedbox As String

    Private recon As Integer
    Private playon As Integer
    Private recfile As String
    Private playfile As String
    ''' <summary>
    ''' The reader keeps the replay file open; replacing or clearing this reference without closing
    ''' it leaves the file handle open until garbage collection.
    ''' </summary>
    Private srplay As StreamReader
    Private playspeed As Single
    Private playloc As Single
    Private lastplayspeed As Single
    Private timer1off As Integer

    Private warningtxt As Integer
    Private nwarnings As Integer
    Private tlastcam As Single
    Private lastnamcam As String
    Private nwarncam As Integer
    ''' <summary>
    ''' Constants are implicitly Shared, and this one is Public, so other classes can read it as
    ''' GpsForm.maxwarn without an instance. maxncc below is reachable the same way.
    ''' </summary>
    Public Const maxwarn = 16000


    Private dialname1 As String
    Private dialatdt1 As String
    Private dialname2 As String
    Private dialatdt2 As String
    Private dialname As String
    Private dialatdt As String
    Private gotconnect As Integer

    Private nref As Integer
    Private geo As String
    Private lgeo As String
    Private lgref As String

    Public Const maxncc = 200
    Private ncc As Integer
    ''' <summary>
    ''' The array is declared without bounds, so it is Nothing until a ReDim or an assignment gives
    ''' it storage. Indexing it before then throws NullReferenceException, and ReDim without
    ''' Preserve discards any strings already stored.
    ''' </summary>
    Private cc() As String

    Private road As String
    Private roadwav As String
    Private lastroad As String
    Private roadcode As String
    Private roadname As String
    Private code As String

    Private language As Integer
    Private lastlanguage As Integer
    Private syntax As Integer
    ''' <summary>
    ''' Like the platform fields, these language fields are variables that all start at zero. Until
    ''' they are assigned different values, language compares equal to every one of them.
    ''' </summary>
    Private English As Integer
    Private Japanese As Integer
    Private German As Integer
    Private Portuguese As Integer
    Private lanpath As String
    Private _positionFormat As Integer

    Private thismapstyle As String
    Private firstvec As Integer
    Private donear As Integer
    Private noroads As Integer

    Private usenvec As Integer

    Private curpossize As Integer

    Private ningpssfind As Integer
    Private iconfind As String

    Private selcat As String
    Private selfile As String
    Private catnamsel As String
    Private selwave As String
    ''' <summary>
    ''' _gtxCount is a Long while MAXGTX is an Integer constant. Comparing the two widens the
    ''' constant to Long, so no overflow arises at the 30000 limit.
    ''' </summary>
    Private _gtxCount As Long
    Private Const MAXGTX = 30000

    Private lastselfile As String
    Private nfound As Integer

    Private linemyp As Integer
    Private gotrgdfile As Integer
    Private rgdfile As String
    Private rgifile As String
    Private rthrgi As Single
    Private htrgi As Single
    Private tpredrgi As Single
    Private dlatrgig As Single
    Private rgdon As Integer
    Private routeon As Integer
    Private nodesn As Integer
    ''' <summary>
    ''' _rgiCount is likewise a Long while _maxRgiCount is an Integer constant, so comparisons
    ''' against the 2000 limit also widen the constant to Long.
    ''' </summary>
    Private _rgiCount As Long
    Private Const _maxRgiCount = 2000
    Private trgi As Single
    Private bindone As Integer
    Private _lastRgiFile As String
    Private lastwhen As Single
    Private _mapModeBeforeFind As Integer
    Private _roadChangeTime As Single
    Private _ggaSkipCount As Integer
    Private _nullSearchCount As Integer
    Private _curposHalfWidth As Single
    ''' <summary>
    ''' Every other String field starts as Nothing, but this one starts as an empty string. Instance
    ''' members such as Length or Equals can be called on it before its first assignment without a
    ''' NullReferenceException.
    ''' </summary>
    Private _lastNodesFile As String = ""
    Private _distanceDelta As Single
    Private _noRoadsLongitude As Single
    Private _lastTapLatitude As Single
    Private _lastTapLongitude As Single
    Private _lastNodeScanTime As Single
    Private _lastRgiPointText As String
    Private _searchAnchorLatitude As Single
    Private _searchAnchorLongitude As Single
#End Region

End Class
