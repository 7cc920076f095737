' Handles the form's places menu, map-mode buttons, MyPlaces deletion, NME record and playback
' controls, speech toggles and the autopilot button. putinmenu loads every record of the selected
' place file into the _gazetteer arrays. It then runs ten searches, storing each result in slot 1
' to 10 of the latwhat, lonwhat, namwhat, catwhat, wavwhat, morewhat and linewhat arrays, and
' labels MenuItem2 to MenuItem11 to match. A tap on one of those items reads its slot back through
' domenutap, which also sets linemyp. The MyPlaces delete handler relies on that linemyp to choose
' the record to drop, then rebuilds the menu through newmyplaces. The yes and no buttons set
' _yesNoAnswer, which the delete handler reads after askyesno.
Imports System.IO
Imports System.Math

Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the places menu for the category in catnamsel from the file in selfile. The search
    ''' starts at the GPS fix when xmode is 0, and at latx/lonx otherwise. It ends by reloading the
    ''' background bitmap and redrawing the near-places view.
    ''' </summary>
    Sub putinmenu()
        Dim i, ix As Integer
        Dim nam1, nam, ref, we, s, bs, dir, bearing, sc1, ct, searchfor, xgtxt, ygtxt As String
        Dim xg, yg, rangle, range, latdes, longdes As Single
        Dim sfile As StreamReader
        Dim mys As String


        ' With Resume Next, a failing step (a missing file, a bad record) is skipped and the next
        ' line runs, so the menu can be left partly filled.
        On Error Resume Next

        searchfor = searchtxt

        sc1 = catnamsel
        ' MenuItem1 shows the translated category name as the header above the ten result items.
        translate(sc1, nam1)
        MenuItem1.Text = nam1
        MenuItem1.Enabled = True
        Me.Refresh()
        If xmode = 0 Then
            xg = latgps
            yg = longps
        Else
            xg = latx
            yg = lonx
        End If

        displayit("reading " + catnamsel + " ...")

        sfile = File.OpenText(_dataPath + selfile)
        ' The first two lines of the file are read and thrown away, so only records are parsed.
        mys = sfile.ReadLine()
        mys = sfile.ReadLine() ' second time to read header
        s = "ANYTHING"
        ' _gtxCount is reset so the arrays are refilled from index 1. Reading stops at an END
        ' record or at end of file.
        _gtxCount = 0
        While ((Not sfile.EndOfStream) And s <> "END")
nextline:
            mys = sfile.ReadLine()
            ' unscramble rewrites mys in place before any field is parsed.
            unscramble(mys)
            ' For example v3.4 was sometimes writing an junk file of all 0's!
            ' near LOAC dumpsite area
            If InStr(mys, mextras) > 0 Then
                GoTo nextline
            End If
            ix = 1
            ' Fields are comma-read in order: category, x grid text, y grid text, name. getstr
            ' moves ix past each field it takes.
            getstr(mys, ix, s)
            If s = "END" Then Exit While
            getstr(mys, ix, xgtxt)
            getstr(mys, ix, ygtxt)
            ' A record with x grid text is converted from an x/y grid pair. A record whose x field
            ' is empty has its position taken from the y field alone by g2latlon.
            If Len(xgtxt) > 0 Then
                XyGridToLatLon(xgtxt, ygtxt, latdes, longdes)
            Else

                g2latlon(ygtxt, latdes, longdes)
            End If
            getstr(mys, ix, nam)
            ' Everything from ix to the end of the line is kept unsplit as the reference text.
            ' When ix has run past the last character, the reference is empty.
            If Len(mys) > ix - 1 Then
                ref = Mid(mys, ix, Len(mys) - (ix) + 1)
            Else
                ref = ""
            End If

            ' The count is bumped before storing, so the arrays are 1-based and _gtxCount ends
            ' equal to the number of records kept.
            _gtxCount += 1
            _gazetteerLatitudes(_gtxCount) = latdes
            longtx(_gtxCount) = longdes
            _gazetteerCategories(_gtxCount) = s
            _gazetteerNames(_gtxCount) = nam
            _gazetteerRefs(_gtxCount) = ref
        End While
        sfile.Close()

        ' see how far in miles to the fixed destination
        displayit("searching " + catnamsel + " ...")
        ' display all the menu items
        For i = 1 To 10
            ' Each pass fills slot i of the *what arrays that domenutap reads back when a menu
            ' item is tapped. Passes 1 to 9 feed MenuItem2 to MenuItem10, and the pass where i =
            ' Slot 10 feeds MenuItem11.
            dosearch(searchfor, xg, yg, selfile, latdes, longdes, nam, s, we, range, rangle, ref)
            ' linemyp as dosearch leaves it is copied to linewhat(i), so a tap on this item can
            ' restore the record number used by the MyPlaces delete handler.
            latwhat(i) = latdes
            lonwhat(i) = longdes
            namwhat(i) = nam
            catwhat(i) = s
            wavwhat(i) = we
            morewhat(i) = ref
            linewhat(i) = linemyp
            ' range is in km. Metric: 3.47 gives Int(34.7)/10 = 3.4 km, while 0.256 gives 256
            ' metres ("m" in portrait, where the screen is narrower). Str puts a leading space
            ' before positive numbers, which separates the name from the distance.
            If onmetric > 0 Then
                If range >= 1 Then
                    sc1 = Str(Int(range * 10) / 10) + " km"
                ElseIf dwidth < dheight Then
                    sc1 = Str(Int(range * 1000)) + "m"
                Else
                    sc1 = Str(Int(range * 1000)) + " metres"
                End If

            Else
                ' Imperial uses 1.61 km per mile, and the switch to yards is at 2 km, not 2 miles.
                ' A range of 5 km gives Int(31.05)/10 = 3.1 miles. A range of 1 km gives
                ' Int(1093.2) = 1093 yards.
                If range >= 2 Then
                    sc1 = Str(Int((range / 1.61) * 10) / 10) + " miles"
                Else
                    sc1 = Str(Int((range / 1.61) * 1760)) + " yards"
                End If

            End If

            sc1 = nam + sc1
            ' The angle is turned 180 degrees before it is named, for example 250 becomes 430 and
            ' then 70. Exactly 360 is left as 360 because the test is strictly greater than.
            rangle += 180
            If rangle > 360 Then rangle -= 360
            getdir(rangle, bs, dir, bearing)

            ' Portrait screens and metric mode show the bearing text. Landscape imperial shows the
            ' direction text with its last three characters cut off.
            If dwidth < dheight Or onmetric > 0 Then
                sc1 = sc1 + bearing
            Else
                dir = Mid(dir, 1, Len(dir) - 3)
                sc1 = sc1 + dir
            End If

            translate(sc1, nam1)
            ' A trailing " *" marks items that carry reference text for the more-info button. A
            ' "NULL" name blanks the item, so that menu line is empty.
            If Len(ref) > 0 Then nam1 = nam1 + " *"
            If nam = "NULL" Then nam1 = ""

            If i = 1 Then MenuItem2.Text = nam1
            If i = 2 Then MenuItem3.Text = nam1
            If i = 3 Then MenuItem4.Text = nam1
            If i = 4 Then MenuItem5.Text = nam1
            If i = 5 Then MenuItem6.Text = nam1
            If i = 6 Then MenuItem7.Text = nam1
            If i = 7 Then MenuItem8.Text = nam1
            If i = 8 Then MenuItem9.Text = nam1
            If i = 9 Then MenuItem10.Text = nam1
            If i = 10 Then MenuItem11.Text = nam1


            displayit(nam1)
            If i = 1 Then
                ' The first item's text is kept in ct and displayed again after the loop, so the
                ' nearest entry is the last message left on screen.
                ct = nam1
            End If
        Next

        displayit(ct)

        ' read in GB, NY or UM background bitmap
        Dim mapbitNM As System.Drawing.Bitmap
        mapbitNM = New System.Drawing.Bitmap(_dataPath + mapbmp)
        ' mapbit is replaced only when a new Bitmap object exists. It is then assigned to the
        ' picture box either way.
        If mapbitNM IsNot Nothing Then mapbit = mapbitNM

        MapPicture.Image = mapbit

        drawnearmenu()

    End Sub


    ''' <summary>
    ''' dmode is saved in dmodewas before the buttons are switched off, then display mode 9 is
    ''' shown.
    ''' </summary>
    Private Sub BUTMAP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTMAP.Click

        On Error Resume Next
        buttonfeedback(2)
        dmodewas = dmode
        dobutsoff()

        dmode = 9
        showorhide()
    End Sub



    Private Sub BMAPGPS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapGpsButton.Click
        On Error Resume Next
        ' show the map
        buttonfeedback(6)
        ' ttap is set 300 seconds back from now before the map is shown.
        ttap = seconds() - 300
        stopxmode()
        mapmode = 0
        showorhide()

        ' Map mode 0 is the GPS-centred map. A portrait screen also zooms in one step.
        If dheight > dwidth Then zoomin()
    End Sub

    ''' <summary>
    ''' Map mode 1 frames both the GPS fix and the destination. It centres on the plain average of
    ''' the two positions; for example, latitudes 51 and 53 give a centre of 52.
    ''' </summary>
    Private Sub BMAPGPSD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapGpsDesButton.Click
        On Error Resume Next
        ' show the map
        buttonfeedback(5)
        ttap = seconds() - 300
        stopxmode()
        mapmode = 1
        Dim nowdir, nowdist, nowzoom As Single
        lllltorb(latgps, longps, latdest, londest, nowdir, nowdist)
        nowzoom = 1.0
        ' _minMapWidth is cleared before automapll so that no earlier minimum width is applied
        ' when the map is sized for both points.
        _minMapWidth = 0.0
        Dim mididdlon, mididlat As Single
        mididlat = (latgps + latdest) / 2.0
        mididdlon = (longps + londest) / 2.0
        ' showorhide runs before automapll and autopanll, so the map is made visible under mode 1
        ' before it is sized and panned.
        showorhide()
        automapll(mididlat, mididdlon)
        autopanll(mididlat, mididdlon)
    End Sub
    Private Sub BMAPDES_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BMAPDES.Click
        buttonfeedback(4)
        ttap = seconds() - 300
        stopxmode()
        mapmode = 2
        showorhide()
        ' Mode 2 centres on the destination and always zooms in one step, whatever the screen
        ' orientation.
        zoomin()
    End Sub

    Private Sub BMAPFIND_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BMAPFIND.Click
        buttonfeedback(3)
        ' The FIND button toggles: a second press restores the mode saved in _mapModeBeforeFind,
        ' and the first press saves the current mode and enters mode 3.
        If mapmode = 3 Then
            mapmode = _mapModeBeforeFind
        Else
            _mapModeBeforeFind = mapmode
            mapmode = 3
        End If
        ttap = seconds() - 300
        stopxmode()
        showorhide()
    End Sub

    ''' <summary>
    ''' Deletes the record numbered linemyp from GPSS.GTX in two passes. All records up to the END
    ''' line are copied to TMP.GTX, then copied back while the chosen record is skipped.
    ''' </summary>
    Private Sub bdelmyp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteMyPlacePicture.Click
        On Error Resume Next
        ' find the currently selected place in our gpss.gtx file and delete it
        Dim mys, nslash, gtxsrc As String
        Dim sr1, srp As StreamReader
        Dim sr2, srp2 As StreamWriter
        Dim i, linectr, mpdim As Integer
        Dim s, s1 As String
        ' linemyp is 0 until a place has been chosen from the menu, and after every delete, so
        ' nothing is removed without a fresh FIND.
        If linemyp = 0 Then
            s = "Sorry. You must first FIND a place in MyPlaces."
            translate(s, s1)
            MsgBox(s1, MsgBoxStyle.OkOnly)
            Exit Sub

        End If
        ' Record numbers 1 to 6 are refused, so the first six records of MyPlaces can never be
        ' deleted here.
        If linemyp <= 6 Then
            s = "Sorry. I must not delete everything in MyPlaces."

            translate(s, s1)
            MsgBox(s1, MsgBoxStyle.OkOnly)
            Exit Sub


        End If

        ' The current map mode is saved in i and mode 3 is forced, so the place about to be
        ' deleted is on the map during the question. Both answers restore the saved mode.
        i = mapmode
        mapmode = 3
        automap1()
        autopan1()
        s = "are you sure we should delete " + namfind + " ?"
        translate(s, s1)
        _yesNoText = s1


        clrshowsay()
        sayanddisp((s1), "SUREDEL.WAV")
        endphrase()

        ' The answer comes back through _yesNoAnswer, which the YES and NO button handlers set to
        ' 1 or 0.
        askyesno()
        If _yesNoAnswer = 0 Then
            mapmode = i
            Exit Sub
        End If
        mapmode = i
        ' mpdim caps both copy passes at 10000 lines, so a file with no END line cannot be copied
        ' without limit.
        mpdim = 10000
        nslash = _dataPath + "GPSS.GTX"

        gtxsrc = _dataPath + "TMP.GTX"

        ' A missing MyPlaces file is created with two header lines and an END line, so the copy
        ' below has a terminator to stop at.
        If File.Exists(_dataPath + "GPSS.GTX") = False Then
            Dim wtr As StreamWriter
            wtr = File.AppendText(_dataPath + "GPSS.GTX")
            wtr.WriteLine("GPSS.GTX Myplaces for use by GPSS or GPSSppc")
            wtr.WriteLine("(c) Sample Maker www.mapsoftware.example")
            wtr.WriteLine("END,END,END,END,END")
            wtr.Close()
        End If

        ' delete TMP.GTX if present
        Err.Clear()
        File.Delete(_dataPath + "TMP.GTX")
        sr1 = File.OpenText(_dataPath + "GPSS.GTX")
        ' create blank TMP.GTX
        sr2 = File.AppendText(_dataPath + "TMP.GTX")
        linectr = 0
        While Not sr1.EndOfStream
            mys = sr1.ReadLine()
            linectr += 1
            If linectr > mpdim Then
                SayError("Error copying GPSS.GTX to TMP.GTX")
                sr1.Close() : sr2.Close()
                Exit Sub
            End If


            ' Copying stops at the first line containing "END,END". Any lines after it are
            ' dropped, and one fresh END line is written afterwards. A blank line aborts the
            ' delete and leaves GPSS.GTX as it was.
            If InStr(mys, "END,END") = 0 Then
                sr2.WriteLine(mys)
                If Len(mys) = 0 Then
                    SayError("Error: blank line in GPSS.GTX")
                    sr1.Close() : sr2.Close()
                    Exit Sub
                End If
            Else
                Exit While
            End If
        End While

        sr1.Close()
        sr2.WriteLine("END,END,END,END,END")
        sr2.Close()
        ' GPSS.GTX is kept when any step of the copy failed.
        If Err.Number <> 0 Then SayError("Error copying GPSS.GTX to TMP.GTX") : Exit Sub
        ' delete the old GPSS.GTX
        File.Delete(_dataPath + "GPSS.GTX")
        ' create new blank GPSS.GTX
        ' read from TMP.GTX this time
        srp = File.OpenText(_dataPath + "TMP.GTX")
        srp2 = File.AppendText(_dataPath + "GPSS.GTX")
        ' original, intending to stop at blank, found line zero is a blank
        linectr = -2
        While Not srp.EndOfStream
            mys = srp.ReadLine()
            linectr += 1
            ' This abort leaves GPSS.GTX only partly written, with both streams of this pass still
            ' open.
            If linectr > mpdim Then
                SayError("Error copying TMP.GTX to GPSS.GTX.")
                Exit Sub
            End If
            'When you reach the line to delete, do NOT copy it
            '(losing it!)
            If linectr <> linemyp Then srp2.WriteLine(mys)

        End While
        srp.Close()
        srp2.Close()

        ' The menu is rebuilt from the new file before linemyp is cleared.
        newmyplaces()
        ' The deleted record's number now names the next record, so a new FIND is needed.
        linemyp = 0
        sayok()
    End Sub

    ''' <summary>
    ''' Only when MyPlaces is the selected file does this clear the search text, nfound and the 100
    ''' ifound flags, then rebuild the menu from the edited file.
    ''' </summary>
    Sub newmyplaces()
        Dim i As Integer
        If UCase(selfile) = "GPSS.GTX" Then
            'file selected is MyPlaces
            ' search the files
            searchtxt = ""
            nfound = 0
            For i = 1 To 100
                ifound(i) = 0
            Next
            ' putinmenu leaves linemyp at its 10th search, so the found place's record is kept.
            i = linemyp
            putinmenu()
            linemyp = i

        End If

    End Sub

    ''' <summary>
    ''' Steps through the what-menu pages, wrapping from the last page back to 1. The menu is
    ''' shifted up one screen height per page; with 3 pages and dheight 320, page 2 sets Top to
    ''' -320. The page button sits at the right on every page but the last, where it moves to the
    ''' left edge.
    ''' </summary>
    Private Sub bwhatpage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bwhatpage.Click

        On Error Resume Next
        nwhatpage += 1
        If nwhatpage > nwhatpages Then
            nwhatpage = 1

        End If
        If nwhatpage < nwhatpages Then
            bwhatpage.Left = dwidth - bwhatpage.Width
        Else

            bwhatpage.Left = 0
        End If
        whatmenu.Top = -(nwhatpage - 1) * dheight
    End Sub

    ''' <summary>
    ''' Pause keeps the current speed in lastplayspeed and sets playspeed to 0. Resume restores it.
    ''' The sign of the speed picks the forward or reverse label.
    ''' </summary>
    Sub dobutpause()
        On Error Resume Next
        'deal with the Pause button
        If playspeed <> 0 Then
            lastplayspeed = playspeed
            playspeed = 0
            displayit("||")
        Else
            playspeed = lastplayspeed
            If playspeed > 0 Then
                displayit("x" + Str(playspeed) + " >>")
            Else
                displayit("<< x" + Str(playspeed))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ends playback or recording, whichever is on. Playback also sets Timer1 back to a 500 ms
    ''' interval and closes the playback reader. Both cases reset the record-file box colour and the
    ''' record button image.
    ''' </summary>
    Public Sub dobutstop()
        On Error Resume Next
        'stop anything playing or recording
        If playon > 0 Then
            playon = 0
            Timer1.Interval = 500
            srplay.Close()
            sayanddisp("stopping play back of " + playfile, "OK.WAV")
        End If

        If recon > 0 Then
            recon = 0
            sayanddisp("I'm not recording GPS data to " + recfile, "OK.WAV")
        End If

        recftxt.BackColor = Color.White

        Dim aa As New System.Drawing.Bitmap(_dataPath + "BRECORDI.BMP")
        brecordi.Image = aa


    End Sub


    Private Sub saytxt_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles saytxt.ParentChanged

    End Sub

    Private Sub saytxt_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles saytxt.MouseDown

        On Error Resume Next
        ' Touching the spoken-text box sets stophelp, the same flag the more-info button sets to
        ' stop help in progress.
        stophelp = 1
    End Sub


    ''' <summary>
    ''' Toggles the GPS port search. A second press only clears gpsfindon. A first press resets the
    ''' received-data markers and opens port 1 at 4800 baud, no parity, 8 data bits, 1 stop bit.
    ''' </summary>
    Private Sub gpsfindcmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GpsFindCommand.Click
        On Error Resume Next
        If noexperi > 0 Then
            donoexperi()
            Exit Sub
        End If

        If gpsfindon > 0 Then
            gpsfindon = 0
            Exit Sub
        End If
        _gotGpsData = 0

        _lastGpsTime = seconds()
        _gotGpsDataLast = 0

        gpsfindon = 1
        compars.Text = "1"
        comrate.Text = "4800,N,8,1"
        _lastGpsTime = seconds()
        traceit("COM" + compars.Text + " at " + comrate.Text + " ...")

        opencom1()

    End Sub

    Private Sub moreinfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles moreinfo.Click
        Dim filename As String
        On Error Resume Next
        Application.DoEvents()
        ' doingmore above 0 means more-info output is already running. This press clears it to
        ' abort instead of starting again.
        If doingmore > 0 Then
            'aborts if pressed second time
            doingmore = 0
            Exit Sub
        End If
        ' A ref ending in "#" shows text info. Otherwise <ref>.WAV under _dataPath is played if it
        ' exists, and MORENOTA.WAV if not.
        If Mid(refmorefind, Len(refmorefind), 1) = "#" Then
            displaymoreinfo()
            Exit Sub

        End If
        ' While help is in progress, a press on this button only asks help to stop, and no WAV is
        ' played.
        If helpinprogress > 0 Then
            stophelp = 1
            Exit Sub
        End If
        filename = refmorefind + ".WAV"
        If File.Exists(_dataPath + filename) Then
            playwav(filename)
            Exit Sub
        End If

        playwav("MORENOTA.WAV")

    End Sub

    ''' <summary>
    ''' Each of the six home buttons passes its own number, 1 to 6, to dohomes.
    ''' </summary>
    Private Sub bhome1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome1.Click
        On Error Resume Next
        dohomes(1)
    End Sub

    Private Sub bhome2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome2.Click
        On Error Resume Next
        dohomes(2)

    End Sub

    Private Sub bhome3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome3.Click
        On Error Resume Next
        dohomes(3)
    End Sub

    Private Sub bhome4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome4.Click
        On Error Resume Next
        dohomes(4)
    End Sub

    Private Sub bhome5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome5.Click
        On Error Resume Next
        dohomes(5)
    End Sub


    Private Sub bhome6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhome6.Click
        On Error Resume Next
        dohomes(6)

    End Sub

    ''' <summary>
    ''' A tap on the talk menu picks a row by dividing the Y position by the row height. With bsize
    ''' 40 and _vgaFactor 1, rows are 42 pixels, so y = 100 gives row 2 and toggles talktod.
    ''' </summary>
    Private Sub talkmenu__MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles talkmenu.MouseDown
        On Error Resume Next
        Dim ny As Single
        Dim nz, nid As Integer
        ny = e.Y
        nz = Int(ny / (bsize + 2 * _vgaFactor))
        ' Rows beyond nid (5 in portrait, 4 in landscape) switch every speech option at once. In
        ' landscape, row 5 falls in that group, so talkgeo has no row of its own there.
        If dheight > dwidth Then
            nid = 5
        Else
            nid = 4
        End If

        If nz > nid Then
            ' The all-rows toggle follows talkwaw alone: if talkwaw is on, everything goes off;
            ' otherwise everything goes on.
            If talkwaw > 0 Then
                talkwaw = 0
                talkvel = 0
                talktod = 0
                talketa = 0
                talkalt = 0
                talkgeo = 0
                onspeak = 0
            Else
                talkwaw = 1
                talkvel = 1
                talktod = 1
                talketa = 1
                talkalt = 1
                talkgeo = 1
                onspeak = 1
            End If
        Else
            If nz = 0 Then
                If talkwaw = 0 Then
                    talkwaw = 1
                Else
                    talkwaw = 0
                End If
            End If

            If nz = 1 Then
                If talkvel = 0 Then
                    talkvel = 1
                Else
                    talkvel = 0
                End If
            End If

            If nz = 2 Then
                If talktod = 0 Then
                    talktod = 1
                Else
                    talktod = 0
                End If
            End If

            If nz = 3 Then
                If talketa = 0 Then
                    talketa = 1
                Else
                    talketa = 0
                End If
            End If

            If nz = 4 Then
                If talkalt = 0 Then
                    talkalt = 1
                Else
                    talkalt = 0
                End If
            End If

            If nz = 5 Then
                If talkgeo = 0 Then
                    talkgeo = 1
                Else
                    talkgeo = 0
                End If
            End If

        End If

        ' onspeak is recomputed from the six flags, so speech is on exactly when at least one of
        ' them is 1.
        If talkwaw + talkvel + talktod + talketa + talkalt + talkgeo = 0 Then
            onspeak = 0
        Else
            onspeak = 1
        End If

        showtalkmenu()
    End Sub

    Private Sub btalkwaw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TalkWawButton.Click
        On Error Resume Next
        ' Each talk button flips its flag with 1 - x, which assumes the flag holds 0 or 1. Unlike
        ' the menu tap, these handlers leave onspeak unchanged.
        talkwaw = 1 - talkwaw
        showtalkmenu()
    End Sub

    Private Sub btalkvel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btalkvel.Click
        On Error Resume Next
        talkvel = 1 - talkvel
        showtalkmenu()
    End Sub

    Private Sub btalketa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btalketa.Click
        On Error Resume Next
        talketa = 1 - talketa

        showtalkmenu()
    End Sub

    Private Sub btalkalt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btalkalt.Click
        On Error Resume Next
        talkalt = 1 - talkalt
        showtalkmenu()
    End Sub

    Private Sub btalktod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btalktod.Click
        On Error Resume Next
        talktod = 1 - talktod
        showtalkmenu()
    End Sub

    Private Sub btalkgeo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TalkGeoButton.Click
        On Error Resume Next
        talkgeo = 1 - talkgeo
        showtalkmenu()
    End Sub

    ''' <summary>
    ''' Restores default units and speech options: metric, non-nautical, language 0, speech on with
    ''' altitude and geo off. Both settings stores are saved, and the talk button image is reset.
    ''' </summary>
    Private Sub resetcmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles resetcmd.Click

        onmetric = 1
        showunits()

        onnautical = 0

        language = 0

        onspeak = 1
        talkwaw = 1
        talkvel = 1
        talktod = 1
        talketa = 1
        talkalt = 0
        talkgeo = 0
        savecfg()
        savecom()

        Dim aa As New System.Drawing.Bitmap(_dataPath & "BOKSPEAK.BMP")


        TalkMenuButton.Image = aa
        TalkMenuButton.Refresh()

    End Sub


    ''' <summary>
    ''' The MyPlaces home view (display mode 11, with nexthomeg "HOME2MYP") is opened only when at
    ''' least one home exists. Otherwise only the buttons are switched off.
    ''' </summary>
    Private Sub butmyph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butmyph.Click

        On Error Resume Next
        nexthomeg = ""
        buttonfeedback(6)

        dmodewas = dmode
        dobutsoff()
        If nhomes > 0 Then
            nexthomeg = "HOME2MYP"
            lastdmode = dmode
            dmode = 11
            layout()

            showorhide()
        Else

        End If

    End Sub
    Private Sub recftxt_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles recftxt.TextChanged

    End Sub

    Private Sub recftxt_click()



    End Sub

    ''' <summary>
    ''' Lets the user pick a recorded .NME file. The name after the last "\" or "/" is put in the
    ''' record-file box, so "\Data\TRIP.NME" gives "TRIP.NME".
    ''' </summary>
    Private Sub filecmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles filecmd.Click
        On Error Resume Next

        buttonfeedback(0)

        Dim mys As String
        Dim i As Integer
        Dim myn As String


        opennmefile.InitialDirectory = _dataPath
        mys = " recorded GPS data"
        translate(mys, myn)
        opennmefile.Filter = "NME" + myn + "|*.nme;*.NME"
        opennmefile.ShowDialog()
        mys = opennmefile.FileName
        myn = mys
        For i = Len(myn) To 1 Step -1
            If Mid(myn, i, 1) = "\" Or Mid(myn, i, 1) = "/" Then
                myn = Mid(myn, i + 1, Len(myn) - i)
                Exit For
            End If
        Next
        ' Only .NME files whose full path contains _dataPath are accepted, case ignored. myn holds the
        ' part after the last "\" or "/".
        If InStr(UCase(myn), ".NME") > 0 Then
            If InStr(UCase(mys), UCase(_dataPath)) > 0 Then
                recftxt.Text = myn
            Else
                mys = "Sorry - due to a limitation in the Microsoft Compact Framework,"
                mys = mys + " you may only select NME files from " + _dataPath
                translate(mys, myn)
                MsgBox(myn, MsgBoxStyle.OkOnly)
            End If
        End If


        opennmefile.Dispose()
    End Sub    'filecmd


    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        domenutap(1)
    End Sub

    ''' <summary>
    ''' Reads back the menu slot i that putinmenu filled and sets linemyp from it, even for an empty
    ''' slot. Only a slot whose name is not "NULL" is converted to grid text by latlon2g and passed
    ''' to dogotfind as the found place.
    ''' </summary>
    Sub domenutap(ByVal i As Integer)

        Dim lat, lon, latgps As String
        Dim nam, ref, wave As String
        On Error Resume Next


        lat = latwhat(i)

        lon = lonwhat(i)
        nam = namwhat(i)
        wave = wavwhat(i)
        linemyp = linewhat(i)
        If nam <> "NULL" Then
            ref = morewhat(i)
            latlon2g(lat, lon, latgps)
            dogotfind(lat, lon, nam, wave, latgps, ref, 0)


        End If
    End Sub
    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        domenutap(2)

    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        domenutap(3)
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        domenutap(4)
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        domenutap(5)
    End Sub

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        domenutap(6)
    End Sub

    ''' <summary>
    ''' MenuItem1 is the category header set by putinmenu, so tapping it does nothing. MenuItem2 to
    ''' MenuItem11 map to slots 1 to 10.
    ''' </summary>
    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click

    End Sub

    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        domenutap(8)
    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        domenutap(7)
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        domenutap(9)
    End Sub

    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click

        domenutap(10)

    End Sub


    Private Sub BUTREC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTREC.Click
        dobutrec()
    End Sub
    ''' <summary>
    ''' Starts recording only when it is off and GPS data has arrived. When recording is already on,
    ''' the call does nothing, since stopping is done by dobutstop.
    ''' </summary>
    Public Sub dobutrec()

        On Error Resume Next
        buttonfeedback(0)

        If recon = 0 Then
            'start recording incoming GPS data from the com port
            If _gotGpsData > 0 Then
                recftxt.BackColor = Color.Red

                recfile = recftxt.Text

                recon = 1
                'start an event timer to record regularly on the com port
                playon = 0
                Timer1.Interval = 500
                lastwhen = 0
                Dim aa2 As New System.Drawing.Bitmap(_dataPath + "BRECISON.BMP")
                brecordi.Image = aa2

                sayanddisp("I am recording GPS data to " + recfile, "OK.WAV")

            Else
                sayerror("we need the GPS to be working")
            End If
            Exit Sub
        End If
    End Sub

    Private Sub butstop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butstop.Click
        dobutstop()
        Exit Sub
    End Sub


    Private Sub BUTPLAY_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTPLAY.Click
        dobutplay()
    End Sub

    Private Sub BUTPAUSE_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTPAUSE.Click
        dobutpause()
    End Sub

    Private Sub BUTRWD_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTRWD.Click
        ' speed up play back
        dobutrwd()
    End Sub

    Private Sub BUTFWD_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUTFWD.Click

        dobutfwd()
    End Sub

    ''' <summary>
    ''' Reads the wind box. Text with a decimal point sets the wave height in kwind. A negative
    ''' whole number runs a servo test. Any other value toggles the autopilot.
    ''' </summary>
    Private Sub apcmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutopilotButton.Click
        Dim ss As String
        Dim iz, svan, swing, wi As Integer
        Dim dltwp, rvan, rw, rb As Single

        buttonfeedback(0)
        If noexperi > 0 Then
            donoexperi()
            Exit Sub
        End If
        ss = apwindt.Text
        If InStr(ss, ".") > 0 Then
            kwind = Val(ss)           ''wave height in metres

        Else
            bwind = Val(apwindt.Text)

            ' A value from -1 to -199 drives servos 0 to 3 all to its absolute value; for example,
            ' -64 sends 64 to each.
            If bwind < 0 Then

                ' AUTOTEST
                If bwind > -200 Then

                    toservo(0, -bwind)
                    toservo(1, -bwind)
                    toservo(2, -bwind)
                    toservo(3, -bwind)


                Else
                    dltwp = 360.0
                    If File.Exists(_dataPath + "AUTOP.TXT") Then
                        Dim sr As StreamReader
                        sr = File.OpenText(_dataPath + "AUTOP.TXT")
                        'rubbish line
                        ss = sr.ReadLine()
                        ' line number of waypoint
                        nowp = sr.ReadLine()


                        For iz = 1 To nowp
                            ' skip to the required waypoint record
                            ss = sr.ReadLine()

                        Next
                        ss = sr.ReadLine()
                        ss = sr.ReadLine()
                        ' two reads for all the data we want
                        dltwp = ss
                        sr.Close()
                    End If
                    ' Sweeps the vane from -180 to 180 degrees in steps of 15, 25 steps in all.
                    ' The wing angle is the vane plus or minus 25 degrees, clamped to 90..180 on
                    ' the positive side and -180..-90 on the negative side.
                    rvan = -180.0
                    While rvan <= 180
                        If rvan > 0.0 Then

                            rw = rvan + 25.0
                            If rw > 180.0 Then rw = 180.0
                            If rw < 90.0 Then rw = 90.0

                        Else
                            rw = rvan - 25.0
                            If rw < -180.0 Then rw = -180.0
                            If rw > -90.0 Then rw = -90.0
                        End If
                        rw = Int(rw)

                        ' The vane servo value is centred on 64. With dltwp 360, a vane of -180
                        ' gives 64 + 63 = 127 and a vane of 180 gives 1.
                        svan = 64.0 - (rvan * 126 / Abs(dltwp))

                        ' Wing angle 90 maps to 1 and 180 to 64. Wing angle -180 maps to 64 and
                        ' -90 to 127. Storing into the Integer swing rounds the fraction.
                        If rw > 0 Then
                            swing = (rw - 90.0) * 63 / 90.0 + 1.0
                        Else
                            swing = (180 + rw) * 63 / 90.0 + 64
                        End If
                        ' The usesoundq setting is saved and zeroed for each step, then restored
                        ' at the end of the step.
                        iz = usesoundq
                        usesoundq = 0
                        If bwind <> -888 Then

                            clrshowsay()
                            ss = "Vane:" + Trim(Str(rvan)) + " Wing:" + Trim(Str(rw)) + " Servo:" + Trim(Str(swing))
                            displayit(ss)
                            sound("AUTOPVAN.WAV")
                            sayinteger(Trim(Str(rvan)))
                            endphrase()
                            toservo(0, svan)
                        End If
                        ' Only the value -888 replaces the swept vane with a random angle from
                        ' -180 to 178. Any other value at or below -200 uses the swept angle.
                        If bwind = -888 Then
                            ' to keep it interesting, set the vane to a random direction also

                            rb = Int(Rnd() * 359) - 180.0
                            svan = 64.0 - (rb * 126 / Abs(dltwp))

                            clrshowsay()
                            ss = "Vane:" + Trim(Str(rb)) + " Wing:" + Trim(Str(rw)) + " Servo:" + Trim(Str(swing))
                            displayit(ss)
                            sound("AUTOPVAN.WAV")
                            sayinteger(Trim(Str(rb)))
                            endphrase()
                            toservo(0, svan)

                        End If

                        ' Servo 2 takes one of three positions by vane angle: 107 below 45
                        ' degrees, 64 from 45 to under 135, and 20 from 135 up.
                        If Abs(rvan) < 45 Then
                            toservo(2, 107)

                        End If

                        If Abs(rvan) >= 135 Then
                            toservo(2, 20)

                        End If

                        If Abs(rvan) >= 45 And Abs(rvan) < 135 Then
                            toservo(2, 64)

                        End If
                        usesoundq = iz
                        rvan = rvan + 15.0

                    End While


                End If

                Exit Sub


            End If

            ' toggle the autopilot on or off
            autopon = 1 - autopon
            clrshowsay()
            If autopon > 0 Then
                AutopilotButton.BackColor = Color.LightGreen
                sayanddisp("Autopilot is ON", "AUTOPON.WAV")
                ' set sailing dir to here, bot for waypoints and tack searches
                If xmode = 0 Then
                    latautop = latgps
                    lonautop = longps
                    bautop = _ownHeading
                Else
                    latautop = latx
                    lonautop = lonx
                    bautop = hdgx
                End If
                bwind = Val(apwindt.Text)
                vautop = 0
                ' tautop is set 50 seconds in the past.
                tautop = seconds() - 50
                tdautop = 60
                tdtide = 0
                autoptide = 0
                dlattide = 0
                dlontide = 0


                For wi = 1 To maxnowp
                    wpdone(wi) = 0
                Next
            Else
                AutopilotButton.BackColor = Color.LightGray
                sayanddisp("Autopilot is OFF", "AUTOPOFF.WAV")
                ' Switching off deletes AUTOPDAT.TXT.
                File.Delete(_dataPath + "AUTOPDAT.TXT")
            End If
            endphrase()

            Exit Sub

        End If
    End Sub    'apcmd_click

    Private Sub nocmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoButton.Click
        ' Both answer buttons hide themselves and the other button, and DoEvents processes pending
        ' messages before returning.
        _yesNoAnswer = 0
        YesButton.Visible = False
        NoButton.Visible = False
        Application.DoEvents()
    End Sub

    Private Sub yescmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles YesButton.Click
        _yesNoAnswer = 1

        YesButton.Visible = False
        NoButton.Visible = False
        Application.DoEvents()

    End Sub


End Class

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Null until first requested, then holds the one ResourceManager the property hands out.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' When left as Nothing, resource lookups use the current thread's UI culture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager for "GPSS.Resources" is created on the first access and reused after
                ' that.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GPSS.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace
