' Handles the form's buttons and timers: playback speed, spoken help, serial dial-up, units,
' language, platform, homes, saved places and the category menu. Messages to speak or show go into
' a circular queue (soundq with qpin, qpout and ninq). qsound adds items to it and Timer3 takes
' out one item per tick. While gethelp runs, helpinprogress holds back that queue, and stophelp,
' set by a tap, ends it. Saving a place copies GPSS.GTX into TMP.GTX up to its END line, adds an
' "L,," record and a new END line, copies the result back and calls newmyplaces. butcat draws the
' category pages from gpssfind.txt, and whatmenu_MouseDown maps a tap on them back to an entry of
' that file.
Imports System.IO


Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form



    Sub dobutrwd()

        On Error Resume Next
        buttonfeedback(0)

        ' Each press steps the speed 4, 2, 1, 0 (pause), -1, -2, -4 and so on. A value between
        ' 0 and 1 matches no branch and is left as it is.
        If playspeed > 1 Then
            playspeed *= 0.5!
            displayit("x" & Str(playspeed) & " >>")
            Exit Sub
        End If

        If playspeed < 0 Then
            playspeed *= 2
            displayit("<< x" & Str(-playspeed))
            Exit Sub
        End If

        If playspeed = 0 Then
            playspeed = -1
            displayit("<< x" & Str(-playspeed))
            Exit Sub
        End If

        If playspeed = 1 Then
            ' lastplayspeed keeps the 1 so dobutfwd can resume at it: doubling a speed of 0 still
            ' gives 0.
            lastplayspeed = playspeed : playspeed = 0
            displayit("||")
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Starts play if it is off, then doubles the speed. For example 1 becomes 2 and 2 becomes 4. A
    ''' negative speed is doubled too, so -2 becomes -4.
    ''' </summary>
    Sub dobutfwd()

        On Error Resume Next
        buttonfeedback(0)

        If playon = 0 Then
            startplay()
        End If

        playspeed *= 2

        ' Resuming from pause: 0 * 2 is 0, so the speed saved by dobutrwd is used, normally 1.
        If playspeed = 0 Then
            playspeed = lastplayspeed
        End If

        displayit("x" & Str(playspeed) & " >>")

    End Sub


    ''' <summary>
    ''' The same button starts help and stops it. While gethelp runs, a tap only sets stophelp,
    ''' which the help loop checks after each DoEvents.
    ''' </summary>
    Private Sub bbusy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbusy.Click

        On Error Resume Next

        If helpinprogress > 0 Then
            stophelp = 1
            Exit Sub
        End If

        gethelp()

    End Sub

    ''' <summary>
    ''' Reads PPCHELP.TXT line by line. It shows and speaks only the lines whose first field equals
    ''' the current dmode, so each screen gets its own help. Reading stops at a line containing
    ''' END,END, at a stop request, or after 100 lines, which is reported as a file error.
    ''' </summary>
    Sub gethelp()

        Dim n, nn As Integer, fname As String
        Dim the, msg, wavsound, tsay As String, hencebut As Integer, tline As String
        Dim bmp As Bitmap
        Dim tused As String
        Dim helpmode As Integer

        On Error Resume Next


        If tafter(tkeyboard) < 10 Then Exit Sub


        ' Help is refused in dmode 6 and while _yesNoAnswer is negative. These returns come before
        ' helpinprogress is set, so no flag is left raised.
        If dmode = 6 Then Exit Sub
        If _yesNoAnswer < 0 Then Exit Sub

        tused = ""
        the = ""
        wavsound = ""
        msg = ""
        tsay = ""
        ' helpinprogress makes Timer3 leave the queue untouched and turns taps on bbusy or instru
        ' into stop requests. The method has no later exit, so the reset at its end is always
        ' reached.
        helpinprogress = 1
        usesoundq = 0
        stophelp = 0

        Dim maxhelp, firsthelp As Integer

        maxhelp = 100
        firsthelp = 0

        fname = _dataPath & "PPCHELP.TXT"
        If System.IO.File.Exists(fname) = True Then

            Dim objReader As StreamReader
            objReader = File.OpenText(fname)

            Do While objReader.EndOfStream = False

                ' DoEvents lets the tap handlers run during the loop; without it stophelp could
                ' not change until the whole file was read.
                Application.DoEvents()
                If stophelp > 0 Then Exit Do

                tline = objReader.ReadLine
                ' firsthelp counts every line read, matching or not.
                firsthelp += 1
                If firsthelp > maxhelp Then
                    sayerror("Error in file PPCHELP.TXT ?")
                    Exit Do
                End If

                n = InStr(tline, "END,END")
                If n = 0 Then

                    ' getstr reads one comma field and moves nn past it. The fields are: mode,
                    ' pointer button, message, picture, then the rest of the line as the text to
                    ' say. If that text starts with a quote, its first and last characters are
                    ' cut, so "Tap here" in quotes becomes Tap here.
                    nn = 1
                    getstr(tline, nn, tused)
                    getval(tused, helpmode)
                    getstr(tline, nn, the)
                    getval(the, hencebut)
                    getstr(tline, nn, msg)
                    getstr(tline, nn, wavsound)
                    tsay = Mid(tline, nn, Len(tline) - nn + 1)
                    If Mid(tsay, 1, 1) = Chr(34) Then tsay = Mid(tsay, 2, Len(tsay) - 2)

                    If helpmode = dmode Then

                        RgiButton.Visible = False
                        ' The fourth field is loaded as a Bitmap, not played. It is shown only if
                        ' it is longer than 2 characters and the file exists; otherwise the
                        ' picture button stays hidden.
                        If Len(wavsound) > 2 Then

                            If System.IO.File.Exists(_dataPath & wavsound) = True Then
                                bmp = New Bitmap(_dataPath & wavsound)
                                RgiButton.Height = saytxt.Top
                                RgiButton.Image = bmp
                                RgiButton.Visible = True
                                RgiButton.Refresh()

                            End If
                        End If
                        ' hencebut counts buttons from the right edge. With dwidth 240, bsize 30
                        ' and hencebut 2, Left is 240 - 60 - 30 = 150. The value 9 moves the
                        ' pointer over bbusy. The value -2 puts it at the far left below recftxt.
                        ' Any other negative value leaves it hidden.
                        helpptr.Left = dwidth - hencebut * bsize - bsize
                        helpptr.Top = bmenu.Top
                        helpptr.BringToFront()

                        If hencebut = 9 Then helpptr.Left = bbusy.Left
                        If hencebut >= 0 Then helpptr.Visible = True
                        If hencebut = -2 Then
                            helpptr.Left = 0
                            helpptr.Top = recftxt.Height
                            helpptr.Visible = True
                        End If

                        usesoundq = 0
                        ' The third field goes in the slot where the other callers pass a .WAV
                        ' name.
                        sayanddisp(tsay, msg)
                        ' The pointer is hidden only after sayanddisp returns, so it stays up
                        ' while the line is said. tlastwaw and tlastdest are then set to the
                        ' current time.
                        helpptr.Visible = False
                        tlastwaw = seconds()
                        tlastdest = seconds()
                    End If

                Else

                    Exit Do
                End If

            Loop
            ' Every early Exit Do still reaches this Close.
            objReader.Close()
        Else
            sayerror("Sorry: Help needs file PPCHELP.TXT")
        End If

        helpinprogress = 0

    End Sub

    ''' <summary>
    ''' Refused when noexperi is set. Opens the first port with gpsfindon, chaseon and mapmode all
    ''' 0; comcmd2_Click opens the second port with chaseon and mapmode at 1.
    ''' </summary>
    Private Sub comcmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comcmd.Click

        On Error Resume Next

        If noexperi > 0 Then
            donoexperi()
            Exit Sub
        End If

        gpsfindon = 0

        opencom1()

        chaseon = 0

        mapmode = 0
        afternewmap()

    End Sub

    ''' <summary>
    ''' Dials the first entry on comm2. DTR is raised before the command is written. gotconnect is
    ''' cleared and dialstat turns red until some other code reports a connection.
    ''' </summary>
    Private Sub dialbut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dialbut.Click
        On Error Resume Next

        chaseon = 1
        mapmode = 1
        afternewmap()

        lastbutton = 2
        dialname = dialname1
        dialatdt = dialatdt1
        sendtxt.Text = dialatdt
        comm2.DtrEnable = True
        gotconnect = 0
        dialstat.BackColor = Color.Red

        comm2.Write(dialatdt + vbCr)


        displayit("calling " + dialname + " ...")

    End Sub

    Private Sub dialbut2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dialbut2.Click
        On Error Resume Next

        chaseon = 1
        mapmode = 1
        afternewmap()

        lastbutton = 2
        dialname = dialname2
        dialatdt = dialatdt2
        sendtxt.Text = dialatdt
        comm2.DtrEnable = True
        gotconnect = 0
        dialstat.BackColor = Color.Red

        ' WriteLine adds the port's NewLine after the carriage return, where dialbut_Click writes
        ' only the carriage return.
        comm2.WriteLine(dialatdt + vbCr)


        displayit("calling " + dialname + " ...")

    End Sub

    Private Sub hangupbut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hangupbut.Click
        On Error Resume Next
        lastbutton = 2
        displayit("ending call with " + dialname + " ...")
        ' gotconnect is cleared after hangup returns.
        hangup()
        gotconnect = 0

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        GPSS_Load()

    End Sub

    Private Sub gpss_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        On Error Resume Next
        climbrate = 0

        ' The animation runs without a message loop, so each step calls Refresh to paint. The
        ' first slide moves 4 pixels a step from dwidth down to 0, which is 61 steps when dwidth
        ' is 240. After the sound, the image slides on to 40 pixels past the left edge.
        If unreg > 0 Then

            displayit("         UNREGISTERED why not get a key code ?")

            snoopy.Top = saytxt.Top
            snoopy.BringToFront()
            snoopy.Visible = True
            Dim tt As Single
            tt = dwidth

            Dim bmp As Bitmap

            Do While tt >= 0
                snoopy.Left = tt

                snoopy.Refresh()
                Me.Refresh()

                tt += -4
            Loop

            bmp = New Bitmap(_dataPath & "SNOOPY1.BMP")
            snoopy.Image = bmp
            snoopy.Refresh()

            playwav("SNOOPY.WAV")

            bmp = New Bitmap(_dataPath & "SNOOPY.BMP")
            snoopy.Image = bmp
            snoopy.Refresh()


            tt = 0
            Do
                snoopy.Left = tt
                snoopy.Refresh()
                Me.Refresh()
                tt += -2
            Loop Until tt < -40

        End If

        ' Emptying the queue and setting doingmore makes every later Timer3 tick clear the queue
        ' again, so nothing queued plays over goodbye.wav.
        qpin = 1
        qpout = 1
        ninq = 0
        doingmore = 1

        playwav("goodbye.wav")

        savecfg()

        ' stophelp and abortspeak ask any running help or speech loop to end. The form is already
        ' closing, so it is not asked to close again.
        stophelp = 1
        abortspeak = 1

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        On Error Resume Next

        If autopon = 0 Then
            ' Sends a key event with all arguments zero on each tick while autopon is 0.
            keybd_event(0, 0, 0, 0)
        End If

    End Sub

    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick

        Dim tsound As String

        On Error Resume Next

        ' With doingmore set, as it is during closing, each tick discards whatever has been
        ' queued.
        If doingmore > 0 Then
            qpin = 1
            qpout = 1
            ninq = 0
            Exit Sub
        End If

        ' While help runs, queued items wait; they are neither played nor dropped.
        If helpinprogress > 0 Then Exit Sub

        ' stopwaw discards the rest of the queue only while a "we are" sequence is playing;
        ' otherwise it has no effect here.
        If wawinprogress > 0 Then
            If stopwaw > 0 Then
                qpin = 1
                qpout = 1
                ninq = 0
                stopwaw = 0
                wawinprogress = 0
                Exit Sub
            End If
        End If

        ' An empty queue means a "we are" sequence, if any, has been said in full.
        If ninq = 0 Then qpin = 1 : wawinprogress = 0

        ' qpout is advanced before reading, matching qsound, and wraps from 100 to 1. When it
        ' reaches qpin the queue is empty and both pointers go back to 1.
        If ninq > 0 Then
            qpout += 1
            If qpout > 100 Then qpout = 1
            ' For example, starting with both pointers at 1, queueing "A" and then "B" fills slots
            ' 2 and 3 and leaves qpin at 3 and ninq at 2. The first tick reads slot 2. The second
            ' tick reads slot 3, finds qpout equal to qpin and resets both pointers to 1.
            tsound = soundq(qpout)
            ninq -= 1
            If qpout = qpin Then
                qpin = 1
                qpout = 1
                ninq = 0
            End If
            ' The .WAV test ignores case through UCase, but the weare.wav test matches that exact
            ' lowercase name only. Items without .WAV are shown as text unless they are empty.
            If InStr(UCase(tsound), ".WAV") > 0 Then
                If tsound = "weare.wav" Then wawinprogress = 1
                playwav((tsound))
            Else
                If Len(tsound) > 0 Then
                    disphrase(tsound)
                    tshowsay = seconds()
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' qpin is advanced before the store, so with both pointers at 1 the first item lands in slot
    ''' 2, which is where Timer3 reads first. The queue is circular: qpin wraps from 100 to 1, and
    ''' qpin minus qpout, modulo 100, equals ninq. Once 100 items are waiting, further sounds are
    ''' dropped.
    ''' </summary>
    Sub qsound(ByVal wav As String)
        On Error Resume Next
        If ninq >= 100 Then Exit Sub
        ninq += 1
        qpin += 1
        If qpin > 100 Then qpin = 1
        soundq(qpin) = wav
    End Sub

    Private Sub comcmd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comcmd2.Click

        On Error Resume Next
        If noexperi > 0 Then
            donoexperi()
            Exit Sub
        End If

        opencom2()

        chaseon = 1
        mapmode = 1
        afternewmap()

    End Sub

    Sub drawtgt()

        Dim myPen As Object
        Dim radius As Single
        Dim cx, cy, yb, xb As Single

        myPen = New Pen(Color.Red, 2)

        radius = 5
        cx = 8 - radius + 5
        cy = 8 - radius + 5
        yb = (radius - 5) * 2
        xb = (radius - 5) * 2

    End Sub


    Private Sub map_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MapPicture.MouseMove

    End Sub

    ''' <summary>
    ''' nexthomeg is cleared so a later dohomes call takes the go-to path instead of the store path.
    ''' With homes set up, dmode 11 lets the user choose one; without any, the single home is used
    ''' at once.
    ''' </summary>
    Private Sub buthome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buthome.Click

        On Error Resume Next
        nexthomeg = ""
        buttonfeedback(6)

        If nhomes > 0 Then
            lastdmode = dmode
            dmodewas = dmode
            dmode = 11
            layout()
            showorhide()
            Exit Sub
        End If

        dohomes(0)


    End Sub
    ''' <summary>
    ''' nexthomeg chooses what happens. "HOME2MYP" saves home n as a place in GPSS.GTX. Any other
    ''' non-empty text is stored as home n's position and announced. Empty makes home n, or ghome
    ''' when n is 0, the destination and says its distance and direction.
    ''' </summary>
    Sub dohomes(ByVal n As Integer)

        Dim myname, tfile, infile, tmpfile As String
        Dim objwriter As StreamWriter
        Dim holdname As String, bmp As Bitmap
        Dim nname, nwav As String
        Dim nchop As Integer
        Dim objReader As StreamReader
        Dim objwriterf As StreamWriter
        Dim objreaderf As StreamReader
        Dim objwriterg As StreamWriter
        Dim tline As String
        Dim onspeaksave As Integer


        On Error Resume Next
        buttonfeedback(n)

        If nexthomeg = "HOME2MYP" Then
            nname = homegn(n)
            myname = homenamn(n)
            nwav = homewavn(n)
        Else

            ' onspeak is forced to 1 around the announcement and restored afterwards. translate
            ' returns its result through its second argument.
            If Len(nexthomeg) > 0 Then
                homegn(n) = nexthomeg
                forcemaprefresh()
                onspeaksave = onspeak
                onspeak = 1
                Dim tam, tbm As String
                tam = "position is stored to " + homenamn(n)
                translate(tam, tbm)
                displayit(tbm)
                sound("POSISTOR.WAV")
                sound(homewavn(n))
                endphrase()
                onspeak = onspeaksave

                Exit Sub
            End If

            If n = 0 Then
                nname = ghome
                myname = "Home"
                nwav = "HOME.WAV"
            Else
                nname = homegn(n)
                myname = homenamn(n)
                nwav = homewavn(n)
            End If


            ' Go-to path: the destination is switched on and the button shows DESTION.BMP before
            ' the position is decoded.
            kmdestlast = 99
            destion = 1
            caldisdirdes()
            drawinstru()
            instru.Visible = True
            MapPicture.Refresh()
            bmp = New Bitmap(_dataPath & "DESTION.BMP")
            DestinationButton.Image = bmp

            ' g2latlon turns the position text into latpos and lonpos. These are copied into both
            ' the destination and the find variables, so both point to the same place. gdest is
            ' then rewritten from the numbers by FormatLatLonText.
            g2latlon(nname, latpos, lonpos)
            inbox.Text = nname
            gdest = nname
            latdest = latpos
            londest = lonpos
            translate(myname, namdest)
            wavdest = nwav

            latfind = latdest
            lonfind = londest
            namfind = namdest
            wavfind = wavdest
            FormatLatLonText(latdest, londest, gdest)
            gfind = gdest
            Dim tmapmodewas As Integer
            ' mapmode is held at 1 while the map is loaded and the directions are spoken. It is
            ' restored before the second automap1 and autopan1, so the final view follows the mode
            ' the user had.
            tmapmodewas = mapmode


            mapmode = 1

            loadrgi()
            monirgi()
            automap1()
            autopan1()

            forcemaprefresh()
            caldisdirdes()
            drawinstru()
            onspeaksave = onspeak

            onspeak = 1
            ' talktod and onspeak are both forced to 1 for saydirdes and restored right after it.
            Dim oldtalk As Integer
            oldtalk = talktod
            talktod = 1
            clrshowsay()

            saydirdes()

            talktod = oldtalk
            onspeak = onspeaksave
            mapmode = tmapmodewas
            automap1()
            autopan1()
            afternewmap()

            Dim onamdest As String

            ' readrgifile runs with the untranslated name in namdest and an empty refmorefind; the
            ' translated name is put back afterwards.
            onamdest = namdest
            namdest = myname

            refmorefind = ""
            readrgifile()

            namdest = onamdest

            Exit Sub
        End If

        ' Only the "HOME2MYP" path gets here; the other two paths return earlier.
        holdname = myname

        Dim tmdwfs As Integer
        tmdwfs = mapmode
        mapmode = 0

        ' checknam overwrites n with 1 for yes and 0 for no, so from here on n no longer holds the
        ' home index.
        checknam(holdname, n)

        mapmode = tmdwfs

        If n = 0 Then Exit Sub

        ' nchop limits both copy loops to 10000 lines.
        nchop = 10000
        tfile = "GPSS.GTX"
        infile = _dataPath & tfile
        tfile = "TMP.GTX"
        tmpfile = _dataPath & tfile

        ' A missing file is created with two header lines and the END line, so the copy loop
        ' always finds a terminator.
        If System.IO.File.Exists(infile) = False Then

            objwriter = System.IO.File.AppendText(infile)
            objwriter.WriteLine("GPSS.GTX Myplaces for use by GPSS or GPSSppc")
            objwriter.WriteLine("(c) Jane Example www.myplaces.example")

            objwriter.WriteLine("END,END,END,END,END")
            objwriter.Close()

        End If

        ' Err is cleared here so the check before the copy back sees only errors raised during
        ' this copy; On Error Resume Next lets every failing step continue.
        Err.Clear()
        System.IO.File.Delete(tmpfile)
        objReader = File.OpenText(infile)
        objwriterf = File.AppendText(tmpfile)
        n = 0


        ' Lines are copied until the first line containing END,END. That line and anything after
        ' it are not copied. A blank line stops the save with the original file unchanged.
        Do While objReader.EndOfStream = False
            tline = objReader.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying GPSS.GTX to TMP.GTX")
                objReader.Close() : objwriterf.Close()
                Exit Sub
            End If
            If InStr(tline, "END,END") = 0 Then
                objwriterf.WriteLine(tline)
                If Len(tline) = 0 Then
                    sayerror("Error: blank line in GPSS.GTX")
                    objReader.Close() : objwriterf.Close()
                    Exit Sub
                End If
            Else
                Exit Do
            End If

        Loop
        objReader.Close()


        holdname = myname
        tfile = nname
        ' The record has the form L,,position,name, followed by a new END line, so the new place
        ' always comes last.
        objwriterf.WriteLine("L,," & tfile & "," & holdname & ",")
        objwriterf.WriteLine("END,END,END,END,END")
        objwriterf.Close()


        ' The original is deleted before being reopened with AppendText, so the copy back replaces
        ' it instead of adding to it, unless any step of the copy failed.
        If Err.Number <> 0 Then sayerror("Error copying GPSS.GTX to TMP.GTX") : Exit Sub
        System.IO.File.Delete(infile)
        objreaderf = File.OpenText(tmpfile)
        objwriterg = File.AppendText(infile)

        n = 0

        Do While objreaderf.EndOfStream = False

            tline = objreaderf.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying TMP.GTX to GPSS.GTX.")
                Exit Sub
            End If
            objwriterg.WriteLine(tline)

        Loop
        objreaderf.Close()
        objwriterg.Close()

        ' newmyplaces runs only after both files are closed.
        newmyplaces()

        sayok()

    End Sub
    ''' <summary>
    ''' Reads the map picture named by mapbmp from disk again into mapbit, replacing the bitmap held
    ''' before, and then calls afternewmap.
    ''' </summary>
    Sub forcemaprefresh()

        Dim bmap As New Bitmap(_dataPath & mapbmp)

        mapbit = bmap
        afternewmap()

    End Sub

    Private Sub butmaint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butmaint.Click
        On Error Resume Next

        buttonfeedback(2)
        ' dmodewas keeps the screen to return to. There is no noexperi check here; that check only
        ' guards the port and register buttons.
        dmodewas = dmode
        dmode = 4
        showorhide()

    End Sub
    Sub donoexperi()
        Dim tsp, ted As String

        tsp = "Sorry but you are not allowed access to the maintenance facilities"

        translate(tsp, ted)
        MsgBox(ted)

        Exit Sub

    End Sub
    ''' <summary>
    ''' Each press moves miles → km → nautical miles → miles. Both flags 0 selects metric. Metric
    ''' set clears it and selects nautical. Nautical set clears both, giving miles. onmetrica
    ''' follows onmetric.
    ''' </summary>
    Private Sub butunits_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butunits.Click
        On Error Resume Next

        buttonfeedback(2)

        'do metric, miles, nautical miles.

        If onmetric = 0 And onnautical = 0 Then
            onmetric = 1
            onmetrica = 1
            showunits()
            sayanddisp("km,metres", "KILOMETS.WAV")
            Exit Sub
        End If
        onmetric = 0
        onmetrica = 0
        If onnautical = 0 Then
            onnautical = 1
            showunits()
            sayanddisp("nautical miles, yards", "NAUTICAL.WAV")
            Exit Sub
        Else
            onnautical = 0
            showunits()
            sayanddisp("miles,yards", "MILES.WAV")
            Exit Sub
        End If


    End Sub
    Sub showunits()

        On Error Resume Next
        ' The three blocks are tested on their own rather than as alternatives. If onmetric and
        ' onnautical were both set, the metric block would run last and win.
        If onmetric = 0 And onnautical = 0 Then
            unitsym = "yards"
            unitsmkn = "miles"
            unitsymwav = "YARDS.WAV"
            unitsmknwav = "MILES.WAV"

            disboxu = "m"
            Dim bmp As New Bitmap(_dataPath + "BUNITSMY.BMP")
            butunits.Image = bmp

        End If

        If onnautical > 0 Then
            unitsym = "yards"
            unitsmkn = "Nmiles"
            unitsymwav = "YARDS.WAV"
            unitsmknwav = "MILES.WAV"

            disboxu = "n"
            Dim bmp As New Bitmap(_dataPath + "BUNITSNM.BMP")
            butunits.Image = bmp

        End If

        If onmetric > 0 Then
            unitsym = "metres"
            unitsmkn = "km"
            unitsymwav = "METRES.WAV"
            unitsmknwav = "KILOMETS.WAV"
            disboxu = "k"

            Dim bmp As New Bitmap(_dataPath + "BUNITSKM.BMP")
            butunits.Image = bmp

        End If

        disboxubig = unitsmkn
        ' The distance is worked out again in the new unit before the dial is drawn.
        caldisdirdes() : drawinstru()

    End Sub
    Private Sub butlang_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butlang.Click
        On Error Resume Next

        buttonfeedback(0)

        language += 1
        ' The four direction words are translated again after dolanguage, so drawinstru labels the
        ' dial in the new language.
        dolanguage()
        translate("left", tleft)
        translate("right", tright)
        translate("ahead", tahead)
        translate("behind", tbehind)

        drawinstru()

        sayhello()

    End Sub

    Private Sub butdials_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butdials.Click

        On Error Resume Next

        buttonfeedback(3)

        Dim bmp As Bitmap
        ' The dial is drawn before it is shown, and the button picture follows its state.
        ' instru_Click sets the same off picture.
        If instru.Visible = False Then
            instru.Visible = True
            drawinstru()

            bmp = New Bitmap(_dataPath + "BUTINSON.BMP")
            butdials.Image = bmp
        Else
            instru.Visible = False
            bmp = New Bitmap(_dataPath + "BUTINSOF.BMP")
            butdials.Image = bmp
        End If

    End Sub

    Private Sub brecordi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles brecordi.Click
        On Error Resume Next

        buttonfeedback(6)

        dmodewas = dmode
        dobutsoff()
        dmode = 2
        showorhide()

    End Sub

    Private Sub uscmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PlatformButton.Click
        On Error Resume Next

        buttonfeedback(0)

        ' Cycles 0 to 4 (car, boat, aircraft, balloon, man); a press at 4 returns to 0, car.
        platform += 1
        If platform > 4 Then platform = 0

        If platform = 0 Then
            sayanddisp("car", "OK.WAV")
        End If
        If platform = 1 Then
            sayanddisp("boat", "OK.WAV")

        End If
        If platform = 2 Then
            sayanddisp("aircraft", "OK.WAV")
        End If
        If platform = 3 Then
            sayanddisp("balloon", "OK.WAV")
        End If
        If platform = 4 Then
            sayanddisp("man", "OK.WAV")
        End If


    End Sub

    Private Sub instru_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles instru.Click
        On Error Resume Next
        ' During help, a tap on the dial only asks help to stop and leaves the dial shown.
        If helpinprogress > 0 Then
            stophelp = 1
            Exit Sub
        End If

        instru.Visible = False
        Dim bmp As Bitmap
        bmp = New Bitmap(_dataPath + "BUTINSOF.BMP")
        butdials.Image = bmp


    End Sub
    Sub sayerror(ByVal t As String)
        On Error Resume Next

        sayanddisp(t, "error.wav")

    End Sub

    Private Sub regcmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegisterButton.Click
        ' Unlike the other handlers here, there is no On Error Resume Next, so an exception from
        ' these calls is not suppressed.
        buttonfeedback(0)

        If noexperi > 0 Then
            donoexperi()
            Exit Sub
        End If

        saveregi()

    End Sub


    ''' <summary>
    ''' Stores the destination as a home. With no homes set up it is converted by latlon2g straight
    ''' into ghome. Otherwise its text waits in nexthomeg and dmode 12 lets the user pick a slot,
    ''' and dohomes then takes its store path.
    ''' </summary>
    Private Sub bhomed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhomed.Click

        Dim t, tx As String

        On Error Resume Next

        dmodewas = dmode
        dobutsoff()

        If nhomes = 0 Then

            buttonfeedback(0)
            t = ""
            latlon2g(latdest, londest, t)
            ghome = t
            forcemaprefresh()
            sayok()
        Else

            FormatLatLonText(latdest, londest, tx)

            nexthomeg = tx

            lastdmode = dmode
            dmode = 12
            layout()
        End If

        showorhide()

    End Sub

    Private Sub bhomeg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bhomeg.Click

        Dim tx As String
        Dim lt, lg As Single

        On Error Resume Next
        buttonfeedback(0)

        dmodewas = dmode
        dobutsoff()

        tx = ""
        ' A non-zero xmode takes latx and lonx instead of the GPS fix.
        If xmode = 0 Then
            lt = latgps
            lg = longps
        Else
            lt = latx
            lg = lonx
        End If

        FormatLatLonText(lt, lg, tx)

        ' Unlike bhomed_Click, showorhide is called only when a slot has to be picked.
        If nhomes = 0 Then
            ghome = tx
            forcemaprefresh()
            sayok()
        Else
            nexthomeg = tx
            lastdmode = dmode
            dmode = 12
            layout()
            showorhide()
        End If

    End Sub

    ''' <summary>
    ''' Saves the destination as a named place, using the name typed in gps2myplacesnam. It follows
    ''' the same copy, append and copy-back steps as dohomes. mapmode is 2 during the question here
    ''' and 0 in butmypg_Click.
    ''' </summary>
    Private Sub butmypd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butmypd.Click

        On Error Resume Next

        buttonfeedback(0)

        Dim infile, tmpfile, tfile, holdname As String
        Dim objwriter As StreamWriter

        holdname = gps2myplacesnam.Text

        Dim tmapdwm, n As Integer

        tmapdwm = mapmode
        mapmode = 2
        checknam(holdname, n)
        mapmode = tmapdwm

        If n = 0 Then Exit Sub

        Dim nchop As Integer

        nchop = 10000
        tfile = "GPSS.GTX"
        infile = _dataPath & tfile
        tfile = "TMP.GTX"
        tmpfile = _dataPath & tfile

        If System.IO.File.Exists(infile) = False Then

            objwriter = System.IO.File.AppendText(infile)
            objwriter.WriteLine("GPSS.GTX Myplaces for use by GPSS or GPSSppc")
            objwriter.WriteLine("(c) Jane Example www.myplaces.example")

            objwriter.WriteLine("END,END,END,END,END")
            objwriter.Close()

        End If

        Err.Clear()
        System.IO.File.Delete(tmpfile)

        Dim objReader As StreamReader
        Dim objwriterf As StreamWriter

        objReader = File.OpenText(infile)
        objwriterf = File.AppendText(tmpfile)
        n = 0
        Dim tline As String

        Do While objReader.EndOfStream = False
            tline = objReader.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying GPSS.GTX to TMP.GTX")
                objReader.Close() : objwriterf.Close()
                Exit Sub
            End If
            If InStr(tline, "END,END") = 0 Then
                objwriterf.WriteLine(tline)
                If Len(tline) = 0 Then
                    sayerror("Error: blank line in GPSS.GTX")
                    objReader.Close() : objwriterf.Close()
                    Exit Sub
                End If
            Else
                Exit Do
            End If

        Loop
        objReader.Close()

        Dim tty As String
        ' The destination is written as text by FormatLatLonText, the same form dohomes reads back
        ' with g2latlon.
        FormatLatLonText(latdest, londest, tty)

        objwriterf.WriteLine("L,," & tty & "," & holdname & ",")
        objwriterf.WriteLine("END,END,END,END,END")
        objwriterf.Close()

        ' GPSS.GTX is kept when any step of the copy failed.
        If Err.Number <> 0 Then sayerror("Error copying GPSS.GTX to TMP.GTX") : Exit Sub
        System.IO.File.Delete(infile)
        Dim objreaderf As StreamReader
        Dim objwriterg As StreamWriter
        objreaderf = File.OpenText(tmpfile)
        objwriterg = File.AppendText(infile)

        n = 0
        Do While objreaderf.EndOfStream = False
            Dim tl As String
            tl = objreaderf.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying TMP.GTX to GPSS.GTX.")
                Exit Sub
            End If
            objwriterg.WriteLine(tl)

        Loop
        objreaderf.Close()
        objwriterg.Close()

        newmyplaces()

        sayok()


    End Sub
    ''' <summary>
    ''' Speaks and shows the question, puts it in _yesNoText for askyesno, and waits for the answer.
    ''' n starts at 1, and only an answer of exactly 0 sets it to 0; any other answer counts as yes.
    ''' </summary>
    Sub checknam(ByVal nam As String, ByRef n As Integer)
        Dim t, tt As String

        On Error Resume Next

        n = 1
        t = "Shall I save this as "
        translate(t, tt)

        clrshowsay()
        sayanddisp(tt & nam & " ?", "SAVETHIS.WAV")
        _yesNoText = tt & nam & " ?"


        endphrase()

        askyesno()

        If _yesNoAnswer = 0 Then
            n = 0

            Exit Sub
        End If

        t = "OK. it will be saved as "
        translate(t, tt)
        displayit(tt & nam)

    End Sub

    ''' <summary>
    ''' Same save as butmypd_Click, but it stores the current position (GPS, or latx/lonx when xmode
    ''' is non-zero) instead of the destination.
    ''' </summary>
    Private Sub butmypg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butmypg.Click

        On Error Resume Next

        buttonfeedback(0)

        Dim infile, tmpfile, tfile, holdname As String
        Dim objwriter As StreamWriter

        holdname = gps2myplacesnam.Text

        Dim tmapdwm, n As Integer

        tmapdwm = mapmode
        mapmode = 0
        checknam(holdname, n)
        mapmode = tmapdwm

        If n = 0 Then Exit Sub

        Dim nchop As Integer

        nchop = 10000
        tfile = "GPSS.GTX"
        infile = _dataPath & tfile
        tfile = "TMP.GTX"
        tmpfile = _dataPath & tfile

        If System.IO.File.Exists(infile) = False Then

            objwriter = System.IO.File.AppendText(infile)
            objwriter.WriteLine("GPSS.GTX Myplaces for use by GPSS or GPSSppc")
            objwriter.WriteLine("(c) Jane Example www.myplaces.example")

            objwriter.WriteLine("END,END,END,END,END")
            objwriter.Close()

        End If

        Err.Clear()
        System.IO.File.Delete(tmpfile)

        Dim objReader As StreamReader
        Dim objwriterf As StreamWriter

        objReader = File.OpenText(infile)
        objwriterf = File.AppendText(tmpfile)
        n = 0
        Dim tline As String

        Do While objReader.EndOfStream = False
            tline = objReader.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying GPSS.GTX to TMP.GTX")
                objReader.Close() : objwriterf.Close()
                Exit Sub
            End If
            If InStr(tline, "END,END") = 0 Then
                objwriterf.WriteLine(tline)
                If Len(tline) = 0 Then
                    sayerror("Error: blank line in GPSS.GTX")
                    objReader.Close() : objwriterf.Close()
                    Exit Sub
                End If
            Else
                Exit Do
            End If

        Loop
        objReader.Close()

        Dim tla, tlo As Single
        If xmode = 0 Then
            tla = latgps
            tlo = longps
        Else
            tla = latx
            tlo = lonx
        End If
        Dim tty As String
        FormatLatLonText(tla, tlo, tty)

        objwriterf.WriteLine("L,," & tty & "," & holdname & ",")
        objwriterf.WriteLine("END,END,END,END,END")
        objwriterf.Close()

        ' GPSS.GTX is kept when any step of the copy failed.
        If Err.Number <> 0 Then sayerror("Error copying GPSS.GTX to TMP.GTX") : Exit Sub
        System.IO.File.Delete(infile)
        Dim objreaderf As StreamReader
        Dim objwriterg As StreamWriter
        objreaderf = File.OpenText(tmpfile)
        objwriterg = File.AppendText(infile)

        n = 0
        Do While objreaderf.EndOfStream = False
            Dim tl As String
            tl = objreaderf.ReadLine
            n += 1
            If n > nchop Then
                sayerror("Error copying TMP.GTX to GPSS.GTX.")

                Exit Sub
            End If
            objwriterg.WriteLine(tl)

        Loop
        objreaderf.Close()
        objwriterg.Close()

        newmyplaces()

        sayok()


    End Sub

    Private Sub butcat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butcat.Click

        On Error Resume Next

        buttonfeedback(0)

        Dim objReader As StreamReader
        Dim tl, ticon, ta As String
        Dim n, i, ntots As Integer
        Dim x, y As Single
        Dim bmp As Bitmap

        ' The page is laid out as whatmenu_MouseDown reads a tap: two to a row, 50 high from 20,
        ' nwhatperpage to a page, each page one screen height below the last.
        nwhatperpage = Int(((dheight / _vgaFactor) - 20) / 50) * 2
        ' The first line of gpssfind.txt gives the number of entries; each following line is one
        ' entry.
        objReader = File.OpenText(_dataPath & "gpssfind.txt")
        tl = objReader.ReadLine
        getval(tl, ntots)
        ' For example, with dheight 320 and _vgaFactor 1: (320 - 20) / 50 is 6 rows, so 12 entries
        ' fit on a page, and 13 entries give Int(12 / 12) + 1 = 2 pages.
        nwhatpages = Int((ntots - 1) / nwhatperpage) + 1
        nwhatpage = 1

        ' The page drawn once is kept in whatmenu.bmp until a tap in its top-right corner.
        If whatdonebefore > 0 Then
            bmp = New Bitmap(_dataPath & "whatmenu.bmp")
        Else
            ' The bitmap is as tall as all the pages together. Entry index 12 on that layout lands
            ' on the second page at x 0 and y 320 + 20.
            bmp = New Bitmap(dwidth, nwhatpages * dheight)
            Dim grafx As Graphics = Graphics.FromImage(bmp)
            Dim myFont1 As New Font("Arial", 8, FontStyle.Bold)
            Dim br As New SolidBrush(System.Drawing.Color.White)
            grafx.Clear(System.Drawing.Color.DarkBlue)
            For n = 0 To ntots - 1
                ' Each line is picture, wave, places file and the quoted caption.
                tl = objReader.ReadLine
                i = 1
                getstr(tl, i, ticon)
                getstr(tl, i, ta)
                ' The wave and file fields are read into ta only to move past them; the caption
                ' then replaces ta.
                getstr(tl, i, ta)
                ta = Mid(tl, i, Len(tl) - i + 1)
                If Mid(ta, 1, 1) = Chr(34) Then ta = Mid(ta, 2, Len(ta) - 2)
                x = (n Mod 2) * dwidth / 2
                y = Int(n / nwhatperpage) * dheight + (20 + Int((n Mod nwhatperpage) / 2) * 50) * _vgaFactor
                grafx.DrawImage(New Bitmap(_dataPath & ticon), x + 4 * _vgaFactor, y + 8 * _vgaFactor, bsize, bsize)
                grafx.DrawString(ta, myFont1, br, New RectangleF(x + bsize + 8 * _vgaFactor, y + 8 * _vgaFactor, dwidth / 2 - bsize - 10 * _vgaFactor, bsize))
            Next
            bmp.Save(_dataPath & "whatmenu.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            whatdonebefore = 1
        End If
        ' When the cached picture is used, only the count line has been read before the file is
        ' closed.
        objReader.Close()

        whatmenu.Image = bmp
        whatmenu.Left = 0 : whatmenu.Top = 0
        ' The picture box is as tall as every page. bwhatpage is shown only when there is more
        ' than one page, and nwhatpage has been reset to 1.
        whatmenu.Width = dwidth : whatmenu.Height = nwhatpages * dheight
        whatmenu.Visible = True
        whatmenu.BringToFront()
        If nwhatpages > 1 Then
            bwhatpage.Top = dheight - bwhatpage.Height
            bwhatpage.Left = dwidth - bwhatpage.Width
            bwhatpage.Visible = True
            bwhatpage.BringToFront()
        End If

    End Sub

    Private Sub whatmenu_click(ByVal sender As Object, ByVal e As System.EventArgs) Handles whatmenu.Click

    End Sub

    Private Sub whatmenu_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles whatmenu.MouseDown

        On Error Resume Next

        buttonfeedback(0)

        whatmenu.Visible = False
        bwhatpage.Visible = False

        Dim ttfile As String
        Dim n, i As Integer
        Dim x, y As Single

        x = e.X

        y = e.Y

        x = x / _vgaFactor
        y = y / _vgaFactor

        ' Up to 100 screen heights are subtracted, folding y onto one page so that rows are
        ' counted from that page's top.
        For i = 1 To 100

            If y > (dheight / _vgaFactor) Then y = y - (dheight / _vgaFactor)
        Next

        If y < 20 And x > (((dwidth / _vgaFactor) - 20)) Then
            whatdonebefore = 0
            System.IO.File.Delete(_dataPath & "whatmenu.bmp")

            Exit Sub
        End If

        ' For example, with _vgaFactor 1, a tap at y 80 gives row Int(60 / 50) = 1, so n is 2. A
        ' tap in the right half adds 1, and then n becomes 1-based: 4. A tap above y 20 gives a
        ' negative row and is clamped to the first entry.
        n = Int((y - 20) / 50) * 2

        If x > (dwidth / (2 * _vgaFactor)) Then
            n = n + 1

        End If

        If n < 0 Then n = 0
        n += 1

        ' The page comes from nwhatpage, not from where on the tall picture the tap fell.
        n = n + ((nwhatpage - 1) * nwhatperpage)

        selcat = n

        ttfile = _dataPath & "gpssfind.txt"

        Dim objReader As StreamReader
        Dim ntots As Integer
        Dim wav, tk, ts, ta As String

        If System.IO.File.Exists(ttfile) = True Then

            objReader = File.OpenText(ttfile)
            Dim tl As String
            tl = objReader.ReadLine
            getval(tl, ntots)
            If n <= ntots Then

                ' Lines are read up to entry n so that its fields are the ones kept. The first
                ' field is loaded as the button picture, the second is passed to sayanddisp as its
                ' sound, and the third becomes selfile.
                For i = 1 To n
                    tl = objReader.ReadLine
                    x = 1
                    getstr(tl, x, wav)
                    getstr(tl, x, ts)
                    getstr(tl, x, tk)
                    ta = Mid(tl, x, Len(tl) - x + 1)
                    If Mid(ta, 1, 1) = Chr(34) Then ta = Mid(ta, 2, Len(ta) - 2)
                Next

                objReader.Close()

                Dim bmp As New Bitmap(_dataPath & wav)
                butcat.Image = bmp
                butcat.Refresh()
                sayanddisp(ta, ts)

                selcat = n

                selfile = tk
                catnamsel = ta
                selwave = ts

            End If

        End If

        ' Any earlier search is cleared: the text, the count and all 100 ifound slots, before
        ' putinmenu runs.
        searchtxt = ""
        nfound = 0
        For n = 1 To 100
            ifound(n) = 0

        Next

        putinmenu()

        Dim bmp2 As Bitmap
        ' In dmode 14 with lmode set, choosing a category also turns the destination off and
        ' reloads the map data with mapmode 0.
        If dmode = 14 And lmode > 0 Then
            destion = 0
            instru.Visible = False
            bmp2 = New Bitmap(_dataPath + "DESTIOFF.BMP")
            DestinationButton.Image = bmp2
            desti.Visible = False

            drawinstru()
            forcemaprefresh()

            sayanddisp("the destination is OFF", "DESTIOFF.WAV")
            mapmode = 0
            readrgifile()
            forcemaprefresh()
        End If

        ' The places are plotted only when the same file is chosen twice in a row; a new choice is
        ' just remembered.
        If selfile = lastselfile Then
            plotonmap()
        Else
            lastselfile = selfile
        End If

    End Sub

End Class
