' Handles the form's startup and keyboard input. It converts a waypoint .loc file into a GTX list
' and picks the language folder and syntax. gpssstart runs a fixed startup sequence: screen
' layout, start position, config, warnings, serial ports, the dial list, help, and finally the
' timers. Key presses build up the shared searchtxt while dmode is switched to letter mode 6.
' Enter hands the text to doenter, which reads it as a bearing, a coordinate or a name. toservo
' and writebyte send framed byte commands over comm1.
Imports System.IO

Partial Public Class GpsForm
    Inherits Form

    Private _lastNearestNode As Long
    Private _noRoadsLatitude As Single
    Private _lastGpsTimeText As String
    Private _mapPixelY As Single

    ''' <summary>
    ''' Each waypoint in the .loc file becomes one LGEO record in $LGEO.GTX, placed after any
    ''' records already there and before a single END line. The source file is then deleted.
    ''' </summary>
    Public Sub geocache()
        'converts a geocaching.loc to a DRABEDEX GTX file
        Dim thefile1 As String
        Dim thefile2 As String
        Dim tline As String
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim id As String
        Dim lle As String
        Dim lln As String
        Dim nam As String
        thefile1 = _dataPath & "geocaching.loc"
        thefile2 = _dataPath & "$LGEO.GTX"
        ' With no source file, nothing is written and the GTX file stays as it was.
        If Not File.Exists(thefile1) Then Exit Sub
        Dim reader1 As StreamReader
        Dim writer2 As StreamWriter
        ' The old records are written again without their END line, so the new ones go in
        ' front of END. A new file gets the 2 header lines that the readers skip.
        Dim lines() As String = {"$LGEO.GTX geocaches", "converted from geocaching.loc"}
        ' The whole old file is read into memory first, because CreateText below empties it.
        If File.Exists(thefile2) Then lines = File.ReadAllLines(thefile2)

        reader1 = File.OpenText(thefile1)
        writer2 = File.CreateText(thefile2)
        For t1 = 0 To UBound(lines)
            ' Every line containing "END,END" is dropped, so the file ends up with exactly one
            ' terminator, written after the new records.
            If InStr(lines(t1), "END,END") = 0 Then writer2.WriteLine(lines(t1))
        Next t1
        tline = ""
        t2 = 1
        ' Input lines are concatenated into tline until id=, CDATA, lat= and lon= have all
        ' appeared. A waypoint spread over several lines is therefore parsed as one string.
        Do While reader1.EndOfStream = False
            nam = reader1.ReadLine
            tline = tline & nam
            t3 = InStr(tline, "id=")
            If t3 = 0 Then GoTo skip1
            t3 = InStr(tline, "<![CDATA[")
            If t3 = 0 Then GoTo skip1
            t3 = InStr(tline, "lat=")
            If t3 = 0 Then GoTo skip1
            t3 = InStr(tline, "lon=")
            If t3 = 0 Then GoTo skip1

            ' Mid skips the 4 characters id=" and drops the closing quote before ">". For
            ' id="GC12"> starting at 1, t3 is 10 and Mid(tline, 5, 4) gives GC12.
            t2 = InStr(t2, tline, "id=")
            t3 = InStr(t2, tline, ">")
            id = Mid(tline, t2 + 4, t3 - t2 - 5)
            ' 9 is the length of "<![CDATA[", so the name runs up to "]]>". t3 keeps that position
            ' as the start for the lat= search.
            t2 = InStr(t2, tline, "<![CDATA[")
            t3 = InStr(t2, tline, "]]>")
            nam = Mid(tline, t2 + 9, t3 - t2 - 9)

            ' Commas become spaces because the GTX record is comma-separated.
            For t1 = 1 To Len(nam)
                If Mid(nam, t1, 1) = "," Then Mid(nam, t1, 1) = " "
            Next t1

            'truncate "by ..."
            t2 = InStr(nam, " by ")
            ' The test t2 > 1 keeps a name that starts with " by " from being cut to nothing.
            If t2 > 1 Then nam = Mid(nam, 1, t2 - 1)

            'truncate length
            If Len(nam) > 30 Then
                nam = Trim(nam)
                nam = Mid(nam, 1, 30)
                nam = Trim(nam)
            End If

            t2 = InStr(t3, tline, "lat=")
            t3 = InStr(t2, tline, "lon=")
            ' The value sits between lat=" and the quote-and-space before lon. In lat="51.5"
            ' lon=..., t2 is 1 and t3 is 12, so Mid(tline, 6, 4) gives 51.5.
            lle = Mid(tline, t2 + 5, t3 - t2 - 7)
            t2 = InStr(t3, tline, "/>")
            ' With the same layout, lon="-0.1" /> has lon at 12 and "/>" at 23, so Mid(tline, 17,
            ' 4) gives -0.1.
            lln = Mid(tline, t3 + 5, t2 - t3 - 7)

            ' Record layout: type LGEO, an empty field, "lat lon", the name, and the id.
            writer2.WriteLine("LGEO,," & lle & " " & lln & "," & nam & "," & id)
            tline = ""
            ' Resetting tline and t2 makes the next waypoint's id search start from the first
            ' character of fresh text.
            t2 = 1
