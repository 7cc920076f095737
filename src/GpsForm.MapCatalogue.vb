' Maintains the map catalogue and draws the position and find markers for the GPS form. desfiles
' rebuilds parallel per-map arrays (names, corner latitudes and longitudes, bitmap sizes, tile and
' grid flags), starting with a built-in world entry at index 1. It uses g2latlon to turn corner
' references into decimal degrees. automapll later scores those entries for a position and passes
' the chosen index to getmapn. drawcurpos and drawfindspot move small picture controls over the
' map through LatLonToPixel, and curposclear first copies the underlying map pixels into the
' cursor bitmap so the marker sits on map background. Every routine runs under On Error Resume
' Next, so a failing statement is skipped and execution carries on.
Imports System.IO
Imports System.Math

Partial Public Class GpsForm
    Inherits Form

    ''' <summary>
    ''' Upper bound on catalogue entries, including the world entry; desfiles stops adding at this
    ''' count and shows a message.
    ''' </summary>
    Private Const maxmapn As Integer = 600

#Region "gpss 10"
    ''' <summary>
    ''' Redraws the current-position marker at latx/lonx. The marker is built in curposbit around
    ''' its centre aa: a cross, a small ring and, when hdgx is not negative, a heading line. Each
    ''' shape is drawn first with a wide black pen, then a narrow white pen, so it has a dark
    ''' outline. The image is reassigned at the end, and Visible is left False within this method.
    ''' </summary>
    Public Sub drawcurpos()
        On Error Resume Next
        Dim w As Single
        Dim x, y As Single
        LatLonToPixel(latx, lonx, x, y)

        Dim aa As Single
        aa = curpos.Width / 2
        ' The control must be moved before curposclear, which samples the map under the control's
        ' new Left and Top.
        curpos.Visible = False
        curpos.Top = y - aa
        curpos.Left = x - aa

        Dim c As Pen
        Dim i As Single
        ' Cross arm half-length; e.g. curpossize 16 gives i = 8, a black pen of width 5 and a
        ' white pen of width 3.
        i = curpossize / 2
        curposclear()
        c = New Pen(Color.Black, 3 + i / 4)
        ' The black arms reach one pixel further than the white ones, so the outline also shows at
        ' the tips.
        curposg.DrawLine(c, aa - i - 1, aa, aa + i + 1, aa)
        curposg.DrawLine(c, aa, aa - i - 1, aa, aa + i + 1)
        c.Dispose()
        c = New Pen(Color.White, 1 + i / 4)
        curposg.DrawLine(c, aa - i, aa, aa + i, aa)
        curposg.DrawLine(c, aa, aa - i, aa, aa + i)

        Dim d As Object
        d = New Pen(Color.Black, 4)
        Dim jj, kk As Single
        Dim mm, nn As Single
        ' The ring is a circle of diameter 2*jj = 8 centred on (aa, aa), so its bounding box
        ' starts at aa - 4 on both axes.
        jj = 4
        kk = aa - jj
        w = aa - jj
        mm = 2 * jj
        nn = mm
        curposg.DrawEllipse(d, kk, w, mm, nn)
        Dim e As Object
        e = New Pen(Color.White, 2)
        curposg.DrawEllipse(e, kk, w, mm, nn)
        c.Dispose() : d.Dispose() : e.Dispose()


        If hdgx >= 0 Then
            Dim rr As Single
            rr = aa * 0.9
            Dim tt As Single
            ' Heading is truncated to whole degrees; 0 points up and angles turn clockwise because
            ' the cosine is subtracted from y, e.g. hdgx 90 gives xx = 2*aa, yy = aa.
            tt = Int(hdgx)
            Dim r As Single
            ' Degrees-to-radians factor for Sin and Cos.
            r = 0.0174533
            Dim xx, yy As Single
            xx = aa + aa * Sin(tt * r)
            yy = aa - aa * Cos(tt * r)
            Dim a As Pen
            a = New Pen(Color.Black, 4)
            curposg.DrawLine(a, aa, aa, xx, yy)
            a.Color = Color.White
            a.Width = 2
            ' The white line uses 90% of the radius, so the black line's end shows past it.
            xx = aa + rr * Sin(tt * r)
            yy = aa - rr * Cos(tt * r)
            curposg.DrawLine(a, aa, aa, xx, yy)
            a.Dispose()
        End If


        curpos.Image = curposbit

    End Sub

    ''' <summary>
    ''' Places the square find marker centred on latfind/lonfind and fills findspotbit light green
    ''' with a one-pixel black border. A target of exactly 0,0 counts as nothing to show, and the
    ''' method leaves before moving the marker. The marker is only made visible when both centre
    ''' coordinates exceed 10, but it is refreshed either way.
    ''' </summary>
    Public Sub drawfindspot()
        On Error Resume Next
        Dim gg As Graphics
        gg = Graphics.FromImage(findspotbit)
        Dim xc, yc As Single
        LatLonToPixel(latfind, lonfind, xc, yc)
        If latfind = 0 And lonfind = 0 Then gg.Dispose() : Exit Sub
        Dim d As Single
        d = findspot.Width
        findspot.Top = yc - d / 2
        findspot.Left = xc - d / 2
        ' d becomes the last pixel index, so the border lands on the bitmap's outer rows and
        ' columns; e.g. width 11 draws from 0 to 10.
        d = d - 1
        gg.Clear(Color.LightGreen)
        Dim p As Pen
        p = New Pen(Color.Black, 1)
        gg.DrawLine(p, 0, 0, d, 0)
        gg.DrawLine(p, d, 0, d, d)
        gg.DrawLine(p, d, d, 0, d)
        gg.DrawLine(p, 0, d, 0, 0)
        findspot.Image = findspotbit
        gg.Dispose() : p.Dispose()
        If xc > 10 And yc > 10 Then findspot.Visible = True
        findspot.Refresh()
    End Sub

    ''' <summary>
    ''' Copies the map pixels under CarPicture into carbit one by one. When the original bitmap is
    ''' smaller than the display area, offsets and steps are scaled by fx and fy. Otherwise the copy
    ''' is 1:1 from offset u,v. xd and yd only affect the unscaled branch, because the scaled branch
    ''' recomputes u and v from CarPicture's position.
    ''' </summary>
    Public Sub carclear(xd As Integer, yd As Integer)
        'read the map around truck
        On Error Resume Next
        Dim i, j As Integer
        Dim u, v As Integer
        Dim w1, h1 As Integer

        'center of truck
        u = xd - CarPicture.Width * 0.5 - MapPicture.Left
        v = yd - CarPicture.Width * 0.5 - MapPicture.Top

        w1 = CarPicture.Width - 1
        h1 = CarPicture.Height - 1

        'If bitmapped width is less than displayed width
        If _originalBitmapWidth < dwidth Or _originalBitmapHeight < dheight Then
            Dim fx, fy As Single
            ' The original-to-current size ratio maps a displayed pixel back into mapbit; e.g.
            ' original 640 and current 1280 give fx 0.5, so display column 100 samples mapbit
            ' column 50.
            fx = _originalBitmapWidth / _bitmapWidth
            fy = _originalBitmapHeight / _bitmapHeight

            'centred on truck
            u = fx * (CarPicture.Left - MapPicture.Left)
            v = fy * (CarPicture.Top - MapPicture.Top)
            For i = 0 To w1
                For j = 0 To h1
                    carbit.SetPixel(i, j, mapbit.GetPixel(
                     i * fx + u, j * fy + v))
                Next
            Next
        Else
            For i = 0 To w1
                For j = 0 To h1
                    carbit.SetPixel(i, j, mapbit.GetPixel(
                     i + u, j + v))
                Next
            Next
        End If

    End Sub
    ''' <summary>
    ''' Performs the same pixel copy as carclear for curpos into curposbit, using the control's
    ''' current position. A coordinate outside mapbit makes GetPixel throw; On Error Resume Next
    ''' skips that statement, so the cursor pixel keeps its previous colour.
    ''' </summary>
    Public Sub curposclear()
        'read the map at the truck, and clear it
        On Error Resume Next
        Dim i, j As Single
        Dim u, v As Single
        Dim w, h As Single

        'center of truck
        u = curpos.Left - MapPicture.Left
        v = curpos.Top - MapPicture.Top
        w = curpos.Width - 1
        h = curpos.Height - 1

        'clear the truck

        'If bitmapped width is less than displayed width
        If _originalBitmapWidth < dwidth Or _originalBitmapHeight < dheight Then
            Dim fx, fy As Single
            fx = _originalBitmapWidth / _bitmapWidth
            fy = _originalBitmapHeight / _bitmapHeight
            'centred on truck
            u = fx * (curpos.Left - MapPicture.Left)
            v = fy * (curpos.Top - MapPicture.Top)
            For i = 0 To w
                For j = 0 To h
                    curposbit.SetPixel(i, j, mapbit.GetPixel(
                     i * fx + u, j * fy + v))
                Next
            Next
        Else
            For i = 0 To w
                For j = 0 To h
                    curposbit.SetPixel(i, j, mapbit.GetPixel(
                     i + u, j + v))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the destination grid from MAPS.CCC. The first line gives the square count, and each
    ''' following line gives letters, an X value and the rest of the line as Y. X and Y are both
    ''' multiplied by 100 after reading.
    ''' </summary>
    Public Sub inigrid()
        'set-up the destination selection grid
        On Error Resume Next
        Dim j, k As Integer
        Dim w As String
        Dim r As StreamReader
        r = File.OpenText(_dataPath & "MAPS.CCC")
        SquareCount = r.ReadLine
        For k = 1 To SquareCount
            w = r.ReadLine
            ' The two-character prefix is stored, then getstr reads the letter field into the same
            ' slot from cursor j. The final Mid relies on j having been advanced past the X field.
            SquareLetters(k) = Mid(w, 1, 2)
            j = 1
            getstr(w, j, SquareLetters(k))
            getstr(w, j, SquareX(k))
            SquareY(k) = Mid(w, j, Len(w) - j + 1)
            SquareX(k) = SquareX(k) * 100
            SquareY(k) = SquareY(k) * 100
        Next
        r.Close()
    End Sub

    ''' <summary>
    ''' Reads the saved port settings from the first line of GPSS.COM. A missing file does nothing.
    ''' A line longer than two characters is taken as the rate text. Otherwise a message is shown
    ''' and a search is started on COM1 at 4800,N,8,1.
    ''' </summary>
    Public Sub gpsscom()
        'see if GPSS.COM and read into comratet
        On Error Resume Next
        Dim c As String
        Dim r As StreamReader
        c = _dataPath & "GPSS.COM"
        If File.Exists(c) = False Then Exit Sub
        r = File.OpenText(c)
        Dim y As String
        y = r.ReadLine
        If Len(y) > 2 Then
            comratet = y : comrate.Text = y
            r.Close()
            Exit Sub
        End If

        r.Close()
        MsgBox("GPSS.COM corrupted, so I will find the GPS.")

        ' When a search is already running, this call only clears the flag, so a second corrupt
        ' read toggles the search off.
        If gpsfindon > 0 Then
            gpsfindon = 0
            Exit Sub
        End If

        ' Clears the received-data flags and restarts the timer, so the search timing counts from
        ' now before the port opens.
        _gotGpsData = 0
        _lastGpsTime = seconds()
        _gotGpsDataLast = 0
        gpsfindon = 1

        compars.Text = "1"
        comrate.Text = "4800,N,8,1"
        _lastGpsTime = seconds()
        traceit("COM" & compars.Text & " at " & comrate.Text & " ...")
        opencom1()

    End Sub

    Public Sub desfiles()
        'finds *.DES files in BMAPS\ folder and 
        'extracts the data
        On Error Resume Next

        _mapCount = 1
        desname(_mapCount) = "THEWORLD"
        mapname(_mapCount) = "The World"
        _mapLat1(_mapCount) = -90 : _mapLat2(_mapCount) = 90
        _mapLon1(_mapCount) = -180 : _mapLon2(_mapCount) = 180
        mapbh(_mapCount) = 480 : _mapBitmapWidths(_mapCount) = 640
        mapwaw(_mapCount) = "THEWORLD.WAW"
        ' The world spans 360 degrees of longitude scaled to the display, e.g. exactly 360 when
        ' dwidth is 640.
        mapwidth(_mapCount) = 360 * dwidth / 640
        tileon(_mapCount) = 0
        _isUkGrid(_mapCount) = 0

        Dim d As New DirectoryInfo(_dataPath)
        Dim nam As String
        Dim p As FileInfo
        Dim j As Integer
        Dim ss, m, n, mm, nn As String
        Dim g, f As String
        Dim x1, y1, x2, y2 As Single
        Dim ccc, ddd, eee, fff As Single
        Dim xf, yf, xt, yt, xs, ys As Single


        For Each p In d.GetFiles("*.DES")

            nam = p.Name

            g = _dataPath & nam
            If File.Exists(g) = False Then Continue For
            ' Files whose names start with THEW are skipped, so the built-in world entry is not
            ' duplicated.
            If Mid(nam, 1, 4) <> "THEW" Then

                _mapCount = _mapCount + 1
                ' At the limit, the count is rolled back and the remaining files are ignored; this
                ' file's reader has not been opened yet.
                If _mapCount > maxmapn Then
                    _mapCount = _mapCount - 1
                    MsgBox("Sorry: at limit of " & maxmapn & " maps.")
                    Exit Sub
                End If
                _isUkGrid(_mapCount) = 0 : tileon(_mapCount) = 0

                'open the *.desd file
                Dim r As StreamReader
                r = File.OpenText(_dataPath & nam)

                'line 1 is the short map name
                g = r.ReadLine : unscramble(g) : mapname(_mapCount) = g

                'line 2 is the long map name
                g = r.ReadLine : unscramble(g) : desname(_mapCount) = g

                'line 3 is the LL of the first corner
                g = r.ReadLine : unscramble(g)
                j = 1 : getstr(g, j, f) : getstr(g, j, m)
                ss = Mid$(g, j, Len(g) - j + 1)
                Dim aa, yy As Single
                aa = CSng(m) : yy = CSng(ss)
                Dim aaa, bbb As Single
                aaa = aa : bbb = yy
                ' A zero width falls back to a 640×480 bitmap.
                If aa = 0 Then aa = 640 : yy = 480
                Dim aaaa As String
                aaaa = f
                If aaaa = "LL" Or aaaa = "GG" Or aaaa = "VEC" Then
                    'this is the new version
                    mapbh(_mapCount) = yy : _mapBitmapWidths(_mapCount) = aa
                    ' These shared sizes are also overwritten, so after the loop they hold the
                    ' last newer-layout file's values.
                    _bitmapWidth = aa : _bitmapHeight = yy

                    g = r.ReadLine : unscramble(g)
                    j = 1 : getstr(g, j, n) : g2latlon(n, x1, y1)
                    getstr(g, j, aaa)
                    bbb = CSng(Mid$(g, j, Len(g) - j + 1))

                    'Line 5 The LL of the bottom right corner
                    g = r.ReadLine : unscramble(g)
                    j = 1 : getstr(g, j, mm) : g2latlon(mm, x2, y2)
                    getstr(g, j, ccc)
                    ddd = CSng(Mid$(g, j, Len(g) - j + 1))

                    'line 6 is the waw file
                    g = r.ReadLine
                    g = Trim(g)
                    unscramble(g)
                    ' Tiled entries get tileon -1, a width derived from the width field and the
                    ' cosine of the first corner's latitude, and the current mapbit size.
                    If aaaa = "VEC" Then
                        tileon(_mapCount) = -1
                        mapwidth(_mapCount) = Val(aa) / 1.61 / 60 / Cos((x1 * 3.14159 / 180))
                        aa = mapbit.Width
                        yy = mapbit.Height
                        _mapBitmapWidths(_mapCount) = aa : mapbh(_mapCount) = yy
                        wawfile = "USA.WAW"
                    Else
                        ' Extends the two reference points linearly to the bitmap edges; e.g.
                        ' columns 100 and 500 with longitudes 0 and 2 give bx 0.005, so column 0
                        ' is -0.5 and column 640 is 2.7.
                        Dim bx As Single
                        Dim xa As Single
                        xa = y2 - y1
                        bx = xa / (ccc - aaa)
                        y1 = y1 - aaa * bx
                        y2 = y1 + bx * aa
                        Dim by As Single
                        ' Rows grow downward, so the step uses bbb - ddd. x1 becomes the latitude
                        ' at the bottom row yy, and x2 the latitude at row 0.
                        by = (x2 - x1) / (bbb - ddd)
                        x1 = x1 - (yy - bbb) * by
                        x2 = x1 + by * yy
                        ' Longitude span that fits across the display width.
                        mapwidth(_mapCount) = (y2 - y1) * dwidth / aa
                        wawfile = g
                    End If
                    _mapLat1(_mapCount) = x1 : _mapLon1(_mapCount) = y1 : _mapLat2(_mapCount) = x2 : _mapLon2(_mapCount) = y2
                    mapwaw(_mapCount) = g
                    ' A missing USA.WAW silently falls back to GPSS.WAW. Other missing files only
                    ' trigger a message, and the entry is still kept.
                    If File.Exists(_dataPath & wawfile) = False Then
                        If wawfile = "USA.WAW" Then
                            wawfile = "GPSS.WAW"
                        Else
                            MsgBox("ERROR ! " & wawfile & " is missing. It is needed by map " & desname(_mapCount) & ".DES")
                        End If
                    End If

                    If aaaa = "GG" Then _isUkGrid(_mapCount) = 1
                Else
                    'this is the old version
                    _isUkGrid(_mapCount) = 1

                    ' This name prefix replaces every parsed value with fixed bounds and sizes.
                    If Mid(desname(_mapCount), 1, 4) = "$22A" Then
                        'special case
                        _isUkGrid(_mapCount) = 0
                        desname(_mapCount) = "$22ARMIT" : mapname(_mapCount) = "Test Site"
                        _mapLat1(_mapCount) = 51.39667 : _mapLat2(_mapCount) = 51.3976
                        _mapLon1(_mapCount) = -0.66055 : _mapLon2(_mapCount) = -0.65867
                        mapbh(_mapCount) = 480 : _mapBitmapWidths(_mapCount) = 640
                        mapwaw(_mapCount) = "ARMITAGE.WAW"
                        mapwidth(_mapCount) = 0.00188 * dwidth / 640
                    Else
                        g2latlon(f, xf, yf)
                        'twice the gps grid
                        g = r.ReadLine : unscramble(g)
                        j = 1 : getstr(g, j, mm) : g2latlon(mm, xt, yt)
                        getstr(g, j, ccc)
                        ddd = CSng(Mid$(g, j, Len(g) - j + 1))

                        g = r.ReadLine : unscramble(g)
                        j = 1 : getstr(g, j, nn) : g2latlon(nn, xs, ys)
                        getstr(g, j, eee)
                        fff = CSng(Mid$(g, j, Len(g) - j + 1))

                        'twice the gps grid
                        x1 = xf : y1 = yf : x2 = xt : y2 = ys

                        ' The older layout assumes 640×480. Longitude is extended left by aaa
                        ' columns and right by 640 - eee columns, and latitude down by 480 - fff
                        ' rows and up by ddd rows.
                        Dim bx, by, cx As Single
                        cx = y2 - y1 : bx = cx / (eee - aaa)
                        y1 = y1 - aaa * bx : y2 = y2 + bx * (640 - eee)
                        by = (x2 - x1) / (fff - ddd)
                        x1 = x1 - (480 - fff) * by : x2 = x2 + by * ddd

                        _mapLat1(_mapCount) = x1 : _mapLat2(_mapCount) = x2 : _mapLon1(_mapCount) = y1 : _mapLon2(_mapCount) = y2
                        mapwaw(_mapCount) = "GPSS.WAW"
                        _bitmapWidth = 640 : _bitmapHeight = 480
                        mapbh(_mapCount) = 480 : _mapBitmapWidths(_mapCount) = 640
                        desname(_mapCount) = Trim(desname(_mapCount))
                        mapwidth(_mapCount) = (y2 - y1) * dwidth / _bitmapWidth

                    End If
                End If
                r.Close()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Converts a corner reference to decimal degrees according to its trimmed shape. Text with a
    ''' dot is two decimal numbers split at the first space. 15 characters give degrees, minutes and
    ''' hundredths of a minute plus a hemisphere letter for each axis, and 17 characters use
    ''' thousandths. Anything else goes to gridtolatlon. E.g. "513025N0010500W" gives 51 + 30/60 +
    ''' 25/6000 ≈ 51.5042 and -(1 + 5/60) ≈ -1.0833.
    ''' </summary>
    Public Sub g2latlon(ByVal gg As String, ByRef latout As Single, ByRef lonout As Single)
        On Error Resume Next
        Dim h As String
        h = Trim(gg)
        Dim i, j As Integer
        ' The dot test comes first, so a dotted value is parsed as decimal even if it is 15 or 17
        ' characters long.
        i = InStr(h, ".")
        j = InStr(h, " ")
        Dim latr, lonr As Single
        Dim latdd, latdm, latds As Single
        Dim londd, londm, londs As Single

        If i > 0 Then
            'of the form xx.xxx y y.yyy
            Dim ds As String
            ds = Mid(h, 1, j - 1)
            getval(ds, latr)
            ds = Mid(h, j + 1, Len(h) - j)
            getval(ds, lonr)
        ElseIf Len(h) = 15 Then
            'of the form lldddmtts y yyydddmtts
            Dim ds As String
            ds = Mid(h, 1, 2) : getval(ds, latdd)
            ds = Mid(h, 3, 2) : getval(ds, latdm)
            ds = Mid(h, 5, 2) : getval(ds, latds)
            latr = latdd + latdm / 60.0 + latds / 6000.0
            ds = Mid(h, 8, 3) : getval(ds, londd)
            ds = Mid(h, 11, 2) : getval(ds, londm)
            ds = Mid(h, 13, 2) : getval(ds, londs)
            lonr = londd + londm / 60.0 + londs / 6000.0
            If UCase(Mid(h, 7, 1)) = "S" Then latr = -latr
            If UCase(Mid(h, 15, 1)) = "W" Then lonr = -lonr
        ElseIf Len(h) = 17 Then
            'in the form lldddmmmts ydddmmmtss
            Dim ds As String
            ds = Mid(h, 1, 2) : getval(ds, latdd)
            ds = Mid(h, 3, 2) : getval(ds, latdm)
            ds = Mid(h, 5, 3) : getval(ds, latds)
            latr = latdd + latdm / 60.0 + latds / 60000.0
            ds = Mid(h, 9, 3) : getval(ds, londd)
            ds = Mid(h, 12, 2) : getval(ds, londm)
            ds = Mid(h, 14, 3) : getval(ds, londs)
            lonr = londd + londm / 60.0 + londs / 60000.0
            If UCase(Mid(h, 8, 1)) = "S" Then latr = -latr
            If UCase(Mid(h, 17, 1)) = "W" Then lonr = -lonr
        Else
            gridtolatlon(h, latr, lonr)
        End If
        latout = latr
        lonout = lonr
    End Sub

    ''' <summary>
    ''' Chooses the catalogue entry for lat/lon, records it in latpos/lonpos and loads it with
    ''' getmapn. Each entry starts at score 9999999 and is only considered if the position lies
    ''' inside its margins. In mapmode 1, the smallest map that also holds the view centre and the
    ''' destination, with their separation fitting on screen, wins. Otherwise each candidate gets a
    ''' score, and the lowest score wins.
    ''' </summary>
    Public Sub automapll(ByVal lat As Single, ByVal lon As Single)
        'choose map
        On Error Resume Next

        latpos = lat
        lonpos = lon

        Dim z, znew, lon2x2 As Single
        Dim i, j, k, aaa As Integer
        Dim xcenter, ycenter As Single
        Dim cox, coy As Single
        Dim dlat, dlon As Single
        Dim aa As String

        ' xmode 0 measures from the GPS fix; any other value measures from latx/lonx.
        If xmode = 0 Then
            xcenter = latgps : ycenter = longps
        Else
            xcenter = latx : ycenter = lonx
        End If

        If mapmode = 1 Then
            dlat = Abs(latgps - latdest)
            dlon = Abs(longps - londest)
            lon2x2 = Cos(latgps * 3.14159 / 180)
            If xmode > 0 Then
                dlat = Abs(latx - latdest)
                dlon = Abs(lonx - londest)
                lon2x2 = Cos(latx * 3.14159 / 180)
            End If
        End If

        j = 1 : znew = 9999999
        Dim dm, dm1, dmm As Single
        dm1 = saytxt.Height + 4
        ' Tiled entries only qualify when a vector file named from the position plus "$.VEC"
        ' exists; aaa is 1 when it is missing.
        LatLonToFileName(lat, lon, aa) : aa = aa & "$.VEC"
        If File.Exists(_dataPath & aa) = True Then
            aaa = 0
        Else
            aaa = 1
        End If

        For i = 1 To _mapCount
            'check for tiled background
            k = 1 : _mapScores(i) = 9999999
            If tileon(i) < 0 Then
                If aaa > 0 Then k = 0
            End If
            If k > 0 Then
                'check legal limit on overlap lat
                dm = (_mapLat2(i) - _mapLat1(i)) * dm1 / mapbh(i)
                dmm = (_mapLat2(i) - _mapLat1(i)) * mapmargin / mapbh(i)
                If lat < _mapLat1(i) + dm Then Continue For
                If lat > _mapLat2(i) - dmm Then Continue For

                'check legal limit on overlap lon
                dm = (_mapLon2(i) - _mapLon1(i)) * mapmargin / _mapBitmapWidths(i)
                If lon < _mapLon1(i) + dm Then Continue For
                If lon > _mapLon2(i) - dm Then Continue For

                'size
                z = (_mapLon2(i) - _mapLon1(i))
                ' z is the longitude shown across the display; tiled maps use their stored
                ' mapwidth instead.
                z = z * dwidth / _mapBitmapWidths(i)
                If tileon(i) < 0 Then z = mapwidth(i)
                If z > znew Then Continue For
                If mapmode = 1 Then
                    'go to destination
                    If xcenter < _mapLat1(i) Then Continue For
                    If xcenter > _mapLat2(i) Then Continue For
                    If ycenter < _mapLon1(i) Then Continue For
                    If ycenter > _mapLon2(i) Then Continue For
                    If latdest < _mapLat1(i) Then Continue For
                    If latdest > _mapLat2(i) Then Continue For
                    If londest < _mapLon1(i) Then Continue For
                    If londest > _mapLon2(i) Then Continue For
                    ' Pixel distance from the centre to the destination on this map must leave 20
                    ' pixels of width and 40 of height spare.
                    cox = dlon * _mapBitmapWidths(i) / (_mapLon2(i) - _mapLon1(i))
                    coy = dlat * mapbh(i) / (_mapLat2(i) - _mapLat1(i))
                    If cox >= dwidth - 20 Then Continue For
                    If coy >= mapdh - 40 Then Continue For
                    If z <= _minMapWidth Then Continue For
                    If z <= dlon Then Continue For
                    ' Equal sizes also pass the z > znew test, so in this mode the later map wins
                    ' a tie; if none qualify, j stays 1.
                    znew = z : j = i : Continue For
                End If
                'select the smallest map
                If z <= _minMapWidth Then Continue For

                'reject if finding roads and map not tiled
                If noroads <> 0 And tileon(i) < 0 Then Continue For
                Dim ddd, dd As Single
                ' dd is the nearest edge distance as a fraction of the longitude span, clamped to
                ' mapedges and inverted, so central positions score lower. E.g. z 2, span 2, edge
                ' 0.5, mapedges 0.4 gives 0.75 and a score of 1.5; with edge 1.0 it clamps to 0.6
                ' and a score of 1.2.
                dd = lon - _mapLon1(i)
                ddd = _mapLon2(i) - lon
                If ddd < dd Then dd = ddd
                ddd = lat - _mapLat1(i) : If ddd < dd Then dd = ddd
                ddd = _mapLat2(i) - lat : If ddd < dd Then dd = ddd
                dd = dd / (_mapLon2(i) - _mapLon1(i))
                If dd < 0 Then dd = 0
                If dd > mapedges Then dd = mapedges
                dd = 1 - dd
                _mapScores(i) = z * dd

            End If

        Next


        If mapmode <> 1 Then

            'automated selection
            j = 1 : znew = 9999999
            ' Ties go to the earlier map because equal scores are skipped. When no map
            ' qualified, every score is 9999999 and j stays on map 1, the world.
            For i = 1 To _mapCount
                'capture smallest and choose that
                If _mapScores(i) >= znew Then Continue For
                znew = _mapScores(i) : j = i
            Next
        End If

        ' Both markers are hidden across the map change; only desti is shown again at the end,
        ' when destion is positive.
        desti.Visible = False
        findspot.Visible = False


        getmapn(j)

        If autopanon = 1 Then
            autopanll(lat, lon)
            ' On a tiled background the map is redrawn with domap when the panned position comes
            ' within 20 pixels of a bitmap edge; both tests can fire, calling domap twice.
            If tileon(mapn) < 0 Then 'tiled background
                Dim xp, yp As Single
                LatLonToPixel(latpos, lonpos, xp, yp)
                xp = xp + xpanlast : yp = yp + ypanlast
                If xp < 20 Or xp > _bitmapWidth - 20 Then domap()
                If yp < 20 Or yp > _bitmapHeight - 20 Then domap()
            End If

        End If

        If destion > 0 Then desti.Visible = True

    End Sub

#End Region
End Class
