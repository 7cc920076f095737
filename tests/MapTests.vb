Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' The map catalogue and its choice, zoom, centring modes, vector maps, overlays,
' a tap on the map and the destination button.
Public Class MapTests
    Const S As String = "$STATIC$domap$2001$"

    Private Function MapName(f As Object) As String
        Return GetF(f, "mapname")(GetF(f, "mapn"))
    End Function

    Private Sub Tap(f As Object, control As String, x As Single, y As Single)
        Dim c = CType(GetF(f, control), Control)
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, CInt(x), CInt(y), 0)})
    End Sub

    ' The pixel of a position on the map (sub) as the program computes it.
    Private Function Pixel(f As Object, subName As String, lat As Single, lon As Single) As Single()
        Dim a() As Object = {lat, lon, 0.0F, 0.0F}
        Run(f, subName, a)
        Return {CSng(a(2)), CSng(a(3))}
    End Function

    ' The segments domap keeps: layer, start and end, name offset.
    Private Function Segments(f As Object) As String()
        Dim r As New List(Of String)
        For i = 1 To CInt(GetF(f, S & "_segmentCount"))
            r.Add(String.Format("{0} {1:0.000},{2:0.000} {3:0.000},{4:0.000} {5}", GetF(f, S & "_segmentLayers")(i), GetF(f, S & "_segmentLat1")(i), GetF(f, S & "_segmentLon1")(i), GetF(f, S & "_segmentLat2")(i), GetF(f, S & "_segmentLon2")(i), GetF(f, S & "_segmentLengthWords")(i) And &HFFFFFF))
        Next
        Return r.ToArray()
    End Function

    <Fact>
    Public Sub CatalogueChoosesTheBestMapForEachPosition()
        ResetData()
        Dim f = StartForm()
        Assert.Equal(4, GetF(f, "_mapCount"))
        Assert.Equal("Example area", MapName(f))
        ' Straight from the start map to the vector map: its drawing shows on the screen.
        Run(f, "automapll", 51.8F, -1.5F)
        f.Refresh()
        Dim shot As New Drawing.Bitmap(1, 1)
        Drawing.Graphics.FromImage(shot).CopyFromScreen(f.PointToScreen(New Drawing.Point(100, 100)), Drawing.Point.Empty, shot.Size)
        Assert.Equal(Drawing.Color.LightGray.ToArgb(), shot.GetPixel(0, 0).ToArgb())
        SetF(f, "startingup", 0)
        For Each c In {"51.45 -1.7 County map", "51.8 -1.5 Example roads", "40 10 The World", "51.25 -1.3 Example area", "89.9 0 The World"}
            Dim w = c.Split(" "c)
            Run(f, "automapll", CSng(w(0)), CSng(w(1)))
            Assert.Equal(String.Join(" ", w.Skip(2)), MapName(f))
        Next
        Assert.Contains("changing map to County map", Said)
        ' The copyright strip of the county map, gone 3 s later.
        Run(f, "automapll", 51.45F, -1.7F)
        Assert.True(CType(GetF(f, "CopyrightBox"), Control).Visible)
        SetF(f, "tcopyright", CSng(Run(f, "seconds")) - 4)
        Run(f, "moniall")
        Assert.False(CType(GetF(f, "CopyrightBox"), Control).Visible)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ZoomOutAndInStepThroughTheMaps()
        ResetData()
        Dim f = StartForm()
        SetF(f, "startingup", 0)
        Dim seen As New List(Of String)
        For Each b In {"ZoomOutButton", "ZoomOutButton", "ZoomOutButton", "ZoomOutButton", "ZoomInButton", "ZoomInButton", "ZoomInButton", "ZoomInButton"}
            Click(f, b)
            seen.Add(MapName(f))
        Next
        Assert.Equal({"County map", "Example roads", "The World", "The World", "Example roads", "County map", "Example area", "Example area"}, seen.ToArray())
        Assert.Contains("changing map to Example area", Said)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub CentringModesCentreTheMap()
        ResetData()
        Dim f = StartForm()
        SetF(f, "latdest", 51.2F) : SetF(f, "londest", -1.2F)
        SetF(f, "latfind", 51.23F) : SetF(f, "lonfind", -1.32F)
        Dim centre = CSng(GetF(f, "mapdw")) / 2
        For Each c In {"BMAPDES 2 51.2 -1.2", "MapGpsDesButton 1 51.2235 -1.2425", "BMAPFIND 3 51.23 -1.32", "BMAPFIND 1 51.2235 -1.2425", "MapGpsButton 0 51.247 -1.285"}
            Dim w = c.Split(" "c)
            Click(f, w(0))
            Assert.Equal(CInt(w(1)), GetF(f, "mapmode"))
            Assert.Equal("Example area", MapName(f))
            Assert.InRange(Pixel(f, "LatLonToPixel", CSng(w(2)), CSng(w(3)))(0), centre - 21, centre + 21)
        Next
        ' A display pixel turns back into the position it was worked out from.
        Dim p = Pixel(f, "LatLonToPixel", 51.23F, -1.32F)
        Dim back() As Object = {p(0), p(1), 0.0F, 0.0F}
        Run(f, "PixelToLatLon", back)
        Assert.Equal(51.23F, CSng(back(2)), 3)
        Assert.Equal(-1.32F, CSng(back(3)), 3)
        f.Dispose()
    End Sub

    ' With GPSSNOF.TXT and "$AN.GTX" picked, the sensitive areas are drawn in red, and a
    ' polygon point far to the north stops nothing.
    <Fact>
    Public Sub SensitiveAreasAreDrawnInRed()
        ResetData()
        File.WriteAllLines(Path.Combine(ExeDir, "GPSSNOF.TXT"), {"C 511500N0011700W,1,x", "P 511500N0011700W,area,x", "003 511400N0011600W 511600N0011800W 590000N0011700W", "E"})
        Dim f = StartForm(), answer = BoxCloser()
        SetF(f, "selfile", "$AN.GTX")
        Run(f, "plotatc")
        answer.Dispose()
        Assert.Equal(0, answer.Tag)
        Assert.True(Pixels(GetF(f, "mapbit"), Drawing.Color.Red) > 0)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub VectorMapReadsItsTilesAndKeepsItsDrawing()
        ResetData()
        ' The roads tile in packed form: two whole records, then a packed run to its end.
        Using w As New BinaryWriter(File.Create(Path.Combine(ExeDir, "51N001WR.VEC")))
            For Each r In {({2300S, -3200S, 2470S, -2850S, 16}), ({2000S, -2000S, 2600S, -2600S, 26})}
                w.Write(CShort(r(0))) : w.Write(CShort(r(1))) : w.Write(CShort(r(2))) : w.Write(CShort(r(3))) : w.Write(CInt(r(4)))
            Next
            w.Write(2470S) : w.Write(-2850S) : w.Write(2600S) : w.Write(-2600S) : w.Write(&H80000001)
            w.Write(2800S) : w.Write(-2400S)
        End Using
        Dim f = StartForm()
        Dim want = {"0 51.000,-1.340 51.150,-1.330 37", "0 51.150,-1.330 51.250,-1.310 37", "0 51.250,-1.310 51.400,-1.300 37", "0 51.400,-1.300 51.600,-1.290 37",
                    "0 51.050,-1.550 51.170,-1.380 41", "0 51.170,-1.380 51.260,-1.220 41", "0 51.260,-1.220 51.330,-1.050 41",
                    "1 51.230,-1.320 51.247,-1.285 16", "1 51.200,-1.200 51.260,-1.260 26", "1 51.247,-1.285 51.260,-1.260 1", "1 51.260,-1.260 51.280,-1.240 1"}
        ' Out to the vector map, on to the world and back: both loads read the same lines.
        For Each b In {"ZoomOutButton", "ZoomOutButton", "ZoomOutButton", "ZoomInButton"}
            Click(f, b)
        Next
        Assert.Equal("Example roads", MapName(f))
        Assert.Equal(want, Segments(f))
        Dim labels = CType(GetF(f, S & "_labelList"), String())
        Assert.Equal({"A34", "M3", "Mill Lane", "Downs Road", "Sampleton Road"}, labels.Skip(1).Take(CInt(GetF(f, S & "_labelCount"))).ToArray())
        Assert.Contains(Traced, Function(t) t.StartsWith("map took "))
        ' A refresh of the map (the destination button) keeps the vector drawing.
        Click(f, "DestinationButton")
        Assert.Equal(Drawing.Color.LightGray.ToArgb(), CType(GetF(f, "mapbit"), Drawing.Bitmap).GetPixel(3, 3).ToArgb())
        f.Dispose()
    End Sub

    <Fact>
    Public Sub DamagedTileStillFinishesTheMap()
        ResetData()
        ' A road named at the left edge of the window, and a roads tile cut short.
        Dim h = Path.Combine(ExeDir, "51N001WH.VEC"), r = Path.Combine(ExeDir, "51N001WR.VEC")
        File.WriteAllBytes(h, BitConverter.GetBytes(2500S).Concat(BitConverter.GetBytes(-8000S)).Concat(BitConverter.GetBytes(2500S)).Concat(BitConverter.GetBytes(-7500S)).Concat(BitConverter.GetBytes(37)).Concat(File.ReadAllBytes(h)).ToArray())
        File.WriteAllBytes(r, File.ReadAllBytes(r).Take(14).ToArray())
        Dim f = StartForm()
        Click(f, "ZoomOutButton") : Click(f, "ZoomOutButton")
        Assert.Equal("Example roads", MapName(f))
        Assert.Contains(Traced, Function(t) t.StartsWith("landmarks in 51N001WL.VEC"))
        Assert.Contains(Traced, Function(t) t.StartsWith("map took "))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub OverlaysSkipUnsetPlaces()
        ResetData()
        ' No destination, so nothing has set the find spot, and no places in the category.
        Dim cfg = Path.Combine(ExeDir, "GPSS.CFG")
        Dim lines = File.ReadAllLines(cfg) : lines(1) = "NULL" : File.WriteAllLines(cfg, lines)
        File.WriteAllLines(Path.Combine(ExeDir, "$LGEO.GTX"), {"$LGEO.GTX geocaches", "header", "END,END,END,END,END"})
        Dim f = StartForm()
        For i = 1 To 3 : Click(f, "ZoomOutButton") : Next
        Assert.Equal("The World", MapName(f))
        Assert.False(CType(GetF(f, "findspot"), Control).Visible)
        ' No menu cross at 0 N 0 E for the empty menu slots.
        Dim p = Pixel(f, "mapll2xdyd", 0, 0)
        Dim world As New Drawing.Bitmap(Path.Combine(ExeDir, "THEWORLD.BMP"))
        Assert.Equal(world.GetPixel(CInt(p(0)) + 3, CInt(p(1)) + 3).ToArgb(), CType(GetF(f, "mapbit"), Drawing.Bitmap).GetPixel(CInt(p(0)) + 3, CInt(p(1)) + 3).ToArgb())
        ' A history point before any map is shown leaves the drawing bitmap alone.
        CType(GetF(f, "MapPicture"), PictureBox).Image = Nothing
        Run(f, "drophp", 51.25F, -1.28F)
        Assert.NotNull(GetF(f, "mapbit"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TapExploresAndDirectionsButtonMakesItTheDestination()
        ResetData()
        Dim f = StartForm()
        Dim p = Pixel(f, "LatLonToPixel", 51.3F, -1.35F)
        Tap(f, "MapPicture", p(0) + GetF(f, "xpanlast"), p(1) + GetF(f, "ypanlast"))
        Assert.Equal(1, GetF(f, "xmode"))
        Assert.InRange(CSng(GetF(f, "latx")), 51.299F, 51.301F)
        Assert.InRange(CSng(GetF(f, "lonx")), -1.351F, -1.349F)
        Assert.Matches("^51\.(299|300)\d+ -1\.3(49|50)\d+$", Text(f, "inbox"))
        Assert.True(CType(GetF(f, "curpos"), Control).Visible)
        ' A tap on the cursor explores again; only a tap on saytxt stops the help.
        SetF(f, "stophelp", 0)
        Tap(f, "curpos", 12, 12)
        Assert.Equal(0, GetF(f, "stophelp"))
        Tap(f, "saytxt", 5, 5)
        Assert.Equal(1, GetF(f, "stophelp"))
        Click(f, "DestinationButton")
        Assert.Equal("destination", GetF(f, "namdest"))
        Assert.Equal(GetF(f, "latx"), GetF(f, "latdest"))
        Assert.Equal(1, GetF(f, "destion"))
        Assert.Equal("the destination is ON", Said.Last(Function(t) t.StartsWith("the destination")))
        Click(f, "DestinationButton")
        Assert.Equal(0, GetF(f, "destion"))
        Assert.Equal("the destination is OFF", Said.Last(Function(t) t.StartsWith("the destination")))
        Click(f, "DestinationButton")
        Assert.Equal(1, GetF(f, "destion"))
        Assert.True(CType(GetF(f, "desti"), Control).Visible)
        f.Dispose()
    End Sub
End Class
