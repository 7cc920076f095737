' Draws map overlays: near-menu items, hot points, direction markers, home markers, stored bearing
' lines and the vehicle symbol. Most routines convert each latitude and longitude to a pixel with
' mapll2xdyd, draw on the mapbit bitmap and assign it back to MapPicture.Image. Markers are drawn
' as a wide black stroke with a thinner white or coloured stroke on top, so they stay visible on
' light and dark map areas. drawbrg keeps a rolling list of bearings and hands drawing to
' drawalldfb. drawcar draws into the separate CarPicture, which it moves over the map, and skips
' the redraw when nothing has changed since its last call.
Option Explicit On 
Imports System.Math

Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Map number, pixel position, heading and platform from drawcar's last full redraw; drawcar
    ''' compares them on each call and returns early when all five match.
    ''' </summary>
    Dim _lastCarMap As Integer
    Dim _lastCarX As Integer
    Dim _lastCarY As Integer
    Dim _lastCarHeading As Integer
    Dim _lastCarPlatform As Integer

#End Region

#Region "General Drawing"

#Region "Near Menu Drawing"
    ''' <summary>
    ''' On Error Resume Next makes a failing statement pass on to the next one, so a bad slot does
    ''' not stop the remaining markers from being drawn.
    ''' </summary>
    Public Sub drawnearmenu()
        ' **************************************************************************************************
        ' Draws the near menu on the map.
        ' **************************************************************************************************
        On Error Resume Next

        Dim n As Integer
        Dim lat As Single
        Dim lon As Single
        Dim x As Single
        Dim y As Single
        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            Dim hmg As Graphics = .CreateGraphics()
            mapbit = MapPicture.Image
            ' d is the half-size of the X marker and l is the half-length of the extra plus sign.
            Dim d As Single = 4
            Dim l As Single = 6
            ' The 3-pixel black pen is drawn first and the 1-pixel white pen over it, so each
            ' white line gets a dark border.
            Dim bp As New Pen(Color.Black, 3)
            Dim wp As New Pen(Color.White, 1)
            ' The loop always covers slots 1 to 10, whatever the number of near items.
            ' latwhat, lonwhat and morewhat must therefore have those indices.
            For n = 1 To 10 Step 1
                lat = latwhat(n)
                lon = lonwhat(n)
                mapll2xdyd(lat, lon, x, y)
                ' The bounds are strict, so points on the bitmap's edge or outside it are skipped, and
                ' so are unset slots at 0,0.
                If x > 0 And x < _bitmapWidth And y > 0 And y < _bitmapHeight And (lat <> 0 Or lon <> 0) Then
                    ' The black lines reach one pixel further than the white ones; for x = 100 and
                    ' d = 4 the black stroke runs from 95 to 105 and the white one from 96 to 104.
                    g.DrawLine(bp, CInt(x - d - 1), CInt(y - d - 1), CInt(x + d + 1), CInt(y + d + 1))
                    g.DrawLine(bp, CInt(x - d - 1), CInt(y + d + 1), CInt(x + d + 1), CInt(y - d - 1))
                    ' A non-empty morewhat entry adds an upright plus over the X, marking slots
                    ' that hold more text.
                    If Len(morewhat(n)) > 0 Then
                        g.DrawLine(bp, CInt(x), CInt(y - l - 1), CInt(x), CInt(y + l + 1))
                        g.DrawLine(bp, CInt(x - l - 1), CInt(y), CInt(x + l + 1), CInt(y))
                    End If
                    g.DrawLine(wp, CInt(x - d), CInt(y - d), CInt(x + d), CInt(y + d))
                    g.DrawLine(wp, CInt(x - d), CInt(y + d), CInt(x + d), CInt(y - d))
                    If Len(morewhat(n)) > 0 Then
                        g.DrawLine(wp, CInt(x), CInt(y - l), CInt(x), CInt(y + l))
                        g.DrawLine(wp, CInt(x - l), CInt(y), CInt(x + l), CInt(y))
                    End If
                End If
            Next n
            ' Assigning mapbit back to the image makes the picture box show the new markers.
            MapPicture.Image = mapbit
            g.Dispose() : hmg.Dispose() : bp.Dispose() : wp.Dispose()
        End With
    End Sub
