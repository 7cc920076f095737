' Watches the live or simulated position to give spoken and on-screen guidance. It announces the
' current road and nearby points from grid-keyed .GEO files, and shows route signs from .RGI
' files. It also draws the route through the node list, keeps the instrument panel clear of the
' car and destination markers, warns when the destination is near, and loads speed-warning points.
' Everything is shared through form fields: xmode picks GPS or simulated values, readrgifile must
' set rgifile before loadrgi reads it, readnodes fills latnode and lonnode for monirgi and
' drawnextnode, and the .RGD file fills nextnode for drawnextnode.
Option Strict Off
Option Explicit On
Partial Public Class GpsForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Projects the position 3 seconds ahead and loads the .GEO file for that spot when its name
	''' changes. It finds the nearest non-road entry within 0.05 grid units of the projected point,
	''' and the nearest road ("R") entry within 0.05 of the current point whose azimuth lines up
	''' with the heading either way. It then speaks road changes and newly reached points.
	''' </summary>
	Sub moniref()
		On Error Resume Next
        Dim rd, alth, i, hdg, d2, x, y, fx, fy, d3, t1 As Single
        Dim d, d1, d4, dist, daz, mindist1, mindist2 As Single
        Dim r, r1, r2, ourDir, gridRef, wavName, dirLetter, catCode, catName As String
        Dim i1, i2, n1, n2, hdg2, nn As Integer
        Dim lat, lon As Single

        ' A talkgeo of 0 turns all of this off.
        If talkgeo = 0 Then
            Exit Sub
        End If


        ' With xmode 0 the GPS fix is used; any other value uses the simulated position, heading
        ' and speed.
        If xmode = 0 Then
            hdg = _ownHeading
            lat = latgps
            lon = longps
            d3 = speed
        Else
            hdg = hdgx
            lat = latx
            lon = lonx
            d3 = speedx
        End If


        ' ourDir is used at the end to choose "to our right" or "to our left"; r and r2 are
        ' overwritten before any other use.
        getdir(hdg, r, r2, ourDir)

        Call LatLonToEastNorth(lat, lon, x, y) 'current x y on grid
        ' rd converts degrees to radians. d is the distance covered in d1 = 3 seconds with speed
        ' taken per hour, and 111.05 matches kilometres per degree of latitude. For example, 60
        ' gives d = 0.05 and d2 ≈ 0.00045 degrees. The longitude step is divided by cos(lat)
        ' because a degree of longitude shrinks away from the equator.
        rd = 0.017453277
        d1 = 3
        d = d3 * d1 / 3600.0
        d2 = d / 111.05
        alth = Int(hdg) * rd
        i = System.Math.Cos(lat * rd)
        lat = lat + d2 * System.Math.Cos(alth)
        lon = lon + d2 * System.Math.Sin(alth) / i
        Call LatLonToEastNorth(lat, lon, fx, fy) 'x y grid of future position

        ' d3 is reused from here on as the search radius around the projected point.
        d3 = 0.05
        Call xytogrid(fx, fy, gridRef) ' reference of grid reference

        ' Each .GEO line holds a category code, a grid reference, then text that may carry #name#
        ' and $field$ parts. nref ends one past the last entry read, and at most MAXNREF-1 entries
        ' are loaded.
        Call BuildGeoFileName(lat, lon, gridRef, geo)
        If geo <> lgeo Then
            lgeo = geo
            If System.IO.File.Exists(_dataPath & geo) Then
                Dim oRead As System.IO.StreamReader
                oRead = System.IO.File.OpenText(_dataPath & geo)
                nref = 1
                Do While oRead.EndOfStream = False And nref < MAXNREF
                    r = oRead.ReadLine()
                    i1 = 1
                    Call getstr(r, i1, cref(nref))
                    Call getstr(r, i1, gref(nref))
                    tref(nref) = Mid(r, i1, Len(r) - i1 + 1)
                    Call gridtoxy(gref(nref), _referenceX(nref), _referenceY(nref))
                    nref = nref + 1
                Loop
                oRead.Close()
            End If
        End If


        ' Is it near a reference point
        mindist1 = 10 ^ 20
        ' Each axis is checked against the radius before the squared distance is computed, so far
        ' entries are dropped cheaply. When nothing is found, lgref is cleared so that the same
        ' point can be announced again after it has been left.
        n1 = 0
        i = 1
        Do While i <= nref
            d1 = fx - _referenceX(i)
            If Math.Abs(d1) < d3 Then
                d2 = fy - _referenceY(i)
                If Math.Abs(d2) < d3 Then
                    dist = d1 * d1 + d2 * d2
                    If dist < d3 * d3 Then
                        If dist < mindist1 Then
                            If Mid(cref(i), 1, 1) <> "R" Then
                                mindist1 = dist
                                n1 = i
                            End If
                        End If
                    End If
                End If
            End If
            i = i + 1
        Loop
        If n1 = 0 Then
            lgref = ""
        End If
        ' hdg2 is the reverse heading, so a road entry matches whichever way it is driven.
        hdg2 = hdg + 180 'set 180 degrees, possibly adjust
        If hdg2 >= 360 Then
            hdg2 = hdg2 - 360
        End If
        ' The tolerance narrows with speed: speed 0 gives 35 degrees and speed 45 gives 17.
        daz = 15 + 100 / (5 + speed)
        d4 = 0.05
        mindist2 = 10 ^ 20
        n2 = 0
        i = 1
        Do While i <= nref
            ' Roads are matched against the current point x,y, not the projected one. The azimuth
            ' is the first $...$ field of the text. The "> 360 - daz" tests cover wrap-around:
            ' with daz 15, heading 355 against azimuth 5 gives a difference of 350, which is over
            ' 345, so it matches.
            If Mid(cref(i), 1, 1) = "R" Then
                d1 = x - _referenceX(i)
                If Math.Abs(d1) < d4 Then
                    d2 = y - _referenceY(i)
                    If Math.Abs(d2) < d4 Then
                        dist = d1 * d1 + d2 * d2
                        If dist < d4 * d4 Then
                            If dist < mindist2 Then
                                r = tref(i)
                                i1 = InStr(r, "$") 'azimuth
                                i2 = InStr(i1 + 1, r, "$")
                                r1 = Mid(r, i1 + 1, i2 - i1 - 1)
                                rd = Val(r1)
                                If Math.Abs(hdg - rd) < daz Or Math.Abs(hdg2 - rd) < daz Or Math.Abs(hdg - rd) > 360 - daz Or Math.Abs(hdg2 - rd) > 360 - daz Then
                                    ' A heading of -1 means no heading is available, so no road is
                                    ' chosen.
                                    If hdg <> -1 Then
                                        ' last condition added because of no heading from sim
                                        mindist2 = dist
                                        n2 = i
                                        i1 = InStr(r, "#") 'road name
                                        i2 = InStr(i1 + 1, r, "#")
                                        road = Mid(r, i1 + 1, i2 - i1 - 1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            i = i + 1
        Loop
        ' road is a form field that keeps its last value when nothing matches this time, so an
        ' announcement is made only when the matched road changes.
        If road <> lastroad Then
            lastroad = road
            _roadChangeTime = seconds()
            Call xroad(road, roadcode, code, roadname, nn)
            ' The recording name is "#" plus the road's uppercased characters above code 32, cut
            ' to 8 characters. For example, "High Street" gives "#HIGHSTR.WAV".
            wavName = "#"
            For i = 1 To Len(road)
                r = UCase(Mid(road, i, 1))
                If Asc(r) > 32 Then
                    wavName = wavName & r
                End If
            Next
            If Len(wavName) > 8 Then
                wavName = Mid(wavName, 1, 8)
            End If
            wavName = wavName & ".WAV"
            If System.IO.File.Exists(_dataPath & wavName) Then
                i = 1
                roadwav = wavName
            Else
                roadwav = ""
                i = 0
            End If
            ' i = 1 means a recording of the road name exists. "We are on" is spoken when there is
            ' a road code or a recording. Without a recording, the code is spelled out by
            ' sayroadcode.
            If roadcode <> "" Or i = 1 Then
                Call endphrase()
                Call clrshowsay()
                Call addshowsay("We are on " & road)
                sound("weareon.wav")
            End If
            If i = 0 Then
                sayroadcode(roadcode, code, nn)
            End If
            If roadname <> "" Then
                If i = 1 Then
                    sound(roadwav)
                End If
            End If
            showsay()
        End If

        ' Once 60 seconds have passed since the last road change while moving faster than 5, the
        ' road state is cleared so that the next match is announced again.
        t1 = tafter(_roadChangeTime)
        If Len(road) > 0 Then
            If t1 > 60 And speed > 5 Then
                road = ""
                roadwav = ""
                lastroad = ""
                code = ""
                roadcode = ""
            End If
        End If

        ' A point is announced only when its grid reference differs from the one last announced.
        If n1 >= 1 Then
            If gref(n1) <> lgref Then
                ' alth is reused here as the seconds since the previous nearby-point announcement.
                ' "We are near" is spoken only if that exceeds 20.
                alth = tafter(tsaynear)
                tsaynear = seconds()
                r = tref(n1)
                If InStr(r, "#") Then
                    i1 = InStr(r, "#")
                    i2 = InStr(i1 + 1, r, "#")
                    r2 = Mid(r, i1 + 1, i2 - i1 - 1)
                Else
                    r2 = ""
                End If
                If InStr(r, "$") Then
                    i1 = InStr(r, "$")
                    i2 = InStr(i1 + 1, r, "$")
                    dirLetter = LCase(Mid(r, i1 + 1, i2 - i1 - 1))

                    If dirLetter = "n" Then
                        r1 = "north"
                    End If
                    If dirLetter = "s" Then
                        r1 = "south"
                    End If
                    If dirLetter = "e" Then
                        r1 = "east"
                    End If
                    If dirLetter = "w" Then
                        r1 = "west"
                    End If
                Else
                    r1 = ""
                End If
                catCode = UCase(cref(n1))
                If Mid(catCode, 1, 1) <> "R" Then
                    lgref = gref(n1)
                    Call clrshowsay()
                    ' Looks up the category name in the table from readcc; if a code appears
                    ' twice, the last match wins.
                    For i1 = 1 To ncc
                        If _categoryCodes(i1) = catCode Then catName = ccname(i1)
                    Next
                    Call addshowsay(catName)
                    If r2 <> "" Then
                        ' Category "L" gives the name bare; every other category puts it in quotes
                        ' after "called".
                        If cref(n1) <> "L" Then
                            Call addshowsay(" called " & Chr(34) & r2 & Chr(34))
                        Else
                            Call addshowsay(" " & r2)
                        End If
                    End If
                    Call showsay()
                    If alth > 20 Then
                        Call sayanddisp(phrase, "wearenea.wav")
                    End If
                    ' The category recording "$<code>.wav" plays when the file exists, except for
                    ' "$L".
                    r = "$" & catCode
                    If System.IO.File.Exists(_dataPath & r & ".wav") Then
                        If r = "$L" Then
                            r = ""
                        End If
                        If r <> "" Then
                            sound(r & ".wav")
                        End If
                    End If
                    If r2 <> "" Then
                        ' makewave turns the point's name into a "#NAME.WAV" file name, which
                        ' plays only when that file exists.
                        Call makewave(r2, r)
                        If System.IO.File.Exists(_dataPath & r) Then
                            sound(r)
                        End If
                    End If
                End If
                ' If ourDir contains the point's direction letter, "to our right" is played;
                ' otherwise "to our left" is played.
                If catCode <> "N" And r1 <> "" Then
                    i = InStr(LCase(ourDir), dirLetter)
                    If i Then
                        sound("toourrig.wav")
                    Else
                        sound("toourlef.wav")
                    End If
                End If
            End If
        End If
        Call endphrase()
    End Sub
	
	''' <summary>
	''' Fills _categoryCodes and ccname from GPSS.CAT, one line each: a code read by getstr, then
	''' the rest of the line as the name. At most maxncc entries are read, and ncc is 0 when the
	''' file is absent.
	''' </summary>
	Sub readcc()
		On Error Resume Next
		Dim r As String
		Dim i As Integer
		
		If System.IO.File.Exists(_dataPath & "GPSS.CAT") Then
            Dim oRead As System.IO.StreamReader
			oRead = System.IO.File.OpenText(_dataPath & "GPSS.CAT")
			ncc = 0
			Do While oRead.EndOfStream = False And ncc < maxncc
				ncc = ncc + 1
				r = oRead.ReadLine()
				i = 1
				Call getstr(r, i, _categoryCodes(ncc))
				ccname(ncc) = Mid(r, i, Len(r) - i + 1)
			Loop 
			oRead.Close()
		Else
			ncc = 0
		End If
	End Sub
	
	''' <summary>
	''' The first letter of roadcode picks a prefix sound. The digits are then spoken whole when nn
	''' ≤ 2, one by one when nn = 3, and as two pairs when nn = 4; for example, "A1234" says "a",
	''' "12", "34". A trailing letter after the digits, as in "A12M" with code "12", plays "M.wav".
	''' </summary>
	Sub sayroadcode(ByVal roadcode As String, ByVal code As String, ByVal nn As Integer)
		If Mid(roadcode, 1, 1) = "A" Then
			sound("a.wav")
		End If
		If Mid(roadcode, 1, 1) = "B" Then
			sound("b.wav")
		End If
		If Mid(roadcode, 1, 1) = "M" Then
			sound("m.wav")
		End If
		If Mid(roadcode, 1, 1) = "H" Then
            sound("highway.wav")
        End If
		If nn <= 2 Then
			sayinteger(code)
		End If
		If nn = 3 Then
			sayinteger(Mid(code, 1, 1))
			sayinteger(Mid(code, 2, 1))
			sayinteger(Mid(code, 3, 1))
		End If
		If nn = 4 Then
			sayinteger(Mid(code, 1, 2))
			sayinteger(Mid(code, 3, 2))
		End If
		If Len(roadcode) > Len(code) + 1 Then
			sound(Mid(roadcode, Len(roadcode), 1) & ".wav")
		End If
    End Sub

    ''' <summary>
    ''' Builds "#" plus the text with spaces removed, cut to 8 characters, plus ".WAV". Unlike the
    ''' road name in moniref, case is kept and only spaces are dropped; for example, "Old Mill"
    ''' gives "#OldMill.WAV".
    ''' </summary>
    Sub makewave(ByVal tdesc As String, ByRef w As String)
        On Error Resume Next
        Dim i As Integer

        w = "#"
        For i = 1 To Len(tdesc)
            If Mid(tdesc, i, 1) <> " " Then
                w = w & Mid(tdesc, i, 1)
            End If
        Next
        If Len(w) > 8 Then
            w = Mid(w, 1, 8)
        End If
        w = w & ".WAV"
    End Sub

	''' <summary>
	''' A road whose second character is a digit and whose first is above "9" is split at the first
	''' space into code and name. For example, "A34 High St" gives roadcode "A34" and roadname "High
	''' Street", because a trailing " rd" or " st" is expanded once the name is longer than 5
	''' characters. nn counts the digits from the second character on, and code takes nn characters
	''' from position 2, so "A34" gives code "34".
	''' </summary>
	Sub xroad(ByVal road As String, ByRef roadcode As String, ByRef code As String, ByRef roadname As String, ByRef nn As Integer)
		On Error Resume Next
		Dim r1, r2, r As String
		Dim i, i1 As Integer
		
		r1 = Mid(road, 1, 1)
		r2 = Mid(road, 2, 1)
		If r2 >= "0" And r2 <= "9" And r1 > "9" Then
			i1 = InStr(road, " ")
			If i1 = 0 Then
				roadcode = road
				roadname = ""
			Else
				roadcode = Mid(road, 1, i1 - 1)
				roadname = Mid(road, i1 + 1, Len(road) - i1)
			End If
		Else
			roadcode = ""
			roadname = road
		End If
		i = Len(roadname) - 2
		If i > 3 Then
			If LCase(Mid(roadname, i, 3)) = " rd" Then
				roadname = Mid(roadname, 1, i) & "Road"
			End If
			If LCase(Mid(roadname, i, 3)) = " st" Then
				roadname = Mid(roadname, 1, i) & "Street"
			End If
		End If
		nn = 0
		For i = 2 To Len(roadcode)
			r = Mid(roadcode, i, 1)
			If r >= "0" And r <= "9" Then
				nn = nn + 1
			End If
		Next 
		code = Mid(roadcode, 2, nn)
	End Sub
	
	''' <summary>
	''' A grid reference without "." and of length 13 or 14 gives the name directly from fixed
	''' slices. Otherwise g, passed ByVal so only the local copy changes, is replaced by ll2txt15
	''' text. The name is then built from slices of that text plus two characters taken from
	''' two-digit fields halved: 0 to 9 map to "0" to "9", and 10 upward map to "A" on. For example,
	''' 24 gives 12, which gives "C".
	''' </summary>
	Sub BuildGeoFileName(ByVal lat As Single, ByVal lon As Single, ByVal g As String, ByRef geo As String)
        Dim i As Integer
        On Error Resume Next

        If InStr(g, ".") <= 0 Then
            If Len(g) = 13 Then
                geo = Mid(g, 1, 1) & Mid(g, 3, 2) & Mid(g, 9, 2) & ".GEO"
                Exit Sub
            End If
            If Len(g) = 14 Then
                geo = Mid(g, 1, 2) & Mid(g, 4, 2) & Mid(g, 10, 2) & ".GEO"
                Exit Sub
            End If
        End If

        ll2txt15(lat, lon, g)

        geo = Mid(g, 1, 2) & Mid(g, 7, 1) & Mid(g, 8, 3) & Mid(g, 15, 1)


        i = Int(Val(Mid(g, 3, 2)) / 2)
        If i <= 9 Then
            i = i + 48
        Else
            i = i + 55
        End If
        geo = geo & Chr(i)

        i = Int(Val(Mid(g, 11, 2)) / 2)
        If i <= 9 Then
            i = i + 48
        Else
            i = i + 55
        End If
        geo = geo & ".GE" & Chr(i)


    End Sub

    ''' <summary>
    ''' loadrgi is called first and does nothing unless rgifile has changed. Distances to signs use
    ''' latgpsp and longpsp, while the nearest-node scan uses latgps and longps.
    ''' </summary>
    Sub monirgi()
        On Error Resume Next
        Dim i As Single

        Dim alth, mindist As Single
        Dim r2 As String
        Dim latd, lond, hdg As Single
        Dim i2, nmin As Integer
        Dim latp, lonp As Single
        Dim dist2 As Single
        Dim minnode As Single



        Call loadrgi()

        If xmode = 0 Then
            latd = latgpsp
            lond = longpsp
            hdg = _ownHeading
            latp = latgps
            lonp = longps
        Else
            latd = latx
            lond = lonx
            hdg = hdgx
            latp = latx
            lonp = lonx
        End If
        If destion = 0 Then
            Exit Sub
        End If
        'monitor proximity to nodes. set nodeneargps

        If tafter(_lastNodeScanTime) > 5 Then
            _lastNodeScanTime = seconds()
            minnode = 999999
            For i2 = 1 To nnodes
                Call lllltorb(latp, lonp, latnode(i2), lonnode(i2), dist2, alth)
                If dist2 < minnode Then
                    minnode = dist2
                    nodeneargps = i2
                End If
            Next
        End If

        If nodeneargps <> _lastNearestNode Then
            _lastNearestNode = nodeneargps
            forcemaprefresh()
        End If

        mindist = 999999
        nmin = 0
        For i2 = 1 To _rgiCount
            ' In simulation mode, signs are drawn only when the map's latitude span is below
            ' dlatrgig.
            If xmode > 0 Then
                If maplat2 - maplat1 < dlatrgig Then
                    Call drawrgi(latrgi(i2), lonrgi(i2), _rgiHeadings(i2), bmprgi(i2))
                End If
            End If
            ' The heading difference is folded into 0 to 180; for example, 350 against 10 gives
            ' 340, which becomes 20. A sign qualifies within its own hthrgi tolerance. Because
            ' "<=" is used, a later sign at an equal distance replaces an earlier one.
            i = Math.Abs(_rgiHeadings(i2) - hdg)
            If i > 180 Then
                i = 360 - i
            End If
            If i <= hthrgi(i2) Then
                Call lllltorb(latd, lond, latrgi(i2), lonrgi(i2), dist2, alth)
                If dist2 <= mindist Then
                    mindist = dist2
                    nmin = i2
                End If
            End If
        Next
        dist2 = mindist
        i2 = nmin
        ' Signs are shown only when rgdon is above 0 and a sign has qualified.
        If rgdon > 0 Then
            If i2 > 0 Then
                Call ll2txt15(latrgi(i2), lonrgi(i2), r2)
                If r2 <> _lastRgiPointText Then
                    ' _rgiTriggerDistances is compared against lllltorb distance times 1000. The
                    ' _lastRgiPointText check stops the same sign from being shown twice in a row.
                    If dist2 * 1000 < _rgiTriggerDistances(i2) Then
                        _lastRgiPointText = r2
                        saytxt.Top = dheight - bsize - saytxt.Height
                        drawsign(bmprgi(i2))
                        Call sayanddisp(_rgiTexts(i2), _rgiWavFiles(i2))
                        trgi = seconds()
                        RgiButton.Visible = False
                    End If
                End If
            End If
        End If
    End Sub

    Sub readrgifile()
        ' Names the RGI file of the destination (refmorefind, else namdest) and loads it at once.
        ' With no destination or no file, _rgiCount stays 0.
        On Error Resume Next
        ' Every change of destination comes here, so the arrival warning starts again for it.
        tdeson = seconds() : kmdestlast = 99
        gotrgdfile = 0
        rgifile = ""
        If destion <> 0 Then Call NameToRgiFile(namdest, rgifile)
        ' Clearing _lastRgiFile makes loadrgi read again even when the file name is the same as
        ' before.
        _rgiCount = 0 : _lastRgiFile = ""
        Call loadrgi()
    End Sub

    Sub loadrgi()
        ' Reloads only when rgifile differs from the file loaded. An .RGI holds one sign a line:
        ' position,heading,tolerance,metres,wav,sign,text. Its .RGD (an Int32 count, then Int32
        ' entries) fills nextnode, the route along the nodes file.
        Dim sr As System.IO.StreamReader
        Dim br As System.IO.BinaryReader
        Dim t As String, f As String
        Dim r As Integer, j As Integer, n As Integer
        If rgifile = _lastRgiFile Then Exit Sub
        _lastRgiFile = rgifile
        _rgiCount = 0
        If Len(rgifile) = 0 Then Exit Sub
        ' Any read error jumps to label 10, where the text reader is closed if it was opened.
        On Error GoTo 10
        ' The .RGD name is the .RGI name with its last character replaced by "D". nextnode is
        ' filled from index 1 on.
        rgdfile = Mid(rgifile, 1, Len(rgifile) - 1) & "D"
        If System.IO.File.Exists(_dataPath & rgdfile) Then
            gotrgdfile = 1
            br = New System.IO.BinaryReader(System.IO.File.OpenRead(_dataPath & rgdfile))
            n = br.ReadInt32
            For j = 1 To n
                nextnode(j) = br.ReadInt32
            Next
            br.Close()
        End If
        ' The .RGD part has already run by this point, so a name that does not end in ".RGI" still
        ' loads the route.
        If UCase(Mid(rgifile, Len(rgifile) - 3)) <> ".RGI" Then Exit Sub
        sr = System.IO.File.OpenText(_dataPath & rgifile)
        Do While sr.Peek >= 0 And _rgiCount < _maxRgiCount
            t = sr.ReadLine
            r = 1
            getstr(t, r, f)
            If Len(f) > 0 Then
                _rgiCount = _rgiCount + 1
                grgi(_rgiCount) = f
                Call g2latlon(f, latrgi(_rgiCount), lonrgi(_rgiCount))
                getstr(t, r, f) : _rgiHeadings(_rgiCount) = Val(f)
                ' An empty tolerance or trigger-distance field falls back to the defaults htrgi
                ' and rthrgi.
                getstr(t, r, f) : hthrgi(_rgiCount) = htrgi
                If Len(f) > 0 Then hthrgi(_rgiCount) = Val(f)
                getstr(t, r, f) : _rgiTriggerDistances(_rgiCount) = rthrgi
                If Len(f) > 0 Then _rgiTriggerDistances(_rgiCount) = Val(f)
                getstr(t, r, f) : _rgiWavFiles(_rgiCount) = f
                getstr(t, r, f) : bmprgi(_rgiCount) = f
                ' Whatever follows the six fields, commas included, becomes the spoken and shown
                ' text.
                _rgiTexts(_rgiCount) = Mid(t, r)
            End If
        Loop
10:
        If Not sr Is Nothing Then sr.Close()
    End Sub

    ''' <summary>
    ''' n = 0 reads NODES.DAT, and any other n reads NODESn.DAT. The file is an Int32 count followed
    ''' by Single latitude and longitude pairs, stored from index 1. It is read only when the name
    ''' differs from the last file loaded, while gotnodes always reflects whether the file exists.
    ''' </summary>
    Sub readnodes(ByVal n As Integer)
        Dim r As String
        Dim j As Long

        If n = 0 Then
            r = "NODES.DAT"
        Else
            r = "NODES" & Trim(Str(n)) & ".DAT"
        End If
        If System.IO.File.Exists(_dataPath & r) Then
            gotnodes = 1
        Else
            gotnodes = 0
        End If
        If r <> _lastNodesFile And gotnodes = 1 Then
            _lastNodesFile = r
            Dim fi As New System.IO.FileInfo(_dataPath & r)
            Dim fs As System.IO.FileStream = fi.OpenRead
            Dim br As New System.IO.BinaryReader(fs)

            ' Get the number of nodes
            nnodes = br.ReadInt32

            ' Get the nodes
            For j = 1 To nnodes
                latnode(j) = br.ReadSingle
                lonnode(j) = br.ReadSingle
            Next

            br.Close()
        End If
    End Sub

    ''' <summary>
    ''' Follows nextnode from the nearest node until an entry of 0 or less. It draws a green segment
    ''' to the next node whenever the current node lies inside the map bounds. Without a
    ''' destination, nodes, routing or an .RGD file, it only resets the picture to mapbit.
    ''' </summary>
    Sub drawnextnode()
        On Error Resume Next
        Dim n As Long
        Dim g As Graphics = Graphics.FromImage(mapbit)
        Dim myPen As System.Drawing.Pen
        Dim gBoard As System.Drawing.Graphics
        Dim y1, x1, y2, x2 As Single

        gBoard = MapPicture.CreateGraphics()
        If destion = 0 Or gotnodes = 0 Or routeon = 0 Then
            MapPicture.Image = mapbit
            g.Dispose() : gBoard.Dispose()
            Exit Sub
        End If
        If gotrgdfile = 0 Then
            MapPicture.Image = mapbit
            g.Dispose() : gBoard.Dispose()
            Exit Sub
        End If
        n = nodeneargps
        myPen = New System.Drawing.Pen(System.Drawing.Color.LightGreen, 3)
        Do While nextnode(n) > 0
            If latnode(n) > maplat1 Then
                If latnode(n) < maplat2 Then
                    If lonnode(n) > maplon1 Then
                        If lonnode(n) < maplon2 Then
                            Call mapll2xdyd(latnode(n), lonnode(n), x1, y1)
                            Call mapll2xdyd(latnode(nextnode(n)), lonnode(nextnode(n)), x2, y2)
                            g.DrawLine(myPen, CInt(x1), CInt(y1), CInt(x2), CInt(y2))
                        End If
                    End If
                End If
            End If
            n = nextnode(n)
        Loop
        MapPicture.Image = mapbit
        g.Dispose() : gBoard.Dispose() : myPen.Dispose()
    End Sub

    Sub removemapcpr()
        On Error Resume Next
        Dim r As String
        r = mapcprt
        If Len(Trim(r)) = 0 Or InStr(r, "Ordnance Survey") = 0 Then
            CopyrightBox.Visible = False
            MapPicture.Image = mapbit
            MapPicture.Refresh()
        End If
    End Sub
	
	Sub moninstru()
		On Error Resume Next
		Dim y, x As Single
        Dim xd, yd As Single
		
		If instru.Visible = False Then
			Exit Sub
		End If
		' Adding 8 and 12 takes the centres of the destination and car markers.
		xd = desti.Left + 8
		yd = desti.Top + 8
        If xmode = 0 Then
            x = CarPicture.Left + 12
            y = CarPicture.Top + 12
        Else
            x = curpos.Left + 12
            y = curpos.Top + 12
        End If
		
		' In portrait, a car under the panel's height moves the panel to the bottom, above the
		' buttons and saytxt. It returns to the top only once the car is below 1.1 times the panel
		' height, or in landscape, so between those limits the panel stays where it is.
		If y < instru.Height And dheight > dwidth Then
			instru.Top = dheight - bsize * _vgaFactor - instru.Height - saytxt.Height
		End If
		
		If y > instru.Height * 1.1 Or dheight < dwidth Then
            instru.Top = 0
        End If

        If x > instru.Left And x < instru.Left + instru.Width Then
            instru.Left = dwidth - instru.Width
        End If

        ' This second test sees the panel after the first move, so a car under both positions ends
        ' with the panel at the left.
        If x > instru.Left And x < instru.Left + instru.Width Then
            instru.Left = 0
        End If

        ' In portrait only, a destination marker under the panel sends the panel to the half of
        ' the screen away from the marker.
        If dheight > dwidth Then
            If xd > instru.Left And xd < instru.Left + instru.Width Then
                If yd > instru.Top And yd < instru.Top + instru.Height Then
                    If xd < dwidth / 2 Then
                        instru.Left = dwidth - instru.Width
                    Else
                        instru.Left = 0
                    End If
                End If
            End If
        End If
    End Sub
	
	''' <summary>
	''' noroads is reset once the summed latitude and longitude change since the last reset exceeds
	''' 0.01 degrees; for example, 0.006 plus 0.005 resets it.
	''' </summary>
	Sub donoroads()
        On Error Resume Next
        _distanceDelta = Math.Abs(latpos - _noRoadsLatitude) + Math.Abs(lonpos - _noRoadsLongitude)
        If _distanceDelta > 0.01 Then
            _noRoadsLatitude = latpos
            _noRoadsLongitude = lonpos
            noroads = 0
        End If
    End Sub

    ''' <summary>
    ''' Nothing happens for 10 seconds after a destination is set. gap is 0.01 plus about 10 seconds
    ''' of travel at the current speed; for example, 36 gives 0.11. A warning is given each time
    ''' kmdest falls below half the distance of the last warning, starting from the 99 set by
    ''' readrgifile. onspeak is forced to 1 for the warning and restored afterwards.
    ''' </summary>
    Sub moniwearenear()
        On Error Resume Next
        Dim gap As Single
        Dim t As Single
        Dim spd, d As Single

        If xmode = 0 Then
            spd = speed
        Else
            spd = speedx
        End If
        If destion = 0 Then
            Exit Sub
        End If
        If seconds() - tdeson < 10 Then
            Exit Sub
        End If
        t = seconds()
        gap = 0.01 + spd * 0.0027777
        d = kmdest
        If d < gap Then
            If d < kmdestlast / 2 Then
                kmdestlast = d
                tlastwaw = t
                Call endphrase()
                Dim f As Integer
                f = onspeak
                onspeak = 1
                Call display("we are near our destination")
                sound("neardest.wav")
                Call endphrase()
                Call saydirdes()
                Call endphrase()
                onspeak = f
            End If
        End If
    End Sub

    Sub openwarnings()


        On Error Resume Next
        Dim r As String
        Dim i As Integer
        Dim x As Single
        Dim l As String
        Dim oRead As System.IO.StreamReader
        Dim y As Single
        Dim m As Integer

        r = _dataPath & "WARNING.TXT"
        oRead = System.IO.File.OpenText(r)

        nwarnings = 0
        m = 0
        ' Reading stops at the end of the file, at an empty line or at maxwarn entries. The first
        ' number goes to y, which is stored in lonwarn, and the second goes to x, which is stored
        ' in latwarn. The rest of the line is the name, with its surrounding quotes removed. Lines
        ' where either number is 0 are skipped, and progress is traced every 100 entries.
        If warningtxt > 0 Then
            r = "anything"
            Do While oRead.EndOfStream = False And Len(r) > 0 And nwarnings < maxwarn
                r = oRead.ReadLine()
                i = 1 : x = 0 : y = 0
                Call getstr(r, i, y)
                Call getstr(r, i, x)
                l = Mid(r, i, Len(r) - i + 1)
                If Mid(l, 1, 1) = Chr(34) Then
                    l = Mid(l, 2, Len(l) - 2)
                End If
                If x <> 0 And y <> 0 Then
                    nwarnings = nwarnings + 1
                    latwarn(nwarnings) = x
                    lonwarn(nwarnings) = y
                    namwarn(nwarnings) = l
                    m = m + 1
                    If m >= 100 Then
                        m = 0
                        Call traceit(Str(nwarnings) & " speed warnings loaded")
                    End If
                End If
            Loop
            Call traceitran(Str(nwarnings) & " speed warnings loaded")
        End If
        oRead.Close()
    End Sub
    ''' <summary>
    ''' Writes the count, then the coordinate pairs, then all names as length-prefixed strings.
    ''' readwarningd reads back in this order, taking the count as Int32 and the coordinates as
    ''' Single.
    ''' </summary>
    Sub savewarningd()
        On Error Resume Next
        Dim i As Int32
        Dim r As String

        r = _dataPath & "WARNINGD.DAT"
        Dim fi As New System.IO.FileInfo(r)
        Dim fs As System.IO.FileStream = fi.OpenWrite
        Dim bw As New System.IO.BinaryWriter(fs)

        bw.Write(nwarnings)
        For i = 1 To nwarnings
            bw.Write(latwarn(i))
            bw.Write(lonwarn(i))
        Next
        For i = 1 To nwarnings
            bw.Write(namwarn(i))
        Next

        bw.Close()
    End Sub

    Sub readwarningd()
        On Error Resume Next
        Dim i As Int32
        Dim r As String

        r = _dataPath & "WARNINGD.DAT"
        Dim fi As New System.IO.FileInfo(r)
        Dim fs As System.IO.FileStream = fi.OpenRead
        Dim br As New System.IO.BinaryReader(fs)

        nwarnings = br.ReadInt32
        For i = 1 To nwarnings
            latwarn(i) = br.ReadSingle()
            lonwarn(i) = br.ReadSingle()
        Next
        For i = 1 To nwarnings
            namwarn(i) = br.ReadString()
        Next

        br.Close()
    End Sub

End Class
