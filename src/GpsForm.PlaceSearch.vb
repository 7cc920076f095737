' Looks up named places near a position and turns the best match into map coordinates and sound or
' RGI file names. It also plots every place of a data file on the map bitmap, hangs up a serial
' modem, and runs the form's periodic tick and main-button mode changes. Place records come from
' text files whose lines may carry a '?' shifted encoding, so dosearch and plotonmap both pass
' each line through unscramble before splitting it with getstr. dosearch records each returned
' match in the shared ifound list, so repeated calls with the same text step outward to the
' next-nearest place. dologoclick moves the display mode held in dmode and can block in askyesno
' until an answer arrives, while moniall keeps being called.
Partial Public Class GpsForm
    Inherits Form

    'For Timer1:
    '=============================
    'for searching GPSS.GTX File:
    Private _lastLoadDisplayTime As Single
    ''' <summary>
    ''' Set to 999 on the first tick, once Timer1's interval has been changed to 500 ms, so later
    ''' ticks skip that step.
    ''' </summary>
    Private _timerIntervalState As Integer

    Public Sub addzonexy(ByVal grid As String, _
        ByRef xg As Single, ByRef yg As Single)
        ' Adds the offset of the grid square named by the first two letters of grid
        ' (case-insensitive) to xg and yg. The last matched square and its offsets are cached in
        ' lasten, lastxccc and lastyccc, so repeated calls for the same square skip the table
        ' scan. If no SquareLetters entry matches, xg and yg are overwritten with the fixed values
        ' -250 and 950 instead of being offset.
        On Error Resume Next
        Dim en As String
        Dim i As Integer
        '------------------------
        en = Mid$(grid, 1, 2)
        en = en.ToUpper
        If en = lasten Then
            xg = xg + lastxccc
            yg = yg + lastyccc
            GoTo 3
        End If
        For i = 1 To SquareCount
            If SquareLetters(i) = en Then
                lastxccc = SquareX(i)
                lastyccc = SquareY(i)
                lasten = en
                xg = xg + lastxccc
                yg = yg + lastyccc
                GoTo 3
            End If
        Next
        xg = -250
        yg = 950
3:
    End Sub
    '-------------------------------------------------------
    Public Sub unscramble(ByRef t As String)
        ' Decodes a line only when it starts with '?'. The second character gives the shift n as
        ' its code minus 65, the two-character prefix is dropped, and each remaining character
        ' code is lowered by n. For example "?Bbcd" gives n = 1 and becomes "abc"; a line not
        ' starting with '?' is left unchanged.
        On Error Resume Next
        Dim i As Integer
        Dim temp As String
        Dim a As String
        Dim n As Integer
        '-----------------------
        temp = Mid$(t, 1, 1)
        If temp <> "?" Then GoTo 1
        temp = Mid$(t, 2, 1)
        n = Asc(temp) - 65
        t = Mid$(t, 3, Len(t) - 2)
        For i = 1 To Len(t)
            a = Mid$(t, i, 1)
            Mid$(t, i, 1) = Chr(Asc(a) - n)
        Next