#End Region

#Region "HPs Drawing"
    ''' <summary>
    ''' Hot points are small rings of radius 2 pixels; unlike drawnearmenu, no bounds check is made,
    ''' so points off the bitmap are drawn and simply clipped.
    ''' </summary>
    Public Sub drawhps()
        ' **************************************************************************************************
        ' Draws the hot points on the map.
        ' **************************************************************************************************
        On Error Resume Next

        Dim n As Integer
        Dim lat As Single
        Dim lon As Single
        Dim x As Single
        Dim y As Single
        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            Dim hmg As Graphics = .CreateGraphics()
            ' d = 2 gives a 4 by 4 pixel bounding box around each point.
            Dim d As Single = 2
            Dim bp As New Pen(Color.Black, 3)
            ' All black rings are drawn in a first pass and all white rings in a second, so a
            ' nearby point's black outline never covers another point's white ring.
            For n = 1 To _hpCount Step 1
                lat = lathp(n)
                lon = lonhp(n)
                mapll2xdyd(lat, lon, x, y)
                g.DrawEllipse(bp, CInt(x - d), CInt(y - d), CInt(d * 2), CInt(d * 2))
            Next n
            ' The white pen is created only after the black pass, just before the second loop
            ' needs it.
            Dim wp As New Pen(Color.White, 1)
            For n = 1 To _hpCount Step 1
                lat = lathp(n)
                lon = lonhp(n)
                mapll2xdyd(lat, lon, x, y)
                g.DrawEllipse(wp, CInt(x - d), CInt(y - d), CInt(d * 2), CInt(d * 2))
            Next n
            MapPicture.Image = mapbit
            g.Dispose() : hmg.Dispose() : bp.Dispose() : wp.Dispose()
        End With
    End Sub
#End Region

#Region "RGI Drawing"
    ''' <summary>
    ''' Marks a point with a short red line, a letter at its end and a small white cross at the
    ''' point itself. b is a bearing in degrees.
    ''' </summary>
    Public Sub drawrgi(lat As Single, lon As Single, b As Single, t As String)
        ' **************************************************************************************************
        ' Draws an RGI marker on the map, labelled with its direction letter.
        ' **************************************************************************************************
        On Error Resume Next

        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            Dim hmg As Graphics = .CreateGraphics()
            Dim d As Single = 2
            Dim x As Single
            Dim y As Single
            mapll2xdyd(lat, lon, x, y)
            ' The four known codes map to the letters L, R, S and U; any other value of t is drawn
            ' unchanged.
            If t = "RGI$TL" Then t = "L"
            If t = "RGI$TR" Then t = "R"
            If t = "RGI$S" Then t = "S"
            If t = "RGI$B" Then t = "U"
            Dim e As Single
            Dim f As Single
            ' Converts degrees to radians for Sin and Cos.
            b = b * 3.14159 / 180
            e = x - 8 * Sin(b)
            f = y + 8 * Cos(b)

            Dim rp As New Pen(Color.Red, 1)

            ' The line runs 8 pixels from the point in the direction opposite the bearing: for b =
            ' 0, e = x and f = y + 8, so it points straight down, since a bearing of 0 points up
            ' on this map.
            g.DrawLine(rp, CInt(x), CInt(y), CInt(e), CInt(f))

            Dim rfont As New Font("Arial", 8, FontStyle.Regular)

            Dim rb As New SolidBrush(Color.Red)
            ' The label sits at the line's far end, shifted left 3 and up 4 pixels so the letter
            ' roughly centres on that point.
            g.DrawString(t, rfont, rb, e - 3, f - 4)

            Dim wp As New Pen(Color.White, 1)
            ' The white cross, 2 pixels to each side, marks the exact position.
            g.DrawLine(wp, CInt(x - 2), CInt(y), CInt(x + 2), CInt(y))
            g.DrawLine(wp, CInt(x), CInt(y - 2), CInt(x), CInt(y + 2))

            MapPicture.Image = mapbit
            g.Dispose() : hmg.Dispose() : rp.Dispose() : rfont.Dispose() : rb.Dispose() : wp.Dispose()
        End With

    End Sub
