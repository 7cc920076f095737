Option Strict On

Partial Public Class GpsForm
Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared Sub Main()
        ' Naming the class here uses the Visual Basic default form instance, so the running form
        ' is the same object that other code reaches through the name GpsForm.
        Application.Run(GpsForm)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose. Finalizer calls pass False
        ' and skip this. The null check covers a form that never created a container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Global Variables"
    Dim homebmpn(6), homewavn(6), homegn(6), homenamn(6) As String
    ''' <summary>
    ''' VB array bounds are inclusive upper indices, so 5000 gives 5001 slots, 0 to 5000. Every
    ''' array here follows this rule.
    ''' </summary>
    Dim latnode(5000), lonnode(5000) As Single, nextnode(5000) As Long
    Dim _dfbLatitudes(10), londfb(10), _dfbBearings(10) As Single, wpdone(200) As Integer
    Dim _mapLat1(600), _mapLat2(600), _mapLon1(600), _mapLon2(600) As Single, mapname(600), desname(600), mapwaw(600) As String
    Dim _mapBitmapWidths(600) As Integer, mapbh(600) As Integer, tileon(600) As Integer, mapwidth(600), _mapScores(600) As Single, _isUkGrid(600) As Integer
    Dim SquareX(90), SquareY(90) As Single, SquareLetters(90) As String
    Dim lathp(100), lonhp(100) As Single, soundsmade(100) As String, soundq(100) As String
    Dim latwarn(16000), lonwarn(16000) As Single, namwarn(16000) As String
    ''' <summary>
    ''' An upper index, so the reference arrays hold 401 entries.
    ''' </summary>
    Public Const MAXNREF As Integer = 400
    Dim gref(MAXNREF) As String, _referenceX(MAXNREF) As Single, _referenceY(MAXNREF) As Single, cref(MAXNREF) As String, tref(MAXNREF) As String
    Dim _categoryCodes(200), ccname(200) As String
    Dim mapbit As New System.Drawing.Bitmap(800, 800)
    Dim mapg As Graphics = Graphics.FromImage(CType(mapbit, Image))
    Dim carbit As New System.Drawing.Bitmap(24, 24)
    Dim carg As Graphics = Graphics.FromImage(CType(carbit, Image))
    Dim curposbit As New System.Drawing.Bitmap(24, 24)
    Dim curposg As Graphics = Graphics.FromImage(CType(curposbit, Image))
    Dim findspotbit As New System.Drawing.Bitmap(12, 12)
    Dim findspotg As Graphics = Graphics.FromImage(CType(findspotbit, Image))
    Dim cprbit As New System.Drawing.Bitmap(640, 100)
    Dim _copyrightGraphics As Graphics = Graphics.FromImage(CType(cprbit, Image))
    Dim instrubit As New System.Drawing.Bitmap(200, 200)
    Dim instrug As Graphics = Graphics.FromImage(CType(instrubit, Image))
    'What's here variables
    Dim _gazetteerLatitudes(30000), longtx(30000) As Single
    Dim _gazetteerCategories(30000), _gazetteerNames(30000), _gazetteerRefs(30000) As String
    Dim namwhat(10), catwhat(10), wavwhat(10), morewhat(10) As String
    Dim latwhat(10), lonwhat(10) As Single, linewhat(10) As Integer, ifound(100) As Integer
    Dim grgi(2000) As String, _rgiTriggerDistances(2000) As Single, _rgiHeadings(2000) As Integer, hthrgi(2000) As Integer
    Dim _rgiWavFiles(2000) As String, bmprgi(2000) As String, _rgiTexts(2000) As String
    Dim latrgi(2000) As Single, lonrgi(2000) As Single
    Dim rgibit As New System.Drawing.Bitmap(240, 240)
    Dim rgig As Graphics = Graphics.FromImage(CType(rgibit, Image))
    ''' <summary>
    ''' The width is tied to MAXNREF, so changing that constant also resizes this bitmap.
    ''' </summary>
    Dim tmpbit As New System.Drawing.Bitmap(MAXNREF, 30)
    Dim _tempGraphics As Graphics = Graphics.FromImage(CType(tmpbit, Image))
#End Region

End Class
