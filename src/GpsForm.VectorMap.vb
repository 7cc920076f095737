' Draws the vector road map into the mapbit bitmap and shows it in MapPicture. domap works out the
' view bounds around the current position and decides whether its cached segments still cover
' them. When they don't, it reloads segments from per-degree tile files into Static arrays. It
' then draws the cached segments layer by layer, in the order of six-character entries in the
' style string. The same entries drive street-name labels, read by byte offset from separate name
' files, and finally drawlandmarks plots each degree cell's landmark records onto the same bitmap.
' The cache centre, span and per-layer counts persist between calls, so a call that doesn't reload
' draws from an earlier load.
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs top to bottom in a fixed order: recompute bounds, reload if needed, clear the bitmap,
    ''' draw roads and names per style entry, draw landmarks, then publish the image. Errors are
    ''' ignored line by line, except during loading, where they jump to data0.
    ''' </summary>
    Sub domap()
        Dim s1 As String, t As Single, iltry As String, latadd As Single, labelcolour As Integer, par1 As Integer, trd As Integer, par2 As Single
        Dim lomax As Single, lamax As Single, tiack As Single, latt As Single, lont As Single
        Dim ila1 As Integer, ila2 As Integer, iLo As Integer, bil As Integer, i As Integer, ilat As Integer, ilon As Integer
        Dim pil As String, seas As String, senum As String, gr As Graphics, trh As Integer
        Dim halfw As Single, cosbearing As Single, aspect As Single, gotvec As Integer, mapinc As Integer
        Dim latlmin As Single, latlmax As Single, linlmin As Single, linlmax As Single
        Dim latr1 As Single, latr2 As Single, linr1 As Single, linr2 As Single
        Dim pd As Integer, iLas As Integer, iLos As Integer, xfind As Single, yfind As Single
        Dim tilep As String, texam As String, lo As Single, la As Single
        Dim inf As System.IO.FileInfo, chkvec As System.IO.FileStream, vecdat As System.IO.BinaryReader
        Dim ivx1 As Short, ivy1 As Short, ivx2 As Short, ivy2 As Short, ivxr As Short, ivyr As Short, slen As Integer, nxtlen As Integer
        Dim savx2 As Single, savy2 As Single, vx1 As Single, vy1 As Single, vx2 As Single, vy2 As Single
        Dim PenSz As Integer, RoadColor As Color, RoadStyle As Integer, ntrib As Integer, OnScreenSegmentCount As Integer, s2 As Integer
        Dim PixelsPerDegLon As Single, PixelsPerDegLat As Single, SegMidLat As Single, SegStartX As Single, SegEndX As Single, SegStartY As Single, SegEndY As Single
        Dim diflat As Single, diflaom As Single, ordadd As Long, sbnum As Integer, liv As Integer
        Dim SegStartLat As Single, SegEndLat As Single, SegStartLon As Single, SegEndLon As Single, SegMidLon As Single
        Dim dnormx As Single, dnormy As Single, bvec As Single, lom As Single, lov As Single, rx As Single, ra As Single
        Dim namesfile As String, inf2 As System.IO.FileInfo, sr As System.IO.StreamReader, tx As String, jm As Integer
        Dim cntr As Integer, lastenda As Single, dipban As String

        On Error Resume Next
        ' Leaves before the busy indicator or trace panel is touched, so nothing on screen changes
        ' for a map with tiles switched off.
        If tileon(mapn) = 0 Then Exit Sub         'no need to draw!
        Static _segmentCount As Long, _segmentCountAfterH As Long, _segmentCountAfterR As Long
        Static _cacheCenterLat As Single, _cacheCenterLon As Single, _cacheLatSpan As Single
        Static _compressedReadMode As Integer, _labelCount As Integer

        ' In map mode the trace panel is moved to the top-left at full display width and shown, so
        ' load and draw progress messages are visible.
        If dmode<>0 Then 'map
            par2=trace.TOP
            trace.top=0
            trace.left=0
            trace.BackColor = Color.LightGray
            trace.width=dwidth
            trace.Visible = True
            trace.refresh
        End If

        ' Start time for the elapsed-seconds message at the end.
        t = seconds()

        dobusy(Color.Cyan, "m")
        mapcprt = "NONE"
        removemapcpr()
        ' The panned bitmap is placed at negative offsets, so the part starting at (xpan, ypan)
        ' shows in the form.
        autopanll(latpos, lonpos)
        xpanlast = xpan
        ypanlast = ypan
        MapPicture.Left = -xpanlast
        MapPicture.Top = -ypanlast
        MapPicture.Refresh()
        ' Entries use indices 1 to 32766, and index 0 is unused. Each entry holds a layer code
        ' from -2 to 2, start and end latitude/longitude, and the raw length word from the tile
        ' file.
        Static _segmentLayers(32766) As Integer, _segmentLat1(32766) As Single, _segmentLon1(32766) As Single, _segmentLat2(32766) As Single, _segmentLon2(32766) As Single, _segmentLengthWords(32766) As Integer
        Static _labelList(1000) As String
        trd = par1

        thismapstyle = mapwaw(mapn)
        ' A style containing ".WAW" leaves s1 empty, so no layer letter matches, nothing is loaded
        ' and the draw loop runs zero times.
        If InStr(thismapstyle, ".WAW") = 0 Then
            s1 = thismapstyle
        End If

        'Do the map MNI
        iltry = ""
        ' Span of the previous view, taken before maplat1/maplat2 are recomputed below.
        latadd = maplat2 - maplat1

        ' A failure while reading tiles skips the rest of loading and draws whatever segments are
        ' already stored.
        On Error GoTo data0

        latt = latpos
        lont = lonpos
        AdjustForHawaii(latt, lont)
        ' Below 60° the cached box is 0.15° of latitude by 0.3° of longitude, with a 0.1° read
        ' margin. Further north both sizes double and the margin is 0.3°. At latitude 40 the box
        ' spans latt±0.075 and lont±0.15.
        If latt < 60 Then
            lomax = 0.15 : lamax = 0.3 : tiack = 0.1
        Else
            lomax = 0.3 : lamax = 0.6 : tiack = 0.3
        End If

        ila1 = Int(maplat1)
        ila2 = Int(maplat2)
        bil = 0
        ' Reloads if the view span shrank below the span at the last load, or if the view's edges
        ' stick out of the cached box. On the first call the cache centre is 0,0, so a view away
        ' from there forces a load.
        If latadd < _cacheLatSpan Then bil = 1
        If _cacheCenterLat + lomax / 2 < maplat2 Then bil = 1
        If _cacheCenterLat - lomax / 2 > maplat1 Then bil = 1
        If _cacheCenterLon + lamax / 2 < maplon2 Then bil = 1
        If _cacheCenterLon - lamax / 2 > maplon1 Then bil = 1

        ' pd marks the current position as lying within 20 pixels of a bitmap edge. In that case
        ' the pan is recentred and a reload is forced.
        pd = 0
        mapll2xdyd(latpos, lonpos, xfind, yfind)
        If xfind < 20 Or xfind > _bitmapWidth - 20 Then pd = 1
        If yfind < 20 Or yfind > _bitmapHeight - 20 Then pd = 1

        If pd > 0 Then
            bil = 1
            ' Centres the mapdw×mapdh display window inside the bitmap.
            xpan = (_bitmapWidth - mapdw) / 2
            ypan = (_bitmapHeight - mapdh) / 2
        End If

        ' The longitude half-width is mapwidth/2 and the latitude half-height is that times
        ' cos(latitude). With mapwidth 0.2 at latitude 60 (cos 0.5), the bounds are lon±0.1 and
        ' lat±0.05.
        halfw = mapwidth(mapn) / 2
        cosbearing = Math.Cos(latpos * 3.14159 / 180)
        aspect = MapPicture.Width / MapPicture.Height
        maplon1 = lonpos - halfw
        maplon2 = lonpos + halfw
        maplat1 = latpos - halfw * cosbearing
        maplat2 = latpos + halfw * cosbearing

        If bil > 0 Then
            gotvec = 0
            traceitran("reading mapping ...")
            ' Records the span and the adjusted position, which the next call's coverage tests
            ' compare against.
            _cacheLatSpan = latadd : _cacheCenterLat = latt : _cacheCenterLon = lont
            latlmin = _cacheCenterLat - lomax / 2 : latlmax = _cacheCenterLat + lomax / 2 : linlmin = _cacheCenterLon - lamax / 2 : linlmax = _cacheCenterLon + lamax / 2
            _segmentCount = 0
            ' The layers are loaded in a fixed order: -2 reads T.VEC, -1 W.VEC, 0 H.VEC, 1 R.VEC,
            ' and 2 reads the ten sub-files S.VE0 to S.VE9. That order lets the name pass use a
            ' prefix count per layer.
            For mapinc = -2 To 2
                ' When the view stays within one whole degree of latitude, only the S sub-files
                ' for the tenths it covers are read. With ila1 = ila2 = 40, maplat1 40.23 and
                ' maplat2 40.71, iLas = 2 and iLos = 7, so S.VE2 to S.VE7 are read.
                If ila1 = ila2 Then
                    iLas = Int((maplat1 - ila1) * 10)
                    iLos = Int((maplat2 - ila2) * 10)
                    If iLas < 0 Then iLas = 0
                    If iLos > 9 Then iLos = 9
                Else
                    iLas = 0
                    iLos = 9
                End If
                ' The non-S layers have one file per cell, so the inner loop runs once with i = 0.
                If mapinc < 2 Then iLas = 0 : iLos = 0
                ' The read box is the view widened by tiack on every side. ilon loops over whole
                ' degrees of latitude and iLo over longitude.
                latr1 = maplat1 - tiack : latr2 = maplat2 + tiack : linr1 = maplon1 - tiack : linr2 = maplon2 + tiack
                For ilon = Fix(latr1) To Fix(latr2)
                    For iLo = Fix(linr1) To Fix(linr2)
                        LatLonToFileName(ilon, iLo, pil)
                        senum = Mid(pil, 3, 1) : seas = Mid(pil, 7, 1)
                        For i = iLas To iLos
                            If mapinc < 2 Then
                                If mapinc = 0 Then
                                    tilep = pil & "H.VEC"
                                ElseIf mapinc = -1 Then
                                    tilep = pil & "W.VEC"
                                Else
                                    tilep = pil & "R.VEC"
                                    If mapinc = -2 Then tilep = pil & "T.VEC" Else tilep = pil & "R.VEC"
                                End If
                            Else
                                tilep = pil & "S.VE" & Format(i, "0")
                            End If
                            ' Character 8 of the tile name is looked up in the style string, so a
                            ' layer whose letter is absent from s1 is never read.
                            texam = Mid(tilep, 8, 1)
                            If InStr(s1, texam) > 0 Then
                                If System.IO.File.Exists(_dataPath & tilep) Then

                                    gotvec = 1
                                    traceit("reading " & tilep & " ...")

                                    ' The cell origin comes from the digits of the name:
                                    ' characters 1-2 and 4-6. Character 3 equal to S negates the
                                    ' first number, and character 7 equal to W negates the second.
                                    ' Point offsets are stored in ten-thousandths of a degree, so
                                    ' 2345 adds 0.2345.
                                    lo = Val(Mid(tilep, 1, 2)) : la = Val(Mid(tilep, 4, 3))
                                    If senum = "S" Then lo = -lo
                                    If seas = "W" Then la = -la
                                    inf = New System.IO.FileInfo(_dataPath & tilep)
                                    chkvec = inf.OpenRead
                                    vecdat = New System.IO.BinaryReader(chkvec) : _compressedReadMode = 0

                                    ' A plain record is four Int16 (x1, y1, x2, y2) plus an Int32
                                    ' length word. A negative length word switches to compressed
                                    ' mode, where each record is two Int16. A non-negative x is a
                                    ' new end point chained from the previous end; both zero makes
                                    ' start equal end. A negative x starts a full record, with -x
                                    ' as x1, followed by x2, y2 and a new length word.
                                    While chkvec.Position < chkvec.Length
                                        If _compressedReadMode = 0 Then
                                            ivx1 = vecdat.ReadInt16
                                            ivy1 = vecdat.ReadInt16
                                            ivx2 = vecdat.ReadInt16
                                            ivy2 = vecdat.ReadInt16
                                            slen = vecdat.ReadInt32
                                            If slen < 0 Then
                                                ' nxtlen keeps the negative word, so chained points
                                                ' inherit it, and savx2/savy2 keep the end to chain
                                                ' from. Masking clears the sign bit: -2147483008
                                                ' (80000280 hex) becomes 640.
                                                nxtlen = slen : savx2 = ivx2 : savy2 = ivy2
                                                slen = slen And &H7FFFFFFF : _compressedReadMode = 1
                                            End If
                                        Else
                                            ivxr = vecdat.ReadInt16
                                            ivyr = vecdat.ReadInt16
                                            If ivxr >= 0 Then
                                                ivx2 = ivxr
                                                ivy2 = ivyr 'record same as first dont write again
                                                If ivxr = 0 And ivyr = 0 Then
                                                    ivx1 = ivx2 : ivy1 = ivy2
                                                Else
                                                    ivx1 = savx2 : ivy1 = savy2
                                                End If
                                            Else
                                                ivxr = -ivxr : ivx1 = ivxr : ivy1 = ivyr
                                                ivx2 = vecdat.ReadInt16
                                                ivy2 = vecdat.ReadInt16
                                                nxtlen = vecdat.ReadInt32
                                            End If
                                            savx2 = ivx2 : savy2 = ivy2
                                            slen = nxtlen
                                            ' A non-negative length word ends the chain and
                                            ' returns to plain records. A negative one keeps
                                            ' compressed mode and is masked the same way.
                                            If slen >= 0 Then _compressedReadMode = 0 Else slen = slen And &H7FFFFFFF
                                        End If
                                        ' Here vx holds latitude and vy longitude. Only the start
                                        ' point is tested against the read box, so an end point
                                        ' may lie outside it.
                                        vx1 = lo + ivx1 / 10000
                                        vy1 = la + ivy1 / 10000
                                        If vx1 >= latr1 Then
                                            If vx1 <= latr2 Then
                                                If vy1 >= linr1 Then
                                                    If vy1 <= linr2 Then
                                                        ' Once 32766 segments are stored, further segments
                                                        ' are read but dropped.
                                                        If _segmentCount < 32766 Then
                                                            _segmentCount = _segmentCount + 1
                                                            vx2 = lo + ivx2 / 10000 : vy2 = la + ivy2 / 10000
                                                            _segmentLayers(_segmentCount) = mapinc
                                                            AdjustForHawaii(vx1, vy1)
                                                            AdjustForHawaii(vx2, vy2)
                                                            _segmentLat1(_segmentCount) = vx1
                                                            _segmentLon1(_segmentCount) = vy1
                                                            _segmentLat2(_segmentCount) = vx2
                                                            _segmentLon2(_segmentCount) = vy2
                                                            ' The low 24 bits of this word are later used as the
                                                            ' byte offset of the segment's name in the names
                                                            ' file.
                                                            _segmentLengthWords(_segmentCount) = slen
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End While
                                    vecdat.Close()
                                Else
                                    traceitran(desname(mapn) & ": cannot find " & tilep)
                                End If
                            End If
                        Next
                    Next iLo
                Next ilon
                ' Because layers load in order, entries 1 to _segmentCountAfterH hold layers -2 to
                ' 0, and entries up to _segmentCountAfterR also hold layer 1. The name pass scans
                ' only these prefixes.
                If mapinc = 0 Then _segmentCountAfterH = _segmentCount
                If mapinc = 1 Then _segmentCountAfterR = _segmentCount
            Next
            ' With no tile file present for any layer, the noroads flag is set and the call
            ' returns before the bitmap is cleared. The cache centre, however, has already moved.
            If gotvec = 0 Then noroads = 1 : timer1off = 0 : showorhide() : Exit Sub
        End If
data0:
        ' Clears the pending error state before switching back to skipping errors for the drawing
        ' phase.
        On Error GoTo -1
        On Error Resume Next
        ' The bitmap is cleared once, before any layer, so later layers paint over earlier ones in
        ' style-string order.
        gr = Graphics.FromImage(mapbit) : gr.Clear(Color.LightGray)
        dobusy(Color.Cyan, "U")
        dousanames()
        dobusy(Color.Cyan, "M")
        If pd > 0 Then
            xpanlast = xpan
            ypanlast = ypan
            MapPicture.Left = -xpanlast
            MapPicture.Top = -ypanlast
            MapPicture.Refresh()
        End If

        traceitran("drawing vector map ...")

        _labelCount = 0 : OnScreenSegmentCount = 0
        ' s1 is read as six-character entries. Character 1 is the layer letter, 2-3 the pen size
        ' and 4-5 a colour index. Character 6 is "_", "-" or "." for a road style, or "$" for a
        ' names entry. For example, "R0204_" draws layer 1 with a 2-pixel pen in colour vcolor(4).
        ' Entries starting with V go to vvecnames instead.
        For trh = 1 To Len(s1) Step 6
            texam = Mid(s1, trh, 1)
            traceit("drawing lines " & Mid(s1, trh, 6) & "  ...")
            If texam = "V" Then
                vvecnames(Mid(s1, trh, 6))
            Else
                ' An unknown letter gives -3, which matches no stored segment, so the entry draws
                ' nothing.
                mapinc = -3
                If texam = "T" Then mapinc = -2
                If texam = "W" Then mapinc = -1
                If texam = "H" Then mapinc = 0
                If texam = "R" Then mapinc = 1
                If texam = "S" Then mapinc = 2

                If Not (Mid(s1, trh + 5, 1) = "$") Then 'draw roads
                    Dim rsz As Integer
                    PenSz = CInt(Mid(s1, trh + 1, 2))
                    rsz = CInt(Mid(s1, trh + 3, 2))
                    RoadColor = vcolor(rsz) : Dim rp As New Pen(RoadColor, PenSz)
                    ' Each segment end gets a small circle drawn with a half-width pen, which
                    ' fills the joints between segments. With PenSz 4 the line is 4 px wide and
                    ' the circles are 2 px across.
                    Dim rdpsz As Single = PenSz / 4 : Dim rb As New Pen(RoadColor, PenSz / 2)
                    If Mid(s1, trh + 5, 1) = "_" Then RoadStyle = 0
                    If Mid(s1, trh + 5, 1) = "-" Then RoadStyle = 2
                    If Mid(s1, trh + 5, 1) = "." Then RoadStyle = 3

                    ntrib = 0
                    ' Screen Y grows downward, so latitude is flipped below. For example, a 0.2°
                    ' wide view in 400 px gives 2000 px per degree.
                    PixelsPerDegLon = MapPicture.Width / (maplon2 - maplon1)
                    PixelsPerDegLat = MapPicture.Height / (maplat2 - maplat1)
                    For s2 = 1 To _segmentCount
                        If (_segmentLayers(s2) = mapinc) Then
                            ' _labelCount counts stored names and is reset only once per call.
                            ' After 1000 names, later entries draw nothing.
                            If _labelCount >= 1000 Then Exit For
                            SegStartX = (_segmentLon1(s2) - maplon1) * PixelsPerDegLon : SegEndX = (_segmentLon2(s2) - maplon1) * PixelsPerDegLon
                            ' Coarse culling rejects a segment only when both ends lie beyond the
                            ' same edge. Segments crossing the view, or lying diagonally past a
                            ' corner, are still drawn and clipped by GDI+.
                            If (SegStartX >= 0 Or SegEndX >= 0) Then
                                If (SegStartX <= MapPicture.Width Or SegEndX <= MapPicture.Width) Then
                                    SegStartY = MapPicture.Height - (_segmentLat1(s2) - maplat1) * PixelsPerDegLat : SegEndY = MapPicture.Height - (_segmentLat2(s2) - maplat1) * PixelsPerDegLat
                                    If (SegStartY >= 0 Or SegEndY >= 0) Then
                                        If (SegStartY <= MapPicture.Height Or SegEndY <= MapPicture.Height) Then
                                            gr.DrawLine(rp, CInt(SegStartX), CInt(SegStartY), CInt(SegEndX), CInt(SegEndY))

                                            gr.DrawEllipse(rb, CInt(SegStartX - rdpsz), CInt(SegStartY - rdpsz), CInt(rdpsz * 2), CInt(rdpsz * 2))
                                            gr.DrawEllipse(rb, CInt(SegEndX - rdpsz), CInt(SegEndY - rdpsz), CInt(rdpsz * 2), CInt(rdpsz * 2))

                                            ' Counts layers R and S (mapinc > 0) whose start point
                                            ' falls inside the dwidth×dheight display.
                                            If SegStartX > 0 And SegStartX < dwidth Then
                                                If SegStartY > 0 And SegStartY < dheight Then
                                                    If mapinc > 0 Then OnScreenSegmentCount = OnScreenSegmentCount + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next s2
                Else 'draw placenames
                    Dim rsz As Single
                    rsz = Val(Mid$(s1, trh + 1, 2))
                    labelcolour = CInt(Val(Mid(s1, trh + 3, 2)))
                    ' The span used here is the pre-recompute latadd.
                    diflat = latadd * 50 / dheight
                    diflaom = (maplon2 - maplon1) * 50 / dwidth

                    ' Limits the scan to the entries loaded through this layer: the H count for H
                    ' (and for T and W), the R count for R, and all entries for S.
                    ordadd = _segmentCountAfterH
                    If mapinc = 1 Then ordadd = _segmentCountAfterR
                    If mapinc = 2 Then ordadd = _segmentCount
                    For sbnum = 1 To ordadd
                        If (_segmentLayers(sbnum) = mapinc) Then
                            If _labelCount >= 1000 Then Exit For
                            SegStartLat = _segmentLat1(sbnum) : SegStartLon = _segmentLon1(sbnum) : SegEndLat = _segmentLat2(sbnum) : SegEndLon = _segmentLon2(sbnum)
                            ' A 1-based byte offset into the names file, hence the Seek to liv-1.
                            liv = _segmentLengthWords(sbnum) And 16777215
                            dnormx = SegEndLat - SegStartLat
                            dnormy = SegEndLon - SegStartLon
                            SegMidLat = (SegStartLat + SegEndLat) / 2
                            SegMidLon = (SegStartLon + SegEndLon) / 2
                            ' A label is placed only when the segment's midpoint is inside the
                            ' current view.
                            If SegMidLat >= maplat1 Then
                                If SegMidLat <= maplat2 Then
                                    If SegMidLon >= maplon1 Then
                                        If SegMidLon <= maplon2 Then
                                            ' The label angle uses the latitude change scaled by
                                            ' cos(latitude) over the longitude change. Atan gives
                                            ' -90 to 90, and negatives are shifted by 360. With
                                            ' dnormx 0.001, dnormy 0.002 and cos 0.5, atan(0.25)
                                            ' gives about 14.0°. Near-vertical segments skip the
                                            ' division and get 90.
                                            If Math.Abs(dnormy) > 0.00001 Then
                                                bvec = Math.Atan(cosbearing * dnormx / dnormy) * 180 / 3.14159
                                                If bvec < 0 Then bvec = bvec + 360.0#
                                            Else
                                                bvec = 90.0#
                                            End If
                                            lom = (MapPicture.Width * (SegMidLon - maplon1)) / (maplon2 - maplon1)
                                            lov = MapPicture.Height - (MapPicture.Height * (SegMidLat - maplat1)) / (maplat2 - maplat1)
                                            ' The names file is chosen by the degree cell of the
                                            ' segment midpoint, not by the tile the segment came
                                            ' from.
                                            LatLonToFileName(SegMidLat, SegMidLon, namesfile)
                                            namesfile = namesfile & "$.VEC"
                                            inf2 = New System.IO.FileInfo(_dataPath & namesfile)
                                            Dim chkvec2 As System.IO.FileStream = inf2.OpenRead
                                            traceit("drawing names " & namesfile & " ...")
                                            chkvec2.Seek(liv - 1, System.IO.SeekOrigin.Begin)
                                            sr = New System.IO.StreamReader(chkvec2)
                                            ' Reads one line from the offset. Closing the reader
                                            ' also closes the file stream.
                                            tx = sr.ReadLine : sr.Close()
                                            ' A name already labelled in this call is skipped, so
                                            ' each name is drawn once, at its first qualifying
                                            ' segment.
                                            For jm = 1 To _labelCount
                                                If _labelList(jm) = tx Then GoTo nje
                                            Next
                                            If _labelCount < 1000 Then _labelCount = _labelCount + 1 : _labelList(_labelCount) = tx
                                            ' On layer H, "State Highway " and "I " prefixes are
                                            ' removed. Names under 6 characters are drawn level
                                            ' and shifted right by half an estimated width. With
                                            ' rsz 10 and "95": rx = 5, Int(1 + 25/7) = 4, ra = 8,
                                            ' so the shift is 4. Longer H names are drawn only
                                            ' when the view spans under 0.5°.
                                            If mapinc = 0 Then
                                                If Mid(tx, 1, 14) = "State Highway " Then tx = Mid(tx, 15, Len(tx) - 14)
                                                If Mid(tx, 1, 2) = "I " Then tx = Mid(tx, 3, Len(tx) - 2)
                                                If Len(tx) < 6 Then
                                                    If latadd > 1 Then rsz = 8
                                                    rx = Int(rsz) / 2 : ra = Int(1 + (5 * rx / 7)) * Len(tx)
                                                    textrot(lom + ra / 2, lov, 0, rsz, labelcolour, tx)
                                                ElseIf latadd < 0.5 Then
                                                    textrot(lom, lov, bvec, rsz, labelcolour, tx)
                                                End If
                                            Else
                                                textrot(lom, lov, bvec, rsz, labelcolour, tx)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
nje:
                    Next sbnum
                End If

                ' After layer S, the bitmap is pushed to the screen and the car is redrawn, so
                ' roads appear before names and landmarks finish.
                If texam = "S" Then
                    MapPicture.Image = mapbit
                    MapPicture.Refresh()
                    drawcar() 'this required because of repaint -- more flicker
                    Me.refresh()
                End If
            End If
        Next trh

        ' labelcolour comes from the last name entry in s1, and stays 0 if there is none.
        If Not (labelcolour = 0) And Not (labelcolour = 8) Then afternewmap()
        cntr = OnScreenSegmentCount

        Dim datatxt As String
        ' Landmarks are drawn for every whole-degree cell of the widened view. Only the first
        ' style entry is passed on, so its size and colour digits govern every landmark.
        latr1 = maplat1 - tiack : latr2 = maplat2 + tiack : linr1 = maplon1 - tiack : linr2 = maplon2 + tiack
        datatxt = Mid$(s1, 1, 6)
        For ilat = Fix(latr1) To Fix(latr2)
            For iLo = Fix(linr1) To Fix(linr2)
                drawlandmarks(ilat, iLo, datatxt)
            Next iLo
        Next ilat

        dipban = " (c) Map Author www.mapmaker.example "
        showorhide()
        MapPicture.Image = mapbit : MapPicture.Refresh() 'to get it onscreen afternewmap alters map directly
        dobusy(Color.LightGray, " ")


        ' Elapsed time since the start of domap, for the trace.
        lastenda = seconds()
        traceit("map took " & lastenda - t & " secs to draw.")
        ' Cleared on both exit paths, the normal one and the no-data one.
        timer1off = 0

    End Sub

    ''' <summary>
    ''' Plots one degree cell's landmark file onto mapbit. It takes colour and size from a
    ''' six-character style entry and converts each record's millionth-degree coordinates to bitmap
    ''' pixels within the current view bounds.
    ''' </summary>
    Sub drawlandmarks(ByVal ilat As Integer, ByVal ilon As Integer, ByVal style As String)
        Dim roadsz As Integer, LandmarkColor As Color, lceny As String, seas As String, cbnv As String, spc As Single, lc As Single
        Dim lat As String, lon As String, linfile As System.IO.StreamReader, datarec As String, textline As String
        Dim larx As Single, lary As Single, nlh As Integer, nlw As Integer

        On Error Resume Next
        ' Characters 4-5 select the colour. Only 0 and 8 to 15 are mapped, so any other value
        ' leaves LandmarkColor at its default empty colour.
        roadsz = CInt(Val(Mid(style, 4, 2)))
        If roadsz = 0 Then LandmarkColor = Color.Black
        If roadsz = 8 Then LandmarkColor = Color.LightGray
        If roadsz = 9 Then LandmarkColor = Color.Blue
        If roadsz = 10 Then LandmarkColor = Color.Green
        If roadsz = 11 Then LandmarkColor = Color.Cyan
        If roadsz = 12 Then LandmarkColor = Color.Red
        If roadsz = 13 Then LandmarkColor = Color.Magenta
        If roadsz = 14 Then LandmarkColor = Color.Yellow
        If roadsz = 15 Then LandmarkColor = Color.White

        ' The symbol size is the entry's characters 2-3, but never below 12, so "x14..." gives 14
        ' and "x08..." gives 12.
        nlh = CInt(Val(Mid(style, 2, 2)))
        nlw = 12 : If nlh > 12 Then nlw = nlh

        LatLonToFileName(ilat, ilon, lceny) : lceny = lceny & "L.VEC"
        ' Seeded with a long record so the length test passes on entry. The loop stops at end of
        ' file, or after processing a record of 20 characters or fewer.
        datarec = "-74253255+40366859GPSSCAT 14LD51Marlboro Airport"

        If System.IO.File.Exists(_dataPath & lceny) Then
            traceit("landmarks in " & lceny & " ...")
            linfile = System.IO.File.OpenText(_dataPath & lceny)
            While Not linfile.EndOfStream And Len(datarec) > 20
                datarec = linfile.ReadLine()
                ' Records are fixed-width: columns 1-10 hold longitude and 11-19 latitude, both in
                ' millionths of a degree (12345678 becomes 12.345678). Columns 31-33 hold the
                ' landmark code and 34-64 the text.
                lon = Val(Mid(datarec, 1, 10)) : getval(lon, lc)
                lc = lc / 1000000
                ' Only landmarks strictly inside the view bounds are drawn.
                If lc > maplon1 Then
                    If lc < maplon2 Then
                        lat = Val(Mid(datarec, 11, 9)) : getval(lat, spc)
                        spc = spc / 1000000
                        If spc > maplat1 Then
                            If spc < maplat2 Then
                                seas = Mid$(datarec, 31, 3) : cbnv = seas
                                textline = Trim(Mid$(datarec, 34, 31))
                                ' Pixel positions are scaled to the bitmap dimensions, with
                                ' latitude flipped so north is up.
                                larx = _bitmapWidth * (lc - maplon1) / (maplon2 - maplon1)
                                lary = _bitmapHeight - _bitmapHeight * (spc - maplat1) / (maplat2 - maplat1)
                                DrawLandmark(larx, lary, cbnv, nlw, LandmarkColor, textline)
                            End If
                        End If
                    End If
                End If
            End While
        End If
        ' When Lmtest is set, a fixed column of landmark codes is drawn, alternating between x 390
        ' and 350 every 20 px down from y 150.
        If Lmtest > 0 Then
            DrawLandmark(390, 150, "D52", nlw, LandmarkColor, " ")
            DrawLandmark(350, 170, "D53", nlw, LandmarkColor, " ")
            DrawLandmark(390, 190, "D81", nlw, LandmarkColor, " ")
            DrawLandmark(350, 210, "D43", nlw, LandmarkColor, " ")
            DrawLandmark(390, 230, "D82", nlw, LandmarkColor, " ")
            DrawLandmark(350, 250, "D85", nlw, LandmarkColor, " ")
            DrawLandmark(390, 270, "D70", nlw, LandmarkColor, " ")
            DrawLandmark(350, 290, "D31", nlw, LandmarkColor, " ")
            DrawLandmark(390, 310, "D44", nlw, LandmarkColor, " ")
            DrawLandmark(350, 330, "D51", nlw, LandmarkColor, " ")
            DrawLandmark(390, 350, "xxx", nlw, LandmarkColor, " ")
        End If
        ' The bitmap is republished once per cell, so domap's loop refreshes the screen after each
        ' cell's landmarks.
        MapPicture.Image = mapbit
        MapPicture.Refresh()
    End Sub


End Class
