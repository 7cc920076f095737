' Positions the form's controls for the current display mode and parses GPS sentences into the
' form's shared position, speed and heading state. layout and layout2 place everything from
' dwidth, dheight and bsize, and dmode decides which blocks override the default bottom-row slots.
' takenmea reads local RMC and GGA sentences after checksum verifies them. RMC feeds time, fix
' status, speed and own heading, and GGA feeds satellites, altitude and latgps/longps, which the
' RMC heading step reads back. takenmea2 decodes the same RMC layout from the modem into
' destination and target values. The zoom methods adjust _minMapWidth before automap1 or
' afternewmap reselect the map.
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Later blocks override earlier ones, so dmode 14 and the landscape block reassign Left values
    ''' set above; On Error Resume Next skips any failing assignment and continues.
    ''' </summary>
    Public Sub layout()
        On Error Resume Next

        ' Only when gotdispsize is zero is the client area forced to dwidth by dheight; either way
        ' all placement below uses dwidth and dheight.
        If gotdispsize = 0 Then
            Me.ClientSize = New Size(dwidth, dheight)
        End If

        ' a is the top of the bottom button row, one button height above the bottom edge; dheight
        ' 320 and bsize 32 give a = 288.
        Dim a As Single = dheight - bsize

        bhome1.Top = a
        bhome2.Top = a
        bhome3.Top = a
        bhome4.Top = a
        bhome5.Top = a
        bhome6.Top = a

        ' The home buttons start right of bbusy and step rightward by bsize, so bhome6 sits at
        ' bbusy.Width + 5 * bsize.
        bhome1.Left = bbusy.Width
        bhome2.Left = bhome1.Left + bsize
        bhome3.Left = bhome1.Left + bsize * 2
        bhome4.Left = bhome1.Left + bsize * 3
        bhome5.Left = bhome1.Left + bsize * 4
        bhome6.Left = bhome1.Left + bsize * 5

        ' Right-hand buttons count leftward in bsize steps starting two widths from the edge,
        ' leaving the last square free; layout2 puts bmenu there.
        ZoomOutButton.Top = a
        ZoomOutButton.Left = dwidth - bsize * 2
        ZoomInButton.Top = a
        ZoomInButton.Left = dwidth - bsize * 3
        buthome.Top = a
        buthome.Left = dwidth - bsize * 4
        DestinationButton.Top = a
        DestinationButton.Left = dwidth - bsize * 5
        butsearch.Top = a
        butsearch.Left = dwidth - bsize * 6
        butcat.Top = a
        butcat.Left = dwidth - bsize * 7
        BMAPFIND.Top = a
        ' Several buttons share a slot, e.g. BMAPFIND, buthome and TalkMenuButton at four widths from
        ' the right; which one shows is not decided here.
        BMAPFIND.Left = dwidth - bsize * 4
        BMAPDES.Top = a
        BMAPDES.Left = dwidth - bsize * 5
        MapGpsDesButton.Top = a
        MapGpsDesButton.Left = dwidth - bsize * 6
        MapGpsButton.Top = a
        MapGpsButton.Left = dwidth - bsize * 7

        TalkMenuButton.Top = a
        TalkMenuButton.Left = dwidth - bsize * 4
        ' In dmode 5 the talk button moves to the seventh slot from the right, the slot also given
        ' to butcat and MapGpsButton.
        If dmode = 5 Then TalkMenuButton.Left = dwidth - bsize * 7


        bbusy.Left = 0

        ' b is the row above the bottom buttons; its controls are chained left to right, each Left
        ' being the previous control's Left plus Width.
        Dim b As Single = dheight - bsize - comcmd.Height

        comcmd.Top = b
        compars.Top = b
        GpsFindCommand.Top = b
        comrate.Top = b
        comcmd.Left = 0
        compars.Left = comcmd.Width
        comrate.Left = compars.Left + compars.Width
        GpsFindCommand.Left = comrate.Left + comrate.Width

        dsize.Top = b
        dsize.Left = dwidth - dsize.Width

        ' poscmd and the controls aligned with it form a third row directly above row b.
        poscmd.Top = b - poscmd.Height
        inbox.Top = poscmd.Top
        LatLonButton.Top = poscmd.Top
        PlatformButton.Top = poscmd.Top
        MinimizeBoxButton.Top = poscmd.Top

        mapdw = dwidth
        ' The map area keeps the full width but loses a fixed 32 at the bottom, not scaled by
        ' bsize or _vgaFactor.
        mapdh = dheight - 32


        ' c is a fourth row above poscmd, holding the send controls.
        Dim c As Single = poscmd.Top - sendcmd.Height

        compars2.Top = c
        comcmd2.Top = c
        comcmd2.Left = 0
        compars2.Left = comcmd2.Width
        sendcmd.Top = c
        lastkey.Top = c

        ' lastkey is three quarters of RegisterButton's width and right-aligned; sendcmd sits just
        ' left of it and sendtxt fills the gap back to compars2's right edge.
        lastkey.Width = RegisterButton.Width * 0.75
        lastkey.Left = dwidth - lastkey.Width

        sendcmd.Left = lastkey.Left - sendcmd.Width

        sendtxt.Top = c
        sendtxt.Left = compars2.Left + compars2.Width
        sendtxt.Width = sendcmd.Left - compars2.Left - compars2.Width

        dialbut.Top = dheight - bsize
        dialbut2.Top = dialbut.Top
        hangupbut.Top = dialbut.Top
        dialstat.Top = dialbut.Top

        dialbut.Height = bsize
        dialbut2.Height = bsize
        hangupbut.Height = bsize
        dialstat.Height = bsize

        dialstat.Left = 0
        ' The landscape block below replaces this 16 * _vgaFactor width with bsize.
        dialstat.Width = 16 * _vgaFactor


        ' recording
        If dmode = 2 Then
            ' In recording mode the transport buttons become bsize squares on the bottom row, from
            ' seven to two widths in from the right.
            bbusy.Height = bsize
            BUTREC.Height = bsize
            BUTRWD.Height = bsize
            BUTPLAY.Height = bsize
            BUTPAUSE.Height = bsize
            butstop.Height = bsize
            BUTFWD.Height = bsize

            bbusy.Width = 16 * _vgaFactor
            BUTREC.Width = bsize
            BUTRWD.Width = bsize
            BUTPLAY.Width = bsize
            BUTPAUSE.Width = bsize
            butstop.Width = bsize
            BUTFWD.Width = bsize

            bbusy.Top = dheight - bsize
            BUTREC.Top = dheight - bsize
            BUTRWD.Top = dheight - bsize
            BUTPLAY.Top = dheight - bsize
            BUTPAUSE.Top = dheight - bsize
            butstop.Top = dheight - bsize
            BUTFWD.Top = dheight - bsize

            BUTREC.Left = dwidth - bsize * 7
            butstop.Left = dwidth - bsize * 6
            BUTPLAY.Left = dwidth - bsize * 5
            BUTPAUSE.Left = dwidth - bsize * 4
            BUTFWD.Left = dwidth - bsize * 3
            BUTRWD.Left = dwidth - bsize * 2

            ' The recording name box spans the top edge and filecmd overlays its right end at
            ' matching height; BringToFront keeps both above other controls.
            recftxt.Top = 0
            recftxt.Left = 0
            recftxt.Width = dwidth
            recftxt.BringToFront()

            filecmd.Left = dwidth - filecmd.Width
            filecmd.Top = 0
            filecmd.Height = recftxt.Height
            filecmd.BringToFront()

        End If


        ' dmode 4 stacks upward from row c: RegisterButton with keycodet, then regtext, then
        ' resetcmd with the autopilot controls, then saytxt, each Top being the one below minus
        ' its own height.
        If dmode = 4 Then
            RegisterButton.Top = c - RegisterButton.Height
            RegisterButton.Left = dwidth - RegisterButton.Width
            keycodet.Left = 0
            keycodet.Width = RegisterButton.Left
            keycodet.Top = RegisterButton.Top
            regtext.Top = keycodet.Top - regtext.Height
            regtext.Width = dwidth
            regtext.Left = 0
            butcat.Top = 0
            butcat.Left = 0

            resetcmd.Left = 0
            resetcmd.Top = regtext.Top - resetcmd.Height
            apwindt.Top = resetcmd.Top
            AutopilotButton.Top = resetcmd.Top
            AutopilotButton.Left = dwidth - AutopilotButton.Width
            apwindt.Left = AutopilotButton.Left - apwindt.Width
            saytxt.Top = resetcmd.Top - saytxt.Height
        Else
            ' Outside dmode 4, saytxt sits just above the bottom button row.
            saytxt.Top = (dheight - bsize - saytxt.Height)
        End If


        If dmode = 6 Then
            ' dmode 6 overrides the saytxt placement above, putting it at trace's current height
            ' (set in layout2) across the full width.
            saytxt.Top = trace.Height
            saytxt.Width = dwidth
            saytxt.Left = 0
        End If


        butmaint.Top = a
        butmaint.Left = dwidth - bsize * 2
        butunits.Top = a
        butunits.Left = dwidth - bsize * 3

        butdials.Top = a
        ' In dmode 1 butdials takes the third slot, the same one given to butunits and
        ' ZoomInButton; otherwise it takes the fourth.
        If dmode = 1 Then
            butdials.Left = dwidth - bsize * 3
        Else
            butdials.Left = dwidth - bsize * 4
        End If

        butlang.Top = a
        butlang.Left = dwidth - bsize * 5
        brecordi.Top = a
        brecordi.Left = dwidth - bsize * 6

        ' dmode 7 fills slots seven through two with the my-places buttons and stretches
        ' gps2myplacesnam across the top.
        If dmode = 7 Then
            bhomeg.Top = a
            bhomed.Top = a
            butmypg.Top = a
            butmypd.Top = a
            butmyph.Top = a
            DeleteMyPlacePicture.Top = a

            bhomeg.Left = dwidth - bsize * 7
            bhomed.Left = dwidth - bsize * 6
            butmyph.Left = dwidth - bsize * 5
            butmypg.Left = dwidth - bsize * 4
            butmypd.Left = dwidth - bsize * 3
            DeleteMyPlacePicture.Left = dwidth - bsize * 2

            gps2myplacesnam.Left = 0
            gps2myplacesnam.Top = 0
            gps2myplacesnam.Width = dwidth

        End If

        ' dmode 14 reassigns the bottom row, with d equal to a, so zoom, bhomeg, home, butcat and
        ' talk buttons occupy slots two to seven.
        If dmode = 14 Then

            Dim d As Single = dheight - bsize

            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
            bbusy.Width = 16 * _vgaFactor
            bbusy.Height = bsize

            ZoomOutButton.Top = d
            ZoomInButton.Top = d
            bhomeg.Top = d
            buthome.Top = d
            butcat.Top = d
            TalkMenuButton.Top = d

            ZoomOutButton.Left = dwidth - bsize * 2
            ZoomInButton.Left = dwidth - bsize * 3
            bhomeg.Left = dwidth - bsize * 4
            buthome.Left = dwidth - bsize * 5
            butcat.Left = dwidth - bsize * 6
            TalkMenuButton.Left = dwidth - bsize * 7

        End If

        ' In landscape there is room for slots eight and nine; with dwidth 640 and bsize 32, slot
        ' nine starts at 352. bbusy and dialstat also become bsize squares here.
        If dwidth > dheight Then

            If dmode = 1 Or dmode = 2 Or dmode = 7 Or dmode = 9 Then
                TalkMenuButton.Left = dwidth - bsize * 9
                butdials.Left = dwidth - bsize * 8

            End If
            If dmode = 5 Then
                buthome.Left = dwidth - bsize * 9
                DestinationButton.Left = dwidth - bsize * 8
            End If


            bbusy.Width = bsize
            dialstat.Width = bsize

            bbusy.Height = bsize
            dialstat.Height = bsize

            bbusy.Top = dheight - bsize
            dialstat.Top = bbusy.Top

        End If

        ' trace spans from bbusy to the last square; it must follow the landscape block because
        ' bbusy.Width may have just changed there.
        trace.Width = dwidth - bsize - bbusy.Width
        trace.Left = bbusy.Width


    End Sub
    ''' <summary>
    ''' Sets trace's height and a width leaving room for bmenu and a 16 * _vgaFactor strip, while
    ''' layout sets a different width, so whichever runs last decides trace.Width.
    ''' </summary>
    Public Sub layout2()

        bmenu.Width = bsize
        bmenu.Height = bsize
        bmenu.Left = dwidth - bmenu.Width
        bmenu.Top = dheight - bmenu.Height

        trace.Height = 22 * _vgaFactor
        trace.Top = dheight - trace.Height
        trace.Width = dwidth - bmenu.Width - (16 * _vgaFactor)

    End Sub
    Public Sub checksum(ByVal nema As String, ByRef mchk As String, ByRef chksum As String)
        ' calculate nmea checksum

        On Error Resume Next
        ' Both outputs start as two spaces, so a sentence without '*' yields equal values and
        ' passes the callers' comparison.
        chksum = "  "
        mchk = chksum

        ' The XOR covers characters 2 up to the one before '*', skipping the leading '$'. For
        ' "$AB*03", 65 xor 66 = 3, Hex gives "3", padding gives "03", matching mchk. Hex is
        ' uppercase, so a lowercase checksum compares unequal.
        Dim r As Integer = InStr(nema, "*")
        If r > 0 Then
            mchk = Mid(nema, r + 1, 2)
            Dim cksum As Integer = 0
            Dim i As Integer
            For i = 2 To r - 1
                cksum = cksum Xor Asc(Mid(nema, i, 1))
            Next i
            chksum = Hex(cksum)
            If Len(chksum) = 1 Then chksum = "0" & chksum
        End If
    End Sub

    ''' <summary>
    ''' The type comes from characters 4 to 6, so "$GPRMC" gives "RMC"; the two talker characters
    ''' are not checked.
    ''' </summary>
    Sub takenmea(ByVal nmea As String)

        ' receive gps data - parse nmea

        On Error Resume Next

        ' A sentence starting with '%' with '/' at position 5 is a relative bearing report,
        ' handled before the type test.
        If Mid(nmea, 1, 1) = "%" Then
            If Mid(nmea, 5, 1) = "/" Then
                ShowRelativeBearing(nmea)
            End If
        End If

        Dim t As String
        t = Mid(nmea, 4, 3)

        Dim lat As Single
        Dim va As String
        Dim lon As Single
        Dim vell As Single

        Dim a As String
        Dim b As String
        Dim dat As String
        Dim chek As String
        Dim r As Integer
        Dim hdg As String
        Dim hdgs As String
        Dim rng As Single
        Dim brg As Single


        If t = "RMC" Then

            checksum(nmea, chek, dat)

            If chek <> dat Then Exit Sub

            ' Fields are read in order from position 8, just past "$GPRMC,"; r is passed to getstr
            ' each time, and after each one-letter hemisphere field it is stepped by 2 by hand.
            r = 8
            'RMC --------------------------------------------------------------

            Dim gpstim As String

            getstr(nmea, r, gpstim)

            gpstimet = Mid(gpstim, 1, 4)

            Dim tgpssecsdu As Single
            ' The time field is hhmmss; for "123456.00" tgpssecsdu is 56 + 34 * 60 = 2096 and
            ' _gpsClock adds 12 * 3600 for 45296.
            tgpssecsdu = Val(Mid(gpstim, 5, Len(gpstim) - 4)) + Val(Mid(gpstim, 3, 2)) * 60

            _gpsClock = Val(Mid(gpstim, 5, Len(gpstim) - 4)) + Val(Mid(gpstim, 3, 2)) * 60 + Val(Mid(gpstim, 1, 2)) * 3600
            _gpsSeconds = _gpsClock


            ' The delay text subtracts the local hour's seconds and the GPS minutes and seconds
            ' from seconds(), truncated with Int; the GPS hour is not used here.
            tlagt = Trim(Str(Int(seconds() - Date.Now.Hour * 3600 - tgpssecsdu))) & " sec delay"

            getstr(nmea, r, va)
            tavlast = va


            ' Status "V" marks the fix invalid and clears nsats, but parsing still continues.
            If va = "V" Then
                ' need to deal with dropouts in data
                badgps = 1
                nsats = 0
            Else
                badgps = 0
            End If

            Dim ns1 As String
            getstr(nmea, r, gpstim)
            ns1 = Mid(gpstim, 1, 2)
            a = Mid(gpstim, 3)

            ' ddmm.mmmm becomes degrees: "5130.00" gives 51 + 30 / 60 = 51.5; longitude below uses
            ' three degree digits.
            lat = Val(ns1) + Val(a) / 60

            b = Mid(nmea, r, 1)
            If b = "S" Then
                lat = -lat
            End If
            r = r + 2

            Dim ew1 As String
            getstr(nmea, r, gpstim)
            ew1 = Mid(gpstim, 1, 3)
            a = Mid(gpstim, 4)
            lon = Val(ew1) + Val(a) / 60

            b = Mid(nmea, r, 1)
            If b = "W" Then
                lon = -lon
            End If

            ' A zero position counts as no fix; speed is cleared and the rest of the sentence
            ' ignored.
            If lat = 0 And lon = 0 Then
                badgps = 1
                nsats = 0
                speed = 0
                Exit Sub
            End If

            ' vardist1 sums the latitude and longitude change in degrees since the previous RMC;
            ' only a change under 1 reaches takelatlon, but the last-good values update
            ' regardless, so the next sentence is compared against the jumped point.
            Dim vardist1 As Single
            vardist1 = Math.Abs(lat - latgpslastgood)
            vardist1 = vardist1 + Math.Abs(lon - longpslastgood)

            latgpslastgood = lat
            longpslastgood = lon

            If vardist1 < 1 Then takelatlon(lat, lon)

            r = r + 2

            getstr(nmea, r, gpstim)

            getval(gpstim, vell)

            getstr(nmea, r, hdgs)
            getval(hdgs, hdg)
            getstr(nmea, r, a)

            ' speed in kph for consistency with sim

            vell = vell * 1.85
            speed = vell


            ' Running average of speed; each time tafter(tavspeedlast) exceeds tavspeed the total
            ' restarts as three samples of the current speed. After a reset at 20, a next speed of
            ' 24 gives 84 / 4 = 21.
            avspeedtotal = avspeedtotal + speed
            navspeed = navspeed + 1
            avspeed = avspeedtotal / navspeed

            If tafter(tavspeedlast) > tavspeed Then
                tavspeedlast = seconds()
                navspeed = 3
                avspeedtotal = speed * navspeed
            End If


            ' At or above _speedThreshold the sentence's course is used unless its text is exactly
            ' "0.00"; then, and below the threshold, heading is the bearing from the stored last
            ' point to latgps/longps, taken only past range 0.003 or 0.01.
            If speed >= _speedThreshold Then
                If hdgs = "0.00" Then
                    lllltorb(latgpslast, longpslast, latgps, longps, _
                         rng, brg)
                    If rng > 0.003 Then
                        _ownHeading = brg
                        latgpslast = latgps
                        longpslast = longps
                    End If
                Else
                    _ownHeading = hdg
                    latgpslast = latgps
                    longpslast = longps
                End If
            Else


                lllltorb(latgpslast, longpslast, latgps, longps, _
                     rng, brg)
                If rng > 0.01 Then
                    _ownHeading = brg
                    latgpslast = latgps
                    longpslast = longps
                End If

            End If

        End If


        'GGA -------------------------------------------------------------
        If t = "GGA" Then
            Dim chek2 As String
            Dim dat2 As String
            checksum(nmea, chek2, dat2)

            If chek2 <> dat2 Then
                Exit Sub
            End If

            Dim ajmax As Integer = 0
            If talkalt > 0 Then ajmax = 0
            ' ajmax is 0 on both paths, so the count returns to 0 each time and every GGA passing
            ' the checksum is processed.
            _ggaSkipCount = _ggaSkipCount + 1
            If _ggaSkipCount > ajmax Then _ggaSkipCount = 0
            If _ggaSkipCount > 0 Then Exit Sub


            ' An empty time field, ",," at position 7, means no data.
            If Mid(nmea, 7, 2) = ",," Then Exit Sub

            Dim gggtim As String
            Dim gggnum As String
            r = 8

            ' The first read is the time, the second the latitude; gggtim is reused for later
            ' fields.
            getstr(nmea, r, gggtim)
            getstr(nmea, r, gggnum)

            If Len(gggnum) = 0 Then Exit Sub

            Dim ns2 As String
            gggtim = gggnum
            ns2 = Val(Mid(gggtim, 1, 2))
            a = Val(Mid(gggtim, 3))
            lat = ns2 + a / 60

            b = Mid(nmea, r, 1)
            If b = "S" Then
                lat = -lat
            End If
            r = r + 2

            Dim ew2 As String
            getstr(nmea, r, gggtim)
            ew2 = Val(Mid(gggtim, 1, 3))
            a = Val(Mid(gggtim, 4))
            lon = ew2 + a / 60

            ' The zero-position check comes before the E/W letter is read, and a zero GGA leaves
            ' all state unchanged.
            If lat = 0 And lon = 0 Then Exit Sub
            getstr(nmea, r, gggtim)
            ' Unlike RMC, the hemisphere letter is read with getstr, so r is not stepped by hand.
            a = gggtim
            If a = "W" Then
                lon = -lon
            End If

            ' Skips fix quality, then reads the satellite count; the next two reads skip one field
            ' and take altitude in metres, converted at 3.281 feet per metre.
            getstr(nmea, r, gggtim)
            getstr(nmea, r, gggtim)
            If Len(True) > 0 Then nsats = Val(gggtim)

            getstr(nmea, r, gggtim)
            getstr(nmea, r, gggtim)

            If gggtim = "" Then
                altavail = 0
            Else
                altavail = 1
                altm = Val(gggtim)
                altft = altm * 3.281
            End If


            ' GGA positions reach takelatlon without the jump check and become latgps/longps,
            ' which the RMC heading step reads.
            takelatlon(lat, lon)

            latgps = lat
            longps = lon

        End If


    End Sub

    ''' <summary>
    ''' Decodes the local RMC layout, but the position becomes the destination, target and find
    ''' point and speed and course go to speedtgt and hdgtgt.
    ''' </summary>
    Sub takenmea2(ByVal nmea2 As String)

        ' receive gps data from incoming RF via modem
        ' outputs values must pass to targets ===========================================

        On Error Resume Next

        If Mid(nmea2, 1, 1) = "%" Then
            If Mid(nmea2, 5, 1) = "/" Then
                ShowRelativeBearing(nmea2)
            End If
        End If


        Dim t As String
        t = Mid(nmea2, 4, 3)

        If t = "RMC" Then

            Dim chek2 As String
            Dim dat2 As String
            checksum(nmea2, chek2, dat2)

            If chek2 <> dat2 Then Exit Sub


            Dim lat2 As Single
            Dim lon2 As Single

            ' look for lat, lon ==========
            Dim r As Integer
            r = 8

            Dim gpstim2 As String
            Dim dt As String
            Dim hdg2 As String
            getstr(nmea2, r, gpstim2)
            getstr(nmea2, r, dt)
            ' The status field lands in tavlast, the same field takenmea writes.
            tavlast = dt
            getstr(nmea2, r, gpstim2)
            Dim nsi As String
            Dim a As String
            Dim nsj As String
            Dim b As String
            Dim ewi As String
            Dim ewj As String

            nsi = Mid(gpstim2, 1, 2)
            nsj = Mid(gpstim2, 3)
            lat2 = Val(nsi) + Val(nsj) / 60
            b = Mid(nmea2, r, 1)
            If b = "S" Then
                lat2 = -lat2
            End If
            r = r + 2

            getstr(nmea2, r, gpstim2)
            ewi = Mid(gpstim2, 1, 3)
            ewj = Mid(gpstim2, 4)
            lon2 = Val(ewi) + Val(ewj) / 60

            a = Mid(nmea2, r, 1)

            If a = "W" Then
                lon2 = -lon2
            End If



            ' A zero position is reported through traceitran and clears own speed, leaving the
            ' target unchanged.
            If lat2 = 0 And lon2 = 0 Then

                traceitran("bad GPS data from modem ?")
                speed = 0
                Exit Sub
            End If

            latdest = lat2
            londest = lon2

            FormatLatLonText(latdest, londest, gdest)

            lattgt = latdest
            lontgt = londest

            latfind = latdest
            lonfind = londest
            ' The find name and sound come from the current destination values, so only the
            ' coordinates change; afternewmap then runs with the new point.
            namfind = namdest
            wavfind = wavdest
            gfind = gdest

            afternewmap()

            ' Skips the E/W letter, then reads speed and course; speed is scaled by 1.85 and
            ' truncated, so 10 becomes 18.
            r = r + 2
            getstr(nmea2, r, gpstim2)
            getstr(nmea2, r, hdg2)
            getval(gpstim2, speedtgt)
            getval(hdg2, hdgtgt)
            getstr(nmea2, r, a)
            ' speed in kph for consistency with sim ?
            speedtgt = Int(speedtgt * 1.85)

        End If


    End Sub

    Sub ShowRelativeBearing(ByVal t As String)

        ' relative bearing digital

        Dim rnstrdf As String
        Dim rnvaldf As Single
        Dim ownhdgvaldf As Single
        Dim anstrdf As String

        ' Characters 2 to 4 hold the relative bearing, added to _ownHeading and wrapped once above
        ' 360: "%090/" with heading 300 gives 390, shown as 30.
        rnstrdf = Mid(t, 2, 3)
        rnvaldf = Val(rnstrdf)
        ownhdgvaldf = rnvaldf + _ownHeading
        If ownhdgvaldf > 360 Then ownhdgvaldf = ownhdgvaldf - 360
        anstrdf = ownhdgvaldf.ToString

        traceit(" rel" + rnstrdf + " = " + anstrdf + " abs")

        drawbrg(latgps, longps, ownhdgvaldf)


    End Sub


    Public Sub zoominto(ByVal g)
        On Error Resume Next

        ' Clearing _minMapWidth lets the next map selection start from the closest view.
        _minMapWidth = 0

        ' These start at 52 and 0 and are passed to g2latlon; whatever they hold afterwards goes
        ' to takelatlon.
        Dim lat52 As Object = 52
        Dim long0 As Object = 0
        g2latlon(g, lat52, long0)
        takelatlon(lat52, long0)
        afternewmap()

    End Sub

    Public Sub zoomout()

        On Error Resume Next

        ' Zoom out acts only when mapn is above 1, setting the minimum width just above the
        ' current map's width so reselection must choose a wider map.
        If mapn > 1 Then
            zoomptr.Left = dwidth - bsize - zoomptr.Width
            _minMapWidth = mapwidth(mapn) + 0.000001
            If automapsel > 0 Then automapll(latpos, lonpos)

            autopan1()

        End If

    End Sub

    Public Sub zoomin()

        On Error Resume Next

        ' Zoom in restarts from the closest view by clearing _minMapWidth before automap1
        ' reselects.
        Lmtest = 0
        noroads = 0

        _minMapWidth = 0 ' start from the best view
        zoomptr.Left = dwidth - bsize * 2 - zoomptr.Width
        automap1()

        autopan1()
    End Sub
    Public Sub zoomin1()

        On Error Resume Next

        Dim g As Integer
        Lmtest = 0
        noroads = 0
        g = 0

        Dim gc As Integer
        gc = mapn

        ' Shrinks _minMapWidth by a quarter per pass until automap1 changes mapn, at most 20
        ' passes; from 1.0 the twentieth pass leaves about 0.003, and 20 unchanged passes clear it
        ' to 0.
        Do While mapn = gc And g < 20
            _minMapWidth = _minMapWidth * 0.75
            automap1()
            g = g + 1
        Loop
        If g = 20 Then _minMapWidth = 0

        ' The zoom pointer moves to the zoom-in slot only when no pass changed the map.
        If gc = mapn Then zoomptr.Left = dwidth - bsize * 2 - zoomptr.Width

        autopan1()

    End Sub


End Class
