' Handles map switching and drawing for the GPS form, along with reading NMEA text from two serial
' ports and replaying recorded logs. getmapn sets the map bounds, loads the bitmap and then calls
' mapsize, plotatc, docopyright and afternewmap in that order, because each step uses what the one
' before it set, such as the stretched bitmap height and the pixels-per-kilometre scale. monigps
' polls comm1 and then comm2. Sentences from comm1 go to takenmea, sentences from comm2 go to
' takenmea2, and both can be appended to recfile, which moniplay later reads back line by line.
' Every routine runs under On Error Resume Next, so a failing statement is skipped and the routine
' carries on with the next one.
Imports System.IO
Imports System.Math

Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Makes map m the current map and does nothing if it already is. Vector maps (negative tileon)
    ''' get bounds centred on the current position. Raster maps take their bounds and bitmap size
    ''' from the per-map tables and load their bitmap.
    ''' </summary>
    Sub getmapn(ByVal m As Integer)

        On Error Resume Next

        Dim t As String
        Dim i, j As Integer
        Dim h, xxi As Single
        Dim z As String
        Dim fixs As Integer

        If m <> mapn Then
            mapn = m
            ' A vector map has no such picture, so a reload of mapbmp cannot cover its drawing.
            mapbmp = desname(mapn) + ".BMP"
            ' timer1off is raised while the map is rebuilt and cleared again at the end of the
            ' method on every path.
            timer1off = 1
            If tileon(mapn) < 0 Then
                mapcprt = "NONE"
                removemapcpr()
                ' h starts very large so the first covering map is accepted. j starts at 1, so if
                ' no map covers the position, map 1's sound file is used.
                h = 999999
                j = 1
                For i = 1 To _mapCount
                    If tileon(i) >= 0 Then
                        If lonpos >= _mapLon1(i) Then
                            If lonpos <= _mapLon2(i) Then
                                If latpos >= _mapLat1(i) Then
                                    If latpos <= _mapLat2(i) Then
                                        ' The test uses <=, so when two covering maps have the
                                        ' same width the later index wins. Maps narrower than
                                        ' _minMapWidth are never chosen.
                                        If mapwidth(i) <= h And mapwidth(i) >= _minMapWidth Then
                                            h = mapwidth(i)
                                            j = i
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next i
                wawfile = mapwaw(j)
                If Not File.Exists(_dataPath & wawfile) Then wawfile = "GPSS.WAW"

                MapPicture.Width = mapbit.Width
                MapPicture.Height = mapbit.Height
                _bitmapWidth = MapPicture.Width
                _bitmapHeight = MapPicture.Height
                ' The half width is in degrees of longitude, and the latitude half span is scaled
                ' by cos(latitude). For example, mapwidth 2 at latitude 60 gives longitude ±1 and
                ' latitude ±0.5 around the position.
                h = mapwidth(mapn) / 2
                xxi = Cos(latpos * 3.14159 / 180)
                maplon1 = lonpos - h
                maplon2 = lonpos + h
                maplat1 = latpos - h * xxi
                maplat2 = latpos + h * xxi
                ' The caller's usesoundq value is kept in fixs and put back after endphrase, so
                ' the announcement runs with it at 0 without changing it for later sounds.
                fixs = usesoundq
                usesoundq = 0
                displayit("changing map to " & mapname(mapn))
                sound("CHANGMAP.WAV")
                endphrase()
                usesoundq = fixs
                domap()
                afternewmap()
                drawhps()
                drawhome()
                timer1off = 0
            Else

                ' The original bitmap size is saved here because mapsize needs the true aspect
                ' ratio after it has stretched _bitmapWidth and _bitmapHeight.
                mapcpr = desname(mapn) + ".CPR"
                maplat1 = _mapLat1(mapn)
                maplat2 = _mapLat2(mapn)
                maplon1 = _mapLon1(mapn)
                maplon2 = _mapLon2(mapn)
                _bitmapWidth = _mapBitmapWidths(mapn)
                _bitmapHeight = mapbh(mapn)
                _originalBitmapWidth = _bitmapWidth
                _originalBitmapHeight = _bitmapHeight

                wawfile = mapwaw(mapn)

                t = "changing map to " & mapname(mapn)

                ' No announcement is made during startup or while searching.
                If startingup = 0 And searching = 0 Then
                    z = "CHANGMAP.WAV"
                    i = usesoundq
                    usesoundq = 0
                    displayit(t)
                    sound(z)
                    endphrase()
                    usesoundq = i
                End If

                ' With autopan on, the picture box is as large as the whole bitmap. It is shifted
                ' left and up by the pan offsets that autopan1 computes, and xpanlast and ypanlast
                ' remember that shift.
                If autopanon = 1 Then
                    MapPicture.Width = _bitmapWidth
                    MapPicture.Height = _bitmapHeight
                    mapbit = New Bitmap(_dataPath & mapbmp)
                    autopan1()
                    xpanlast = xpan
                    ypanlast = ypan
                    MapPicture.Left = -xpanlast
                    MapPicture.Top = -ypanlast
                    MapPicture.Image = mapbit
                    MapPicture.Visible = True
                Else
                    mapbit = New Bitmap(_dataPath & mapbmp)
                    MapPicture.Image = mapbit
                End If

                If tileon(mapn) >= 0 Then
                    mapcprt = " "
                    docopyright()
                End If
                ' mapsize runs before the scale is computed, so the scale uses the stretched
                ' display height and not the file's own height.
                mapsize()
                ' Gives pixels per kilometre: one degree of latitude is 60 nautical miles, times
                ' 1.15 for statute miles, times 1.61 for kilometres. For example, 600 pixels over
                ' 1 degree is 600 / 111.09, about 5.4 px/km.
                _kmToDisplayUnits = _bitmapHeight / ((maplat2 - maplat1) * 60 * 1.15 * 1.61)

                ' plotatc must come after the scale line, because circle radii are converted with
                ' _kmToDisplayUnits.
                plotatc()

                afternewmap()

                drawhps()
                drawhome()
                drawalldfb()
                MapPicture.Visible = True
            End If
        End If
        timer1off = 0

    End Sub

    ''' <summary>
    ''' Enlarges the bitmap dimensions so the map fills the display, switching the picture box to
    ''' StretchImage whenever it grows.
    ''' </summary>
    Sub mapsize()

        On Error Resume Next

        ' In landscape, width and height are each raised to the display size on their own, so the
        ' aspect ratio can change.
        If dwidth > dheight Then
            If _bitmapWidth < dwidth Then
                MapPicture.SizeMode = PictureBoxSizeMode.StretchImage
                _bitmapWidth = dwidth
                MapPicture.Width = dwidth
            End If
            If _bitmapHeight < dheight Then
                MapPicture.SizeMode = PictureBoxSizeMode.StretchImage
                _bitmapHeight = dheight
                MapPicture.Height = dheight
            End If
        Else
            If _bitmapHeight < dheight Then
                MapPicture.SizeMode = PictureBoxSizeMode.StretchImage
                _bitmapHeight = dheight
                MapPicture.Height = dheight
                ' In portrait, the width follows the original aspect ratio. For example, a 400x300
                ' original with dheight 600 gives a width of Int(400/300*600) = 800. The next
                ' check then keeps the width at least dwidth.
                _bitmapWidth = Int(_originalBitmapWidth / _originalBitmapHeight * _bitmapHeight)
                MapPicture.Width = _bitmapWidth
            End If
            If _bitmapWidth < dwidth Then
                MapPicture.SizeMode = PictureBoxSizeMode.StretchImage
                _bitmapWidth = dwidth
                MapPicture.Width = dwidth
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws the sensitive areas listed in GPSSNOF.TXT onto mapbit in red, but only when that data
    ''' is flagged present and selfile is "$AN.GTX".
    ''' </summary>
    Sub plotatc()

        On Error Resume Next

        Dim ts, lst, tile, radiustxt As String
        Dim i, tlim, nseg, n As Integer
        Dim tlat, tlon, rval, plat1, xdsp, xdsp1, ydsp1, ydsp As Single
        Dim pr As Graphics
        Dim pen1 As Pen
        Dim flat, flon, xdsp2, ydsp2 As Single
        Dim atcsr As StreamReader
        Dim line As String

        If _hasSensitiveAreaFile > 0 And selfile = "$AN.GTX" Then
            pr = Graphics.FromImage(mapbit)
            pen1 = New Pen(Color.Red, 1)
            atcsr = File.OpenText(_dataPath & "GPSSNOF.TXT")
            displayit("plotting Sensitive Areas ...")
            MapPicture.Image = mapbit
            MapPicture.Refresh()
            drawcar()
            Me.Refresh()
            ' Each record starts with a type letter: E ends the list, C is a circle and P is a
            ' polygon. Other letters are read but not drawn.
            Do While Not atcsr.EndOfStream
                n += 1
                line = atcsr.ReadLine
                lst = Mid(line, 1, 1)
                If lst = "E" Then GoTo eofix
                ' Fields start at character 3, and getstr advances i past each field it reads,
                ' first the anchor tile and then the radius text.
                i = 3
                getstr(line, i, tile)
                getstr(line, i, radiustxt)

                ts = Mid(line, i, Len(line) - i + 1)
                ' A P record's vertex line is read here, before the bounds test, so the vertex
                ' line of an off-map polygon is still consumed and never parsed as a record.
                If lst = "P" Then line = atcsr.ReadLine
                Call g2latlon(tile, tlat, tlon)
                ' Only the record's anchor point is tested against the map bounds. Polygon
                ' vertices are drawn wherever they fall.
                If tlat >= maplat1 Then
                    If tlat <= maplat2 Then
                        If tlon >= maplon1 Then
                            If tlon <= maplon2 Then
                                mapll2xdyd(tlat, tlon, xdsp, ydsp)
                                If lst = "C" Then
                                    rval = CSng(radiustxt)
                                    ' The radius in the file is in kilometres and becomes pixels
                                    ' here. The ellipse is then given its bounding square around
                                    ' the centre.
                                    rval = rval * _kmToDisplayUnits
                                    mapll2xdyd(tlat, tlon, xdsp1, ydsp1)
                                    pr.DrawEllipse(pen1, CInt(xdsp1 - rval), CInt(ydsp1 - rval), CInt(rval * 2), CInt(rval * 2))
                                End If
                                If lst = "P" Then
                                    ' The first three characters give the vertex count. Vertices
                                    ' are 15 characters wide on a 16-character stride starting at
                                    ' position 5, so vertex 2 starts at position 21.
                                    tlim = Mid(line, 1, 3)
                                    i = 5
                                    For nseg = 1 To tlim
                                        tile = Mid(line, i, 15)
                                        i = i + 16
                                        Call g2latlon(tile, tlat, tlon)
                                        mapll2xdyd(tlat, tlon, xdsp1, ydsp1)
                                        If nseg > 1 Then
                                            ' An edge is drawn only when both of its endpoints are
                                            ' below latitude 58.2.
                                            If tlat < 58.2 And plat1 < 58.2 Then
                                                pr.DrawLine(pen1, CInt(xdsp2), CInt(ydsp2), CInt(xdsp1), CInt(ydsp1))
                                            End If
                                        Else
                                            ' flat and flon hold the pixel x and y of the first
                                            ' vertex, not a latitude and longitude, so the closing
                                            ' edge can return to it.
                                            flat = xdsp1
                                            flon = ydsp1
                                        End If
                                        xdsp2 = xdsp1
                                        ydsp2 = ydsp1
                                        plat1 = tlat
                                    Next nseg
                                    ' The closing edge from the last vertex back to the first is
                                    ' drawn without the latitude test.
                                    pr.DrawLine(pen1, CInt(xdsp1), CInt(ydsp1), CInt(flat), CInt(flon))
                                End If
                                ' n counts records read, including off-map ones. Every 300 records
                                ' the picture is refreshed so that drawing progress shows.
                                If (n > 300) Then
                                    n = 0
                                    MapPicture.Image = mapbit
                                    MapPicture.Refresh()
                                End If
                            End If
                        End If
                    End If
                End If
            Loop
eofix:
            atcsr.Close()
            MapPicture.Image = mapbit
            MapPicture.Refresh()
            pr.Dispose() : pen1.Dispose()
        End If

    End Sub

    Sub docopyright()

        On Error Resume Next

        Dim i, j, top, w As Integer
        Dim c, u As String
        Dim mf As SolidBrush
        Dim t As Font
        Dim frstr As StreamReader

        If File.Exists(_dataPath & mapcpr) = True Then

            frstr = File.OpenText(_dataPath & mapcpr)
            u = frstr.ReadToEnd
            frstr.Close()
            w = 0
            ' A leading "*" is removed from the text before it is displayed.
            If Mid(u, 1, 1) = "*" Then
                u = Mid(u, 2, Len(u) - 1)
                w = 1
            End If

            Dim v As String = ""
            ' CR and LF are dropped, so the whole file becomes one run of text. That text is also
            ' kept in mapcprt.
            For i = 1 To Len(u)
                c = Mid(u, i, 1)
                If (Not c = vbCr) And Not c = vbLf Then v = v & c
            Next i
            u = v
            mapcprt = v

            CopyrightBox.Width = dwidth
            CopyrightBox.Height = 50 * _vgaFactor
            _copyrightGraphics.Clear(Color.DimGray)

            CopyrightBox.ForeColor = Color.White
            top = 0
            Dim vd As Object
            j = 0
            t = New Font("Arial", 7, FontStyle.Regular)
            mf = New SolidBrush(Color.White)
            v = ""
            ' Text width is estimated at 5*_vgaFactor pixels per character. A line is cut only at
            ' a space once the estimate passes dwidth - 15*_vgaFactor, so a long run without
            ' spaces is never broken.
            For i = 1 To Len(u)
                c = Mid(u, i, 1)
                v = v & c
                j = j + 5 * _vgaFactor
                If j > dwidth - 15 * _vgaFactor And c = " " Then
                    ' Each line is centred with an estimated half width of 2.1*_vgaFactor per
                    ' character. Lines are spaced 9*_vgaFactor apart.
                    vd = dwidth / 2 - Len(v) * 2.1 * _vgaFactor
                    _copyrightGraphics.DrawString(v, t, mf, vd, top)
                    v = ""
                    j = 0
                    top = top + 9 * _vgaFactor
                End If
            Next i
            ' Whatever is left after the last break is drawn as the final line.
            vd = dwidth / 2 - Len(v) * 2.1 * _vgaFactor
            _copyrightGraphics.DrawString(v, t, mf, vd, top)
            CopyrightBox.Visible = True
            CopyrightBox.Image = cprbit
            CopyrightBox.Refresh()
            ' tcopyright records when the text was shown, in seconds().
            tcopyright = seconds()
        Else
            CopyrightBox.Visible = False
            MapPicture.Image = mapbit
            MapPicture.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Redraws the overlays after a map change and places the destination marker.
    ''' </summary>
    Sub afternewmap()

        On Error Resume Next

        Dim xdsp, ydsp As Single
        Dim bmp As Bitmap

        drawnextnode()
        drawhome()
        drawcar()
        drawcurpos()
        drawfindspot()
        drawnearmenu()
        ' The marker is offset by 8 pixels so that its centre sits on the destination pixel.
        LatLonToPixel(latdest, londest, xdsp, ydsp)
        desti.Top = ydsp - 8
        desti.Left = xdsp - 8
        ' Chase mode uses the chase icon, forces destion on and shows instru. Otherwise the plain
        ' destination icon is loaded.
        If chaseon > 0 Then
            destion = 1
            instru.Visible = True
            bmp = New Bitmap(_dataPath & "CHASE.BMP")
            desti.Image = bmp
        Else
            bmp = New Bitmap(_dataPath & "DESTI.BMP")
            desti.Image = bmp
        End If
        If destion > 0 Then
            desti.Visible = True
        Else
            desti.Visible = False
        End If
        desti.Refresh()
        MapPicture.Refresh()
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Steps through the recorded file playfile, playspeed lines at a time. A negative speed moves
    ''' backwards. Playback stops at either end of the file.
    ''' </summary>
    Sub moniplay()

        On Error Resume Next

        Dim i As Integer
        Dim ns As String
        Dim j As Integer
        Dim bmp, bmp1 As Bitmap

        ' A replay stands in for the GPS fix, without the "receiving" announcement that ends it.
        If playon > 0 And playspeed <> 0 Then _gotGpsData = 1 : _gotGpsDataLast = 1 : _lastGpsTime = seconds()
        If playspeed < 0 And playon > 0 Then
            ' Reaching the start of the file stops playback and restores the record button image.
            If playloc <= 0 Then
                playspeed = 0
                srplay.Close()
                recftxt.BackColor = Color.White
                playon = 0
                bmp = New Bitmap(_dataPath & "BRECORDI.BMP")
                brecordi.Image = bmp
                Return
            End If
            playloc = playloc + playspeed
            srplay.Close()
            srplay = File.OpenText(_dataPath & playfile)
            ' A StreamReader cannot step back, so rewinding reopens the file and reads forward
            ' again to playloc. Lines shorter than 10 characters are skipped
            ' over.
            For i = 1 To playloc
                ns = srplay.ReadLine
                If Len(ns) < 10 Then ns = srplay.ReadLine
            Next i
            takenmea(ns)
        Else
            ' Forward play passes each line read to takenmea and counts it in playloc. At end of
            ' file, playback stops and playspeed is set to 0, which skips the final dispatch
            ' below.
            If playon > 0 Then
                For i = 1 To playspeed
                    If srplay.EndOfStream Then
                        srplay.Close()
                        playspeed = 0
                        recftxt.BackColor = Color.White
                        playon = 0
                        bmp = New Bitmap(_dataPath & "BRECORDI.BMP")
                        brecordi.Image = bmp
                    Else
                        ns = srplay.ReadLine
                        takenmea(ns)
                        playloc = playloc + 1
                    End If
                Next i
                ' monicom2 records chase sentences with a "CHASE" prefix, so "$GP" is found after
                ' position 1. The prefix is stripped and chase mode is switched on.
                j = InStr(ns, "$GP")
                If j > 1 Then
                    ns = Mid(ns, j, Len(ns) - j + 1)
                    chaseon = 1
                    destion = 1
                    bmp1 = New Bitmap(_dataPath & "CHASE.BMP")
                    desti.Image = bmp1
                ElseIf ns <> "" Then
                    chaseon = 0
                End If
                ' The last line read is handed on once more, to takenmea2 when it came from a
                ' chase record and to takenmea otherwise.
                If (playspeed > 0) Then
                    If chaseon = 0 Then
                        takenmea(ns)
                    Else
                        takenmea2(ns)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows t in the trace label with a bold font sized to fit the text's length.
    ''' </summary>
    Sub traceit(ByVal t As String)
        On Error Resume Next
        Dim fx As Single
        Dim f As Font
        trace.Text = " "
        ' For example, a 300-pixel label, _vgaFactor 1 and 30 characters give 4 + 6 = 10 pt. The
        ' result is clamped to 6–12 pt, and an empty string gives an infinite quotient, which the
        ' clamp turns into 12.
        fx = 4 + 0.6 * trace.Width / (_vgaFactor * Len(t))
        If fx > 12 Then fx = 12
        If fx < 6 Then fx = 6
        f = New Font("Arial", fx, FontStyle.Bold)
        trace.Font = f
        trace.Text = t
        trace.Refresh()
    End Sub
    ''' <summary>
    ''' Translates t and shows the result. If translate leaves ts unchanged, "?" is shown.
    ''' </summary>
    Sub traceitran(ByVal t As String)
        On Error Resume Next
        Dim ts As String = "?"
        translate(t, ts)
        traceit(ts)
    End Sub

    ''' <summary>
    ''' Reads comm2: modem replies and chase sentences. Incoming text builds up in the nmea2 field
    ''' across calls, so a sentence split over two reads is joined before it is processed.
    ''' </summary>
    Sub monicom2()

        On Error Resume Next

        Dim nmea22, ch, ph, eph As String
        Dim ns, nsn As String
        Dim chck, cs As String
        Dim nmea3 As Object
        Dim i, t As Integer
        Dim srd As StreamReader
        Dim iphone, iphone2 As Integer
        Dim sw As StreamWriter

        nmea22 = comm2.ReadExisting()
        For i = 1 To Len(nmea22)
            ch = Mid(nmea22, i, 1)
            If ch = "$" Then
                nmea2 = "$"
            ElseIf Asc(ch) > 13 Then
                nmea2 = nmea2 & ch
            End If
            If ch = vbCr Then
                If gotconnect > 0 Then displayit(nmea2)
                ' BUSY and CONNECT replies clear the buffer, so the sentence checks below see
                ' nothing.
                nmea3 = InStr(nmea2, "BUSY")
                If nmea3 > 0 Then
                    dialstat.BackColor = Color.Blue
                    nmea2 = ""
                    displayit(dialname & " is BUSY")
                End If
                nmea3 = InStr(nmea2, "CONNECT")
                If (nmea3 > 0) Then
                    gotconnect = 1
                    dialstat.BackColor = Color.Yellow
                    nmea2 = ""
                    displayit("CONNECT with " & dialname)
                    If File.Exists(_dataPath & "CONNECT.CFG") Then
                        srd = File.OpenText(_dataPath & "CONNECT.CFG")
                        ' CONNECT.CFG starts with an entry count, followed by one entry per line.
                        ' The text before the first comma is matched against dialname.
                        ns = srd.ReadLine
                        iphone = CInt(ns)
                        For iphone2 = 1 To iphone
                            nsn = srd.ReadLine
                            nmea3 = InStr(nsn, ",")
                            ph = Mid(nsn, 1, nmea3 - 1)
                            removedq(ph)
                            If ph = dialname Then
                                ' iphone is reused for the second comma position. The For limit
                                ' was fixed when the loop began, so the entry count is unaffected.
                                iphone = InStr(nmea3 + 1, nsn, ",")
                                ' This takes the text after the second comma minus its last
                                ' character. For example, the line NAME,x,"ATZ" gives "ATZ before
                                ' removedq runs.
                                eph = Mid(nsn, iphone + 1, Len(nsn) - iphone - 1)
                                removedq(eph)
                                displayit("sending " & eph & " to " & dialname)
                                comm2.Write(eph & vbCr)
                            End If
                        Next iphone2
                        srd.Close()
                    End If
                End If
                ' Only RMC and GGA sentences from the GP talker are used.
                nmea3 = InStr(nmea2, "$GPRMC")
                t = InStr(nmea2, "$GPGGA")
                If (nmea3 > 0 Or t > 0) Then
                    If recon > 0 Then
                        ' Only sentences whose checksum matches are recorded. They carry the
                        ' "CHASE" prefix, which moniplay uses to recognise them.
                        checksum(nmea2, chck, cs)
                        If chck = cs Then
                            sw = File.AppendText(_dataPath & recfile)
                            sw.WriteLine("CHASE" & nmea2)
                            sw.Close()
                        End If
                        ' Live chase data is ignored while a recording is playing.
                        If playon = 0 Then
                            takenmea2(nmea2)
                        End If
                    ElseIf playon = 0 Then
                        takenmea2(nmea2)
                    End If
                End If
                nmea2 = ""
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Reads the GPS receiver on comm1. Sentences are built in the nmea field the same way monicom2
    ''' builds nmea2.
    ''' </summary>
    Sub monicom1()

        On Error Resume Next

        Dim nmea22, ch, ts As String
        Dim ns, nsn As String
        Dim i As Integer
        Dim srd As StreamReader
        Dim iphone, iphone2 As Integer
        Dim nmea3 As Object
        Dim sw As StreamWriter
        Dim ph, eph, chck, cs As String

        Dim sw2 As StreamWriter

        nmea22 = comm1.ReadExisting()
        For i = 1 To Len(nmea22)
            ch = Mid(nmea22, i, 1)
            If ch = "$" Then
                nmea = "$"
            ElseIf Asc(ch) > 13 Then
                nmea = nmea & ch
            End If

            If ch = vbCr Then
                ' In dmode 4, each sentence is shown, cut to its first 40 characters.
                If dmode = 4 Then
                    If Len(nmea) < 41 Then
                        displayit(nmea)
                    Else
                        displayit(Mid(nmea, 1, 40))
                    End If
                End If

                If gotconnect > 0 Then displayit(nmea)

                nmea3 = InStr(nmea, "BUSY")
                If nmea3 > 0 Then
                    dialstat.BackColor = Color.Blue
                    nmea = ""
                    displayit(dialname & " is BUSY")
                End If

                nmea3 = InStr(nmea, "CONNECT")
                If (nmea3 > 0) Then
                    gotconnect = 1
                    dialstat.BackColor = Color.Yellow
                    nmea = ""
                    displayit("CONNECT with " & dialname)
                    If File.Exists(_dataPath & "CONNECT.CFG") Then
                        srd = File.OpenText(_dataPath & "CONNECT.CFG")
                        ns = srd.ReadLine
                        iphone = CInt(ns)
                        For iphone2 = 1 To iphone
                            nsn = srd.ReadLine
                            nmea3 = InStr(nsn, ",")
                            ph = Mid(nsn, 1, nmea3 - 1)
                            removedq(ph)
                            If ph = dialname Then
                                iphone = InStr(nmea3 + 1, nsn, ",")
                                eph = Mid(nsn, iphone + 1, Len(nsn) - iphone - 1)
                                removedq(eph)
                                displayit("sending " & eph & " to " & dialname)
                                comm1.Write(eph & vbCr)
                            End If
                        Next iphone2
                        srd.Close()
                    End If
                End If

                ' Characters 4–6 give the sentence type whatever the two-letter talker ID is, so
                ' any talker's RMC or GGA is accepted.
                ts = Mid(nmea, 4, 3)
                If ts = "RMC" Or ts = "GGA" Then
                    ' The fix flag and time are updated even during playback, although only live
                    ' data is passed to takenmea when nothing is playing.
                    _gotGpsData = 1
                    _lastGpsTime = seconds()
                    If playon = 0 Then takenmea(nmea)
                    If recon > 0 Then
                        ' _gpsLogFilter must be empty or found inside the three-letter type for
                        ' the sentence to be recorded.
                        If Len(_gpsLogFilter) = 0 Or InStr(ts, _gpsLogFilter) > 0 Then
                            checksum(nmea, chck, cs)
                            If chck = cs Then
                                sw = File.AppendText(_dataPath & recfile)
                                sw.WriteLine(nmea)
                                sw.Close()
                            End If
                        End If
                    End If
                Else
                    ' Other sentence types are recorded only in dmode 4, and without a checksum
                    ' check.
                    If dmode = 4 Then
                        If recon > 0 Then
                            If Len(_gpsLogFilter) = 0 Or InStr(ts, _gpsLogFilter) > 0 Then
                                sw2 = File.AppendText(_dataPath & recfile)
                                sw2.WriteLine(nmea)
                                sw2.Close()
                            End If
                        End If
                    End If
                End If
                nmea = ""
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Polls comm1 first and then comm2.
    ''' </summary>
    Sub monigps()

        On Error Resume Next

        monicom1()
        monicom2()

    End Sub

    ''' <summary>
    ''' Returns the seconds elapsed since t, allowing for midnight. For example, t = 86390 and a
    ''' clock reading of 10 give -86380 + 86400 = 20.
    ''' </summary>
    Function tafter(ByVal t As Single) As Single

        On Error Resume Next

        tafter = seconds() - t
        If tafter < 0 Then tafter = tafter + 86400

    End Function

End Class