1:
    End Sub
    '------------------------------------------------------------------
    Public Sub dosearch(ByVal txtin As String, _
        ByVal latin As Single, ByVal lonin As Single, _
        ByVal selfile As String, _
        ByRef latout As Single, ByRef lonout As Single, _
        ByRef namout As String, ByRef catout As String, _
        ByRef wav As String, ByRef rout As Single, _
        ByRef bout As Single, ByRef refmore As String)
        ' Finds the record nearest to (latin, lonin) whose name starts with txtin, compared
        ' case-insensitively; an empty txtin matches every name. Records whose index is already in
        ' ifound(1..nfound) are skipped and the winner is appended there, so each call returns the
        ' next-nearest unused match. On no match namout is "NULL", and latout, lonout, catout,
        ' rout and bout keep their incoming values.
        On Error Resume Next
        'Searches the Fixed Places File
        Dim tstr As String
        Dim cat As String
        Dim xg As String
        Dim yg As String
        Dim nam As String
        Dim i As Integer
        Dim ipoint As Integer
        Dim newfind As Integer
        Dim gotit As Integer
        Dim ipnt As Integer
        Dim lenin As Integer
        Dim datinstr As String
        Dim xfb As Single
        Dim yfb As Single
        Dim r As Single
        Dim b As Single
        Dim xbest As Single
        Dim ybest As Single
        Dim rbest As Single
        Dim bbest As Single
        Dim namest As String
        Dim catst As String
        Dim recordnum As Integer
        Dim recordln As Integer
        Dim ilast As Integer
        '---------------------------------------------------
        recordln = 0
        linemyp = 0
        lenin = Len(txtin)
        refmore = ""
        ' rbest starts at 99999, so the first matching record closer than that becomes the best; a
        ' record at 99999 or farther is never chosen.
        rbest = 99999
        namout = "NULL"
        namest = "NULL"
        Dim reftmp As String
        Dim txt1 As System.IO.StreamReader
        txt1 = System.IO.File.OpenText(_dataPath & selfile)
        tstr = txt1.ReadLine()                   'the first line is the count
        ' The second line is also read and discarded, so records start on the third line.
        tstr = txt1.ReadLine()
        cat = "ANYTHING"
        ilast = 0
        ' The in-memory _gazetteer arrays are used only when they are loaded and the request is
        ' not for GPSS.GTX; the file was opened above in either case and is closed after the array
        ' scan.
        If _gtxCount > 0 And selfile <> "GPSS.GTX" Then GoTo 10   'Use GPSSmem variables
        'otherwise read the GPSS.DAT or other .DAT file line-by-line
        GoTo 4
3:      tstr = txt1.ReadLine()
        Call unscramble(tstr)
        ' Lines containing mextras are skipped without being parsed, so they advance neither
        ' recordln nor ilast.
        If InStr(tstr, mextras) > 0 Then GoTo 3
        ipoint = 1
        Call getstr(tstr, ipoint, cat)
        If cat = "END" Then GoTo 5
        ' recordln counts parsed records other than the END marker; it becomes recordnum and, for
        ' GPSS.GTX only, linemyp.
        recordln += 1
        Call getstr(tstr, ipoint, xg)
        Call getstr(tstr, ipoint, yg)
        Call getstr(tstr, ipoint, nam)
        ' Whatever is left after the name field, from ipoint to the end, is kept as the reference
        ' text.
        If Len(tstr) > ipoint - 1 Then
            reftmp = Mid(tstr, ipoint, Len(tstr) - ipoint + 1)
        Else
            reftmp = ""
        End If
        If lenin > 0 Then
            ' Only the first lenin characters are compared, so txtin "abc" matches "Abcdef" but
            ' not "Ab".
            If UCase(Mid$(txtin, 1, lenin)) = UCase(Mid$(nam, 1, lenin)) Then
                newfind = 1
            Else
                newfind = 0
            End If
        Else
            newfind = 1
        End If
        ' ilast is advanced before the name test, so it numbers every parsed record, matched or
        ' not, which is the index ifound stores.
        ilast += 1
        If newfind <= 0 Then GoTo 4
        ' A non-empty x field means a grid pair converted by XyGridToLatLon; otherwise the y field
        ' alone is handed to g2latlon.
        If Len(xg) > 0 Then Call XyGridToLatLon(CSng(xg), CSng(yg), xfb, yfb) Else Call g2latlon(yg, xfb, yfb)
        ' lllltorb yields the range r and bearing b from the reference position to the record;
        ' only r decides the best match.
        Call lllltorb(xfb, yfb, latin, lonin, r, b)
        If Not (r < rbest) Then GoTo 4
        ' Records with an empty category are never chosen.
        If Len(cat) = 0 Then GoTo 4
        For i = 1 To nfound
            If ifound(i) = ilast Then GoTo 4
        Next
        ipnt = ilast
        rbest = r
        datinstr = yg
        xbest = xfb
        ybest = yfb
        namest = nam
        catst = cat
        bbest = b
        refmore = reftmp
        recordnum = recordln
4:      If txt1.EndOfStream = False And cat <> "END" Then GoTo 3
5:      txt1.Close()
        GoTo 2