#End Region

#Region "HP Drawing"
    ''' <summary>
    ''' Draws a single hot point with the same black-then-white ring as drawhps, for adding one
    ''' point without redrawing the full list.
    ''' </summary>
    Public Sub DrawHotPoint(lat As Single, lon As Single)
        ' **************************************************************************************************
        ' Draws a hot point on the map.
        ' **************************************************************************************************
        On Error Resume Next

        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            mapbit = MapPicture.Image
            Dim hmg As Graphics = .CreateGraphics()
            Dim d = 2
            Dim x As Single
            Dim y As Single
            mapll2xdyd(lat, lon, x, y)
            Dim bp As New Pen(Color.Black, 3)
            Dim wp As New Pen(Color.White, 1)
            ' The 3-pixel black ring is drawn first and the 1-pixel white ring over it at the same
            ' place.
            g.DrawEllipse(bp, CInt(x - d), CInt(y - d), CInt(d * 2), CInt(d * 2))
            g.DrawEllipse(wp, CInt(x - d), CInt(y - d), CInt(d * 2), CInt(d * 2))
            MapPicture.Image = mapbit
            g.Dispose() : hmg.Dispose() : bp.Dispose() : wp.Dispose()
        End With

    End Sub
#End Region

#Region "HOME Drawing"
    ''' <summary>
    ''' Draws home markers from ghome when nhomes is 0, or otherwise from each entry of homegn,
    ''' converting each to latitude and longitude with g2latlon first.
    ''' </summary>
    Public Sub drawhome()
        ' **************************************************************************************************
        ' Draws HOME on the map.
        ' **************************************************************************************************
        On Error Resume Next

        Dim n As Integer
        Dim lat As Single
        Dim lon As Single
        Dim x As Single
        Dim y As Single
        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            mapbit = MapPicture.Image
            Dim hmg As Graphics = .CreateGraphics()
            Dim bp As New Pen(Color.Black, 4)
            Dim cp As New Pen(Color.Cyan, 2)
            Dim wp As New Pen(Color.White, 1)
            ' With no numbered homes, a single diamond of half-width 8 is drawn, black 4 pixels
            ' wide with cyan 2 pixels on top.
            If nhomes = 0 Then
                g2latlon(ghome, lat, lon)
                mapll2xdyd(lat, lon, x, y)
                Dim d As Single = 8
                g.DrawLine(bp, CInt(x - d), CInt(y), CInt(x), CInt(y - d))
                g.DrawLine(bp, CInt(x), CInt(y - d), CInt(x + d), CInt(y))
                g.DrawLine(bp, CInt(x + d), CInt(y), CInt(x), CInt(y + d))
                g.DrawLine(bp, CInt(x), CInt(y + d), CInt(x - d), CInt(y))
                g.DrawLine(cp, CInt(x - d), CInt(y), CInt(x), CInt(y - d))
                g.DrawLine(cp, CInt(x), CInt(y - d), CInt(x + d), CInt(y))
                g.DrawLine(cp, CInt(x + d), CInt(y), CInt(x), CInt(y + d))
                g.DrawLine(cp, CInt(x), CInt(y + d), CInt(x - d), CInt(y))
            Else
                ' Each numbered home gets a cyan diamond over a wide black diagonal stroke, and
                ' homes 1 to 6 each get their own small white glyph inside; from the seventh home
                ' on, no glyph is drawn.
                For n = 1 To nhomes
                    g2latlon(homegn(n), lat, lon)
                    mapll2xdyd(lat, lon, x, y)
                    Dim d As Single = 8
                    ' The 12-pixel pen over a short diagonal, from 6 pixels up-left to 6 pixels
                    ' down-right of the point, fills a dark patch behind the diamond.
                    bp.Width = 12
                    g.DrawLine(bp, CInt(x - d / 2 - 2), CInt(y - d / 2 - 2), CInt(x + d / 2 + 2), CInt(y + d / 2 + 2))
                    g.DrawLine(cp, CInt(x - d), CInt(y), CInt(x), CInt(y - d))
                    g.DrawLine(cp, CInt(x), CInt(y - d), CInt(x + d), CInt(y))
                    g.DrawLine(cp, CInt(x + d), CInt(y), CInt(x), CInt(y + d))
                    g.DrawLine(cp, CInt(x), CInt(y + d), CInt(x - d), CInt(y))
                    ' Each glyph is made of short line segments within about 5 pixels of the
                    ' centre, so it fits inside the diamond.
                    If n = 1 Then
                        g.DrawLine(wp, CInt(x - 3), CInt(y + 4), CInt(x - 3), CInt(y))
                        g.DrawLine(wp, CInt(x - 3), CInt(y), CInt(x + 3), CInt(y))
                        g.DrawLine(wp, CInt(x + 3), CInt(y), CInt(x + 3), CInt(y + 3))
                        g.DrawLine(wp, CInt(x + 3), CInt(y + 3), CInt(x - 3), CInt(y + 3))
                        g.DrawLine(wp, CInt(x - 3), CInt(y), CInt(x), CInt(y - 3))
                        g.DrawLine(wp, CInt(x + 3), CInt(y), CInt(x), CInt(y - 3))
                    End If
                    If n = 2 Then
                        g.DrawLine(wp, CInt(x - 4), CInt(y + 2), CInt(x - 4), CInt(y - 1))
                        g.DrawLine(wp, CInt(x - 4), CInt(y - 1), CInt(x - 1), CInt(y - 1))
                        g.DrawLine(wp, CInt(x - 1), CInt(y - 1), CInt(x + 5), CInt(y - 1))
                        g.DrawLine(wp, CInt(x - 4), CInt(y + 1), CInt(x + 5), CInt(y + 1))
                        g.DrawLine(wp, CInt(x - 1), CInt(y - 1), CInt(x), CInt(y - 3))
                        g.DrawLine(wp, CInt(x), CInt(y - 3), CInt(x + 3), CInt(y - 3))
                        g.DrawLine(wp, CInt(x + 3), CInt(y - 3), CInt(x + 5), CInt(y - 1))
                        g.DrawLine(wp, CInt(x + 5), CInt(y - 1), CInt(x + 5), CInt(y + 1))
                        g.DrawLine(wp, CInt(x + 2), CInt(y + 2), CInt(x + 4), CInt(y + 2))
                        g.DrawLine(wp, CInt(x - 2), CInt(y + 2), CInt(x - 4), CInt(y + 2))
                    End If
                    If n = 3 Then
                        g.DrawLine(wp, CInt(x - 3), CInt(y + 3), CInt(x - 3), CInt(y))
                        g.DrawLine(wp, CInt(x - 3), CInt(y), CInt(x + 3), CInt(y))
                        g.DrawLine(wp, CInt(x + 3), CInt(y), CInt(x + 3), CInt(y + 3))
                        g.DrawLine(wp, CInt(x + 3), CInt(y + 3), CInt(x - 3), CInt(y + 3))
                        g.DrawLine(wp, CInt(x + 3), CInt(y + 3), CInt(x + 3), CInt(y - 3))
                    End If
                    If n = 4 Then
                        g.DrawLine(wp, CInt(x - 2), CInt(y), CInt(x + 2), CInt(y))
                        g.DrawLine(wp, CInt(x - 2), CInt(y - 3), CInt(x - 2), CInt(y + 3))
                        g.DrawLine(wp, CInt(x + 2), CInt(y - 3), CInt(x + 2), CInt(y + 3))
                    End If
                    If n = 5 Then
                        g.DrawLine(wp, CInt(x), CInt(y - 3), CInt(x), CInt(y + 3))
                        g.DrawLine(wp, CInt(x - 1), CInt(y - 3), CInt(x + 1), CInt(y - 3))
                        g.DrawLine(wp, CInt(x - 1), CInt(y + 3), CInt(x + 1), CInt(y + 3))
                        g.DrawLine(wp, CInt(x - 1), CInt(y + 3), CInt(x - 3), CInt(y + 1))
                        g.DrawLine(wp, CInt(x + 1), CInt(y + 3), CInt(x + 3), CInt(y + 1))
                    End If
                    ' The sixth glyph is a small triangle, with its apex 2 pixels above the centre
                    ' and its base 1 pixel below.
                    If n = 6 Then
                        g.DrawLine(wp, CInt(x - 3), CInt(y + 1), CInt(x), CInt(y - 2))
                        g.DrawLine(wp, CInt(x + 3), CInt(y + 1), CInt(x), CInt(y - 2))
                        g.DrawLine(wp, CInt(x - 3), CInt(y + 1), CInt(x + 3), CInt(y + 1))
                    End If
                Next n
            End If
            MapPicture.Image = mapbit
            ' Refresh forces the picture box to repaint at once.
            MapPicture.Refresh()
        End With

    End Sub
