' Runs one pass of a monitoring routine that the form calls over and over. It checks for power
' gaps and date changes and notes whether position, altitude or heading changed since the last
' pass; only then does it refresh speed text, instruments, map choice and the drawn position.
' Timestamps read through tafter set how often slower jobs run: layout checks every 3 seconds,
' breadcrumbs and spoken position each minute, and serial-port probing while no GPS data arrives.
' The private fields hold values from the previous pass, so every "changed" test depends on them
' persisting between calls.
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    Dim _cycleFlag As Integer
    ''' <summary>
    ''' Counts 0 to 3 on slow passes; the port probe runs only when it is 0, so one probe happens
    ''' every fourth slow pass.
    ''' </summary>
    Dim _gpsFindStep As Integer
    ''' <summary>
    ''' The fix status letter seen last pass, so instruments are redrawn only when that letter
    ''' changes.
    ''' </summary>
    Dim _lastFixStatus As String
    ''' <summary>
    ''' Form width seen at the last slow pass; a different width triggers the full relayout.
    ''' </summary>
    Dim _lastWidthPixels As Integer
    ''' <summary>
    ''' Time of the last slow pass; passes at least 3 seconds apart set cenmap, which gates layout,
    ''' automatic map work and port probing.
    ''' </summary>
    Dim _lastSlowPassTime As Single
    Dim _lastMoniallTime As Single
    Dim _lastDay As Integer
    ''' <summary>
    ''' Values from the previous pass, compared each pass to decide whether anything moved;
    ''' _lastInstruTime limits instrument redraws to once per second.
    ''' </summary>
    Dim _prevLatGps, _prevLonGps, _prevOwnHeading, _prevAltFt, _prevLatX, _prevLonX, _lastInstruTime As Single

    Sub moniall()
        ' long monitoring loop calls all other regularly called subs
        On Error Resume Next
        Dim dx, dy, cosx, sinx, d1, d2, ddis As Single
        Dim secs, tev As Single
        Dim cenmap As Integer
        Dim helpmode As Integer
        ' The pass start time is kept in secs and reused below as the "now" for several timers.
        secs = seconds()
        ' While doingmore is set, the pass empties the queue by resetting both pointers and the
        ' count, then returns before any timer advances.
        If doingmore > 0 Then qpin = 1 : qpout = 1 : ninq = 0 : Exit Sub
        Dim speed2 As Double
        Dim text4, w75, del2, del3 As String
        Dim bmp1 As System.Drawing.Bitmap
        Dim cwords, gpssnow As String
        Dim dx7, dx8 As Single
        Dim tlin, tcogledp, postxt As String
        ' Cyan marks the pass as in progress; the last step repaints this indicator in the colour
        ' for the GPS state.
        dobusy(Color.Cyan, " ")
        cenmap = 0
        If tafter(_lastSlowPassTime) >= 3 Then
            cenmap = 1
            _lastSlowPassTime = seconds()
        End If

        If autopon > 0 Then
            moniautop()
        End If

        ' With the queue empty, the input pointer goes back to the first slot.
        If ninq = 0 Then qpin = 1
        hasbeenoff = 0
        ' _lastMoniallTime holds the time of the previous pass. A gap of more than 180 seconds is taken
        ' as the unit having been off, so power-on time and satellite count are reset. It must be
        ' read here before it is overwritten below.
        If _lastMoniallTime > 0 Then
            If tafter(_lastMoniallTime) > 180 Then
                hasbeenoff = 1
                tpoweron = seconds()
                nsats = 0
            End If
        End If

        _lastMoniallTime = seconds()
        ' Help is shown only on a slow pass after a power gap, with the keyboard idle over 10
        ' seconds and seconds() at least 120; dmode is set to -2 for the call and restored
        ' afterwards.
        If cenmap > 0 And hasbeenoff > 0 Then
            If tafter(tkeyboard) > 10 Then
                If seconds() >= 120 Then
                    helpmode = dmode
                    dmode = -2
                    gethelp()
                    dmode = helpmode
                End If
                nsats = 0
            End If
        End If

        Dim newdwidth As Integer
        Dim bitwmn, ny As Integer
        Dim zerolatlon As Integer
        Dim filer As System.IO.StreamReader
        Dim tlat, tlon As Single
        Dim ddummy As Integer

        Dim delta As Single

        'ccheck for date change:
        If Now.Day <> _lastDay Then
            ' _lastDay starts at 0, and Now.Day is 1 to 31, so the first pass always takes this
            ' branch and switches to mode 14 after saving the old mode in dmodewas and lastdmode.
            _lastDay = Now.Day
            dmodewas = dmode
            allbutsoff()
            _expertYesCount = 0
            lmode = 1
            lastdmode = dmode
            dmode = 14
            layout()
            showorhide()
            Me.Refresh()
        End If
        zerolatlon = 0
        ' zerolatlon is set when any of the GPS position, explore position, altitude or heading
        ' differs from the last pass, and each stored value is updated as it is compared; the
        ' prediction step further down can also set it.
        If (latgps <> _prevLatGps Or longps <> _prevLonGps) Then _prevLatGps = latgps : _prevLonGps = longps : zerolatlon = 1
        If (latx <> _prevLatX Or lonx <> _prevLonX) Then _prevLatX = latx : _prevLonX = lonx : zerolatlon = 1
        If altft <> _prevAltFt Then _prevAltFt = altft : zerolatlon = 1
        If _ownHeading <> _prevOwnHeading Then _prevOwnHeading = _ownHeading : zerolatlon = 1

        If cenmap > 0 Then
            newdwidth = Me.Width
            If newdwidth <> _lastWidthPixels Then
                _lastWidthPixels = newdwidth
                getdwidth()
                mapsize()
                For bitwmn = 1 To _mapCount
                    If tileon(bitwmn) = 0 Then
                        ' For a map that is not tiled, width is its longitude span scaled by
                        ' display width over bitmap width: a 0.5 degree span, dwidth 800 and a
                        ' 1000 pixel bitmap give 0.4.
                        mapwidth(bitwmn) = (_mapLon2(bitwmn) - _mapLon1(bitwmn)) * dwidth / _mapBitmapWidths(bitwmn)
                    End If
                Next
                layout()
                showorhide()

                mapdw = dwidth
                mapdh = dheight - 32

                bmenu.Top = CInt(dheight - bsize)
                bmenu.Left = CInt(dwidth - bsize)
                trace.Top = dheight - trace.Height
                instru.Left = 0
                ' Landscape leaves bsize on both sides of the trace line; portrait leaves 16
                ' scaled pixels on the left and bsize on the right for the menu button.
                If dwidth > dheight Then
                    trace.Left = CInt(32 * _vgaFactor)
                    trace.Width = CInt(dwidth - bsize * 2)
                Else
                    trace.Left = CInt(16 * _vgaFactor)
                    trace.Width = CInt(dwidth - bsize - 16 * _vgaFactor)
                End If

                If dmode = 10 Then
                    displaymoreinfo()
                End If

                If dmode = 13 Then
                    showtalkmenu()
                End If


            End If
        End If

        If zerolatlon > 0 Then
            Dim speedt1 As Single
            If xmode = 0 Then
                speedt1 = speed
            Else
                speedt1 = speedx
            End If
            If onmetric = 0 Then
                ' Displayed speed is a whole number: 100 km/h shows as 62 in imperial and 54 in
                ' nautical, and nautical overrides the metric setting because it is checked last.
                speed2 = Int(speedt1 / 1.61)
            Else : speed2 = Int(speedt1)
            End If
            If onnautical > 0 Then
                speed2 = Int(speedt1 / 1.8515)
            End If

            speedbox = CStr(speed2)

            tlin = " "
            tcogledp = " "
            calspdtxt(tlin, tcogledp)

            caldisdirdes()

            ' Instruments are updated at most once per second and only while visible; the time
            ' saved is the pass start time.
            If tafter(_lastInstruTime) >= 1 Then
                _lastInstruTime = secs
                If instru.Visible = True Then
                    moninstru()
                    drawinstru()
                End If
            End If
            moniwearenear() ' check if we are within a waypoint - turn on tts
        End If ' zerolatdlon
        If tafter(tcopyright) > 3 Then removemapcpr()
        If tafter(trgi) > 1 Then RgiButton.Visible = False

        ' check if tk or tap for info times out go back to map
        If tafter(tkeyboard) > 3 Then
            If dmode = 6 Then
                ' If the saved mode is also 6, mode 1 is used so the form does not stay in the
                ' tap-info mode; a visible moreinfo panel takes mode 10 instead.
                If lastdmode = 6 Then lastdmode = 1
                dmodewas = dmode
                dmode = lastdmode
                If moreinfo.Visible = True Then
                    dmodewas = dmode
                    dmode = 10
                    showorhide()
                    trace.Top = dheight - trace.Height
                    traceit(namfind)
                End If
                showorhide()

            End If
        End If

        If xmode > 0 Then
            If tafter(ttap) < texplore Then
                ' The cursor shrinks by one pixel per second since the tap: with texplore 30 and a
                ' tap 10 seconds ago it is 30+5-10 = 25, kept between 1 and the picture width;
                ' explore mode ends once texplore seconds pass.
                curpossize = CInt(texplore + 5 - (secs - ttap))
                If curpossize < 1 Then curpossize = 1
                If curpossize > curpos.Width Then curpossize = curpos.Width
                drawcurpos()
                curpos.Visible = True
            Else
                stopxmode()
            End If

        End If

        ' After 60 seconds without a GPS time update, and not straight after a power gap, the data
        ' flag is cleared so the next check announces the loss.
        If tafter(_lastGpsTime) > 60 And hasbeenoff = 0 Then
            ' start-up at turn on - just open the port and hope it works later....
            startingup = 0
            _gotGpsData = 0

            ' come to enough GPS data or enough wait, set startingup to 0
            ' - we are done startup mode

        End If


        ' Messages fire only when _gotGpsData differs from the value stored in _gotGpsDataLast, so
        ' each gain or loss is announced once.
        If _gotGpsData <> _gotGpsDataLast And hasbeenoff = 0 Then
            _gotGpsDataLast = _gotGpsData


            If _gotGpsData > 0 Then
                startingup = 0
                text4 = "I am receiving GPS data ! :-)"
                w75 = "GOTGPS.WAV"
                displayit(text4)
                playwav(w75)

                recftxt.BackColor = Color.White
                ' Playback of recorded data stops when live data arrives.
                playon = 0 : srplay.Close() : playspeed = 0

                bmp1 = New System.Drawing.Bitmap(_dataPath + "BRECORDI.BMP")
                brecordi.Image = bmp1

                gpssnow = _dataPath + "GPSSLAST.TXT"


                ' GPSSLAST.TXT holds position, time and date, altitude-available flag and altitude
                ' in metres, one per line. For example, 100 m gives 328 ft.
                If System.IO.File.Exists(gpssnow) Then


                    filer = System.IO.File.OpenText(gpssnow)

                    ' The first line is a position in the format g2latlon reads, converted to tlat
                    ' and tlon.
                    cwords = filer.ReadLine
                    Call g2latlon(cwords, tlat, tlon)
                    ' closes map - gets a new one
                    takelatlon(tlat, tlon)
                    '------------------
                    cwords = filer.ReadLine ' time and date
                    cwords = filer.ReadLine
                    altavail = CInt(cwords)

                    cwords = filer.ReadLine
                    ' Altitude is taken only when the stored value is positive.
                    If Val(cwords) > 0 Then altm = CInt(cwords) : altft = CInt(altm * 3.281)
                    filer.Close()

                    _hpCount = 0

                    ' A heading of -1 means unknown and is shown as "???" in the position trace.
                    _ownHeading = -1

                End If

            Else

                text4 = "I'm not receiving any GPS data :-("
                w75 = "NOTGPS.WAV"
                displayit(text4)
                playwav(w75)


            End If


        End If

        ' Dead reckoning: when the GPS clock moved on by under 60 seconds and speed is between 2
        ' and 200, the position tpredrgi seconds ahead is predicted. Distance in km is speed times
        ' seconds over 3600; for example 72 km/h over 10 s gives 0.2 km. Heading is converted to
        ' radians, split into north and east parts, and divided by 111.05 km per degree, with the
        ' east part also divided by the cosine of latitude. So a heading of 90 changes only the
        ' longitude.
        _lastOwnHeading = _ownHeading
        delta = _gpsClock - _gpsTimerPrevious
        If delta > 0 And delta < 60 And speed > 2 And speed < 200 Then
            zerolatlon = 1
            tev = tpredrgi
            ddis = speed * tev / 3600

            _lastOwnHeading = _ownHeading
            dx = _lastOwnHeading * 0.017453277F

            cosx = Math.Cos(dx)
            sinx = Math.Sin(dx)
            dy = ddis * sinx
            d1 = ddis * cosx
            d2 = CSng(dy / 111.05 / Math.Cos(latgps * 0.017453277F))
            dy = CSng(d1 / 111.05)

            latgpsp = latgps + dy
            longpsp = longps + d2
        End If

        ' Stored every pass, so delta always spans a single pass.
        _gpsTimerPrevious = _gpsClock

        monispeed()

        usemapmode(latpos, lonpos)

        ' ======================================================

        If zerolatlon > 0 Then
            ' Automatic map selection and panning run only on a slow pass after movement with
            ' automapsel on.
            If cenmap > 0 And automapsel > 0 Then
                automap1()
                autopan1()
                '------------------

            End If

        End If
        If zerolatlon > 0 Then
            drawcar()
            drawfindspot()
            If dmode = 4 Or dmode = 0 Then
                latlon2g(latgps, longps, owng)
                If xmode = 0 Then
                    dx7 = latgps : dx8 = longps
                Else : dx7 = latx : dx8 = lonx
                End If
                ' _positionFormat 0, 3 and 1 each pick a formatter; any other value leaves postxt
                ' unset.
                If _positionFormat = 0 Then
                    ll2txt15(dx7, dx8, postxt)
                End If
                If _positionFormat = 3 Then
                    FormatLatLonText(dx7, dx8, postxt)
                End If
                If _positionFormat = 1 Then latlon2g(dx7, dx8, postxt)
                If _ownHeading < 0 Then
                    w75 = "???"
                Else : w75 = CStr(Int(_ownHeading))
                End If

                traceit(postxt)

            End If


        End If


        ' If the clock reads earlier than tshowsay, or the unit was off, all announcement and
        ' timeout timers restart from now, so none fires straight away.
        If secs < tshowsay Or hasbeenoff > 0 Then
            tshowsay = secs
            tdroph = secs
            tlastwaw = secs
            tsaydirmov = secs
            tlastdest = secs
            tlasteta = secs
            tkeyboard = secs
            trgi = secs
            _lastGpsTime = secs
            tgooutside = secs
            tstartup = secs
            tpoweron = secs
        End If


        tev = 60
        ' Breadcrumb interval: 60 seconds live; during playback 0 when the playback time text
        ' changed, so each new record drops one, and 9999 otherwise.
        If playon > 0 Then
            If gpstimet <> _lastGpsTimeText Then
                _lastGpsTimeText = gpstimet
                tev = 0
            Else
                tev = 9999
            End If
        Else
            tev = 60
        End If
        ' drops bread crumbs every minute
        If tafter(tdroph) > tev Then
            tdroph = secs
            drophp(latgps, longps)
            DrawHotPoint(latgps, longps)
        End If

        ' says stuff
        If tafter(tshowsay) > 5 Then
            ' After 5 seconds the spoken text is cleared, unless a yes/no question is pending
            ' (negative answer), in which case the question is shown again.
            If _yesNoAnswer >= 0 Then
                saytxt.Visible = False
                saytxt.Text = ""
                phrase = ""
            Else
                saytxt.Text = _yesNoText
                phrase = _yesNoText
                saytxt.Refresh()
            End If
        End If

        If tafter(t5secmon) >= 5 Then
            t5secmon = secs
            donoroads()
        End If

        ' tev is reused here: destination announcements every 20 seconds, or 30 when more than 0.3
        ' km from the destination.
        tev = 20
        If kmdest > 0.3 Then tev = 30

        ' tev = time between way-pt and arrival
        If zerolatlon > 0 Then calclimberate()


        ' With fewer than 3 satellites these timers are held at now, so position, destination and
        ' ETA announcements wait for a fix.
        If nsats < 3 Then
            tlastwaw = seconds()
            tlastdest = seconds()
            tlasteta = seconds()
            tsaydirmov = seconds()
        End If

        _cycleFlag = 0

        ' The timer is reset even when speaking is off or no destination is set, so the check runs
        ' once per interval.
        If tafter(tlastdest) > tev Then
            If onspeak > 0 Then
                If destion > 0 Then
                    If instru.Visible = True Then drawinstru()
                    clrshowsay()
                    saydirdes()
                End If
            End If
            tlastdest = seconds()
            endphrase()
        End If
        If tafter(tlasteta) >= 60 Then
            If onspeak > 0 Then
                clrshowsay()
                calcandsayeta()

            End If
            tlasteta = seconds()
            If instru.Visible = True Then drawinstru()
            endphrase()
        End If

        ' The bad-signal prompt needs 180 seconds since the last prompt, since startup and since
        ' power-on, no recent power gap and startup mode finished.
        If tafter(tgooutside) >= 180 Then
            If tafter(tstartup) > 180 Then
                If tafter(tpoweron) > 180 Then
                    If hasbeenoff = 0 And startingup = 0 Then

                        tgooutside = seconds()

                        If onspeak > 0 Then
                            If badgps > 0 Then
                                clrshowsay()
                                sayanddisp("bad GPS signals: go outside ?", "badgps.wav")
                                showsay()
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' says our gps pos each minute
        If tafter(tlastwaw) >= 60 Then
            tlastwaw = seconds()
            If instru.Visible = True Then drawinstru()
            If onspeak > 0 Then
                stopwaw = 0 ' flag to stop whereare sayings...
                del2 = ""
                clrshowsay()
                del3 = "we are"

                If xmode = 0 Then
                    ' In explore mode the explored position is spoken instead of the GPS one.
                    saywherell(latgps, longps, del3, "weare.wav", del2)
                Else
                    saywherell(latx, lonx, del3, "weare.wav", del2)
                End If
                showsay()
                If talkalt > 0 Then sayalt() : showsay()

                stopwaw = 0 ' flag to stop whereare sayings...
            End If
        End If

        If tafter(tsaydirmov) >= 60 Then
            tsaydirmov = seconds()
            saydirmov()
        End If


        If zerolatlon > 0 Then
            ' usesoundq is saved and forced to 0 for monirgi, set to 0 again before moniref
            ' whatever monirgi left in it, then restored.
            ddummy = usesoundq
            usesoundq = 0

            monirgi()

            usesoundq = 0
            moniref()
            usesoundq = ddummy
        End If

        If cenmap > 0 Then


            ' Port search, used only while no data arrives: the COM number rises from 1 to 40,
            ' then goes back to 1 and the baud rate steps up, for example COM40 at 9600 becomes
            ' COM1 at 14400. The rate tests run from high to low so a rate changed by one test is
            ' not matched by a later one; 115200 wraps to 4800. Once data arrives, gpsfindon is
            ' cleared.
            If gpsfindon > 0 Then
                _gpsFindStep = _gpsFindStep + 1
                If _gpsFindStep > 3 Then _gpsFindStep = 0

                If _gpsFindStep = 0 Then
                    If _gotGpsData = 0 Then
                        del2 = compars.Text
                        ny = CInt(del2)
                        If ny < 40 Then
                            ny = ny + 1
                        Else
                            'check for com err
                            ny = 1
                            If comrate.Text = "115200,N,8,1" Then
                                comrate.Text = "4800,N,8,1"
                            Else
                                If comrate.Text = "57600,N,8,1" Then comrate.Text = "115200,N,8,1"
                                If comrate.Text = "56000,N,8,1" Then comrate.Text = "57600,N,8,1"
                                If comrate.Text = "38400,N,8,1" Then comrate.Text = "56000,N,8,1"
                                If comrate.Text = "19200,N,8,1" Then comrate.Text = "38400,N,8,1"
                                If comrate.Text = "14400,N,8,1" Then comrate.Text = "19200,N,8,1"
                                If comrate.Text = "9600,N,8,1" Then comrate.Text = "14400,N,8,1"
                                If comrate.Text = "4800,N,8,1" Then comrate.Text = "9600,N,8,1"
                            End If
                        End If
                        del2 = Trim(Str(ny))
                        compars.Text = del2

                        ' Restarting the GPS time gives each probed port a full 60 seconds before
                        ' the no-data timeout.
                        _lastGpsTime = seconds()


                        traceit("COM" & compars.Text & " at " & comrate.Text & " ...")

                        opencom1()

                    Else : gpsfindon = 0
                    End If

                End If

            End If
        End If
        ' Status colour: green when data arrives with status letter A, yellow for data with any
        ' other status, red for no data.
        If _gotGpsData > 0 Then
            If tavlast = "A" Then
                dobusy(Color.LightGreen, "?")
            Else : dobusy(Color.Yellow, "?")
            End If
        Else : dobusy(Color.Red, "?")
        End If

        If tavlast <> _lastFixStatus Then
            _lastFixStatus = tavlast
            If instru.Visible = True Then drawinstru()
        End If

    End Sub

End Class
