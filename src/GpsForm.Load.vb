' Prepares the GPS form when it loads, through a fixed sequence of steps. It picks the data
' directory, then reads a series of optional settings and text files from it, using built-in
' defaults for any file that is absent. Along the way it sets the comm1 and comm2 line options and
' gives many shared form fields their starting values. It then loads the button bitmaps, sizes the
' controls and hands off to the grid, destination and button-visibility routines. The order
' matters: _dataPath must be settled before any file check, language must be read before
' dolanguage, and the homes and gpssfind files must be read before their bitmaps are loaded.
Imports System.IO

Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Entry point: it runs getdwidth, then gpssload, which calls getdwidth a second time after it
    ''' has hidden the main controls.
    ''' </summary>
    Sub GPSS_Load()
        getdwidth()
        gpssload()
    End Sub

    Sub gpssload()
        Dim tbtn As Bitmap
        Dim tbtni As Bitmap
        Dim tbtnon As Bitmap
        Dim tbtnonx As Bitmap
        Dim tbtnr As Bitmap
        Dim tbtncm As Bitmap
        Dim tbtncx As Bitmap
        Dim tbtncp As Bitmap
        Dim tbtncdp As Bitmap
        Dim tbtncg As Bitmap
        Dim tmp3 As Single
        Dim cc As Integer

        ' Any statement that raises an error is skipped and the routine carries on with the next
        ' one. A bad number or a missing bitmap therefore leaves that field or image at whatever
        ' it held before, and everything that follows still runs.
        On Error Resume Next
        tversion = "GPSSppc v14 21Nov11"
        Me.Text = tversion
        Refresh()
        timer1off = 0

        'find path
        _dataPath = thisdir()
        ' Every later path is built by joining this directory directly to a file name, so the
        ' value from thisdir, like the \GPSS\ fallback, has to end in a backslash.
        If Not File.Exists(_dataPath + "GPSS.CFG") Then
            MsgBox("cannot find GPSS.CFG in " + _dataPath + " and so trying \GPSS\")
            _dataPath = "\GPSS\"
        End If

        lanpath = _dataPath

        ' SKIP22.TXT, NOEXPERI.CFG, METRIC.CFG and NAUTICAL.CFG act only by being
        ' present; their contents are never read.
        If File.Exists(_dataPath + "SKIP22.TXT") Then
            skip22 = 1
        Else
            skip22 = 0
        End If


        ' kwind is reset only when AUTOPDAT.TXT is absent; when the file exists, kwind keeps its
        ' current value.
        If File.Exists(_dataPath + "AUTOPDAT.TXT") Then
            autopon = 1
        Else
            autopon = 0
            kwind = 0
        End If


        'get the rg and rti settings
        If File.Exists(_dataPath + "RGICFG.TXT") Then
            ' RGICFG.TXT is read as seven lines in a fixed order: rthrgi, htrgi, tpredrgi and
            ' dlatrgig as Single, then rgdon, routeon and nodesn as Integer. A line that fails to
            ' convert leaves its field unchanged.
            Dim rline As String
            Dim tfile As StreamReader
            tfile = File.OpenText(_dataPath + "RGICFG.TXT")
            rline = tfile.ReadLine
            rthrgi = CSng(rline)
            rline = tfile.ReadLine
            htrgi = CSng(rline)
            rline = tfile.ReadLine
            tpredrgi = CSng(rline)
            rline = tfile.ReadLine
            dlatrgig = CSng(rline)
            rline = tfile.ReadLine
            rgdon = CInt(rline)
            rline = tfile.ReadLine
            routeon = CInt(rline)
            rline = tfile.ReadLine
            nodesn = CInt(rline)
            tfile.Close()
        Else
            rthrgi = 25      'not often
            htrgi = 30
            tpredrgi = 4
            dlatrgig = 0
            rgdon = 1
            routeon = 1
            nodesn = 5
        End If
        ' readnodes gets nodesn in both cases, taken either from the file or from the default of
        ' 5.
        readnodes(nodesn)


        'get the masters advanced comms table
        If File.Exists(_dataPath + "ADVCOMMS.TXT") Then
            Dim dtr1 As Integer
            Dim rts1 As Integer
            Dim rbth1 As Integer
            Dim dtr2 As Integer
            Dim rts2 As Integer
            Dim rbth2 As Integer

            Dim tfile As StreamReader
            tfile = File.OpenText(_dataPath + "ADVCOMMS.TXT")
            dtr1 = CInt(tfile.ReadLine)
            If dtr1 = 0 Then
                comm1.DtrEnable = False
            Else
                comm1.DtrEnable = True
            End If
            rts1 = CInt(tfile.ReadLine)
            If rts1 = 0 Then
                comm1.RtsEnable = False
            Else
                comm1.RtsEnable = True
            End If
            rbth1 = CInt(tfile.ReadLine)
            comm1.ReceivedBytesThreshold = rbth1
            dtr2 = CInt(tfile.ReadLine)
            If dtr2 = 0 Then
                comm2.DtrEnable = False
            Else
                comm2.DtrEnable = True
            End If
            rts2 = CInt(tfile.ReadLine)
            If rts2 = 0 Then
                comm2.RtsEnable = False
            Else
                comm2.RtsEnable = True
            End If
            rbth2 = CInt(tfile.ReadLine)
            comm2.ReceivedBytesThreshold = rbth2

            tfile.Close()
        Else
            comm1.DtrEnable = True
            comm1.RtsEnable = True
            comm1.ReceivedBytesThreshold = 50
            comm2.DtrEnable = True
            comm2.RtsEnable = True
            comm2.ReceivedBytesThreshold = 50
        End If


        chaseon = 0

        ndtaps = 1
        tleft = "left"
        tright = "right"
        tahead = "ahead"
        tbehind = "behind"


        ' Only the first line of MEXTRAS.CFG is used.
        If File.Exists(_dataPath + "MEXTRAS.CFG") Then
            Dim mtfile As StreamReader
            mtfile = File.OpenText(_dataPath + "MEXTRAS.CFG")
            mextras = mtfile.ReadLine
            mtfile.Close()
        Else
            mextras = "xyzyx"
        End If

        ' TALKTEXT.TXT holds twelve lines in pairs, in the same order as the defaults below: an
        ' example phrase and then its bracketed caption for each talk topic (waw, vel, tod, eta,
        ' alt, geo). ReadLine returns Nothing at the end of the file, so a short file leaves the
        ' later texts as Nothing rather than raising an error.
        If File.Exists(_dataPath + "TALKTEXT.TXT") Then
            Dim tfile As StreamReader
            tfile = File.OpenText(_dataPath + "TALKTEXT.TXT")
            t1waw = tfile.ReadLine
            t2waw = tfile.ReadLine
            t1vel = tfile.ReadLine
            t2vel = tfile.ReadLine
            t1tod = tfile.ReadLine
            t2tod = tfile.ReadLine
            t1eta = tfile.ReadLine
            t2eta = tfile.ReadLine
            t1alt = tfile.ReadLine
            t2alt = tfile.ReadLine
            t1geo = tfile.ReadLine
            t2geo = tfile.ReadLine
            tfile.Close()
        Else
            t1waw = "we are 25 miles west of London ..."
            t2waw = "( where are we ? )"
            t1vel = "moving west at 35 mph"
            t2vel = "( direction and speed of movement )"
            t1tod = "500 yards ahead at our 11 oclock"
            t2tod = "( distance and direction to destination )"
            t1eta = "ETA is 1130 in 5 minutes"
            t2eta = "( Expected Time of Arrival )"
            t1alt = "altitude is 650 feet, climbing at 20fpm"
            t2alt = "( altitude and rate of climb or descent)"
            t1geo = "we are near school, on our left"
            t2geo = "( calling out landmarks as we pass )"
        End If

        If File.Exists(_dataPath + "MAPEDGES.TXT") Then

            Dim mefile As StreamReader
            mefile = File.OpenText(_dataPath + "MAPEDGES.TXT")
            Dim rline As String
            rline = mefile.ReadLine
            ' The first line sets mapedges; the default when the file is absent is 0.1.
            getval(rline, mapedges)
            ' mapmargin is set before the read, so it stays 20 if the read fails; a missing second
            ' line gives 0.
            mapmargin = 20
            rline = mefile.ReadLine
            getval(rline, mapmargin)
            mefile.Close()
        Else
            mapedges = 0.1
            mapmargin = 20
        End If

        ' Time stamp of this start-up, in the units returned by seconds().
        tpoweron = seconds()


        ' Detects the decimal separator in use. CStr(1.5) gives "1,5" where a comma is the decimal
        ' mark, so InStr returns 2 and usecomma becomes 1. With "1.5", InStr returns 0 and
        ' usecomma stays 0.
        usecomma = 0
        tmp3 = 1.5
        cc = InStr(CStr(tmp3), ",")
        If cc > 0 Then usecomma = 1


        '---------- voice digitizer pass in languages -------------

        syntax = 0
        ' Language codes 0 to 3. The language starts as English and is then replaced by the value
        ' from LANGUSER.TXT when that file exists.
        English = 0
        Japanese = 1
        German = 2
        Portuguese = 3

        maxnsounds = 100    'default
        abortspeak = 0

        language = English
        lastlanguage = language

        Dim uname As String
        Dim ndots As String
        uname = _dataPath + "LANGUSER.TXT"
        If File.Exists(uname) Then
            Dim langascii As StreamReader
            langascii = File.OpenText(uname)
            ' The first line of LANGUSER.TXT is read only to skip it; the language code comes from
            ' the second line.
            ndots = langascii.ReadLine
            ndots = langascii.ReadLine
            getval(ndots, language)
            langascii.Close()
        End If

        ' dolanguage runs only after the language has been settled from the default or the file.
        dolanguage()
        showloading = 0
        searchtxt = ""

        speedx = 50

        ' Codes for the kind of vehicle being tracked.
        LANDVEHICLE = 0
        BOAT = 1
        AIRCRAFT = 2
        BALLOON = 3
        MAN = 4

        onspeak = 1
        abortspeak = 0
        ' Talk topics start with where-are-we, velocity, to-destination and ETA switched on, and
        ' altitude and landmarks switched off.
        talkwaw = 1
        talkvel = 1
        talktod = 1
        talketa = 1
        talkalt = 0
        talkgeo = 0

        firstvec = 1

        _positionFormat = 0

        nsats = -1


        destinatwav = "destinat.wav"
        kmdestlast = 99
        recon = 0
        playon = 0
        playspeed = 1
        gotconnect = 0     'not connected


        startingup = 1
        tstartup = seconds()

        usesoundq = 0
        hidecar = 1
        _minMapWidth = 0
        autopanon = 1
        automapsel = 1

        mapn = 0
        maxnohp = 100
        _hpCount = 0
        _ownHeading = -1  'off = -1
        _lastOwnHeading = -1
        hdgtgt = -1


        wawfile = "GPSS.WAW"
        bigplace = 6

        _dfbCount = 0
        hdgx = 45

        ' The map, car, menu and registration controls are hidden, the form is refreshed, and only
        ' then is SCREEN0.BMP saved.
        CarPicture.Visible = False
        desti.Visible = False
        RgiButton.Visible = False
        MapPicture.Visible = False
        bmenu.Visible = False
        LogoPicture.Visible = False
        regtext.Visible = False
        keycodet.Visible = False
        RegisterButton.Visible = False
        helpptr.Visible = False

        ' getdwidth runs again now that the controls are hidden and the control box has been
        ' changed.
        getdwidth()
        ControlBox = True
        MinimizeBox = False
        Refresh()

        savescreenbmp("SCREEN0.BMP")

        ' Val reads only the leading number and gives 0 for text with no number, so "45 mph"
        ' yields 45 and a non-numeric line yields 0 rather than the default of 60.
        If File.Exists(_dataPath + "TAVSPEED.TXT") Then
            Dim sline As String
            Dim tspeed As StreamReader
            tspeed = File.OpenText(_dataPath + "TAVSPEED.TXT")
            sline = tspeed.ReadLine()
            tspeed.Close()
            tavspeed = Val(sline)
        Else
            tavspeed = 60
        End If

        If File.Exists(_dataPath + "NOEXPERI.CFG") Then
            noexperi = 1
        Else
            noexperi = 0
        End If

        If File.Exists(_dataPath + "PPCEXPT.TXT") Then
            Dim sline As String
            Dim tspeed As StreamReader
            tspeed = File.OpenText(_dataPath + "PPCEXPT.TXT")
            sline = tspeed.ReadLine()
            tspeed.Close()
            ' Same Val rule as TAVSPEED.TXT; the default is 30.
            texplore = Val(sline)
        Else
            texplore = 30
        End If


        gpsfindon = 0

        ' METRIC.CFG sets both onmetric and onmetrica together.
        If File.Exists(_dataPath + "METRIC.CFG") Then
            onmetric = 1
            onmetrica = 1
        Else
            onmetric = 0
            onmetrica = 0
        End If
        If File.Exists(_dataPath + "NAUTICAL.CFG") Then
            onnautical = 1
        Else
            onnautical = 0
        End If


        'get last inbox
        If File.Exists(_dataPath + "GPSSLAST.TXT") Then
            Dim tgetinbox As StreamReader
            Dim getinbox As String
            tgetinbox = File.OpenText(_dataPath + "GPSSLAST.TXT")
            getinbox = tgetinbox.ReadLine
            tgetinbox.Close()
            inbox.Text = getinbox
        End If

        'get loging state
        If File.Exists(_dataPath + "GPSSLOG.CFG") Then
            ' The first line of GPSSLOG.CFG becomes the log filter; when the file is absent the
            ' filter is empty.
            Dim gtlog As StreamReader
            gtlog = File.OpenText(_dataPath + "GPSSLOG.CFG")
            _gpsLogFilter = gtlog.ReadLine
            gtlog.Close()
        Else
            _gpsLogFilter = ""
        End If

        _hasSensitiveAreaFile = 0

        ' ppchomes.txt holds a count line followed by one line per home. On each home line, getstr
        ' takes the bitmap, wave and homegn fields using the shared position ip, and the rest of
        ' the line, from ip to the end, becomes the name. For a 30-character line with ip at 21,
        ' Mid takes characters 21 to 30.
        If File.Exists(_dataPath + "ppchomes.txt") Then
            Dim mhome As StreamReader
            Dim rline As String
            Dim il As Integer
            Dim ip As Integer

            mhome = File.OpenText(_dataPath + "ppchomes.txt")
            rline = mhome.ReadLine
            getval(rline, nhomes)
            ' The count must be exactly 6, one for each of the buttons bhome1 to bhome6 loaded
            ' below; any other count disables homes by setting nhomes to 0.
            If nhomes <> 6 Then
                MsgBox("Sorry: only 6 allowed in PPCHOMES.TXT")
                nhomes = 0
            Else
                For il = 1 To nhomes
                    rline = mhome.ReadLine
                    ip = 1
                    getstr(rline, ip, homebmpn(il))
                    getstr(rline, ip, homewavn(il))
                    getstr(rline, ip, homegn(il))
                    homenamn(il) = Mid(rline, ip, Len(rline) - ip + 1)
                Next
            End If
            mhome.Close()
        Else
            nhomes = 0
        End If

        geocache()

        ' gpssfind.txt holds a count line, then one line with the icon, wave and file fields
        ' followed by the category name.
        If File.Exists(_dataPath + "gpssfind.txt") Then
            Dim rline As String
            Dim tfind As StreamReader
            Dim ip As Integer
            tfind = File.OpenText(_dataPath + "gpssfind.txt")
            rline = tfind.ReadLine
            getval(rline, ningpssfind)
            rline = tfind.ReadLine
            ip = 1
            getstr(rline, ip, iconfind)
            getstr(rline, ip, selwave)
            getstr(rline, ip, selfile)
            catnamsel = Mid(rline, ip, Len(rline) - ip + 1)
            ' Only the first character is checked for a quote; when it is one, both the first and
            ' the last characters are dropped, so a 10-character "geocache" with its quotes
            ' becomes the 8-character geocache.
            If Mid(catnamsel, 1, 1) = """" Then
                catnamsel = Mid(catnamsel, 2, Len(catnamsel) - 2)
            End If
            tfind.Close()
        Else
            ningpssfind = 0
            iconfind = "BUTG.BMP"
            selwave = "$LGEO.WAV"
            selfile = "$LGEO.GTX"
            catnamsel = "geocache"
        End If

        selcat = 1
        nfound = 0

        'load all the pictures
        tbtnr = New Bitmap(_dataPath + "BMENU.BMP")
        bmenu.Image = tbtnr
        ' The category button shows the icon named in gpssfind.txt, or BUTG.BMP when that file is
        ' absent.
        tbtnr = New Bitmap(_dataPath + iconfind)
        butcat.Image = tbtnr

        tbtn = New Bitmap(_dataPath & "BUTMAP.BMP")
        BUTMAP.Image = tbtn

        tbtni = New Bitmap(_dataPath + "BMAPGPS.BMP")
        MapGpsButton.Image = tbtni
        tbtni = New Bitmap(_dataPath + "BMAPGPSD.BMP")
        MapGpsDesButton.Image = tbtni
        tbtni = New Bitmap(_dataPath + "BMAPDES.BMP")
        BMAPDES.Image = tbtni
        tbtni = New Bitmap(_dataPath + "BMAPFIND.BMP")
        BMAPFIND.Image = tbtni

        tbtnon = New Bitmap(_dataPath + "BOKSPEAK.BMP")
        TalkMenuButton.Image = tbtnon

        tbtnonx = New Bitmap(_dataPath + "BZOOMOUT.BMP")
        ZoomOutButton.Image = tbtnonx

        tbtni = New Bitmap(_dataPath + "BZOOMIN.BMP")
        ZoomInButton.Image = tbtni

        tbtni = New Bitmap(_dataPath + "BSEARCH.BMP")
        butsearch.Image = tbtni

        tbtnonx = New Bitmap(_dataPath + "BUTMAINT.BMP")
        butmaint.Image = tbtnonx

        ' butunits is set to 32 by 32 before showunits runs, and is resized to bsize further down.
        butunits.Width = 32
        butunits.Height = 32
        showunits()

        tbtn = New Bitmap(_dataPath + "BUTINSON.BMP")
        butdials.Image = tbtn

        tbtn = New Bitmap(_dataPath + "BHOME.BMP")   'home
        buthome.Image = tbtn

        tbtn = New Bitmap(_dataPath + "BRECORDI.BMP")
        brecordi.Image = tbtn


        '---set home buttons ------
        If nhomes > 0 Then ' set top home
            ' Reached only when ppchomes.txt gave exactly six homes, so indices 1 to 6 are all
            ' filled.
            tbtn = New Bitmap(_dataPath & homebmpn(1))
            bhome1.Image = tbtn
            tbtn = New Bitmap(_dataPath & homebmpn(2))
            bhome2.Image = tbtn
            tbtn = New Bitmap(_dataPath & homebmpn(3))
            bhome3.Image = tbtn
            tbtn = New Bitmap(_dataPath & homebmpn(4))
            bhome4.Image = tbtn
            tbtn = New Bitmap(_dataPath & homebmpn(5))
            bhome5.Image = tbtn
            tbtn = New Bitmap(_dataPath & homebmpn(6))
            bhome6.Image = tbtn


        End If

        tbtncm = New Bitmap(_dataPath + "BUTMYPH.BMP")    'edit home button on main screen
        butmyph.Image = tbtncm

        tbtncm = New Bitmap(_dataPath + "BUTREC.BMP")
        BUTREC.Image = tbtncm

        tbtncx = New Bitmap(_dataPath + "BUTSTOP.BMP")
        butstop.Image = tbtncx


        tbtncp = New Bitmap(_dataPath + "BUTPLAY.BMP")
        BUTPLAY.Image = tbtncp

        tbtncdp = New Bitmap(_dataPath + "BUTPAUSE.BMP")
        BUTPAUSE.Image = tbtncdp

        tbtncg = New Bitmap(_dataPath + "BUTRWD.BMP")
        BUTRWD.Image = tbtncg

        tbtncg = New Bitmap(_dataPath + "BUTFWD.BMP")
        BUTFWD.Image = tbtncg


        tbtncg = New Bitmap(_dataPath + "BHOMEG.BMP")
        bhomeg.Image = tbtncg

        tbtncg = New Bitmap(_dataPath + "BHOMED.BMP")
        bhomed.Image = tbtncg


        tbtncg = New Bitmap(_dataPath + "BUTMYPG.BMP")
        butmypg.Image = tbtncg

        tbtncg = New Bitmap(_dataPath + "BUTMYPD.BMP")
        butmypd.Image = tbtncg

        tbtncg = New Bitmap(_dataPath + "SNOOPY.BMP")
        snoopy.Image = tbtncg

        tbtncg = New Bitmap(_dataPath + "BDELMYP.BMP")
        DeleteMyPlacePicture.Image = tbtncg


        tbtni = New Bitmap(_dataPath & "DESTI.BMP")
        ' desti is 16 by 16 and the car is 24 by 24, while RgiButton covers the whole display from
        ' the top-left corner.
        desti.Width = 16
        desti.Height = 16
        desti.Image = tbtni

        CarPicture.Width = 24
        CarPicture.Height = 24
        RgiButton.Width = dwidth
        RgiButton.Height = dheight
        RgiButton.Left = 0
        RgiButton.Top = 0


        ' Runs after the bitmaps and fixed sizes have been set, and before the buttons are made
        ' square.
        inigrid()

        desfiles()


        '---------- buttons special size
        butmypd.Width = bsize
        ' Each menu button is made a bsize square; buthome is sized twice with the same value.
        butmypd.Height = bsize

        butmypg.Width = bsize
        butmypg.Height = bsize


        bhomed.Width = bsize
        bhomed.Height = bsize

        bhomeg.Width = bsize
        bhomeg.Height = bsize

        butmyph.Width = bsize
        butmyph.Height = bsize

        buthome.Width = bsize
        buthome.Height = bsize

        DeleteMyPlacePicture.Width = bsize
        DeleteMyPlacePicture.Height = bsize

        BUTMAP.Width = bsize
        BUTMAP.Height = bsize

        MapGpsButton.Width = bsize
        MapGpsButton.Height = bsize

        MapGpsDesButton.Width = bsize
        MapGpsDesButton.Height = bsize

        BMAPDES.Width = bsize
        BMAPDES.Height = bsize

        BMAPFIND.Width = bsize
        BMAPFIND.Height = bsize


        ZoomInButton.Width = bsize
        ZoomInButton.Height = bsize

        ZoomOutButton.Width = bsize
        ZoomOutButton.Height = bsize

        TalkMenuButton.Width = bsize
        TalkMenuButton.Height = bsize

        butcat.Width = bsize
        butcat.Height = bsize

        butsearch.Width = bsize
        butsearch.Height = bsize



        DestinationButton.Width = bsize
        DestinationButton.Height = bsize

        butmaint.Width = bsize
        butmaint.Height = bsize

        butunits.Width = bsize
        butunits.Height = bsize

        butdials.Width = bsize
        butdials.Height = bsize

        butlang.Width = bsize
        butlang.Height = bsize

        buthome.Width = bsize
        buthome.Height = bsize

        brecordi.Width = bsize
        brecordi.Height = bsize

        ' allbutsoff and then showorhide run last, once every button has its image and size.
        allbutsoff()

        showorhide()

    End Sub

End Class