#End Region

#Region "BRG Drawing"
    ''' <summary>
    ''' lat and lon give a line's start point and b its bearing in degrees. A value of 999 clears
    ''' the list, 444 computes the bearing to the destination, and other values above 360 store
    ''' nothing but still redraw.
    ''' </summary>
    Public Sub drawbrg(lat As Single, lon As Single, b As Single)
        ' **************************************************************************************************
        ' Stores a DFB and draws all DFBs on the map.
        ' **************************************************************************************************
        On Error Resume Next
        Dim n As Integer
        Dim fb As Single
        ' With 444, lllltorb is given the start point and latdest and londest, and writes the
        ' bearing back into b; the result, at 360 or below, is then stored like a normal bearing.
        If b = 444 Then lllltorb(lat, lon, latdest, londest, fb, b)
        ' Values above 360 act as commands rather than bearings, so they never enter the list.
        If b > 360 Then
            If b = 999 Then
                _dfbCount = 0
                forcemaprefresh()
            End If
        Else
            ' At most 10 bearings are kept, in slots 1 to 10, with slot 0
            ' unused. When the list is full the oldest is dropped by shifting every entry down one
            ' slot. The map is then refreshed so the dropped line disappears from the image.
            If _dfbCount = 10 Then
                For n = 1 To _dfbCount - 1 Step 1
                    _dfbLatitudes(n) = _dfbLatitudes(n + 1)
                    londfb(n) = londfb(n + 1)
                    _dfbBearings(n) = _dfbBearings(n + 1)
                Next n
                _dfbCount = _dfbCount - 1
                forcemaprefresh()
            End If
            ' Example: with 10 stored lines, slots 2 to 10 move to 1 to 9, the count drops to 9,
            ' and the new line takes slot 10.
            _dfbCount = _dfbCount + 1
            _dfbLatitudes(_dfbCount) = lat
            londfb(_dfbCount) = lon
            _dfbBearings(_dfbCount) = b
        End If
        ' Every call ends by redrawing all stored lines, including after a clear, when the count
        ' is 0 and nothing is drawn.
        drawalldfb()
    End Sub

    ''' <summary>
    ''' Draws each stored bearing as a straight line of length dwidth pixels from its start point,
    ''' with a black shadow and a white line on top.
    ''' </summary>
    Public Sub drawalldfb()
        On Error Resume Next
        Dim b As Single
        Dim brg As Single
        Dim cblat As Single
        Dim cblon As Single
        Dim i As Integer
        Dim d As Single
        Dim x As Single
        Dim y As Single
        Dim cx As Single
        Dim cy As Single
        With MapPicture
            Dim g As Graphics = Graphics.FromImage(mapbit)
            mapbit = MapPicture.Image
            Dim hmg As Graphics = .CreateGraphics()
            ' dwidth sets the length of every line; b holds the degrees-to-radians factor.
            d = dwidth
            b = 3.14159 / 180

            For i = 1 To _dfbCount Step 1
                cblat = _dfbLatitudes(i)
                cblon = londfb(i)
                brg = _dfbBearings(i)

                mapll2xdyd(cblat, cblon, cx, cy)
                ' A bearing of 0 points up and 90 points right: for brg = 90 and d = 100, x = cx +
                ' 100 and y = cy, giving a horizontal line.
                x = cx + d * Sin(brg * b)
                y = cy - d * Cos(brg * b)

                Dim lp As New Pen(Color.Black, 1)
                ' The shadow is moved one pixel across the line's main direction: down for mostly
                ' horizontal lines and right for mostly vertical ones, so it shows beside the
                ' white line rather than under it.
                If Abs(x - cx) > Abs(y - cy) Then
                    g.DrawLine(lp, CInt(cx), CInt(cy + 1), CInt(x), CInt(y + 1))
                Else
                    g.DrawLine(lp, CInt(cx + 1), CInt(cy), CInt(x + 1), CInt(y))
                End If
                ' The white line is drawn last at the exact position, over the shadow.
                Dim wp As New Pen(Color.White, 1)
                g.DrawLine(wp, CInt(cx), CInt(cy), CInt(x), CInt(y))
            Next i
            ' As in the other routines, mapbit is assigned back so the lines appear on the map.
            MapPicture.Image = mapbit
        End With
    End Sub
#End Region

#Region "Car Drawing"
    ''' <summary>
    ''' Draws the own-vehicle symbol into CarPicture, a separate control placed over the map, rather
    ''' than onto mapbit, so the map itself does not have to be redrawn when the vehicle moves.
    ''' </summary>
    Public Sub drawcar()
        ' **************************************************************************************************
        ' Draws the car on the map.
        ' **************************************************************************************************
        On Error Resume Next

        Dim w As Integer = CarPicture.Width
        ' c is the centre of the square symbol and d half of that; for a width of 40, c = 20 and d
        ' = 10. Integer assignment rounds the division results.
        Dim c As Integer = w / 2
        Dim d As Integer = c / 2
        Dim x As Integer
        Dim y As Integer
        Dim i As Single
        Dim b As Single
        Dim g As Integer
        Dim bp As Pen
        Dim x6 As Integer
        Dim y6 As Integer
        Dim x7 As Integer
        Dim y7 As Integer

        ' The vehicle's pixel position comes from latgps and longps.
        LatLonToPixel(latgps, longps, x, y)

        ' The early return applies only when hidecar is 0; when it is not 0, the symbol is redrawn
        ' on every call.
        If hidecar = 0 Then
            If mapn = _lastCarMap And x = _lastCarX And y = _lastCarY And _ownHeading = _lastCarHeading And platform = _lastCarPlatform Then
                If x > 10 And y > 10 Then
                    CarPicture.Visible = True
                End If
                Exit Sub
            End If
        End If
        ' The cache is updated before drawing, so the next call with the same values takes the
        ' early return.
        _lastCarX = x
        _lastCarY = y
        _lastCarHeading = _ownHeading
        _lastCarPlatform = platform
        _lastCarMap = mapn
        ' Subtracting c places the centre of the control on the vehicle's pixel.
        CarPicture.Top = y - c
        CarPicture.Left = x - c
        carclear(x, y)

        ' The aircraft shape is built from lines out of the centre: a nose of 8 pixels along the
        ' heading, wings of 12 at plus and minus 90 degrees, a tail of 9 behind, and a tailplane
        ' joining the points at 150 and 210 degrees at radius 10.
        If platform = AIRCRAFT Then

            b = 3.14159 / 180
            i = Int(_ownHeading)

            bp = New Pen(Color.Black, 6)
            ' The first pass draws in black 6 pixels wide; the second, after the colour change at
            ' the end of the loop body, draws in white 3 pixels wide with each length one pixel
            ' shorter, leaving a dark border.
            For g = 0 To 1 Step 1
                ' Int drops the fraction of the heading before the degree-to-radian conversion.
                x6 = c + (8 - g) * Sin(i * b)
                y6 = c - (8 - g) * Cos(i * b)
                carg.DrawLine(bp, c, c, x6, y6)
                x6 = c + (12 - g) * Sin((i + 270) * b)
                y6 = c - (12 - g) * Cos((i + 270) * b)
                carg.DrawLine(bp, c, c, x6, y6)
                x6 = c + (12 - g) * Sin((i + 90) * b)
                y6 = c - (12 - g) * Cos((i + 90) * b)
                carg.DrawLine(bp, c, c, x6, y6)
                ' Adding 180 degrees points the tail directly behind the nose.
                x6 = c + (9 - g) * Sin((i + 180) * b)
                y6 = c - (9 - g) * Cos((i + 180) * b)
                carg.DrawLine(bp, c, c, x6, y6)
                x6 = c + (10 - g) * Sin((i + 150) * b)
                y6 = c - (10 - g) * Cos((i + 150) * b)
                x7 = c + (10 - g) * Sin((i + 210) * b)
                y7 = c - (10 - g) * Cos((i + 210) * b)
                carg.DrawLine(bp, x7, y7, x6, y6)
                ' The colour and width are switched for the second pass, so the same pen serves
                ' both passes.
                bp.Color = Color.White
                bp.Width = 3
            Next g

        End If

        ' Every platform in this list gets a ring of radius d with a heading line; any platform
        ' not listed here and not an aircraft gets no shape at all.
        If platform = LANDVEHICLE Or platform = BOAT Or platform = BALLOON Or platform = MAN Then

            Dim bp1 As New Pen(Color.Black, 7)
            carg.DrawEllipse(bp1, c - d, c - d, d * 2, d * 2)
            Dim bp2 As New Pen(Color.White, 4)
            carg.DrawEllipse(bp2, c - d, c - d, d * 2, d * 2)

            ' A negative heading means no heading line is drawn, leaving just the ring.
            If _ownHeading >= 0 Then

                b = 3.14159 / 180
                i = Int(_ownHeading)
                Dim x2 As Integer
                Dim y2 As Integer
                ' The heading line runs from the centre to the edge of the symbol; for c = 20 and
                ' a heading of 90, it ends at x2 = 40, y2 = 20.
                x2 = c + c * Sin(i * b)
                y2 = c - c * Cos(i * b)
                Dim bp3 As New Pen(Color.Black, 4)
                carg.DrawLine(bp3, c, c, x2, y2)
                ' The white line is one pixel shorter than the black one, so a black tip stays
                ' visible at its end.
                x2 = c + (c - 1) * Sin(i * b)
                y2 = c - (c - 1) * Cos(i * b)
                bp3.Color = Color.White
                bp3.Width = 2
                carg.DrawLine(bp3, c, c, x2, y2)

            End If


        End If

        ' The drawing made with carg is shown by assigning carbit to the control.
        CarPicture.Image = carbit
        ' The car is hidden first and shown only when its pixel lies more than 10
        ' pixels from the top and left edges and hidecar is 0.
        CarPicture.Visible = False
        If x > 10 And y > 10 Then
            If hidecar = 0 Then
                CarPicture.Visible = True
            End If
        End If

    End Sub
#End Region


#End Region

End Class
