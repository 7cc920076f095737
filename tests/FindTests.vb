Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Categories, nearest places, the menu, more info and typed searches.
Public Class FindTests
    ''' <summary>
    ''' Entries sit two to a row on the category page: even entries are tapped at three quarters of
    ''' the width, odd ones at a quarter. The row is (entry - 1) \ 2, and each row is 50 pixels
    ''' below the first at 45. Entry 3 is therefore tapped at (w \ 4, 95), and entry 2 at (w * 3 \
    ''' 4, 45).
    ''' </summary>
    Private Sub Tap(f As GpsApp.GpsForm, entry As Integer)
        Dim w As Integer = GetF(f, "dwidth")
        Dim x As Integer = If(entry Mod 2 = 0, w * 3 \ 4, w \ 4)
        Run(f, "whatmenu_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x, 45 + ((entry - 1) \ 2) * 50, 0))
    End Sub

    ''' <summary>
    ''' Each key goes to drabedex_KeyDown with the form as its sender. The 20 ticks of Timer3
    ''' afterwards let whatever the timer does with the typing run before the test checks the
    ''' result.
    ''' </summary>
    Private Sub Type(f As GpsApp.GpsForm, ParamArray keys() As Keys)
        For Each k In keys
            Run(f, "drabedex_KeyDown", f, New KeyEventArgs(k))
        Next
        For i = 1 To 20
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Next
    End Sub

    ''' <summary>
    ''' Menu entries are the form's fields MenuItem1, MenuItem2 and so on; n = 2 reads the field
    ''' "MenuItem2".
    ''' </summary>
    Private Function Menu(f As GpsApp.GpsForm, n As Integer) As MenuItem
        Return CType(GetF(f, "MenuItem" & n), MenuItem)
    End Function

    <Fact>
    Public Sub SearchSaysTheNearestThenTheNextNearest()
        ResetData()
        Dim f = StartForm()
        Assert.Equal("geocache", Menu(f, 1).Text)
        Assert.Equal("Church Cache 526 yards NW  *", Menu(f, 2).Text)
        Assert.Equal("Hill Cache 1.3 miles NE  *", Menu(f, 3).Text)
        Assert.Equal("", Menu(f, 5).Text)
        ' Answering yes to the question the search asks is what makes the found cache the
        ' destination and sets destion to 1.
        AnswerNext(f, True)
        Click(f, "butsearch")
        Assert.Contains("Searching  for geocache ...", Said)
        Assert.Contains("shall I make this the new destination ?", Said)
        Assert.Equal("Church Cache", GetF(f, "namdest"))
        Assert.Equal(1, GetF(f, "destion"))
        ' Speech stays on after a find, and the search is over.
        Assert.Equal(1, GetF(f, "onspeak"))
        Assert.Equal(0, GetF(f, "searching"))
        ' Quiet stays quiet.
        SetF(f, "onspeak", 0)
        ' With a no answer, the second search moves on to the next nearest cache in namfind, while
        ' namdest keeps the earlier choice.
        AnswerNext(f, False)
        Click(f, "butsearch")
        Assert.Equal("Hill Cache", GetF(f, "namfind"))
        Assert.Equal("Church Cache", GetF(f, "namdest"))
        Assert.Equal(0, GetF(f, "onspeak"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub CategoryPageTapPicksTheEntryAndASecondPickPlotsIt()
        ResetData()
        Dim f = StartForm()
        Click(f, "butcat")
        Dim wm = CType(GetF(f, "whatmenu"), PictureBox)
        Assert.True(wm.Visible)
        Assert.False(CType(GetF(f, "bwhatpage"), Control).Visible)
        ' Eight entries fit on the page, so no page button is shown.
        Assert.Equal(8, GetF(f, "nwhatperpage"))
        Assert.True(File.Exists(Path.Combine(ExeDir, "whatmenu.bmp")))
        ' Entry 3 is the left half of the second row; picking it selects the fuel file, and the
        ' menu is filled from it.
        Tap(f, 3)
        Assert.False(wm.Visible)
        Assert.Equal("$LFUEL.GTX", GetF(f, "selfile"))
        Assert.Contains("fuel station", Said)
        Assert.Equal("Sampleton Garage 1617 yards NW ", Menu(f, 2).Text)
        Click(f, "butcat")
        ' The first pick of the pub category only selects it; picking the same category again is
        ' what plots it.
        Tap(f, 2)
        Assert.Equal("pub", GetF(f, "catnamsel"))
        Assert.DoesNotContain("plotting pub ...", Said)
        Click(f, "butcat")
        Tap(f, 2)
        Assert.Contains("plotting pub ...", Said)
        ' Slots 2 and 3 of the array come back from mapll2xdyd holding the map pixel for 51.266,
        ' -1.258. The plotted mark there is checked to be white.
        Dim a() As Object = {51.266F, -1.258F, 0F, 0F}
        Run(f, "mapll2xdyd", a)
        Dim map = CType(CType(GetF(f, "MapPicture"), PictureBox).Image, Bitmap)
        Assert.Equal(Color.White.ToArgb(), map.GetPixel(CInt(a(2)), CInt(a(3))).ToArgb())
        f.Dispose()
    End Sub

    <Fact>
    Public Sub MenuPlaceWithMoreInfoShowsItsPicture()
        ResetData()
        Dim f = StartForm()
        Click(f, "butcat")
        Tap(f, 2)
        Assert.Equal("The Red Lion 813 yards NE  *", Menu(f, 2).Text)
        AnswerNext(f, True)
        ' With yes answered, the menu entry becomes the destination, and its more-info picture is
        ' shown in display mode 10.
        Menu(f, 2).PerformClick()
        Assert.Equal("The Red Lion", GetF(f, "namdest"))
        Assert.Equal(1, GetF(f, "onspeak"))
        Assert.Equal(10, GetF(f, "dmode"))
        Dim mi = CType(GetF(f, "moreinfo"), PictureBox)
        Assert.True(mi.Visible)
        Assert.Equal(64, mi.Image.Width)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TapOnAPlaceCrossShowsItsMoreInfo()
        ResetData()
        Dim f = StartForm()
        Click(f, "butcat")
        Tap(f, 2)
        ' The Red Lion's cross where it shows: on the stretched start map, then on the county map.
        For Each zoom In {False, True}
            ' On the zoomed pass dmode is forced to 14 first, so reading 10 afterwards shows the
            ' tap itself switched the mode.
            If zoom Then Click(f, "ZoomOutButton") : SetF(f, "dmode", 14)
            Dim a() As Object = {51.252F, -1.278F, 0F, 0F}
            Run(f, "LatLonToPixel", a)
            ' LatLonToPixel gives the picture position; adding the last pan offsets turns it into
            ' the mouse position on the map control.
            Run(f, "map_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, CInt(a(2) + GetF(f, "xpanlast")), CInt(a(3) + GetF(f, "ypanlast")), 0))
            Assert.Equal(10, GetF(f, "dmode"))
            Assert.Equal("REDLION", GetF(f, "refmorefind"))
        Next
        ' The map zoomed out to in the loop is still the one shown at the end.
        Assert.Equal("County map", GetF(f, "mapname")(GetF(f, "mapn")))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TypedPositionIsTheDestinationAndTypedNamesAreSearched()
        ResetData()
        Dim f = StartForm()
        Type(f, Keys.ShiftKey Or Keys.Shift, Keys.S Or Keys.Shift, Keys.U, Keys.Space, Keys.D5, Keys.D1, Keys.D0, Keys.D0, Keys.D0,
             Keys.Space, Keys.D5, Keys.D1, Keys.Left, Keys.D0, Keys.D0, Keys.D0, Keys.Enter)
        Assert.Contains("OK", Said)
        Assert.Equal("SU 51000 51000", GetF(f, "namdest"))
        Assert.Equal(51.256F, CSng(GetF(f, "latdest")), 2)
        Assert.Equal(14, GetF(f, "dmode"))
        AnswerNext(f, True)
        ' A typed name is searched as a place. With yes answered, the match becomes the
        ' destination.
        Type(f, Keys.H, Keys.I, Keys.L, Keys.L, Keys.Enter)
        Assert.Equal("Hill Cache", GetF(f, "namdest"))
        Type(f, Keys.Z, Keys.Z, Keys.Z, Keys.Enter)
        ' No match for the typed name is reported by naming the current category, and the search
        ' ends with searching back at 0.
        Assert.Equal("I can't find geocache", Said.Last(Function(t) t.Trim() <> ""))
        Assert.Equal(0, GetF(f, "searching"))
        ' With no RGI entries counted, typing RGI only gives the sorry message.
        SetF(f, "_rgiCount", 0)
        Type(f, Keys.R, Keys.G, Keys.I, Keys.Enter)
        Assert.Equal("Sorry: no RGI file is yet selected.", Said.Last(Function(t) t.Trim() <> ""))
        AnswerNext(f, False)
        Type(f, Keys.C, Keys.H, Keys.U, Keys.R, Keys.C, Keys.H, Keys.Enter)
        Assert.Equal("Church Cache", GetF(f, "namfind"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub GridSquaresWordsAndTheMapUnderTheSearch()
        ResetData()
        Dim f = StartForm()
        ' A second unknown square in a row gets the fixed values, not the last square's offset.
        Dim a() As Object = {"SU", 0F, 0F}
        Run(f, "addzonexy", a)
        For i = 1 To 2
            a = {"ZZ", 0F, 0F}
            Run(f, "addzonexy", a)
            Assert.Equal(-250.0F, a(1))
            Assert.Equal(950.0F, a(2))
        Next
        ' A word is replaced only when it is whole: "is" in "Isle" is not.
        Dim dir = Path.Combine(Path.GetTempPath(), "findtests") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        File.WriteAllText(dir & "translat.txt", "is=ist" & vbLf)
        SetF(f, "language", 1)
        SetF(f, "lanpath", dir)
        ' Slot 0 is the text to translate; translate writes the result into slot 1.
        Dim t() As Object = {"this is", ""}
        Run(f, "translate", t)
        Assert.Equal("this ist", t(1))
        t = {"Isle", ""}
        Run(f, "translate", t)
        Assert.Equal("Isle", t(1))
        SetF(f, "language", 0)
        ' A map picture that cannot be read leaves the map as it was.
        SetF(f, "mapbmp", "NOMAP.BMP")
        Run(f, "putinmenu")
        Assert.NotNull(GetF(f, "mapbit"))
        f.Dispose()
    End Sub
End Class