10:     'Search GPSSmem(i) variables:
        ' The array scan applies the same prefix, distance and ifound tests as the file scan, but
        ' its coordinates are already latitude and longitude, so no grid conversion is needed.
        For ilast = 1 To _gtxCount
            xfb = _gazetteerLatitudes(ilast)
            yfb = longtx(ilast)
            cat = _gazetteerCategories(ilast)
            nam = _gazetteerNames(ilast)
            reftmp = _gazetteerRefs(ilast)
            If lenin > 0 Then
                If UCase(Mid$(txtin, 1, lenin)) = UCase(Mid$(nam, 1, lenin)) Then
                    newfind = 1
                Else
                    newfind = 0
                End If
            Else
                newfind = 1
            End If
            If newfind > 0 Then
                Call lllltorb(xfb, yfb, latin, lonin, r, b)
                If r < rbest Then
                    gotit = 0
                    For i = 1 To nfound
                        If ifound(i) = ilast Then gotit = 1
                    Next
                    If gotit = 0 Then
                        ipnt = ilast
                        rbest = r
                        xbest = xfb
                        ybest = yfb
                        namest = nam
                        catst = cat
                        bbest = b
                        refmore = reftmp
                        recordnum = recordln
                    End If
                End If
            End If
        Next
        Call FormatLatLonText(xbest, ybest, datinstr)
        txt1.Close()
2:      If namest <> "NULL" Then
            latout = xbest
            lonout = ybest
            ' Names longer than 14 characters are cut before the first " in " found from the
            ' second character on, so "Church of St Mary in Oldtown" becomes "Church of St Mary";
            ' shorter names are kept whole.
            If Len(namest) > 14 Then
                ipoint = InStr(2, namest, " in ")
                If ipoint > 0 Then namest = Mid$(namest, 1, ipoint - 1)
            End If
            namout = namest
            catout = catst
            rout = rbest
            bout = bbest
            nfound += 1
            ifound(nfound) = ipnt
            Call NameToWavFile(namest, refmore, wav)
        Else
            namout = "NULL"
        End If
        ' linemyp carries the matched record number only for GPSS.GTX searches and is 0 otherwise,
        ' including when nothing was found.
        If namout <> "NULL" And selfile = "GPSS.GTX" Then
            linemyp = recordnum
        Else
            linemyp = 0
        End If
        ' If the sound file chosen by NameToWavFile is absent, a per-category name such as
        ' "$PUB.wav" for category PUB is used instead, without checking that it exists.
        If System.IO.File.Exists(_dataPath & wav) = False Then
            wav = "$" & catout & ".wav"
        End If
    End Sub   'Find closest nam to input txtin
    '--------------------------------------------------------
    Public Sub plotonmap()
        ' Reloads the map bitmap from mapbmp, then marks each record of the selfile field that
        ' lies strictly inside the maplat1..maplat2 and maplon1..maplon2 box. Each mark is a black
        ' 3-pixel cross reaching 5 pixels out, overdrawn with a white 1-pixel cross reaching 4.
        On Error Resume Next
        Dim cat As String
        Dim xfbg As Single
        Dim yfbg As Single
        Dim xfb As Single
        Dim yfb As Single
        Dim i As Integer
        Dim map As Graphics
        Dim Pen1 As System.Drawing.Pen
        Pen1 = New System.Drawing.Pen(System.Drawing.Color.Black, 3)
        Dim Pen2 As System.Drawing.Pen
        Pen2 = New System.Drawing.Pen(System.Drawing.Color.White, 1)
        Dim ipoint As Integer
        Dim tstr As String
        Dim refmore As String
        Dim xg As String
        Dim yg As String
        Dim t As String
        Dim sout As String

        t = "plotting " & catnamsel & " ..."
        Call translate(t, sout)
        Call displayit(sout)
        ' The previous bitmap is kept until the new one is on MapPicture and is disposed only
        ' after the swap, so the picture box is never left holding a disposed image.
        Dim oldbit As Bitmap = mapbit
        mapbit = New Bitmap(_dataPath & mapbmp)
        map = Graphics.FromImage(mapbit)
        Dim txt1 As System.IO.StreamReader
        txt1 = System.IO.File.OpenText(_dataPath & selfile)
        tstr = txt1.ReadLine()                      'the first line is the count
        ' The two header lines are skipped as in dosearch.
        tstr = txt1.ReadLine()
        cat = "ANYTHING"
        GoTo 4
