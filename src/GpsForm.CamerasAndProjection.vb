' Handles speed-camera warnings, map projection, coordinate text and serial-port setup for the GPS
' form. monispeed scans the warning table for the nearest entry, at most once per 15 seconds from
' the live fix or every 2 seconds otherwise, and announces it once. The pixel/lat-lon routines
' interpolate linearly between the map corners maplat1/maplon1 and maplat2/maplon2, in degrees or,
' for UK-grid maps, in easting/northing. LatLonToPixel and PixelToLatLon add or remove the autopan
' offset xpanlast/ypanlast that autopanll sets, so these routines must see the same pan state.
Imports System.Threading
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Nearest warning found by the last scan; it persists between calls so monispeed can recheck
    ''' it when no scan runs, and it stays unchanged if a scan finds nothing within range.
    ''' </summary>
    Dim _nearestWarningIndex As Integer
    Public Const SND_NOWAIT As Integer = &H2000

    Sub monispeed()
        'monitor position and speed wrt warnings
        On Error Resume Next

        If warningtxt = 0 Then Exit Sub
        Dim ii As Integer, hdgdiff As Single, radest As Single, distance As Single, slimit As Single
        Dim a As Object, b As Single, c As Single, d As Single, factor As Single, nc As Integer, towards As String
        Dim ylat As Single, ylon As Single, latp As Single, lonp As Single, ownhdg As Single, namea As String
        Dim s As String, delta As Single, speedkmh As Single, latown As Single, lonown As Single, dur As Single
        Dim spdcam As Object, spdlim As Object, speedlim As Object, speedkmhl As Single, fac1 As Single

        ' The live fix is used when xmode is 0, otherwise the alternate position; the rescan
        ' interval dur differs between the two.
        Dim ct As Single = seconds()
        If xmode = 0 Then
            speedkmhl = speed : latown = latgps : lonown = longps : ownhdg = _lastOwnHeading : dur = 15.0
        Else
            speedkmhl = speedx : latown = latx : lonown = lonx : ownhdg = hdgx : dur = 2.0
        End If

        If tafter(tlastcam) >= dur Then
            tlastcam = ct
            distance = 9999.0
            For ii = 1 To nwarnings
                lonp = lonwarn(ii)
                delta = lonp - lonown
                ' delta*60 converts degrees to arcminutes, so only warnings within one arcminute
                ' in both longitude and latitude get the full distance calculation.
                If Math.Abs(delta * 60) < 1.0 Then
                    latp = latwarn(ii)
                    delta = latp - latown
                    If Math.Abs(delta * 60) < 1.0 Then
                        Call lllltorb(latp, lonp, latown, lonown, c, radest)
                        If c < distance Then
                            _nearestWarningIndex = ii
                            distance = c
                        End If
                    End If
                End If
            Next
        End If
        ' Runs on every call, not only after a scan, so distance c and bearing radest to the
        ' remembered warning are always current.
        latp = latwarn(_nearestWarningIndex) : lonp = lonwarn(_nearestWarningIndex)
        namea = namwarn(_nearestWarningIndex)
        Call lllltorb(latown, lonown, latp, lonp, c, radest)

        factor = 2 * 3.14159 / 360
        d = ownhdg
        dur = 9.0
        ' Trigger radius is a fixed 0.05 plus the distance covered in 9 seconds, e.g. 72 km/h
        ' gives 0.05 + 72*9/3600 = 0.23.
        delta = 0.05 + speedkmhl * dur / 3600
        hdgdiff = Math.Abs(radest - d)
        If hdgdiff > 180 Then hdgdiff = 360 - hdgdiff
        ' A heading difference under 20 degrees is clamped, so fac1 never exceeds 1; a 40-degree
        ' difference halves the radius, e.g. 0.23 becomes 0.115.
        If hdgdiff < 20 Then hdgdiff = 20
        fac1 = 20 / hdgdiff

        nc = 0 : If (c < (fac1 * delta)) Then nc = 1
        If (speedkmhl < 1.0) Then nc = 0
        towards = namea
        ' nwarncam counts announcements for the current warning name and resets when the nearest
        ' warning changes, so each warning is announced once.
        If lastnamcam <> towards Then
            nwarncam = 0
            lastnamcam = towards
        End If
        If nwarncam >= 1 Then nc = 0 'once only
        Dim dir2cam As Integer, ha As Integer
        ' A compass prefix such as "NE-" gives the direction the warning applies to; heading 10
        ' with "S-" gives 10-180 = -170, then 190, then 170, which is over 30 so the warning is
        ' suppressed. An unrecognised prefix leaves ha equal to the heading, giving 0.
        If InStr(Mid(towards, 1, 3), "-") > 0 Then
            ha = d : If Mid(towards, 1, 2) = "N-" Then ha = 0
            If Mid(towards, 1, 3) = "NE-" Then ha = 45
            If Mid(towards, 1, 2) = "E-" Then ha = 90
            If Mid(towards, 1, 3) = "SE-" Then ha = 135
            If Mid(towards, 1, 2) = "S-" Then ha = 180
            If Mid(towards, 1, 3) = "SW-" Then ha = 225
            If Mid(towards, 1, 2) = "W-" Then ha = 270
            If Mid(towards, 1, 3) = "NW-" Then ha = 315
            dir2cam = d - ha
            If dir2cam < 0 Then dir2cam = dir2cam + 360
            If dir2cam > 180 Then dir2cam = 360 - dir2cam
            If dir2cam > 30 Then
                nc = 0
            End If
        End If
        If nc > 0 Then
            nwarncam = nwarncam + 1 'once only
            speedlim = speedbox
            If onmetric > 0 Then
                If isinuk(latown, lonown) > 0 Then
                    ' In metric mode inside the UK the boxed limit is divided by 1.61 and
                    ' truncated, e.g. "80" becomes "49".
                    speedlim = Trim(Str(Int(Val(speedlim) / 1.61)))
                End If
            End If
            spdcam = speedlim & " (" & towards & ")"
            ' The two characters after "@" in the warning name are read as a spoken limit, e.g.
            ' "N-Main@50" gives "50".
            a = InStr(towards, "@")
            If a > 0 Then
                spdlim = Mid(towards, a + 1, 2)
            Else
                spdlim = ""
            End If
            Dim g As Graphics = RgiButton.CreateGraphics()
            Const filename As String = "SPEEDCAM.BMP"
            Dim bitmap1_3 As Bitmap = New Bitmap(_dataPath & filename)
            RgiButton.Width = dwidth : RgiButton.Height = dheight : RgiButton.Left = 0 : RgiButton.Top = 0
            RgiButton.Image = bitmap1_3 : RgiButton.Visible = True : RgiButton.Refresh()

            ' Sound queueing is switched off and speech forced on for the announcement; both
            ' settings are restored at the end.
            Dim b4q As Integer = usesoundq : usesoundq = 0
            sayanddisp(spdcam, "$LR.WAV")
            Dim b5 As Integer = onspeak : onspeak = 1
            If Val(spdlim) > 0 Then
                sound("SPEEDLIM.WAV")
                sayinteger(spdlim) : endphrase()
            End If
            RgiButton.Visible = False : RgiButton.Refresh() : Me.Refresh()
            sayanddisp(spdcam, "#speedtr.wav")
            sayinteger(speedlim)
            abortspeak = 0
            endphrase()
            onspeak = b5 : usesoundq = b4q
            g.Dispose()
        End If
    End Sub
    Sub takelatlon(ByVal lat As Single, ByVal lon As Single)
        On Error Resume Next

        ' A fix of exactly 0,0 is ignored and leaves all positions unchanged.
        If lat = 0 And lon = 0 Then Exit Sub
        latgps = lat : longps = lon
        If (xmode = 0) Then
            ' Single-line If: both assignments depend on mapmode, so the display position only
            ' follows the GPS in live, non-map mode.
            If (mapmode = 0) Then latpos = lat : lonpos = lon
        End If
    End Sub
    Sub LatLonToPixel(ByVal lat As Single, ByVal lon As Single, ByRef xd As Single, ByRef yd As Single)
        'current display values
        On Error Resume Next

        ' Linear interpolation with y inverted: maplat1 maps to the bottom edge mapdh and maplat2
        ' to 0; a longitude midway between maplon1 and maplon2 gives xd = mapdw/2.
        If _isUkGrid(mapn) = 0 Then
            xd = (lon - maplon1) * mapdw / (maplon2 - maplon1)
            yd = mapdh - (lat - maplat1) * mapdh / (maplat2 - maplat1)
        Else
            Dim x1 As Single, y1 As Single, xd1 As Single, yd1 As Single, x2 As Single, y2 As Single
            LatLonToEastNorth(lat, lon, x2, y2)
            LatLonToEastNorth(maplat1, maplon1, x1, y1)
            LatLonToEastNorth(maplat2, maplon2, xd1, yd1)
            xd = (x2 - x1) * mapdw / (xd1 - x1)
            yd = mapdh - (y2 - y1) * mapdh / (yd1 - y1)
        End If

        ' With autopan the display-scaled position is rescaled to bitmap pixels and shifted by the
        ' current pan, giving a position relative to the visible area.
        If autopanon = 1 Then
            xd = xd * _bitmapWidth / mapdw - xpanlast
            yd = yd * _bitmapHeight / mapdh - ypanlast
        End If
    End Sub
    Sub PixelToLatLon(ByVal xd As Single, ByVal yd As Single, ByRef lat As Single, ByRef lon As Single)
        On Error Resume Next

        ' Outputs are preset so the caller gets fixed values, not stale ones, if a later
        ' assignment is skipped by On Error Resume Next.
        lat = 55.555 : lon = 12.345

        ' Reverses the pan step of LatLonToPixel; xd and yd are ByVal, so the caller's values are
        ' not changed.
        If autopanon = 1 Then
            xd = (xd + xpanlast) * mapdw / _bitmapWidth
            yd = (yd + ypanlast) * mapdh / _bitmapHeight
        End If

        If _isUkGrid(mapn) = 0 Then
            lon = maplon1 + xd * (maplon2 - maplon1) / mapdw
            lat = maplat1 + (mapdh - yd) * (maplat2 - maplat1) / mapdh
        Else
            Dim x1 As Single, y1 As Single, xd1 As Single, yd1 As Single, x2 As Single, y2 As Single
            LatLonToEastNorth(maplat1, maplon1, x1, y1)
            LatLonToEastNorth(maplat2, maplon2, xd1, yd1)
            x2 = x1 + xd * (xd1 - x1) / mapdw
            y2 = y1 + (mapdh - yd) * (yd1 - y1) / mapdh
            Call XyGridToLatLon(x2, y2, lat, lon)
        End If
    End Sub
    ''' <summary>
    ''' Same inversion as PixelToLatLon but against whole-bitmap pixels with no pan adjustment.
    ''' </summary>
    Sub MapPixelToLatLon(ByVal xd As Single, ByVal yd As Single, ByRef lat As Single, ByRef lon As Single)
        On Error Resume Next
        lat = 55.555 : lon = 12.345

        If _isUkGrid(mapn) = 0 Then
            lon = maplon1 + xd * (maplon2 - maplon1) / _bitmapWidth
            lat = maplat1 + (_bitmapHeight - yd) * (maplat2 - maplat1) / _bitmapHeight
        Else
            Dim x1 As Single, y1 As Single, xd1 As Single, yd1 As Single, x2 As Single, y2 As Single
            LatLonToEastNorth(maplat1, maplon1, x1, y1)
            LatLonToEastNorth(maplat2, maplon2, xd1, yd1)
            x2 = x1 + xd * (xd1 - x1) / _bitmapWidth
            y2 = y1 + (_bitmapHeight - yd) * (yd1 - y1) / _bitmapHeight
            Call XyGridToLatLon(x2, y2, lat, lon)
        End If
    End Sub
    Sub mapll2xdyd(ByVal lat As Single, ByVal lon As Single, ByRef xd As Single, ByRef yd As Single)
        'current map values
        On Error Resume Next

        Dim xdfac As Single, ydfac As Single
        ' When the original bitmap is smaller than the display, results are scaled by
        ' original/current size; autopanll divides by the same factors.
        If _originalBitmapWidth < dwidth Or _originalBitmapHeight < dheight Then
            xdfac = _originalBitmapWidth / _bitmapWidth : ydfac = _originalBitmapHeight / _bitmapHeight
        Else
            xdfac = 1.0 : ydfac = 1.0
        End If

        If _isUkGrid(mapn) = 0 Then
            xd = (lon - maplon1) * _bitmapWidth / (maplon2 - maplon1)
            yd = _bitmapHeight - (lat - maplat1) * _bitmapHeight / (maplat2 - maplat1)
        Else
            Dim x1 As Single, y1 As Single, xd1 As Single, yd1 As Single, x2 As Single, y2 As Single
            LatLonToEastNorth(lat, lon, x2, y2)
            LatLonToEastNorth(maplat1, maplon1, x1, y1)
            LatLonToEastNorth(maplat2, maplon2, xd1, yd1)
            xd = (x2 - x1) * _bitmapWidth / (xd1 - x1)
            yd = _bitmapHeight - (y2 - y1) * _bitmapHeight / (yd1 - y1)
        End If
        xd = xd * xdfac : yd = yd * ydfac
    End Sub
    ''' <summary>
    ''' Builds DDMMmm + N/S + DDDMMmm + E/W; 51.033, 11.198 gives "51" "0198" "N" "011" "1188" "E" =
    ''' "510198N0111188E", 15 characters.
    ''' </summary>
    Sub ll2txt15(ByVal latin As Single, ByVal lonin As Single, ByRef latlonout As String)
        'turn in-memory lat/lon from floating to text. Return string length 15.
        'gives 51 01.98 N, 011 11.88 E (space is not included))
        On Error Resume Next

        Dim lat As Single, ls As String, lsmin As String, mins As String, lon As Single, lenst As Integer, lws As String, minw As String, la As Integer
        Dim sch As String, sace As String

        lat = latin : lon = lonin
        If lat < 0 Then lat = -lat : sch = "S" Else sch = "N"
        If lon < 0 Then lon = -lon : sace = "W" Else sace = "E"

        ls = FormatNumber(Int(lat), 0, vbTrue) : If ls < 10 Then ls = "0" & ls
        ls = Mid(ls, 1, 2)
        ' 0.033*60 - 0.00005 = 1.97995 formats as "1.98"; a leading zero makes "01.98", and
        ' characters 1-2 and 4-5 give "0198".
        mins = (lat - Int(lat)) * 60 - 0.00005 : mins = FormatNumber(mins, 2, vbTrue) : Call comma2dot(mins)
        If InStr(mins, ".") = 2 Then mins = "0" & mins
        lsmin = Mid(mins, 1, 2) & Mid(mins, 4, 2)

        lws = Trim(FormatNumber(Int(lon), 0, vbTrue)) : lenst = Len(lws)
        If lenst < 3 Then lws = Mid("0000", 1, 3 - lenst) & lws
        minw = (lon - Int(lon)) * 60 + 0.00005 : minw = FormatNumber(minw, 2, vbTrue) : Call comma2dot(minw)
        la = InStr(minw, ".") : If la < 3 Then minw = "0" & minw
        minw = Mid(minw, 1, 2) & Mid(minw, 4, 2)

        latlonout = ls & lsmin & sch & lws & minw & sace
    End Sub
    ''' <summary>
    ''' FormatNumber follows the locale, so a decimal comma is turned into a dot before the
    ''' fixed-position Mid slicing in ll2txt15.
    ''' </summary>
    Sub comma2dot(ByRef t As String)
        'replace comma by dot
        Dim n As Integer
        Dim i As Integer

        For i = 1 To Len(t)
            If Mid(t, i, 1) = "," Then Mid(t, i, 1) = "."
        Next
    End Sub
    ''' <summary>
    ''' Reads from i1 up to the next comma or "*", whichever is first; "$GPGGA,123,45*6A" from 8
    ''' gives "123" and i1=12, then "45" and i1=15. With no delimiter left, tt is empty and i1
    ''' becomes 1.
    ''' </summary>
    Sub getstr(ByVal t As String, ByRef i1 As Integer, ByRef tt As String)
        'if reals given as "15.23","55.26" then get string between commas and without ""
        On Error Resume Next

        Dim j As Integer, i2 As Integer

        j = InStr(i1, t, "*") : i2 = InStr(i1, t, ",")
        If j > 0 Then ' found "*" (CHECKSUM follows)
            If (i2 = 0) Then i2 = j 'comma after "*" may be lacking
            If (i2 > 0 And i2 > j) Then i2 = j 'comma after "*" may come after "*"
        End If

        If i2 - i1 > 0 Then tt = Mid(t, i1, i2 - i1) Else tt = ""
        i1 = i2 + 1
        ' A quoted field loses its first and last characters.
        If Mid(tt, 1, 1) = Chr(34) Then tt = Mid(tt, 2, Len(tt) - 2)
    End Sub
    Sub opencom1()
        On Error Resume Next

        Dim i As Object, cs As Object, rs As Object
        Dim commaposrate As Object

        cs = compars.Text : gpscomport = "COM" & cs
        rs = comrate.Text : comratet = rs
        savecom()
        ' The rate text is expected to start with the baud rate before its first comma, e.g.
        ' "4800,N,8,1" gives 4800.
        commaposrate = InStr(rs, ",") : i = Mid(rs, 1, commaposrate - 1)
        display("Opening COM" & cs & " at " & rs & " ...")
        If comm1.IsOpen Then comm1.Close()
        ' Pauses one second after closing before the port is reconfigured and reopened.
        Thread.Sleep(1000)
        comm1.PortName = "COM" & cs : comm1.BaudRate = i
        comm1.DtrEnable = dtropt.Checked
        comm1.Open()
    End Sub
    Sub opencom2()
        On Error Resume Next

        Dim i As Object, cs As Object, rs As Object, commaposrate As Object

        cs = compars2.Text
        ' Port number "0" means no second port.
        If cs = "0" Then Exit Sub
        comport2 = "COM" & cs
        ' The second port reuses the first port's rate text.
        rs = comrate.Text : comratet2 = rs
        commaposrate = InStr(rs, ",") : i = Mid(rs, 1, commaposrate - 1)
        traceitran("Opening COM" & cs & " at " & rs & " ...")
        If comm2.IsOpen Then comm2.Close()
        Thread.Sleep(1000)
        comm2.PortName = "COM" & cs : comm2.BaudRate = i
        comm2.DtrEnable = dtropt.Checked
        comm2.Open()
    End Sub

    Sub autopanll(ByVal lat, ByVal lon) 'pan to show arrow in a given lat/lon at the current display
        On Error Resume Next

        Dim xd As Single, yd As Single, xpan1 As Single, ypan1 As Single, dist As Single, xd0 As Single, yd0 As Single
        Dim xdfac As Single, ydfac As Single
        If _originalBitmapWidth < dwidth Or _originalBitmapHeight < dheight Then
            xdfac = _originalBitmapWidth / _bitmapWidth : ydfac = _originalBitmapHeight / _bitmapHeight
        Else
            xdfac = 1.0 : ydfac = 1.0
        End If
        mapll2xdyd(lat, lon, xd0, yd0)
        xd0 = xd0 / xdfac
        yd0 = yd0 / ydfac
        ' Aims to centre the position, then clamps the pan so the view stays inside the bitmap.
        xpan1 = xd0 - 0.5 * mapdw
        ypan1 = yd0 - 0.5 * mapdh
        If xpan1 < 0 Then xpan1 = 0
        If xpan1 > _bitmapWidth - mapdw Then xpan1 = _bitmapWidth - mapdw
        If ypan1 > _bitmapHeight - mapdh Then ypan1 = _bitmapHeight - mapdh
        If ypan1 < 0 Then ypan1 = 0
        dist = Math.Abs(xpan - xpan1) + Math.Abs(ypan - ypan1)
        ' Pans only when the combined x+y change exceeds 20 pixels, e.g. moving from 100,50 to
        ' 110,55 (15) leaves the map still.
        If dist > 20.0 Then
            xpan = xpan1 : ypan = ypan1 : xpanlast = xpan : ypanlast = ypan
            CarPicture.Visible = False : desti.Visible = False
            MapPicture.Left = -xpanlast : MapPicture.Top = -ypanlast
            ' The destination marker is recomputed after the new pan, since LatLonToPixel reads
            ' xpanlast/ypanlast, and is placed 8 pixels up and left of the point.
            Call LatLonToPixel(latdest, londest, xd, yd) : desti.Top = yd - 8 : desti.Left = xd - 8
            If destion > 0 Then desti.Visible = True
            drawcar()
        End If
    End Sub
    Sub trace_click()
        On Error Resume Next

        savescreen("SCREEN.BMP")
    End Sub
    Sub savescreen(ByVal bmpfile As String)
        On Error Resume Next
    End Sub
    Sub savescreenbmp(ByVal bmpfile As String)
        On Error Resume Next

        Dim e As IntPtr, g As IntPtr
        Dim graph As Graphics = Me.CreateGraphics()
        Dim bitmap1 As New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
        Dim g2 As Graphics = Graphics.FromImage(bitmap1)
        e = graph.GetHdc : g = g2.GetHdc
        graph.ReleaseHdc(e) : g2.ReleaseHdc(g)
    End Sub
    Sub buttonfeedback(ByVal n)
        On Error Resume Next
        usesoundq = 0
        ' Records the button and raises stop flags for help and any running wawinprogress
        ' playback.
        lastbutton = n : stophelp = 1 : If wawinprogress > 0 Then stopwaw = 1

        ' SND_NOWAIT makes PlaySound return without playing if the sound driver is busy.
        PlaySound(_dataPath & "click.wav", 0, SND_NOWAIT)
        If xmode > 0 Then ttap = seconds()
    End Sub
End Class
