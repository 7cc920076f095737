Option Strict On

Partial Public Class GpsForm
Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Application.Run shows the form and returns only after that form closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(GpsForm)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Owned components are released only on an explicit Dispose call, where disposing is True.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Global Variables"
    ''' <summary>
    ''' Each array has upper bound 6, so indices 0 to 6 exist; drawhome reads homegn from index 1 to
    ''' nhomes.
    ''' </summary>
    Dim homebmpn(6), homewavn(6), homegn(6), homenamn(6) As String
    Dim latnode(5000), lonnode(5000) As Single, nextnode(5000) As Long
    ''' <summary>
    ''' drawbrg keeps at most 10 bearings in slots 1 to 10 and leaves slot 0 unused.
    ''' </summary>
    Dim _dfbLatitudes(10), londfb(10), _dfbBearings(10) As Single, wpdone(maxnowp) As Integer
    ''' <summary>
    ''' desfiles fills these map arrays from index 1, with entry 1 set to the whole world.
    ''' </summary>
    Dim _mapLat1(maxmapn), _mapLat2(maxmapn), _mapLon1(maxmapn), _mapLon2(maxmapn) As Single, mapname(maxmapn), desname(maxmapn), mapwaw(maxmapn) As String
    Dim _mapBitmapWidths(maxmapn) As Integer, mapbh(maxmapn) As Integer, tileon(maxmapn) As Integer, mapwidth(maxmapn), _mapScores(maxmapn) As Single, _isUkGrid(maxmapn) As Integer
    ''' <summary>
    ''' inigrid fills these from index 1; SquareX and SquareY hold the file values multiplied by
    ''' 100.
    ''' </summary>
    Dim SquareX(90), SquareY(90) As Single, SquareLetters(90) As String
    Dim lathp(100), lonhp(100) As Single, soundsmade(100) As String, soundq(100) As String
    Dim latwarn(maxwarn), lonwarn(maxwarn) As Single, namwarn(maxwarn) As String
    Public Const MAXNREF As Integer = 400
    Dim gref(MAXNREF) As String, _referenceX(MAXNREF) As Single, _referenceY(MAXNREF) As Single, cref(MAXNREF) As String, tref(MAXNREF) As String
    Dim _categoryCodes(maxncc), ccname(maxncc) As String
    ''' <summary>
    ''' desfiles takes this bitmap's width and height as the bitmap size for VEC maps.
    ''' </summary>
    Dim mapbit As New System.Drawing.Bitmap(800, 800)
    Dim mapg As Graphics = Graphics.FromImage(mapbit)
    ''' <summary>
    ''' carclear copies the map pixels under the vehicle into this bitmap, then drawcar draws the
    ''' vehicle shape over them.
    ''' </summary>
    Dim carbit As New System.Drawing.Bitmap(24, 24)
    Dim carg As Graphics = Graphics.FromImage(carbit)
    Dim curposbit As New System.Drawing.Bitmap(24, 24)
    Dim curposg As Graphics = Graphics.FromImage(curposbit)
    ''' <summary>
    ''' drawfindspot clears this bitmap to light green and draws a one-pixel black border on it.
    ''' </summary>
    Dim findspotbit As New System.Drawing.Bitmap(12, 12)
    Dim findspotg As Graphics = Graphics.FromImage(findspotbit)
    Dim cprbit As New System.Drawing.Bitmap(640, 100)
    Dim _copyrightGraphics As Graphics = Graphics.FromImage(cprbit)
    Dim instrubit As New System.Drawing.Bitmap(200, 200)
    Dim instrug As Graphics = Graphics.FromImage(instrubit)
    'What's here variables
    Dim _gazetteerLatitudes(MAXGTX), longtx(MAXGTX) As Single
    Dim _gazetteerCategories(MAXGTX), _gazetteerNames(MAXGTX), _gazetteerRefs(MAXGTX) As String
    ''' <summary>
    ''' drawnearmenu always reads slots 1 to 10 of latwhat, lonwhat and morewhat.
    ''' </summary>
    Dim namwhat(10), catwhat(10), wavwhat(10), morewhat(10) As String
    Dim latwhat(10), lonwhat(10) As Single, linewhat(10) As Integer, ifound(100) As Integer
    Dim grgi(_maxRgiCount) As String, _rgiTriggerDistances(_maxRgiCount) As Single, _rgiHeadings(_maxRgiCount) As Integer, hthrgi(_maxRgiCount) As Integer
    Dim _rgiWavFiles(_maxRgiCount) As String, bmprgi(_maxRgiCount) As String, _rgiTexts(_maxRgiCount) As String
    Dim latrgi(_maxRgiCount) As Single, lonrgi(_maxRgiCount) As Single
    Dim rgibit As New System.Drawing.Bitmap(240, 240)
    Dim rgig As Graphics = Graphics.FromImage(rgibit)
    ''' <summary>
    ''' The width is tied to MAXNREF, so changing that constant also resizes this bitmap.
    ''' </summary>
    Dim tmpbit As New System.Drawing.Bitmap(MAXNREF, 30)
    Dim _tempGraphics As Graphics = Graphics.FromImage(tmpbit)
#End Region

End Class