3:      tstr = txt1.ReadLine()
        Call unscramble(tstr)
        If InStr(tstr, mextras) > 0 Then GoTo 3
        ipoint = 1
        Call getstr(tstr, ipoint, cat)
        If cat = "END" Then GoTo 5
        Call getstr(tstr, ipoint, xg)
        Call getstr(tstr, ipoint, yg)
        Call getstr(tstr, ipoint, refmore)
        If Len(xg) > 0 Then Call XyGridToLatLon(CSng(xg), CSng(yg), xfb, yfb) Else Call g2latlon(yg, xfb, yfb)
        If xfb > maplat1 And xfb < maplat2 And yfb > maplon1 And yfb < maplon2 Then
            Call mapll2xdyd(xfb, yfb, xfbg, yfbg)
            map.DrawLine(Pen1, CInt(xfbg - 5), CInt(yfbg), CInt(xfbg + 5), CInt(yfbg))
            map.DrawLine(Pen1, CInt(xfbg), CInt(yfbg - 5), CInt(xfbg), CInt(yfbg + 5))
            map.DrawLine(Pen2, CInt(xfbg - 4), CInt(yfbg), CInt(xfbg + 4), CInt(yfbg))
            map.DrawLine(Pen2, CInt(xfbg), CInt(yfbg - 4), CInt(xfbg), CInt(yfbg + 4))
            ' The picture is refreshed after every 101 plotted points, so progress shows during
            ' long files; i starts at 0 as a fresh local.
            i += 1
            If i > 100 Then
                MapPicture.Image = mapbit
                MapPicture.Refresh()
                i = 0
            End If
        End If
4:      If txt1.EndOfStream = False And cat <> "END" Then GoTo 3
5:      txt1.Close()
        ' The Graphics and pens are released before the bitmap is handed to MapPicture.
        map.Dispose() : Pen1.Dispose() : Pen2.Dispose()
        MapPicture.Image = mapbit
        If oldbit IsNot mapbit Then oldbit.Dispose()
        MapPicture.Refresh()
    End Sub   'Make map
    '-------------------------------------------------------
    Public Sub NameToWavFile(ByVal nam As String, _
            ByVal refmore As String, _
            ByRef wav As String)
        ' Tries up to three names in _dataPath and keeps the first that exists: "#" plus the
        ' lowercased refmore with one trailing "#" removed, then "#" plus the name with spaces
        ' removed, then the name alone with spaces removed. Each is cut to 8 characters before
        ' ".wav" is added. If none exists, wav becomes destinatwav.
        On Error Resume Next
        Dim i As Integer
        Dim wavnam As String
        'Translate name into wav filename:
        If Len(refmore) > 0 Then
            If Mid$(refmore, Len(refmore), 1) = "#" Then
                wavnam = "#" & LCase$(Mid$(refmore, 1, Len(refmore) - 1))
            Else
                wavnam = "#" & LCase$(refmore)
            End If
            ' The 8-character cut includes the leading "#", so only 7 characters of the reference
            ' survive.
            If Len(wavnam) > 8 Then wavnam = Mid$(wavnam, 1, 8)
            wavnam += ".wav"
            If System.IO.File.Exists(_dataPath & wavnam) = True Then
                wav = wavnam
                GoTo 2
            End If
        End If
        '------------------------------
        wavnam = "#"
        For i = 1 To Len(nam)
            If Mid$(nam, i, 1) <> " " Then
                wavnam += Mid$(nam, i, 1)
            End If
        Next i
        ' For "New Town" this gives "#NewTown" and so "#newtown.wav"; the next try is
        ' "newtown.wav".
        If Len(wavnam) > 8 Then wavnam = Mid$(wavnam, 1, 8)
        If Len(wavnam) > 0 Then wav = LCase$(wavnam) & ".wav"
        If System.IO.File.Exists(_dataPath & wav) = True Then GoTo 2
        wavnam = ""
        For i = 1 To Len(nam)
            If Mid$(nam, i, 1) <> " " Then
                wavnam += Mid$(nam, i, 1)
            End If
        Next i
        If Len(wavnam) > 8 Then wavnam = Mid$(wavnam, 1, 8)
        If Len(wavnam) > 0 Then
            wav = LCase$(wavnam) & ".wav"
            If System.IO.File.Exists(_dataPath & wav) = True Then GoTo 2
        End If
        wav = destinatwav