skip1:
        Loop
        reader1.Close()
        writer2.WriteLine("END,END,END,END,END")
        writer2.Close()
        ' The source is deleted once converted. Because the old records are kept, a second run
        ' on the same file would otherwise add duplicate waypoints.
        File.Delete(thefile1)
        MsgBox("geocaching.loc data converted and appended to $LGEO.GTX")
    End Sub

    ''' <summary>
    ''' Looks up the folder for the current language number, then sets lanpath, the language button
    ''' image and syntax. With On Error Resume Next, a failing statement such as a missing bitmap is
    ''' skipped and the next one runs.
    ''' </summary>
    Public Sub dolanguage()
        On Error Resume Next
        Dim thefile As String
        Dim tline As String
        Dim l As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim tword As String
        Dim l1a As Integer

        ' A language of 0 or less skips the language.cfg lookup.
        If language <= 0 Then GoTo skip1
        'find lan path associated with required language
        thefile = _dataPath & "language.cfg"
        If Not File.Exists(thefile) Then GoTo skip1
        Dim myFile As StreamReader
        myFile = File.OpenText(thefile)
        ' The first line of language.cfg is read and ignored.
        tline = myFile.ReadLine
        l1a = 0
        tword = "?"
        ' Reading stops at the end of the file or once a line's second field is END, in any case.
        Do While myFile.EndOfStream = False And UCase(tword) <> "END"
            tline = myFile.ReadLine
            t1 = InStr(1, tline, ",")
            t2 = InStr(t1 + 1, tline, ",")
            ' The number is the field between the first two commas, and the folder is everything
            ' after the second comma. For "French,3,FR\", tword is 3 and lanpath becomes _dataPath
            ' combined with FR\.
            tword = Mid(tline, t1 + 1, t2 - t1 - 1)
            l = Val(tword)
            If l = language Then
                l1a = 1
                lanpath = Path.Combine(_dataPath, Mid(tline, t2 + 1, Len(tline) - t2))
            End If
        Loop
        ' When no line matches, the form falls back to language 0 and the data folder.
        If l1a = 0 Then
            language = 0
            lanpath = _dataPath
        End If
        myFile.Close()
skip1:

        If language = 0 Then
            lanpath = _dataPath
            Dim bmpi As Bitmap = New Bitmap(_dataPath & "BUTLANG.BMP")
            butlang.Image = bmpi
            syntax = English
        Else
            'get syntax
            Dim bmp As Bitmap = New Bitmap(lanpath & "FLAG.BMP")
            butlang.Image = bmp
            thefile = lanpath & "syntax.cfg"
            If File.Exists(thefile) Then
                Dim syntaxFile As StreamReader
                syntaxFile = File.OpenText(thefile)
                tline = syntaxFile.ReadLine
                syntaxFile.Close()
                ' Only the first line of syntax.cfg is used, read as a number.
                syntax = Val(tline)
            Else
                syntax = English
            End If
        End If

    End Sub

    ''' <summary>
    ''' Startup runs in a fixed order: ports and layout first, then position and drawing, config and
    ''' colour codes, the copy check, warnings, the serial ports and dial list, and help. The timers
    ''' start last, so their handlers only run once the shared state is set.
    ''' </summary>
    Public Sub gpssstart()
        'called once DRABEDEX program is initiated
        Dim thefile As String
        Dim tline As String
        Dim iwr As Object
        ' Any step that fails, such as a missing file or a closed port, is skipped and startup
        ' carries on.
        On Error Resume Next
        gpsscom()
        layout()
        layout2()
        showorhide()
        traceit(" ")
        trace.BackColor = Color.White
        trace.Height = 22 * _vgaFactor
        trace.Left = 16 * _vgaFactor
        ' The trace bar runs along the bottom edge, scaled by _vgaFactor. bsize is left free on
        ' the right.
        trace.Width = dwidth - bsize - 16 * _vgaFactor
        trace.Top = dheight - trace.Height
        trace.Visible = True

        'initialize startup position
        If skip22 = 0 Then
            tline = "SU 50000 50000"
            zoominto(tline)
            If automapsel > 0 Then
                automapll(latpos, lonpos)
                autopanll(latpos, lonpos)
            End If
            drawcar()
            CarPicture.Visible = True
            hidecar = 0
            bbusy.Height = trace.Height + 1
            bbusy.Top = dheight - bbusy.Height
            bbusy.Width = 16 * _vgaFactor
            bbusy.Visible = True
            Refresh()
            gdest = "SU 50015 50019"
            ' g2latlon turns the demo grid reference into latdest/londest.
            g2latlon(gdest, latdest, londest)
            namdest = "Sampleton"
            wavdest = destinatwav
            destion = 1
            dirbox = "11oc"
            _ownHeading = 110
            disbox = "26y"
            disboxbig = "26 yards"
            unitswav = unitsymwav
            sound("$22ARMIT.WAV")
            display("Example House - home of the navigation software")
            endphrase()

        Else
            ' This default lat/lon text is used when GPSSLAST.TXT is absent. Only the first line
            ' of that file is read.
            tline = "390000N0190000E"
            If File.Exists(_dataPath & "GPSSLAST.TXT") Then
                Dim myFile As StreamReader
                myFile = File.OpenText(_dataPath & "GPSSLAST.TXT")
                tline = myFile.ReadLine
                myFile.Close()
            End If
            zoominto(tline)
            If automapsel > 0 Then
                automapll(latpos, lonpos)
                autopanll(latpos, lonpos)
            End If
            drawcar()
            CarPicture.Visible = True
            hidecar = 0
            bbusy.Height = trace.Height + 1
            bbusy.Top = dheight - bbusy.Height
            bbusy.Width = 16 * _vgaFactor
            bbusy.Visible = True
            Refresh()
            wavdest = destinatwav
            unitswav = unitsymwav
        End If

        inbox.Text = "SU 50000 50000"
        MapPicture.Refresh()
        Refresh()
        Invalidate()
        CopyrightBox.Visible = False

        'read config file
        readcfg()
        'initialize colour codes
        readcc()
        'start up drabedex
        afternewmap()

        Dim reader1 As StreamReader
        Dim line
        ' If AA.TMP is in the data folder but the Windows folder has no AA.TMP, a warning is shown
        ' along with each line of the file after unscramble. The form then closes, and Exit Sub
        ' skips the rest of startup.
        If File.Exists(_dataPath & "AA.TMP") Then
            If Not File.Exists("\Windows\AA.TMP") Then
                MsgBox("WARNING! This is an illegal copy of DRABEDEX. Please see www.navigation-software.example")
                reader1 = File.OpenText(_dataPath & "AA.TMP")
                iwr = ""
                Do While reader1.EndOfStream = False
                    line = reader1.ReadLine
                    unscramble(line)
                    iwr = iwr & line & Chr(13) & Chr(10)
                Loop
                MsgBox(iwr)
                Me.Close()
                Exit Sub
            End If
        End If

        'reads road or rail warnings from WARNINGD.DAT if it exists
        thefile = _dataPath & "WARNINGD.DAT"
        ' WARNINGD.DAT is preferred. WARNING.TXT is read only when it is absent, and is then saved
        ' as WARNINGD.DAT so the next start takes the first branch.
        If File.Exists(thefile) Then
            warningtxt = 1
            display("reading warnings from WARNINGD.DAT ...")
            readwarningd()
            traceitran(Str(nwarnings) & " speed warnings loaded.")
            Threading.Thread.Sleep(1000)
            ' tlastcam is set 20 seconds past the current seconds() value.
            tlastcam = seconds() + 20
            dobusy(Color.LightGray, " ")
        Else
            thefile = _dataPath & "WARNING.TXT"
            If File.Exists(thefile) Then
                ' otherwise reads road or rail warnings from WARNING.TXT if it exists
                dobusy(Color.Cyan, "R")
                warningtxt = 1
                display("reading warnings from WARNING.TXT ...")
                saytxt.Refresh()
                openwarnings()
                display("saving warnings to WARNINGD.DAT ...")
                savewarningd()
                traceitran(Str(nwarnings) & " speed warnings loaded.")
                Threading.Thread.Sleep(1000)
                tlastcam = seconds() + 20
                dobusy(Color.LightGray, " ")
            Else
                warningtxt = 0
            End If
        End If

        usenvec = 1
        dtropt.CheckState = -1
        _gotGpsDataLast = -1
        ' Both ports are opened here, before THURAYA.CFG sends a command string on comm1.
        opencom1()
        opencom2()

        thefile = _dataPath & "THURAYA.CFG"
        If File.Exists(thefile) Then
            traceit("THURAYA.CFG")
            comm1.Write("at*anmea=2" & Chr(13))
            Threading.Thread.Sleep(1000)
        End If

        ' GPSSDIAL.CFG: the first line gives the entry count, then one line per entry. The button
        ' name is the text before the first comma, and the dial string runs from "ATDT" up to, but
        ' not including, "@". For "Home",ATDT123@x, dialatdt1 is ATDT123.
        thefile = _dataPath & "GPSSDIAL.CFG"
        gpssdialon = 0
        If File.Exists(thefile) Then
            gpssdialon = 1
            traceit("GPSSDIAL.CFG")
            Dim myFile As StreamReader
            myFile = File.OpenText(thefile)
            Dim i98, ta, n
            Dim i99
            i98 = myFile.ReadLine
            ta = myFile.ReadLine
            i99 = InStr(ta, ",")
            dialname1 = Mid(ta, 1, i99 - 1)
            removedq(dialname1)
            dialbut.Text = dialname1
            i99 = InStr(ta, "ATDT")
            n = InStr(ta, "@")
            dialatdt1 = Mid(ta, i99, n - i99)
            ' i98 is the first line as text, compared numerically. A second entry is read only
            ' when the count is above 1.
            If i98 > 1 Then
                ta = myFile.ReadLine
                i99 = InStr(ta, ",")
                dialname2 = Mid(ta, 1, i99 - 1)
                removedq(dialname2)
                dialbut2.Text = dialname2
                i99 = InStr(ta, "ATDT")
                n = InStr(ta, "@")
                dialatdt2 = Mid(ta, i99, n - i99)
            End If
            myFile.Close()
            Threading.Thread.Sleep(1000)

            ' showorhide is called again so the dial buttons reflect gpssdialon.
            showorhide()

        End If

        thefile = _dataPath & "GPSSNOF.TXT"
        If File.Exists(thefile) Then
            ' Only the file's existence is recorded here.
            _hasSensitiveAreaFile = 1
        Else
            _hasSensitiveAreaFile = 0
        End If

        instru.Width = _vgaFactor * 100
        instru.Height = _vgaFactor * 100
        instru.Visible = True
        ' The instrument starts with an arrival time 15 seconds ahead.
        timefuture = Now.AddSeconds(15)
        timeta = Format(timefuture, "hh:mm")
        timetil = "15s"
        drawinstru()

        MapPicture.Refresh()
        Refresh()
        dmode = 14
        _expertYesCount = 0
        lmode = 1
        showorhide()
        ' dmode is set to 14 for showorhide and then to -1 while gethelp runs. usesoundq is 0
        ' during help so nothing is spoken, and both are restored afterwards.
        dmode = -1

        'no sound
        usesoundq = 0
        gethelp()
        dmode = 14
        usesoundq = 1
        ' Timers at 1 s, 20 s and 50 ms.
        Timer1.Interval = 1000
        Timer1.Enabled = True
        Timer2.Interval = 20000
        Timer2.Enabled = True
        Timer3.Interval = 50
        Timer3.Enabled = True

        putinmenu()

    End Sub

    Private Sub drabedex_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub drabedex_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged

    End Sub

    ''' <summary>
    ''' Collects typed keys into searchtxt and shows it in the trace bar. Enter returns to the
    ''' previous display mode and runs doenter.
    ''' </summary>
    Private Sub drabedex_KeyDown(ByVal sender As Object, ByVal ea As KeyEventArgs) Handles Me.KeyDown
        'puts you in keyboard mode
        On Error Resume Next
        Dim iab As Integer

        iab = ea.KeyCode
        ' A KeyCode of 0 is ignored.
        If iab = 0 Then Exit Sub
        lastkey.Text = "K/B=" & iab
        lastkey.Refresh()
        If xmode > 0 Then ttap = seconds()

        ' 17 is the Ctrl key, which clears the search text without changing mode.
        If iab = 17 Then
            searchtxt = ""
            Exit Sub
        End If
        ' 191 (the slash/question key) toggles showloading and zeroes the idle/busy counters.
        If iab = 191 Then
            ttotidle = 0
            ttotbusy = 0
            showloading = 1 - showloading
            Exit Sub
        End If

        'get into letter mode
        If dmode <> 6 Then
            lastdmode = dmode
            If dmode = 2 Then Exit Sub
            If dmode = 4 Or dmode = 7 Then Exit Sub
        End If
        dmodewas = dmode
        dmode = 6
        layout()
        traceit(searchtxt)
        showorhide()
        tkeyboard = seconds()

        If iab = 39 Then
            'right arrow

        End If
        If iab = 38 Then

            'up arrow
        End If
        If iab = 40 Then

            'down arrow

        End If
        If iab = 37 Then
            'left arrow
        End If

        ' 222 (quote key) or 192 (backtick key) clears the text and stays in letter mode.
        If iab = 222 Or iab = 192 Then
            'apostrophe
            dmodewas = dmode
            dmode = 6
            searchtxt = ""
            traceit(searchtxt)
            showorhide()
            Exit Sub
        End If

        ' These keys are remapped so Chr gives "." and "-". Letter and digit keys already have
        ' ASCII key values; other keys (Shift, arrows, numpad) add nothing to the text.
        If iab = 190 Then iab = 46 '        full stop
        If iab = 189 Then iab = 45 '        hyphen/minus

        If iab <> 13 Then
            ' Backspace removes the last character, if there is one. Space, '-', '.' and codes 48
            ' to 90 are appended. Letter keys give 65 to 90, so the text is always upper case
            ' whatever Shift does.
            If iab = 8 And Len(searchtxt) > 0 Then
                searchtxt = Mid(searchtxt, 1, Len(searchtxt) - 1)
            ElseIf iab = 32 Or iab = 45 Or iab = 46 Or (iab >= 48 And iab <= 90) Then
                searchtxt = searchtxt & Chr(iab)
            End If
            traceit(searchtxt)
            Exit Sub
        Else
            'enter
            If iab = 13 Then
                ' Enter runs doenter unless the saved mode is 2 or 4, then restores that saved
                ' mode.
                If lastdmode <> 2 AndAlso lastdmode <> 4 Then
                    doenter()
                End If
                tkeyboard = seconds()
                dmodewas = dmode
                dmode = lastdmode
                showorhide()
            End If
        End If

        If lastdmode = 2 Then

        End If

    End Sub

    ''' <summary>
    ''' Each command is 20 zero bytes, then 127, the servo number and the position, followed by a 1
    ''' s wait. DoEvents keeps the form responsive during the wait. Servo 0 first goes to p+6 and
    ''' holds for 3 s. The cap keeps that position below the 127 start value: p=122 gives 128, which
    ''' is cut to 126.
    ''' </summary>
    Public Sub toservo(ByVal n As Integer, ByVal p As Integer)
        'used for servos
        Dim i As Integer
        Dim tx, ti, t1 As Single
        If n = 0 Then
            'extra play for servo 0
            Dim p1 As Integer
            p1 = p + 6
            If p1 > 126 Then p1 = 126
            For i = 1 To 20
                writebyte(0)
            Next
            writebyte(127)
            writebyte(n)
            writebyte(p1)
            tx = seconds()
            Do
                Application.DoEvents()
                ti = seconds()
                t1 = ti - tx
                ' A negative difference, from seconds() going backwards, counts as no time passed.
                If t1 < 0 Then t1 = 0
            Loop Until t1 >= 3 Or True = False
        End If
        For i = 1 To 20
            writebyte(0)
        Next
        'increasing n moves it towards purple
        writebyte(127)
        writebyte(n)
        writebyte(p)
        tx = seconds()
        Do
            Application.DoEvents()
            ti = seconds()
            t1 = ti - tx
            If t1 < 0 Then t1 = 0
        Loop Until t1 >= 1 Or True = False
    End Sub

    ''' <summary>
    ''' Each value goes to comm1 as one character from Chr.
    ''' </summary>
    Public Sub writebyte(ByVal i As Integer)
        comm1.Write(Chr(i))
    End Sub

    ''' <summary>
    ''' Reads searchtxt as a command. "RGI" replays signs. Three digits give a bearing line.
    ''' Coordinate patterns recentre the map on a destination. Anything else becomes a name search.
    ''' </summary>
    Public Sub doenter()
        Dim latnew As Single
        Dim lonnew As Single
        On Error Resume Next
        Dim p As String
        Dim t As String
        Dim i, l As Integer
        Dim j1 As Integer
        Dim iw As Integer
        Dim lyes As Integer
        Dim x1 As Single
        Dim x2 As Single
        p = searchtxt
        ' onspeak is restored at skip2. The name-search branch exits before reaching it.
        lyes = onspeak
        tkeyboard = seconds()

        ' The case-insensitive "RGI" shows each stored sign and speaks its text and WAV file, from
        ' 1 to _rgiCount.
        If UCase(p) = "RGI" Then
            searchtxt = ""
            'play extra speak
            If _rgiCount > 0 Then
                Dim ir As Integer
                For ir = 1 To _rgiCount
                    t = bmprgi(ir)
                    drawsign(t)
                    RgiButton.Visible = True
                    RgiButton.Refresh()
                    saytxt.Top = dheight - bsize - saytxt.Height
                    sayanddisp(_rgiTexts(ir), _rgiWavFiles(ir))
                Next ir
                trgi = seconds()
            Else
                sayerror("Sorry: no RGI file is yet selected.")
            End If

        Else
            'travel in direction
            If Len(p) = 3 Then
                Dim ki As Integer
                Dim brg, x3, y3 As Single
                ki = 0
                For i = 1 To 3
                    If Asc(Mid(p, i, 1)) <= 57 Then ki = ki + 1
                Next i
                If ki = 3 Then
                    brg = Val(p)
                    If xmode = 0 Then
                        x3 = latgps
                        y3 = longps
                    Else
                        x3 = latx
                        y3 = lonx
                    End If
                    drawbrg(x3, y3, brg)
                    searchtxt = ""
                    GoTo skip2
                End If
            End If

            'travel to/from chosen points
            'by lat/lon
            If InStr(p, ".") > 0 Then
                j1 = InStr(p, " ")
                If j1 > 0 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If
            'GPS points..
            'an SU 918679
            If Len(p) = 7 Then
                iw = 1
                For i = 2 To 7
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                If iw = 1 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If
            'an SU 9186 7901
            'gb 798054
            'nz ne 5430975 6270035
            If Len(p) = 8 Then
                iw = 1
                For i = 3 To 8
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                If iw = 1 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If
            'an SU 12345 67890 or gb 7980 2540
            'nz ne 54309 75 62700 35
            If Len(p) = 14 Then
                iw = 1
                For i = 4 To 8
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                For i = 10 To 14
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                If iw = 1 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If
            ' A length of 17 with digits at 1 to 7 and 9 to 16. Characters 8 and 17 are not
            ' checked.
            If Len(p) = 17 Then
                'raw nos
                iw = 1
                For i = 1 To 7
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                For i = 9 To 16
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                If iw = 1 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If
            ' A length of 15 with digits at 1 to 6 and 8 to 14. Characters 7 and 15 are not
            ' checked.
            If Len(p) = 15 Then
                'raw nos
                iw = 1
                For i = 1 To 6
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                For i = 8 To 14
                    l = Asc(Mid(p, i, 1))
                    If l < 48 Or l > 57 Then iw = 0
                Next i
                If iw = 1 Then
                    g2latlon((p), latnew, lonnew)
                    GoTo skip1
                End If
            End If

            'search for matching name
            nfound = 0
            ' The 100 found flags are cleared before dobutsearch fills them for the name search.
            For i = 1 To 100
                ifound(i) = 0
            Next
            putinmenu()
            nfound = 0
            dobutsearch(searchtxt)
            tkeyboard = seconds()
            searchtxt = ""
            Exit Sub

skip1:
            'go to a map
            mapmode = 1
            namdest = p
            destion = 1
            tkeyboard = seconds()
            x1 = latpos
            x2 = lonpos
            latdest = latnew
            londest = lonnew
            FormatLatLonText(latnew, lonnew, gdest)
            latpos = latdest
            lonpos = londest
            translate("destination", nampos)
            latfind = latdest
            lonfind = londest
            namfind = namdest
            wavfind = wavdest
            gfind = gdest
            CarPicture.Visible = False
            automapll(latdest, londest)
            autopanll(latdest, londest)
            afternewmap()
            MapPicture.Refresh()
            latpos = x1
            lonpos = x2
            searchtxt = ""
            sayanddisp("OK", "OK.WAV")
        End If
skip2:
        onspeak = lyes
    End Sub

End Class
