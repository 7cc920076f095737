' Switches the form between screen modes and loads the saved configuration. dmode holds the
' current screen mode and dmodewas holds the previous one. showorhide first calls dobutsoff to
' hide the previous mode's controls, then shows and places the controls for the current mode,
' sizing them from dwidth, dheight, bsize and _vgaFactor. allbutsoff hides every mode control
' whatever the mode. readcfg reads the destination, home, ports, platform, speed threshold and
' talk switches from text files under _dataPath and picks button images to match, while thisdir
' returns the folder of the running assembly. Each method uses On Error Resume Next, so a missing
' file or bad value skips only the failing statement and the rest still runs.
Imports System.IO 'used for files
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Shows the controls for the current dmode. dmodewas must still hold the old mode when this is
    ''' called, because dobutsoff uses it to decide what to hide.
    ''' </summary>
    Sub showorhide()
        On Error Resume Next
        ' Hiding comes first, so controls shared by several modes (bbusy, TalkMenuButton, buthome)
        ' are hidden and then shown again only if the new mode uses them.
        dobutsoff()

        ' The plate image is reloaded from disk each time the screen is redrawn while lmode is
        ' above zero.
        If lmode > 0 Then
            Dim lplatem As New Bitmap(_dataPath & "LPLATE.BMP")
            ' The plate is a third of a button. With bsize 90 the width is 29.997, which rounds to
            ' 30 when stored in the integer property.
            lplate.Width = bsize * 0.3333
            lplate.Height = bsize * 0.3333
            lplate.Image = lplatem
            lplate.Refresh()
            ' Pins the plate to the bottom-right corner, using the size just set.
            lplate.Top = dheight - lplate.Height
            lplate.Left = dwidth - lplate.Width
            lplate.Visible = True
        Else
            lplate.Visible = False
        End If

        If dmode = 14 Then
            ZoomOutButton.Visible = True
            ZoomInButton.Visible = True
            bhomeg.Visible = True
            buthome.Visible = True
            butcat.Visible = True
            TalkMenuButton.Visible = True
            bbusy.Visible = True
        End If 'if
        If dmode = 11 Or dmode = 12 Then
            bhome1.Visible = True
            bhome2.Visible = True
            bhome3.Visible = True
            bhome4.Visible = True
            bhome5.Visible = True
            bhome6.Visible = True
            bbusy.Visible = True
        End If 'if
        If dmode = 0 Or dmode = 10 Then
            bmenu.Visible = True
            trace.BringToFront()
            ' trace starts 16 * _vgaFactor from the left and stops bsize short of the right edge.
            ' With dwidth 240, bsize 48 and factor 1, Left is 16 and Width is 240 - 48 - 16 = 176.
            trace.Left = 16 * _vgaFactor
            trace.Width = dwidth - bsize - (16 * _vgaFactor)
            trace.Top = dheight - trace.Height
            trace.Visible = True
            ' bbusy is made one pixel taller than trace and placed at the bottom, filling the
            ' 16-wide gap to the left of trace.
            bbusy.Height = trace.Height + 1
            bbusy.Top = dheight - bbusy.Height
            bbusy.Width = 16 * _vgaFactor
            ' In these modes the busy button appears only once bindone is above zero.
            If bindone > 0 Then
                bbusy.Visible = True
            End If
        End If 'if
        If dmode = 1 Then 'places screen
            ZoomOutButton.Visible = True
            ZoomInButton.Visible = True
            buthome.Visible = True
            TalkMenuButton.Visible = True
            DestinationButton.Visible = True
            butsearch.Visible = True
            butcat.Visible = True

            ' bbusy becomes a full button-height strip at the bottom of the screen, 16 *
            ' _vgaFactor wide.
            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
            bbusy.Visible = True
            bbusy.Width = 16 * _vgaFactor
            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
        End If

        If dmode = 2 Then 'record mode 2
            bbusy.Visible = True
            BUTREC.Visible = True
            BUTPLAY.Visible = True
            filecmd.Visible = True
            BUTPAUSE.Visible = True
            butstop.Visible = True
            recftxt.Visible = True
            BUTRWD.Visible = True
            BUTFWD.Visible = True
        End If 'if dmode=2
        If dmode = 3 Then 'dialing mode
            ' The two dial buttons split the width left after one and a half buttons and the
            ' hang-up button. With dwidth 240, bsize 48 and a hang-up width of 40, each gets (240
            ' - 72 - 40) / 2 = 64.
            dialbut.Width = ((dwidth - (bsize * 1.5) - hangupbut.Width) / 2)
            dialbut2.Width = dialbut.Width

            bbusy.Height = bsize
            bbusy.Width = bsize / 2
            dialstat.Width = bsize / 2
            dialstat.Height = bsize


            '   display the rest
            bbusy.Top = dheight - bsize
            dialbut.Top = dheight - bsize
            dialbut2.Top = dialbut.Top
            hangupbut.Top = dialbut.Top
            ' The status box sits one pixel above the button row at the left edge.
            dialstat.Top = dialbut.Top - 1
            dialstat.Left = 0

            ' The buttons are chained right to left: hang-up just left of bmenu, then dialbut,
            ' then dialbut2. This relies on bmenu.Left already being set.
            hangupbut.Left = bmenu.Left - hangupbut.Width
            dialbut.Height = bsize
            dialbut2.Height = bsize
            hangupbut.Height = bsize
            hangupbut.Left = bmenu.Left - hangupbut.Width
            dialbut.Left = hangupbut.Left - dialbut.Width
            dialbut2.Left = dialbut.Left - dialbut2.Width
            ' Brought to front so the status box draws over any sibling control at the same spot.
            dialstat.BringToFront()

            bbusy.Visible = True
            dialbut.Visible = True
            dialbut2.Visible = True
            hangupbut.Visible = True

            dialstat.Visible = True
        End If 'if
        If dmode = 4 Then '3G settings
            regtext.Visible = True
            keycodet.Visible = True
            RegisterButton.Visible = True
            trace.Visible = True

            dsize.Visible = True
            lastkey.Visible = True
            GpsFindCommand.Visible = True
            sendcmd.Visible = True
            sendtxt.Visible = True
            comrate.Visible = True
            inbox.Visible = True
            poscmd.Visible = True
            If dmode <> 7 Then
                gps2myplacesnam.Text = Format(Now, "hh:mm")
            End If
            LatLonButton.Visible = True


            PlatformButton.Visible = True
            MinimizeBoxButton.Visible = True
            comcmd.Visible = True
            comcmd2.Visible = True
            resetcmd.Visible = True

            apwindt.Visible = True
            AutopilotButton.Visible = True

            compars.Visible = True
            compars2.Visible = True

            ' Same bottom-left busy strip as in modes 0 and 10: one pixel taller than trace.
            bbusy.Height = trace.Height + 1
            bbusy.Top = dheight - bbusy.Height
            bbusy.Width = 16 * _vgaFactor


            bbusy.Visible = True


        End If 'dmode=4
        If dmode = 5 Then 'maint/setings
            bbusy.Width = 16 * _vgaFactor
            butmaint.Visible = True
            butunits.Visible = True
            butdials.Visible = True
            butlang.Visible = True
            butdials.Visible = True
            brecordi.Visible = True
            bbusy.Visible = True
            TalkMenuButton.Visible = True
            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
            ' In the settings and places modes the busy button shows "?".
            bbusy.Text = "?"
        End If 'if dmode=5

        If dmode = 7 Then ' places
            bbusy.Width = 16 * _vgaFactor
            bhomeg.Visible = True
            bhomed.Visible = True
            butmyph.Visible = True
            butmypg.Visible = True
            butmypd.Visible = True
            bbusy.Visible = True
            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
            bbusy.Text = "?"
            ' Pre-fills the place name with the current time. "hh" is the 12-hour form, so 14:05
            ' shows as "02:05".
            gps2myplacesnam.Text = Format(Now, "hh:mm")
            gps2myplacesnam.Visible = True
            DeleteMyPlacePicture.Visible = True
        End If 'dmode = 7

        If dmode = 8 Then 'places(alt)
            bbusy.Width = 16 * _vgaFactor
            buthome.Visible = True
            TalkMenuButton.Visible = True
            bbusy.Visible = True
            butsearch.Visible = True
            butcat.Visible = True
            bbusy.Height = bsize
            bbusy.Top = dheight - bsize
            bbusy.Text = "?"
        End If 'dmode = 8

        If dmode = 9 Then 'map mode
            MapGpsButton.Visible = True
            MapGpsDesButton.Visible = True
            BMAPDES.Visible = True
            BMAPFIND.Visible = True

            ZoomOutButton.Visible = True
            ZoomInButton.Visible = True
            bbusy.Height = bsize
            bbusy.Width = 16 * _vgaFactor
            bbusy.Top = dheight - bsize
            bbusy.Text = "?"
            bbusy.Visible = True

            ' The mode pointer sits just left of the (6 - mapmode)th button slot from the right
            ' edge. With dwidth 240, bsize 40, mapmode 2 and a pointer width of 10, Left is 240 -
            ' 160 - 10 = 70, and a higher mapmode moves it right.
            mapmodeptr.Left = dwidth - (bsize * (6 - mapmode)) - mapmodeptr.Width
            mapmodeptr.Top = dheight - mapmodeptr.Height
            mapmodeptr.Visible = True

            zoomptr.Top = dheight - zoomptr.Height

            ' When _minMapWidth is zero the zoom pointer sits left of two button slots; otherwise
            ' it sits left of one.
            If _minMapWidth = 0 Then
                zoomptr.Left = dwidth - (bsize * 2) - zoomptr.Width
            Else
                zoomptr.Left = dwidth - bsize - zoomptr.Width
            End If

            zoomptr.Visible = True
        End If 'dmode=9
        ' The orientation settings below run after layout, so their trace and bbusy values replace
        ' any that layout assigns.
        layout()
        ' Landscape, when the screen is wider than tall: modes 1, 2, 7 and 9 gain the talk and
        ' dials buttons, and mode 5 gains the home and destination buttons. trace then leaves two
        ' button widths free on the right.
        If dwidth > dheight Then
            If dmode = 1 Or dmode = 2 Or dmode = 7 Or dmode = 9 Then 'places and recording
                TalkMenuButton.Visible = True
                butdials.Visible = True
            End If

            If dmode = 5 Then
                buthome.Visible = True
                DestinationButton.Visible = True
            End If
            bbusy.Height = bsize
            bbusy.Width = bsize
            trace.Left = 32 * _vgaFactor
            trace.Width = dwidth - (bsize * 2)


        Else
            ' In portrait trace leaves one and a half button widths free. With dwidth 240 and
            ' bsize 48, Width is 168.
            trace.Left = 16 * _vgaFactor
            trace.Width = dwidth - (bsize * 1.5)
        End If 'h>w
        ' Talk mode is handled after orientation so that trace spans the full width from the top,
        ' and saytxt is placed directly under it.
        If dmode = 6 Then 'talk
            bmenu.Visible = True
            trace.Left = 0
            trace.Width = dwidth
            trace.Top = 0
            trace.Visible = True
            trace.Refresh()
            saytxt.Top = trace.Height
            saytxt.Width = dwidth
            saytxt.Left = 0

        End If 'dmode=6
        ' Repaints the whole form once, after all the visibility and position changes.
        Me.Refresh()
        Exit Sub

    End Sub
    ''' <summary>
    ''' Hides every mode-specific control without looking at dmodewas. It also hides YesButton,
    ''' NoButton, bwhatpage and BUTMAP, which the other two methods do not touch. bmenu and lplate
    ''' are left as they are.
    ''' </summary>
    Sub allbutsoff()
        On Error Resume Next
        YesButton.Visible = False
        NoButton.Visible = False
        DeleteMyPlacePicture.Visible = False
        mapmodeptr.Visible = False
        zoomptr.Visible = False


        regtext.Visible = False
        keycodet.Visible = False
        RegisterButton.Visible = False
        trace.Visible = False
        dsize.Visible = False
        lastkey.Visible = False

        BUTREC.Visible = False
        BUTPLAY.Visible = False
        filecmd.Visible = False
        BUTPAUSE.Visible = False
        butstop.Visible = False
        BUTRWD.Visible = False
        BUTFWD.Visible = False


        recftxt.Visible = False
        bwhatpage.Visible = False
        GpsFindCommand.Visible = False
        sendcmd.Visible = False
        sendtxt.Visible = False
        comrate.Visible = False
        inbox.Visible = False
        poscmd.Visible = False
        gps2myplacesnam.Visible = False
        LatLonButton.Visible = False

        PlatformButton.Visible = False
        MinimizeBoxButton.Visible = False
        comcmd.Visible = False
        comcmd2.Visible = False
        resetcmd.Visible = False

        apwindt.Visible = False

        AutopilotButton.Visible = False

        compars.Visible = False
        compars2.Visible = False

        bhomeg.Visible = False
        bhomed.Visible = False
        butmypg.Visible = False
        butmypd.Visible = False
        butmyph.Visible = False
        ZoomOutButton.Visible = False
        ZoomInButton.Visible = False
        TalkMenuButton.Visible = False
        DestinationButton.Visible = False
        butsearch.Visible = False
        butcat.Visible = False
        bbusy.Visible = False
        dialbut.Visible = False
        dialbut2.Visible = False
        hangupbut.Visible = False
        dialstat.Visible = False
        BUTMAP.Visible = False
        MapGpsButton.Visible = False
        MapGpsDesButton.Visible = False
        BMAPDES.Visible = False
        BMAPFIND.Visible = False
        butmaint.Visible = False
        butunits.Visible = False
        butdials.Visible = False
        butlang.Visible = False
        buthome.Visible = False
        brecordi.Visible = False

        bhome1.Visible = False
        bhome2.Visible = False
        bhome3.Visible = False
        bhome4.Visible = False
        bhome5.Visible = False
        bhome6.Visible = False
    End Sub
    ''' <summary>
    ''' Mirrors showorhide block by block, hiding the controls that the mode in dmodewas made
    ''' visible. trace is hidden first whatever the old mode was.
    ''' </summary>
    Sub dobutsoff()
        On Error Resume Next
        trace.Visible = False
        If dmodewas = 14 Then
            ZoomOutButton.Visible = False
            ZoomInButton.Visible = False
            bhomeg.Visible = False
            buthome.Visible = False
            TalkMenuButton.Visible = False
            butcat.Visible = False
        End If
        If dmodewas = 11 Or dmodewas = 12 Then
            bhome1.Visible = False
            bhome2.Visible = False
            bhome3.Visible = False
            bhome4.Visible = False
            bhome5.Visible = False
            bhome6.Visible = False
            bbusy.Visible = False
        End If 'if
        If dmodewas = 1 Then 'places screen
            ZoomOutButton.Visible = False
            ZoomInButton.Visible = False
            buthome.Visible = False
            TalkMenuButton.Visible = False
            DestinationButton.Visible = False
            butsearch.Visible = False
            butcat.Visible = False
        End If 'if
        If dmodewas = 2 Then 'record mode 2
            BUTREC.Visible = False
            BUTPLAY.Visible = False
            filecmd.Visible = False
            BUTPAUSE.Visible = False
            butstop.Visible = False
            recftxt.Visible = False

            BUTRWD.Visible = False
            BUTFWD.Visible = False
        End If 'if dmodewas=2
        If dmodewas = 3 Then 'dialing mode
            dialbut.Visible = False
            dialbut2.Visible = False
            hangupbut.Visible = False

            dialstat.Visible = False
        End If 'if
        If dmodewas = 4 Then '3G setings
            regtext.Visible = False
            keycodet.Visible = False
            RegisterButton.Visible = False
            trace.Visible = False
            dsize.Visible = False
            lastkey.Visible = False


            GpsFindCommand.Visible = False
            sendcmd.Visible = False
            sendtxt.Visible = False
            comrate.Visible = False
            inbox.Visible = False
            poscmd.Visible = False
            LatLonButton.Visible = False

            PlatformButton.Visible = False
            MinimizeBoxButton.Visible = False
            comcmd.Visible = False
            comcmd2.Visible = False
            resetcmd.Visible = False

            apwindt.Visible = False

            AutopilotButton.Visible = False

            compars.Visible = False
            compars2.Visible = False
        End If 'if
        If dmodewas = 5 Then 'maint/setings
            butmaint.Visible = False
            butunits.Visible = False
            butdials.Visible = False
            butlang.Visible = False
            butdials.Visible = False
            brecordi.Visible = False

            TalkMenuButton.Visible = False
        End If 'if

        If dmodewas = 7 Then ' places
            bhomeg.Visible = False
            bhomed.Visible = False
            butmyph.Visible = False
            butmypg.Visible = False
            butmypd.Visible = False

            gps2myplacesnam.Visible = False
            DeleteMyPlacePicture.Visible = False
        End If 'dmodewas = 7

        If dmodewas = 8 Then 'places (alt)
            buthome.Visible = False
            TalkMenuButton.Visible = False
            butsearch.Visible = False

            butcat.Visible = False
        End If 'dmodewas = 8
        If dmodewas = 9 Then 'map mode
            MapGpsButton.Visible = False
            MapGpsDesButton.Visible = False
            BMAPDES.Visible = False
            BMAPFIND.Visible = False

            ZoomOutButton.Visible = False
            ZoomInButton.Visible = False
            mapmodeptr.Visible = False
            zoomptr.Visible = False

        End If 'dmodewas=9
        ' layout runs between the per-mode hiding and the landscape-only extras, in the same order
        ' as in showorhide.
        layout()
        If dmodewas = 6 Then 'talk
            trace.Visible = False
        End If 'dmode=6
        ' Removes the extra landscape buttons that showorhide adds for the same modes, judged by
        ' the current screen shape.
        If dwidth > dheight Then
            If dmodewas = 1 Or dmodewas = 2 Or dmodewas = 7 Or dmodewas = 9 Then
                TalkMenuButton.Visible = False
                butdials.Visible = False
            End If
            If dmodewas = 5 Then
                buthome.Visible = False
                DestinationButton.Visible = False
            End If

        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' Loads settings at start-up or reload. Each file is read only if it exists, so any value from
    ''' a missing file keeps its earlier content.
    ''' </summary>
    Sub readcfg()
        On Error Resume Next
        Dim s As Bitmap
        Dim s2 As Bitmap
        Dim fileaf As String
        Dim fstreamdf As StreamReader
        Dim fstreamgf As StreamReader

        Dim fstreamtq As StreamReader



        Dim nextl As String


        ' Only the first line of REFMORE.TXT is used.
        fileaf = _dataPath & "REFMORE.TXT"

        If System.IO.File.Exists(fileaf) = True Then
            fstreamgf = System.IO.File.OpenText(fileaf)
            refmorefind = fstreamgf.ReadLine
            fstreamgf.Close()
        End If


        ' GPSS.CFG is read by line position: 1 destination code (first 24 characters), 2
        ' destination name, 3 destination sound file (first 13), 4 home (first 24), 5 and 6 port
        ' names, 7 to 9 not used, 10 platform digit, 11 speed threshold.
        fileaf = _dataPath & "GPSS.CFG"

        If System.IO.File.Exists(fileaf) = True Then

            fstreamdf = System.IO.File.OpenText(fileaf) 'open file with getlon,getlat values

            nextl = fstreamdf.ReadLine
            nextl = Mid(nextl, 1, 24)
            nextl = Trim(nextl)
            gdest = nextl
            nextl = fstreamdf.ReadLine

            namdest = Trim(nextl)
            ' The name "NULL" marks no destination. The destination is switched off and the button
            ' gets the off image.
            If namdest = "NULL" Then ' not in use string
                wavdest = destinatwav
                destion = 0
                desti.Visible = False
                Dim dof As New Bitmap(_dataPath & "DESTIOFF.BMP")
                DestinationButton.Image = dof
            Else
                destion = 1
                ' A set destination is converted to latitude and longitude. It is then copied into
                ' the find fields, so the current find target starts as the saved destination.
                g2latlon(gdest, latdest, londest)

                gfind = gdest
                latfind = latdest
                lonfind = londest
                namfind = namdest

                Dim don As New Bitmap(_dataPath & "DESTION.BMP")
                DestinationButton.Image = don
            End If 'if namdest = null

            desti.Refresh()
            nextl = fstreamdf.ReadLine 'destination wav file
            nextl = Trim(Mid(nextl, 1, 13))
            wavdest = nextl
            ' The find sound follows the destination sound only when a destination is active.
            If destion > 0 Then wavfind = wavdest

            ghome = fstreamdf.ReadLine
            ghome = Trim(Mid(ghome, 1, 24))

            nextl = fstreamdf.ReadLine 'comport not in use
            gpscomport = nextl

            ' The fourth and fifth characters are kept, so "COM3" gives "3" and "COM12" gives "12".
            compars.Text = Trim(Mid(nextl, 4, 2))
            nextl = fstreamdf.ReadLine 'comport
            comport2 = nextl
            nextl = Trim(Mid(nextl, 4, 2))
            ' A port line of "NULL" gives "L" from the fourth position, and this is shown as port
            ' "0".
            If nextl <> "L" Then
                compars2.Text = (nextl)
            Else
                compars2.Text = "0"
            End If


            nextl = fstreamdf.ReadLine 'baud
            nextl = fstreamdf.ReadLine 'parity
            nextl = fstreamdf.ReadLine
            nextl = fstreamdf.ReadLine

            nextl = Mid(nextl, 1, 1)
            ' Val of the first character, so a line starting "2" gives platform 2, and a non-digit
            ' gives 0.
            platform = Val(nextl)

            nextl = fstreamdf.ReadLine 'starting threshold
            nextl = Mid(nextl, 1, 3)
            ' Val reads the leading number of the first three characters. For example, "15 mph"
            ' gives "15 " and then 15.
            _speedThreshold = Val(nextl)

            fstreamdf.Close()
            ' The RGI file is read only when GPSS.CFG exists.
            Call readrgifile()

        End If 'if system.io.file.fileexist
        fileaf = _dataPath & "TALKUSER.TXT"
        If System.IO.File.Exists(fileaf) = True Then
            fstreamtq = System.IO.File.OpenText(fileaf) 'open file with on/off bit for talk
            ' The first line of TALKUSER.TXT is read and then replaced at once, so talkwaw comes
            ' from the second line. The next five lines fill the other switches.
            talkwaw = fstreamtq.ReadLine
            talkwaw = fstreamtq.ReadLine
            talkvel = fstreamtq.ReadLine
            talktod = fstreamtq.ReadLine
            talketa = fstreamtq.ReadLine
            talkalt = fstreamtq.ReadLine
            talkgeo = fstreamtq.ReadLine
            fstreamtq.Close()
        End If 'file exists
        ' Speaking is turned off only when the six switches add up to zero. For example, talkvel 1
        ' with the rest 0 gives 1, which turns it on.
        If talkwaw + talkvel + talktod + talketa + talkalt + talkgeo = 0 Then
            onspeak = 0
        Else
            onspeak = 1
        End If
        ' Both images are loaded every time and only one is used. This step also runs when
        ' TALKUSER.TXT is missing, using whatever talk values are already held.
        s = New Bitmap(_dataPath & "BQUIET.BMP")
        s2 = New Bitmap(_dataPath & "BOKSPEAK.BMP")
        If onspeak = 0 Then
            TalkMenuButton.Image = s
        Else
            TalkMenuButton.Image = s2
        End If
        TalkMenuButton.Refresh()
        Exit Sub
    End Sub
    ''' <summary>
    ''' This returns the folder of the running assembly with a trailing separator, so a file name
    ''' can be appended directly.
    ''' </summary>
    Function thisdir()
        On Error Resume Next
        Dim inifile As String
        Dim base As String
        ' Location is the full path of the executing assembly's file. GetDirectoryName strips the
        ' file name from it.
        inifile = System.Reflection.Assembly.GetExecutingAssembly().Location
        base = Path.GetDirectoryName(inifile)
        ' A folder such as "C:\App" becomes "C:\App\", so callers like readcfg can join a file
        ' name without adding a separator.
        thisdir = base & Path.DirectorySeparatorChar
        Exit Function
    End Function


End Class