2:
    End Sub    'convert name to wav filename
    '-------------------------------------------------------------
    Public Sub NameToRgiFile(ByVal nam As String, ByRef rginam As String)
        ' Sets rginam to the first existing file among these: refmorefind uppercased with one
        ' trailing "#" removed plus ".RGI", the same with ".RGD", and refmorefind uppercased as it
        ' stands plus ".RGD". After those come the space-free name cut to 8 characters with
        ' ".RGI", then ".RGD". Any .RGD hit also sets gotrgdfile to 1, which is never cleared
        ' here, and rginam is "" when nothing exists.
        On Error Resume Next
        'To convert nam with or without an existing refmorefind (global variable)
        ' into an RGI name
        Dim i As Integer
        Dim s As String
        'Try Using refmorefind
        If Len(refmorefind) > 0 Then
            i = Len(refmorefind)
            If Mid$(refmorefind, i, 1) = "#" Then
                s = UCase$(Mid$(refmorefind, 1, i - 1)) & ".RGI"
            Else
                s = UCase$(refmorefind) & ".RGI"
            End If
            If System.IO.File.Exists(_dataPath & s) = True Then
                rginam = s
                GoTo 10
            End If
            ' Replacing the final character turns ".RGI" into ".RGD" in place.
            Mid$(s, Len(s), 1) = "D"    'Try .RGD file
            If System.IO.File.Exists(_dataPath & s) = True Then
                rginam = s
                gotrgdfile = 1
                GoTo 10
            End If
            'Try quotefile.rgd
            s = UCase$(refmorefind) & ".RGD"
            ' This differs from the previous try only when refmorefind ends in "#", which is then
            ' kept in the name.
            If System.IO.File.Exists(_dataPath & s) = True Then
                rginam = s
                gotrgdfile = 1
                GoTo 10
            End If
        End If
        'Try finding file with name
        s = ""
        For i = 1 To Len(nam)
            If Mid$(nam, i, 1) <> " " Then
                s += Mid$(nam, i, 1)
            End If
        Next i
        If Len(s) > 8 Then                                                    'Only for .RGI
            ' Unlike the refmorefind names, this name is limited to 8 characters before the
            ' extension is added.
            s = Mid$(s, 1, 8)
        End If
        If Len(s) > 0 Then
            s = UCase$(s) & ".RGI"
            If System.IO.File.Exists(_dataPath & s) = True Then
                rginam = s
                GoTo 10
            End If
            Mid$(s, Len(s), 1) = "D"  'Try .RGD file
            If System.IO.File.Exists(_dataPath & s) = True Then
                rginam = s
                gotrgdfile = 1
                GoTo 10
            End If
        End If
        rginam = ""
