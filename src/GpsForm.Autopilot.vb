' Runs a spoken, servo-driven sailing autopilot and altitude reports for the GPS form. moniautop
' limits itself by elapsed time. On each pass it takes a position from the GPS or from the xmode
' coordinates and announces the distance and bearing to the destination. It may switch the
' destination to a waypoint listed in AUTOP.TXT. Every tdautop seconds it works out track, speed,
' wind, vane and sail settings and sends them to servos through toservo. State between passes is
' kept in AUTOPDAT.TXT, which saveautop writes and readautop reads in the same 13-line order.
' calclimberate keeps the previous altitude sample so that sayalt can announce a climb or sink
' rate.
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' seconds() value of the last climb-rate sample. Zero means no sample has been taken yet, so
    ''' calclimberate only records a baseline on its first run.
    ''' </summary>
    Dim _lastClimbTime As Single
    Dim _lastClimbAltFt As Single
    ''' <summary>
    ''' Time of the last pass of moniautop that got through its 10-second gate.
    ''' </summary>
    Dim _lastCheckTime As Single
    ''' <summary>
    ''' Time of the last AUTOP.TXT waypoint scan. While the boat is 10 m or more from the
    ''' destination, this holds the scan to once every 15 seconds.
    ''' </summary>
    Dim _lastWaypointCheckTime As Single

    ''' <summary>
    ''' Expected to be called repeatedly. Cheap announcements run at most every 10 s, the waypoint
    ''' scan every 15 s, and the full course computation only after tdautop seconds. Several early
    ''' Exit Sub lines end a pass at whichever stage is not yet due.
    ''' </summary>
    Public Sub moniautop()
        Dim fa, faa, drb, fin, ang, dang, ci, m, fist As Single
        Dim ivane, fistb As Integer
        Dim ival As Single
        Dim t1, t2, tt As Single
        Dim s, t As String
        Dim s1, s2, s3 As String
        Dim ftsk As Integer
        Dim drs, bs1, b, cu, m10, speedmpm, dbell As Single
        ' The text box value is converted here, before readautop replaces bwind, so ftsk reflects
        ' what was typed. A value above 360 means a manual compass reading. In that case only the
        ' waypoint check runs, and only when the value is 500 or more.
        ' From here on any failing step, such as a bad number in a file or a port error, is
        ' skipped and the next line runs.
        On Error Resume Next
        bwind = apwindt.Text
        If bwind > 360 Then
            ftsk = 1
        Else
            ftsk = 0
        End If
        '---------------------
        '   AUTOPILOTT ON :)
        '---------------------
        If tafter(_lastCheckTime) < 10 Then
            Exit Sub ' autopilott monitors wind and course
        Else
            ' The stamp is taken only after the gate passes, so any call within 10 s of the last
            ' full pass returns at once.
            _lastCheckTime = seconds()
        End If
        ' _gotGpsData is tested right after this poll of the port.
        monicom1()
        If _gotGpsData = 0 Then
            clrshowsay()
            displayit("I'm not receiving any GPS data :-(")
            sound("NOTGPS.WAV")
            endphrase()
            ' In GPS mode (xmode 0) a missing fix ends the pass. In xmode the port is closed if
            ' open, reopened after one-second pauses, and the pass goes on with the xmode
            ' position.
            If xmode = 0 Then Exit Sub
            If comm1.IsOpen Then
                comm1.Close()
                Threading.Thread.Sleep(1000)
            End If
            comm1.Open()
            Threading.Thread.Sleep(1000)
        End If
        ' As with missing data, a bad signal only stops the pass in GPS mode.
        If badgps > 0 Then
            clrshowsay()
            displayit("bad GPS signals: go outside ?")
            sound("badgps.wav")
            endphrase()
            If xmode = 0 Then Exit Sub
        End If
        If xmode = 0 Then
            fa = latgps
            faa = longps
        Else
            fa = latx
            faa = lonx
        End If
        ' The first output is read as kilometres (it is scaled by 1000 for the metre announcement)
        ' and the second as a bearing. For example, 0.4567 becomes 456 metres.
        lllltorb(fa, faa, latdest, londest, m, drb)
        m = Int(m * 1000)
        clrshowsay()
        displayit(namdest & Str(m) & " metres")
        sound(wavdest)
        sayinteger(m)
        sound("metres.wav")
        endphrase()
        '----------------------------------
        'speech drb and turn head if cog > gpssth 
        '----------------------------------
        If speed >= _speedThreshold Then
            ' Relative bearing is folded into -180..180. Example: drb 350 with _ownHeading 10
            ' gives 340, then -20, so the servo value is Int(63 - 6.67) = 56.
            ci = Int(drb - _ownHeading)
            If ci < 0 Then ci = ci + 360
            If ci > 180 Then ci = ci - 360
            displayit("at " & Str(ci) & " degrees")
            sound("at.wav")
            sayinteger(ci)
            sound("degrees.wav")
            endphrase()
            cu = Int(63 + ci / 3) ' ci= 0 centre at 63 , ci= +180 left end, ci= -180 rigth end eq.
            ' Servo 3 is sent the turn position and then 63 straight after.
            toservo(3, Int(cu))
            toservo(3, 63)
        End If
        If ftsk > 0 And bwind < 500 Then Exit Sub 'no new wind from start
        ' Within 10 m of the destination the scan runs on every pass. Otherwise it waits until 15
        ' s have passed since the last scan.
        If m < 10 Then 'arrived destination, no return ship required
        Else

            If tafter(_lastWaypointCheckTime) < 15 Then Exit Sub
            _lastWaypointCheckTime = seconds()
        End If
        ' Restores the saved autopilot state, including bwind, before waypoints and settings are
        ' read.
        Call readautop()

        Dim wt1, vanescale As Single
        Dim untw As String

        ' AUTOP.TXT holds a date line, a count nowp, then nowp waypoint lines. Each waypoint line
        ' has five fields: position, distance, landing position, name and sound. Five setting
        ' lines follow the waypoints.
        If System.IO.File.Exists(_dataPath & "AUTOP.TXT") Then
            Dim myfile As System.IO.StreamReader
            Dim mydate As String
            Dim elem, n10 As Integer
            Dim tbgs, wav, gang, wpgdest As String
            Dim myla1, myla2, myla3, myla4, dist, dlat, ipone, icurlat As Single
            myfile = System.IO.File.OpenText(_dataPath & "AUTOP.TXT")
            mydate = myfile.ReadLine ' date & time
            nowp = CInt(myfile.ReadLine)
            ' A dang this large marks "nothing chosen yet". Because ang then drops to the chosen
            ' index and indices only grow, the first qualifying waypoint in file order, up to
            ' index 200, is kept.
            dang = 999999999.0
            ang = 200
            For n10 = 1 To nowp
                mydate = myfile.ReadLine ' one waypoint
                elem = 1
                getstr(mydate, elem, tbgs) ' one line = on waypoint
                getstr(mydate, elem, s1) ' distance to landing site
                getstr(mydate, elem, s2)
                getstr(mydate, elem, s3) ' name of landing site
                getstr(mydate, elem, wav)
                g2latlon(tbgs, myla1, myla2)
                g2latlon(s2, myla3, myla4)
                dist = CSng(s1)
                ' A distance above 0.99 clears that waypoint's visited mark on every read, so it
                ' can be chosen again.
                If dist > 0.99 Then wpdone(n10) = 0
                ' Here the first output is a distance. A waypoint qualifies when both the
                ' boat-to-waypoint distance and the boat-to-current-destination distance are
                ' within its listed distance.
                lllltorb(myla1, myla2, fa, faa, drb, dlat)
                If drb <= dist Then 'check if wp is far than destination
                    lllltorb(latdest, londest, fa, faa, drb, dlat)
                    If drb <= dist Then
                        If wpdone(n10) = 0 Then 'this wp not visited yet
                            If n10 <= ang Then 'wp is not too far
                                If dist <= dang Then
                                    ang = n10
                                    dang = dist
                                    gang = s3
                                    untw = wav
                                    ' The landing-site coordinates from the third field become the
                                    ' candidate new destination.
                                    ipone = myla3
                                    icurlat = myla4
                                    wpgdest = s2
                                End If
                            End If
                        End If

                    End If
                End If
            Next
            ' dang below 99999 means some waypoint qualified during the loop.
            If dang < 99999 Then
                ' The destination changes only when the landing site differs from the current one.
                ' The chosen waypoint is then marked visited, and the map and instruments are
                ' redrawn.
                If latdest <> ipone Or londest <> icurlat Then
                    wpdone(ang) = 1
                    namdest = gang
                    wavdest = untw
                    gdest = wpgdest
                    latdest = ipone
                    londest = icurlat
                    destion = 1
                    afternewmap()
                    caldisdirdes()
                    drawinstru()
                    MapPicture.Refresh()
                    clrshowsay()
                    displayit("changing destination to " & namdest)
                    sound("AUTOPDES.WAV")
                    sound(wavdest)
                    endphrase()
                End If
            End If

            ' The five setting lines follow the waypoint lines. tdautop and tdtide are given in
            ' minutes and stored in seconds, so for example 2 becomes 120.
            wt1 = CSng(myfile.ReadLine) 'autoperror in degrees
            vanescale = CSng(myfile.ReadLine) 'lead variation to correct vane autperror
            tdautop = CDbl(myfile.ReadLine) * 60   'delta time in minutes before new course and update vane
            tdtide = CDbl(myfile.ReadLine) * 60 'time in minutes to evaluate tide  
            _maxSwingFactor = CSng(myfile.ReadLine) 'maximum swing factor
            myfile.Close()
        End If
        ' A zero swing factor, such as when the file or its line is absent, is replaced by 1.
        If _maxSwingFactor = 0 Then _maxSwingFactor = 1

        '------------------------------------------ 
        '       setting mail sailing direction 
        '------------------------------------------
        If ftsk > 0 Then Exit Sub 'manual compass reading
        ' tautop is stamped near the end of a full pass, so the course work runs once per tdautop
        ' seconds.
        If tafter(tautop) < tdautop Then Exit Sub
        'evaluating drift due to tide
        If autoptide = 1 Then autoptide = 2
        ' Tide state cycles through three values. When tdtide has elapsed it becomes 1, and a leg
        ' is steered at 180. On the next course pass it becomes 2, and drift is taken from that
        ' leg. At the end of that pass it returns to 0.
        If tdtide > 0 Then 'do we evaluate tide
            If tafter(ttide) >= tdtide Then 'seconds elapsed after tide evaluation > tdtide
                ttide = seconds()
                autoptide = 1 'evaluating drift due to tide  
            End If
        End If

        ' The tacking margin below uses 45 degrees from this line, in place of any value read from
        ' AUTOP.TXT.
        wt1 = 45
        _lastGpsTime = seconds()
        qpin = 1
        qpout = 1
        ninq = 0
        onspeak = 1
        usesoundq = 0
        clrshowsay()
        s = fa
        t = faa
        If Len(s) > 7 Then s = Mid$(s, 1, 7)
        fin = InStr(t, ".")
        If Len(t) > fin + 4 Then t = Mid$(t, 1, fin + 4)
        displayit("AUTOPILOT: lat/lon " & fa & " " & faa)
        sound("AUTOP1.WAV")
        If talkgeo > 0 Then saylatlon(fa, faa)
        endphrase()
        If destion > 0 Then saydirdes()
        '-----------------------
        'vihmat: computing tide drift
        '-----------------------
        fa = fa - dlattide 'corrects drift due to tide
        faa = faa - dlontide
        '-----------------------
        'computing steering direction
        '-----------------------
        Call lllltorb(latautop, lonautop, fa, faa, drs, bs1)
        dautop = drs
        bautop = Int(bs1)
        If drs > 0.005 Then
            'data source is GPS only here
            'When there is available data
            If xmode = 0 Then
                _ownHeading = Int(bs1)
                drawcar()
            End If
        End If
        ' Distance is given in metres. The bearing is zero-padded to three digits, so 7 becomes
        ' "007", and each digit is spoken from its own wav.
        s1 = Str(Int(dautop * 1000))
        s2 = Trim(Str(bautop))
        If Len(s2) < 3 Then s2 = "0" + s2
        If Len(s2) < 3 Then s2 = "0" + s2
        clrshowsay()
        displayit("AUTOPILOT: " + s1 + "m direction " + s2)
        sound("AUTOPDH.WAV")
        sayinteger(s1)
        sound("metres.wav")
        sound(Mid$(s2, 1, 1) & ".wav")
        sound(Mid$(s2, 2, 1) & ".wav")
        sound(Mid$(s2, 3, 1) & ".wav")
        endphrase()
        clrshowsay()
        '------------------------------------
        'computing speed of yacht
        '------------------------------------ 
        t1 = _gpsSeconds - taplast
        taplast = _gpsSeconds
        If t1 < 0 Then t1 = t1 + 24 * 3600
        ' km × 3600 / seconds gives km/h, which is divided by 1.85. Example: 0.5 km in 300 s gives
        ' 6 km/h, about 3.24, which is spoken as "3.2" after cutting to three characters.
        tt = dautop * 3600 / t1 / 1.85
        s = Trim(Str(tt))
        If Len(s) > 3 Then s = Mid$(s, 1, 3)
        displayit("Speed is " + s + " knots (" + Str(Int(t1)) + " secs)")
        sound("AUTOPSPD.WAV")
        saynumber(s)
        sound("KNOTS.WAV")
        endphrase()
        ''----------------------------------------------------------
        'computing drift due to tide (when autoptide=2)
        '---------------------------------------------------------
        If autoptide = 2 Then
            clrshowsay()
            displayit("this is drift due to tide")
            sound("AUTOPDT2.WAV")
            endphrase()
            ' After the measuring leg, the drift is this corrected position minus the fix where
            ' the leg began.
            dlattide = fa - latautop
            dlontide = faa - lonautop
        End If
        ' The gap between the track made good and the direction commanded last pass (apdirect) is
        ' folded into -180..180.
        ci = CInt(bautop - apdirect)
        If ci < -180 Then ci = ci + 360
        If ci > 180 Then ci = ci - 360
        If autoptide <> 2 Then
            If drs > 0.005 Then
                t2 = Val(apwindt.Text)
                If ftsk > 0 Then t2 = 90
                ' Blends the typed value with the course gap, using weight kwind. Example: t2 90,
                ' kwind 0.1 and ci 20 give 81 + 2 = 83. A manual compass reading uses 90.
                bwind = t2 * (1 - kwind) + (kwind * ci)
                If bwind < 0 Then bwind = bwind + 360
                If bwind > 360 Then bwind = bwind - 360
                s = Trim(Str(Int(bwind)))
                If Len(s) < 3 Then s = "0" + s
                If Len(s) < 3 Then s = "0" + s
                apwindt.Text = s
            End If
        End If
        clrshowsay()
        displayit("Wind direction is " & apwindt.Text)
        sound("AUTOPWIN.WAV")
        sayinteger(Trim(Str(bwind)))
        sound("degrees.wav")
        endphrase()
        If xmode = 0 Then
            ' Distance and bearing to the destination use the uncorrected position.
            Call lllltorb(latgps, longps, latdest, londest, kmdest, b)
        Else
            Call lllltorb(latx, lonx, latdest, londest, kmdest, b)
        End If
        b = Int(b)
        s2 = Trim(Str(b))
        If Len(s2) < 3 Then s2 = "0" + s2
        If Len(s2) < 3 Then s2 = "0" + s2

        _lastGpsTime = seconds()
        monicom1()
        '--------------------------------------
        'vane direction with "sailing on knocks"
        '--------------------------------------
        vautop = bwind - b
        If vautop < -180 Then vautop = vautop + 360
        If vautop > 180 Then vautop = vautop - 360
        ' Beyond 90 + 45 = 135 degrees the boat tacks. aptack alternates 1, 2, 1 on each course
        ' pass, with vautop fixed at +135 or -135 and the heading rebuilt from it. Example: bwind
        ' 200 and b 30 give 170, then aptack 1, vautop 135 and bautop 65.
        If Math.Abs(vautop) > 90 + wt1 Then
            aptack = aptack + 1
            If aptack > 2 Then aptack = 1
        Else
            aptack = 0
        End If
        If aptack > 0 Then
            If aptack = 1 Then
                vautop = 90 + wt1
            Else
                vautop = -(90 + wt1)
            End If
            bautop = bwind - vautop
        End If
        ' During the tide-measuring leg the heading is forced to 180.
        If autoptide = 1 Then bautop = 180
        ' Maps the vane angle to servo steps 0 to 126, with 64 as centre; vanescale sets the scale and
        ' must not be zero. Example: vanescale 180 and vautop 90 give 64 - 63 = 1; vautop -45 gives 96.
        ivane = CInt(64 - vautop * 126 / Math.Abs(vanescale))
        If ivane < 0 Then ivane = 0
        If ivane > 126 Then ivane = 126
        ' Without a destination, or without the scale that AUTOP.TXT gives vanescale, the vane is centred.
        If destion = 0 Or vanescale = 0 Then ivane = 64
        If destion = 0 Then vautop = 0
        ' The port is closed and reopened with pauses before the servo commands.
        If comm1.IsOpen Then
            comm1.Close()
            Threading.Thread.Sleep(1000)
        End If
        comm1.Open()
        Threading.Thread.Sleep(1000)
        clrshowsay()
        displayit("Vane-Rudder angle is " & Trim(Str(vautop)))
        sound("AUTOPVAN.WAV")
        sayinteger(Trim(Str(vautop)))
        sound("degrees.wav")
        endphrase()
        toservo(0, ivane)
        If autoptide = 1 Then
        End If
        '-------------
        'sail servo
        '-------------
        m10 = vautop
        If m10 > 0 Then
            ival = m10 + 25
            If ival > 180 Then ival = 180
            If ival < 90 Then ival = 90
        Else
            ival = m10 - 25
            If ival < -180 Then ival = -180
            If ival > -90 Then ival = -90
        End If
        ival = Int(ival)
        fistb = CInt(64 - m10 * 121 / 360)
        If ival > 0 Then
            fist = CInt((ival - 90) * 63 / 90 + 1)
        Else
            fist = CInt((180 + ival) * 63 / 90 + 64)
        End If
        ' Sail servo 2 gets 107 on the tide leg or when |vautop| is under 45 without tacking, 64
        ' on other reaches, and 20 while tacking.
        If autoptide = 1 Then
            toservo(2, 107)
        Else
            If aptack = 0 Then
                If Math.Abs(vautop) < 45 Then
                    toservo(2, 107)
                Else
                    toservo(2, 64)
                End If
            Else
                toservo(2, 20)
            End If
        End If
        clrshowsay()
        ' Messages follow the same case order as the sail servo above.
        If autoptide = 1 Then
            displayit("measure drift due to tide")
            s2 = "AUTOPDT1.WAV"
        ElseIf aptack = 0 Then
            If Math.Abs(vautop) < 45 Then
                displayit("sailing downwind")
                s2 = "APWINDFS.WAV"
            ElseIf vautop < 0 Then
                displayit("wind from starboard side")
                s2 = "APWINDSS.WAV"
            Else
                displayit("wind from port side")
                s2 = "APWINDPS.WAV"
            End If
        ElseIf aptack = 2 Then
            displayit("tacking with wind on starboard bow")
            s2 = "APWINDSB.WAV"
        Else
            displayit("tacking with wind on port bow")
            s2 = "APWINDPB.WAV"
        End If
        sound(s2)
        endphrase()
        If xmode > 0 Then ttap = seconds()
        ' Starts the next tdautop interval. The next leg begins at the raw, uncorrected position
        ' stored below.
        tautop = seconds()
        If xmode = 0 Then
            fa = latgps
            faa = longps
        Else
            fa = latx
            faa = lonx
        End If
        latautop = fa
        lonautop = faa
        '-----------------------------------------------
        'change og vihmatt flag autoptide=2
        '-----------------------------------------------
        If autoptide = 2 Then autoptide = 0
        ' This commanded direction is what the next pass compares its track against. Example:
        ' bwind 83 and vautop 90 give -7, then 353.
        apdirect = bwind - vautop
        If apdirect < 0 Then apdirect = apdirect + 360
        ' State is saved here so that readautop restores it on the next pass.
        Call savegpsslast()
        Call saveautop()
        'this is boat speed in metres per minute
        speedmpm = tt * 1.85
        If speedmpm < 10 Then speedmpm = 10 ' suppose that boat speed is at least 10 mpm
        ' Example: kmdest 2 and speedmpm 6 give 1 + 20 = 21, which is capped at 15 for servo 9.
        fin = 1 + Int(kmdest * 60 / speedmpm) ' minutes left to dest
        dbell = fin
        If dbell > 15 Then dbell = 15
        ' Servo 9 is sent the capped count three times, and only when it is above 2.
        If dbell > 2 Then
            toservo(9, Int(dbell))
            toservo(9, Int(dbell))
            toservo(9, Int(dbell))
        End If
    End Sub
    ''' <summary>
    ''' Writes the 13 values in the order readautop reads them, while the autopilot is on.
    ''' </summary>
    Public Sub saveautop()
        '------------------------
        'write current ap values into file
        '-----------------------
        If autopon > 0 Then
            ' Deleting first makes AppendText start a new file rather than add to the old one.
            System.IO.File.Delete(_dataPath & "AUTOPDAT.TXT")
            Dim myfile As System.IO.StreamWriter
            myfile = System.IO.File.AppendText(_dataPath & "AUTOPDAT.TXT")
            ' Line order must match readautop exactly, since that routine reads by position.
            myfile.WriteLine(latautop)
            myfile.WriteLine(lonautop)
            myfile.WriteLine(dautop)
            myfile.WriteLine(dtautop)
            myfile.WriteLine(bautop)
            myfile.WriteLine(bwind)
            myfile.WriteLine(vautop)
            myfile.WriteLine(dlattide)
            myfile.WriteLine(dlontide)
            myfile.WriteLine(aptack)
            myfile.WriteLine(taplast)
            myfile.WriteLine(kwind)
            myfile.WriteLine(apdirect)
            myfile.Close()
        End If
    End Sub
    ''' <summary>
    ''' Each line is converted by plain assignment to its field's type, in the order saveautop
    ''' writes them.
    ''' </summary>
    Public Sub readautop()
        ' A line that does not convert is skipped and keeps the earlier value, so the file is
        ' still read to its end and closed.
        On Error Resume Next
        If System.IO.File.Exists(_dataPath & "AUTOPDAT.TXT") Then
            Dim myfile As System.IO.StreamReader
            myfile = System.IO.File.OpenText(_dataPath & "AUTOPDAT.TXT")
            latautop = myfile.ReadLine
            lonautop = myfile.ReadLine
            dautop = myfile.ReadLine
            dtautop = myfile.ReadLine
            bautop = myfile.ReadLine
            bwind = myfile.ReadLine
            vautop = myfile.ReadLine
            dlattide = myfile.ReadLine
            dlontide = myfile.ReadLine
            aptack = myfile.ReadLine
            taplast = myfile.ReadLine
            kwind = myfile.ReadLine
            apdirect = myfile.ReadLine
            myfile.Close()
        End If
    End Sub
    ''' <summary>
    ''' Latitude is cut to 7 characters and longitude to 4 decimals.
    ''' </summary>
    Public Sub saylatlon(ByVal lat As Single, ByVal lon As Single)
        On Error Resume Next
        Dim s1, s2 As String

        Dim fin As Integer
        ' The absolute value is spoken, and the sign only chooses the hemisphere word.
        s1 = Trim(Str(Math.Abs(lat)))
        If Len(s1) > 7 Then s1 = Mid$(s1, 1, 7)
        s2 = Trim(Str(Math.Abs(lon)))
        ' Example: "123.456789" has its dot at 4 and is cut to "123.4567". With no dot, InStr
        ' gives 0 and the text is cut to 4 characters.
        fin = InStr(s2, ".")
        If Len(s2) > fin + 4 Then s2 = Mid$(s2, 1, fin + 4)
        sound("latitude.wav")
        If lat >= 0 Then
            saynumber5(s1)
            sound("degrees.wav")
            sound("north.wav")
        Else
            saynumber5(s1)
            sound("degrees.wav")
            sound("south.wav")
        End If
        sound("longitud.wav")
        If lon >= 0 Then
            saynumber5(s2)
            sound("degrees.wav")
            sound("east.wav")
        Else
            saynumber5(s2)
            sound("degrees.wav")
            sound("west.wav")
        End If
    End Sub
    ''' <summary>
    ''' Returns to GPS mode, hides the position marker and reruns the map, pan and destination
    ''' routines. Instruments are refreshed only when visible.
    ''' </summary>
    Public Sub stopxmode()
        On Error Resume Next
        xmode = 0
        hdgx = -1
        curpos.Visible = False
        automap1()
        autopan1()
        caldisdirdes()
        If instru.Visible Then
            moninstru()
            drawinstru()
        End If
    End Sub
    ''' <summary>
    ''' Runs at most every 10 s, and the first call only records a baseline; _lastClimbAltFt holds the
    ''' previous altitude in feet. Example: 1000 to 1200 ft over 20 s gives 200 / 0.333 = 600
    ''' ft/min.
    ''' </summary>
    Public Sub calclimberate()
        On Error Resume Next
        '--------------------------------
        'climbrate at up to 1000 ft/min
        '--------------------------------
        If tafter(_lastClimbTime) <= 10 Then Exit Sub
        If _lastClimbTime > 0 Then
            Dim elapsedMin As Single
            elapsedMin = tafter(_lastClimbTime) / 60 'time elapsed after last measure
            ' Int of feet per minute over the minutes since the previous sample.
            climbrate = Int((altft - _lastClimbAltFt) / elapsedMin) 'feet per minute
        End If
        _lastClimbTime = seconds()
        _lastClimbAltFt = altft
    End Sub
    ''' <summary>
    ''' Speaks altitude in feet or metres depending on onmetrica. Text goes to sound when usesoundq
    ''' is set and to display otherwise, then the wav phrase follows.
    ''' </summary>
    Public Sub sayalt()
        On Error Resume Next
        If talkalt = 0 Then Exit Sub
        endphrase()
        If altavail = 0 Then
            If usesoundq > 0 Then
                sound("Altitude is not available")
            Else
                display("Altitude is not available")
            End If
            sound("altisnot.wav")
            endphrase()
        Else
            Dim fa As Single
            Dim f2 As String
            Dim fi, fin, fm As Integer
            Dim s As String
            If onmetrica = 0 Then fa = altft Else fa = altm
            fi = CInt(fa)
            ' Above 5000 the value is rounded to the nearest 100. Example: 5149 gives Int(51.99) ×
            ' 100 = 5100.
            If fi > 5000 Then fi = CInt(Int((fa + 50) / 100) * 100)
            ' Negative values clamp to 0 and take the "near sea level" branch, while s still shows
            ' the raw whole value.
            If fi < 0 Then fi = 0
            If onmetrica = 0 Then
                s = Trim(Str(Int(altft)))
                s = s & " ft"
            Else
                s = Trim(Str(Int(altm)))
                s = s & " m"
            End If
            If fi = 0 Then
                If usesoundq > 0 Then
                    sound("Altitude is near sea level " & s)
                Else
                    display("Altitude is near sea level " & s)
                End If
                sound("altisnea.wav")
            Else
                f2 = Trim(Str(fi))
                If onmetrica = 0 Then
                    If usesoundq > 0 Then
                        sound("Altitude is " + f2 + " ft above sea level")
                    Else
                        display("Altitude is " + f2 + " ft above sea level")
                    End If
                Else
                    If usesoundq > 0 Then
                        sound("Altitude is " + f2 + " m above sea level")
                    Else
                        display("Altitude is " + f2 + " m above sea level")
                    End If
                End If
                sound("altisabo.wav")
                sayinteger(f2)
                If onmetrica = 0 Then
                    sound("ftaboves.wav")
                Else
                    sound("maboves.wav")
                End If
            End If
            endphrase()
            '----------------------------
            ' speech climbrate
            '----------------------------
            fin = 100
            If onmetrica = 0 Then
                If Math.Abs(climbrate) >= fin Then
                    If climbrate > 0 Then
                        If usesoundq > 0 Then
                            sound("Climbing at" & Str(climbrate) & " ft/min")
                        Else
                            display("Climbing at" & Str(climbrate) & " ft/min")
                        End If
                        sound("climbing.wav")
                        sound("at.wav")
                        sayinteger(Str(climbrate))
                        sound("ftpermin.wav")
                    Else
                        If usesoundq > 0 Then
                            sound("Sinking at" & Str(-climbrate) & " ft/min")
                        Else
                            display("Sinking at" & Str(-climbrate) & " ft/min")
                        End If
                        sound("sinking.wav")
                        sound("at.wav")
                        sayinteger(Str(-climbrate))
                        sound("ftpermin.wav")
                    End If
                    endphrase()
                End If
            Else
                ' Feet per minute are converted to metres per minute. Example: 600 becomes
                ' Int(182.88) = 182.
                fm = Int(climbrate * 0.3048)
                If Math.Abs(climbrate) >= fin Then
                    If climbrate > 0 Then
                        If usesoundq > 0 Then
                            sound("Climbing at" & Str(fm) & " m/min")
                        Else
                            display("Climbing at" & Str(fm) & " m/min")
                        End If
                        sound("climbing.wav")
                        sound("at.wav")
                        sayinteger(Str(fm))
                        sound("mpermin.wav")
                    Else
                        If usesoundq > 0 Then
                            sound("Sinking at" & Str(-fm) & " m/min")
                        Else
                            display("Sinking at" & Str(-fm) & " m/min")
                        End If
                        sound("sinking.wav")
                        sound("at.wav")
                        sayinteger(Str(-fm))
                        sound("mpermin.wav")
                    End If
                    endphrase()
                End If
            End If
        End If
    End Sub
End Class