10:
    End Sub
    '-------------------------------------------------------------
    Public Sub hangup()
        ' Hangs up the modem on comm2 in two ways: DTR is dropped for 3 seconds, then the
        ' command-mode escape and ATH0 are sent. The calls block the calling thread for about 6
        ' seconds in all, after dialstat is grayed.
        On Error Resume Next
        dialstat.BackColor = Color.Gray
        comm2.DtrEnable = False        'Drop DTR Hangup Modem
        System.Threading.Thread.Sleep(3000) 'Wait 3 seconds
        comm2.DtrEnable = True
        System.Threading.Thread.Sleep(1000) 'Wait 1 second
        ' The "+++" escape, with a second of quiet before and after it, and the ATH0 command hang
        ' up a modem that ignores DTR. WriteLine also appends the port's NewLine after the
        ' carriage return.
        comm2.Write("+++")
        System.Threading.Thread.Sleep(1000) 'Wait 1 second
        comm2.WriteLine("ATH0" & Chr(13))            'Software Hang up Modem
        System.Threading.Thread.Sleep(1000) 'Wait 1 second
    End Sub
    '---------------------------------------------------------------
    Private Sub Timer1_Tick(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles Timer1.Tick
        ' timer1off works as a busy flag: it is 1 while a tick's body runs, so a tick delivered
        ' before it is reset does nothing, and dologoclick also clears it. usesoundq is set to 1
        ' on every tick, even a skipped one.
        On Error Resume Next
        usesoundq = 1
        If timer1off = 0 Then
            timer1off = 1
            t1moni = seconds()                   'Time when entering routine
            ' t2moni holds the exit time of the previous tick, so the gap up to this entry counts
            ' as idle time.
            ttotidle += (t1moni - t2moni)    'Time spent idle outside
            If _timerIntervalState = 999 Then GoTo 3                'Test this one first
            _timerIntervalState = 999 : Timer1.Interval = 500
3:          Call moniplay()

            Call monicom1()
            Call monicom2()
            Call moniall()

            'Display Computer time usage percent, if desired
            t2moni = seconds()                                         'Time when leaving the routine

            ttotbusy += (t2moni - t1moni)
            If showloading > 0 Then
                ' _lastLoadDisplayTime holds the time of the last load display, so the figure is shown at
                ' most every 5 seconds.
                If seconds() - _lastLoadDisplayTime > 5 Then
                    _lastLoadDisplayTime = seconds()
                    ' pcload is the busy share of total time, truncated: 2 s busy and 8 s idle
                    ' give Int(100 * 2 / 10) = 20.
                    pcload = Int(100 * ttotbusy / (ttotbusy + ttotidle))
                    Call displayit(CStr(pcload) + " % CPU load " + tlagt)
                End If
            End If
            timer1off = 0
        End If
    End Sub

    Private Sub bmenu_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles bmenu.Click
        On Error Resume Next
        ' The menu button shares its handling with dologoclick.
        Call dologoclick()
    End Sub

    Public Sub dologoclick()
        ' Acts on the main button according to what is open: an open more-info panel is closed, an
        ' open talk menu is closed and its choices applied, and otherwise dmode advances to the
        ' next display mode. Each path ends with buttonfeedback, showorhide and a refresh.
        On Error Resume Next
        Dim b1 As Bitmap  'used for quieting
        Dim b2 As Bitmap  'used for speaking
        Dim t As String, s As String
        Dim sin As String

        usesoundq = 0
        doingmore = 0
        If moreinfo.Visible = True Then
            moreinfo.Visible = False          'close more info window
            moreinfobgd.Visible = False       'close more info window
            dmode = lastdmodemore
        ElseIf talkmenu.Visible = True Then
            ' MinimizeBoxButton showing ">OK" means the minimize box is turned on as well;
            ' otherwise only the control box returns.
            If MinimizeBoxButton.Text = ">OK" Then
                Me.ControlBox = True
                Me.MinimizeBox = True
            Else
                Me.ControlBox = True
                Me.MinimizeBox = False
            End If
            talkmenu.Visible = False
            TalkWawButton.Visible = False
            btalkvel.Visible = False
            btalktod.Visible = False
            btalketa.Visible = False
            btalkalt.Visible = False
            TalkGeoButton.Visible = False
            dmodewas = dmode
            dmode = lastdmode
            Call layout()
            Call showorhide()
            Me.Refresh()
            ' Speaking stays on if any of the six talk options is set; all of them at zero turns
            ' it off.
            If talkwaw + talkvel + talktod + talketa + talkalt + talkgeo = 0 Then
                onspeak = 0
            Else
                onspeak = 1
            End If
            ninq = 0   'Number of sounds queued but not talked
            ' The sound queue is emptied by resetting both its read and write positions to 1.
            qpin = 1
            qpout = 1
            b1 = New Bitmap(_dataPath & "BQUIET.BMP")
            b2 = New Bitmap(_dataPath & "BOKSPEAK.BMP")
            'Determine quiet or talk mode by what mode we will be in AFTER the click
            If onspeak = 0 Then 'we are talking, go to Quiet
                ' Pending speech is aborted and flushed, onspeak is raised just long enough to say
                ' the quiet message, and speech is then left off with abortspeak at 1.
                TalkMenuButton.Image = b1
                TalkMenuButton.Refresh()
                abortspeak = 1
                nsounds = 0
                Call endphrase()
                abortspeak = 0
                onspeak = 1
                Call display("OK I'll be quiet")
                Call sound("okquiet.wav")
                Call endphrase()
                onspeak = 0
                abortspeak = 1
                nsounds = 0
            Else
                TalkMenuButton.Image = b2
                TalkMenuButton.Refresh()
                ' The spoken report runs in this order: the badgps warning if set, saywherell,
                ' saydirmov, then saydirdes and calcandsayeta or the destination-OFF message, then
                ' sayalt, with endphrase between the steps.
                onspeak = 1
                usesoundq = 1
                abortspeak = 0
                sin = ""
                Call clrshowsay()
                s = "we are"
                usesoundq = 1
                If badgps > 0 Then
                    Call clrshowsay()
                    Call sayanddisp("bad GPS signals: go outside ?", _
                                    "badgps.wav")
                    Call endphrase()
                End If
                stopwaw = 0
                ' xmode 0 reports the GPS position latgps, longps; any other value reports latx,
                ' lonx.
                If xmode = 0 Then
                    Call saywherell(latgps, longps, s, "weare.wav", sin)
                Else
                    Call saywherell(latx, lonx, s, "weare.wav", sin)
                End If
                Call endphrase()
                usesoundq = 1
                onspeak = 1
                Call saydirmov()
                Call endphrase()
                usesoundq = 1
                If destion > 0 Then
                    onspeak = 1
                    Call saydirdes()
                    usesoundq = 1
                    onspeak = 1
                    Call calcandsayeta()
                Else
                    sayanddisp("the destination is OFF", "DESTIOFF.WAV")
                    ' With no destination, mapmode is also reset to 0.
                    mapmode = 0
                End If
                Call endphrase()
                usesoundq = 1
                onspeak = 1
                Call sayalt()
            End If
            dmode = lastdmode
            ' lastdmode 13 marks that the talk menu was just closed; the dmode 5 case below checks
            ' for it.
            lastdmode = 13
        Else
            ' timer1off is cleared here, which lets Timer1_Tick run its body again if an earlier
            ' tick left it set.
            timer1off = 0
            dmodewas = dmode
            If dmode = 0 Then
                dmode = 14
            ElseIf dmode = 10 Then               'go back to Expert mode
                dmode = lastdmodemore
                If dmode = 10 Then
                    dmode = 1          'BackUp trap, just in case
                    lastdmode = 1
                End If
            ElseIf dmode = 11 Or dmode = 12 Then
                If lastdmode = 14 Then                  '14=Mini 1=Expert      
                    dmode = 14
                Else
                    dmode = 1
                End If
            ElseIf dmode = 1 Then
                If gpssdialon > 0 Then             'if Gdialing
                    dmode = 3                        'then go to it
                Else
                    dmode = 5                        'else go to myplaces
                End If
            ElseIf dmode = 14 Then                       'Mini
                ' The question is asked only while _expertYesCount is below 1. An answer of 0 (NO)
                ' resets the count and keeps Mini mode with lmode 1, and any other answer counts a
                ' YES and moves to mode 1. Once a YES has been counted, later clicks go straight
                ' to mode 1 with lmode 0.
                If _expertYesCount < 1 Then
                    t = "ready for expert mode ?"
                    Call translate(t, s)
                    _yesNoText = s
                    Call clrshowsay()
                    Call sayanddisp(s, "READYEXP.WAV")
                    Call endphrase()
                    Call askyesno()
                    If _yesNoAnswer = 0 Then
                        _expertYesCount = 0
                        lmode = 1
                        dmode = 14
                    Else
                        _expertYesCount += 1
                        dmodewas = dmode
                        dmode = 1
                        If _expertYesCount >= 2 Then                 'already done twice
                            lplate.Visible = False
                            lmode = 0
                        End If
                    End If
                Else
                    dmode = 1
                    lmode = 0
                End If
            ElseIf lastbutton <> 1 Then
                If lmode > 0 Then
                    dmode = 14
                Else
                    dmode = 1
                End If
            ElseIf dmode = 2 Then          'Compass
                dmode = 5
            ElseIf dmode = 3 Then          'GPSS Dialing
                dmode = 5
            ElseIf dmode = 4 Then          '4=POI, GPSS.GTX Database
                dmode = 5
            ElseIf dmode = 5 Then          'MyPlaces
                If lastdmode = 13 Then       'came from Talk Options
                    If lmode > 0 Then
                        dmode = 14
                    Else
                        dmode = 1
                    End If
                    lastdmode = 5
                Else                          'SaveMyPlace
                    ' The new place name is prefilled with the current time in "hh:mm" form, a
                    ' 12-hour clock, and can be edited in mode 7.
                    gps2myplacesnam.Text = Format(Now, "hh:mm")
                    dmode = 7
                    Dim tin As String
                    Dim tout As String
                    tin = "you can change this with the keyboard"
                    Call translate(tin, tout)
                    tout = gps2myplacesnam.Text & " - " + tout
                    Call displayit(tout)
                End If
            ElseIf dmode = 7 Then     'Save MyPlace
                dmode = 9             'Go to ordinary say what is there
                tshowsay = seconds() - 5
                saytxt.Visible = False
                saytxt.Text = ""
            ElseIf dmode = 8 Then         'more compass
                dmode = 1
            ElseIf dmode = 9 Then         'gpssdialonoff
                dmode = 0
            ElseIf dmode = 6 Then
                dmode = 1
            End If
        End If
        Call buttonfeedback(1)
        Call showorhide()
        Me.Refresh()
        '------------------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Shows NO and YES side by side along the bottom edge, sharing the width dwidth minus bbusy's
    ''' width to the right of bbusy. It then loops, pumping window events and calling moniall, until
    ''' _yesNoAnswer is set to 0 or more, which only code outside this method does. With a width of
    ''' 400 and bbusy 80 wide, each button is 160 wide, with NO at 80 and YES at 240.
    ''' </summary>
    Public Sub askyesno()
        Dim x As Single
        Dim yestr As String
        Dim nostr As String

        x = dwidth - bbusy.Width
        Call translate("YES", yestr)
        Call translate("NO", nostr)
        NoButton.Text = nostr
        YesButton.Text = yestr

        ' -1 marks the question as unanswered; the loop below exits on any answer of 0 or more.
        _yesNoAnswer = -1
        YesButton.Height = bsize
        NoButton.Height = bsize
        YesButton.Width = x / 2
        NoButton.Width = x / 2
        NoButton.Left = bbusy.Width
        YesButton.Left = bbusy.Width + x / 2
        NoButton.Top = dheight - bsize
        YesButton.Top = dheight - bsize
        NoButton.Visible = True
        YesButton.Visible = True
        bbusy.Visible = True
        YesButton.BringToFront()
        NoButton.BringToFront()
        Me.Refresh()
        ' The button that asked still holds the mouse capture under Mono; freeing it lets the
        ' tap reach YES or NO.
        For Each c As Control In Controls : c.Capture = False : Next
        Do
            If _yesNoAnswer >= 0 Then GoTo 1
            ' DoEvents lets button clicks and other UI events run while this loop blocks, and
            ' moniall is still called on each pass.
            Application.DoEvents()
            Call moniall()
        Loop
1:      NoButton.Visible = False
        YesButton.Visible = False
        ' The hidden button would keep the focus and take Enter away from typing.
        Me.Focus()
        Me.Refresh()
    End Sub   'asks answer a yes-no question
    '----------------------------------------------------------
    Private Sub butq_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles TalkMenuButton.Click
        On Error Resume Next
        ' dologoclick's talk-menu branch swaps this button's image between BQUIET.BMP and
        ' BOKSPEAK.BMP.
        Call OpenTalkMenu()
    End Sub

End Class
