' Draws road-sign images onto RgiButton, runs the one-time startup splash, turns the distance and
' bearing to the destination into display text and an o'clock direction, reads and writes the
' registration file, and keeps a ring buffer of points. All files are read from paths built on
' _dataPath. getdwidth sets dwidth, dheight and _vgaFactor, and logoscreen and textcentre lay out
' their text from those values, so getdwidth has to run first. readregi sets regtxt and unreg,
' which logoscreen, the Paint handler and saveregi then read.
Imports System.IO

Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    Dim _mapPixelX As Single

    ''' <summary>
    ''' Shows the sign named tin. A name containing a dot is first tried as a bitmap file. Otherwise
    ''' the entry of that name in GPSSSIGN.TXT is drawn into rgibit. Script coordinates run from 0
    ''' to 100 with y pointing up, and they are mapped onto a 240-pixel square with y flipped.
    ''' </summary>
    Public Sub drawsign(ByVal tin As String)
        Dim typ, x1, y1, x2, txt As String
        Dim inx, inl As Integer
        Dim penwid As Single
        Dim col As Color
        Dim bcol As Integer
        Dim xtxt, ytxt As Single
        Dim fon As Font
        Dim brush As SolidBrush
        Dim fonsize As Single
        Dim g As Graphics

        Dim line As String
        Dim e As Single
        Dim cx1, cy1, cx2, cy2, l, t, r As Single
        Dim tx1, ty1, tx2, ty2 As Single
        ' Any failing statement, for example a bad number in the script, is skipped and the sign
        ' is drawn from the remaining lines.
        On Error Resume Next
        RgiButton.Width = dwidth
        RgiButton.Height = saytxt.Top
        RgiButton.Left = 0
        If dmode = 6 Then
            RgiButton.Top = saytxt.Height - 1
        Else
            RgiButton.Top = 0
        End If
        ' If a name with a dot has no matching file, the same name is still looked up as a script
        ' entry below.
        If InStr(tin, ".") > 0 Then
            If File.Exists(_dataPath & tin) Then
                Dim b1 As New Bitmap(_dataPath & tin)
                RgiButton.Image = b1
                RgiButton.Visible = True
                RgiButton.Refresh()
                Exit Sub
            End If
        End If
        g = Graphics.FromImage(rgibit)
        g.Clear(Color.White)
        ' With no script file, rgibit has already been cleared but the button is never shown.
        If Not File.Exists(_dataPath & "GPSSSIGN.TXT") Then Exit Sub
        col = Color.Black
        xtxt = 0
        ytxt = 0
        line = "anything"
        inl = 0
        fonsize = 18
        Dim fp As StreamReader = File.OpenText(_dataPath & "GPSSSIGN.TXT")
        Do
            line = fp.ReadLine()
            inl = inl + 1
            ' inl counts lines across both loops, so a single call reads at most 1000 lines in
            ' all.
            If inl > 1000 Then Exit Do
            If fp.EndOfStream Then Exit Do
            If UCase(line) = "FINISH" Then Exit Do
            inx = InStr(line, ",")
            x1 = Mid(line, 1, inx - 1)
            ' Header lines have the form "name,text", and the name is matched without regard to
            ' case. Lines that don't match are skipped until a matching header is found.
            If UCase(x1) <> UCase(tin) Then
                Continue Do
            End If
            ' The text after the comma goes to traceitran before drawing starts.
            x1 = Mid(line, inx + 1, Len(line) - inx)
            traceitran(x1)
            ''' find this name in file gpsssign.txt and trace..............
            penwid = 24
            brush = New SolidBrush(Color.Black)
            Do
                line = fp.ReadLine()
                inl = inl + 1
                If inl > 1000 Then Exit Do
                If fp.EndOfStream Then Exit Do
                If UCase(line) = "FINISH" Then Exit Do
                If UCase(line) = "END" Then Exit Do
                inx = 1
                ' getstr moves inx past each field. The last field is always taken as the rest of
                ' the line with Mid.
                getstr(line, inx, typ)
                typ = UCase(typ)
                If typ = "L" Then
                    getstr(line, inx, x1)
                    getstr(line, inx, y1)
                    getstr(line, inx, x2)
                    txt = Mid(line, inx, Len(line) - inx + 1)
                    tx1 = Val(x1)
                    ty1 = Val(y1)
                    tx2 = Val(x2)
                    ty2 = Val(txt)
                    ' For example, the point 50,25 becomes pixel 120,180.
                    cx1 = tx1 * 240 / 100
                    cx2 = tx2 * 240 / 100
                    cy1 = 240 - ty1 * 240 / 100
                    cy2 = 240 - ty2 * 240 / 100
                    ' Horizontal and vertical lines use the full pen width and diagonal ones use
                    ' three quarters of it. Both ends then get a small circle: with a 24-pixel
                    ' pen, e is 6, so each end gets a 12-pixel circle drawn with a 12-pixel pen.
                    If cx1 = cx2 Or cy1 = cy2 Then
                        g.DrawLine(New Pen(col, penwid), CInt(cx1), CInt(cy1), CInt(cx2), CInt(cy2))
                    Else
                        g.DrawLine(New Pen(col, penwid * 0.75), CInt(cx1), CInt(cy1), CInt(cx2), CInt(cy2))
                    End If
                    e = penwid * 0.25
                    g.DrawEllipse(New Pen(col, penwid * 0.5), CInt(cx1 - e), CInt(cy1 - e), CInt(e * 2), CInt(e * 2))
                    g.DrawEllipse(New Pen(col, penwid * 0.5), CInt(cx2 - e), CInt(cy2 - e), CInt(e * 2), CInt(e * 2))
                End If
                ' C x,y,r draws a circle around the scaled centre. The radius uses the same scale,
                ' so r = 10 gives 24 pixels.
                If typ = "C" Then
                    getstr(line, inx, x1)
                    getstr(line, inx, y1)
                    txt = Mid(line, inx, Len(line) - inx + 1)
                    l = Val(x1)
                    t = Val(y1)
                    r = Val(txt)
                    cx1 = l * 240 / 100
                    cy1 = 240 - t * 240 / 100
                    e = r * 240 / 100
                    g.DrawEllipse(New Pen(col, penwid), CInt(cx1 - e), CInt(cy1 - e), CInt(e * 2), CInt(e * 2))
                End If
                ' M x,y sets the top-left point where the next T text is drawn.
                If typ = "M" Then
                    getstr(line, inx, x1)
                    txt = Mid(line, inx, Len(line) - inx + 1)
                    l = Val(x1)
                    t = Val(txt)
                    cx1 = l * 240 / 100
                    cy1 = 240 - t * 240 / 100
                    xtxt = cx1
                    ytxt = cy1
                End If
                ' COL r,g,b only changes the drawing colour for 0,0,0 (black) and 255,0,0 (red).
                ' Any other triple keeps the current colour.
                If typ = "COL" Then
                    getstr(line, inx, x1)
                    getstr(line, inx, y1)
                    txt = Mid(line, inx, Len(line) - inx + 1)
                    bcol = RGB(x1, y1, txt)
                    If x1 = 0 And y1 = 0 And txt = 0 Then col = Color.Black
                    If x1 = 255 And y1 = 0 And txt = 0 Then col = Color.Red
                End If


                ' W sets the pen width in script units, so W 5 gives 12 pixels.
                If typ = "W" Then
                    x1 = Mid(line, inx, Len(line) - inx + 1)
                    penwid = 240 * Val(x1) / 100
                End If
                If typ = "T" Then
                    x1 = Mid(line, inx, Len(line) - inx + 1)
                    fon = New Font("Arial", fonsize, FontStyle.Bold)
                    brush.Color = col
                    g.DrawString(x1, fon, brush, xtxt, ytxt)
                End If
                ' F sets the font size to a third of its value, so F 54 gives the default of 18.
                If typ = "F" Then
                    x1 = Mid(line, inx, Len(line) - inx + 1)
                    fonsize = Val(x1) / 3
                End If


            Loop Until typ = "FINISH"

            ' Only the first matching entry is drawn. The outer loop ends once its block is done.
            Exit Do
        Loop
        fp.Close()
        RgiButton.Image = rgibit
        RgiButton.Visible = True
        RgiButton.Refresh()

    End Sub


    Private Sub drabedex_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click


    End Sub

    ''' <summary>
    ''' bindone makes this run only on the first paint. It shows the logo, says a greeting, and, if
    ''' present, shows PPCSTART.BMP full screen while the start sound plays. RgiButton is hidden as
    ''' soon as playwav returns, and gpssstart runs last.
    ''' </summary>
    Private Sub drabedex_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        On Error Resume Next
        If bindone = 1 Then Exit Sub


        bindone = 1
        logoscreen()
        sayhello()
        If File.Exists(_dataPath & "PPCSTART.BMP") Then
            LogoPicture.Visible = False
            Dim b1 As New Bitmap(_dataPath & "PPCSTART.BMP")
            RgiButton.Width = dwidth
            RgiButton.Height = dheight
            RgiButton.Image = b1
            RgiButton.Visible = True
            RgiButton.Refresh()
        End If
        playwav("PPCSTART.WAV")
        RgiButton.Visible = False
        ' One extra sound plays when readregi, called from logoscreen above, has left the copy
        ' unregistered.
        If unreg > 0 Then playwav("SNOOPY.WAV")
        trace.BackColor = Color.White
        LogoPicture.Visible = False
        gpssstart()

    End Sub

    ''' <summary>
    ''' Reads the first two characters of tin as a little-endian signed 16-bit value and returns it
    ''' as text. For example, codes 52,18 give 4660, and 255,255 give 255 + 127*256 - 32768 = -1.
    ''' </summary>
    Public Sub b2short(ByVal tin As String, ByRef shortout As String)
        Dim a1, a2 As String
        On Error Resume Next
        a1 = Asc(Mid(tin, 1, 1))
        a2 = Asc(Mid(tin, 2, 1))
        If (CLng(a2) And 128&) = 0 Then
            shortout = a1 + a2 * 256.0#
            Exit Sub
        End If
        ' When the high bit is set, it is removed and 32768 subtracted, which gives the
        ' two's-complement value.
        shortout = a1 + (a2 - 128) * 256.0# - 32768.0#
        Exit Sub

    End Sub

    ''' <summary>
    ''' Removes every double quote anywhere in t, then trims, so ' "ab c" ' becomes 'ab c'.
    ''' </summary>
    Public Sub removedq(ByRef t As String)
        Dim a As String
        Dim b As String
        Dim i As Integer
        On Error Resume Next
        a = ""
        For i = 1 To Len(t)
            b = Mid(t, i, 1)
            If b <> Chr(34) Then
                a = a & b
            End If
        Next i
        t = Trim(a)
    End Sub

    Public Sub dobusy(ByVal col As Color, ByVal txt As String)
        On Error Resume Next
        bbusy.BackColor = col
        bbusy.Text = txt
        ' Refresh repaints the indicator at once, so it shows before the long work that follows.
        bbusy.Refresh()
    End Sub

    ''' <summary>
    ''' Works out the distance and bearing from our position to the destination. xmode picks the GPS
    ''' fix or latx/lonx. It then fills the short and long distance strings, the sound for the
    ''' units, and the o'clock direction. It does nothing when no destination is set.
    ''' </summary>
    Public Sub caldisdirdes()
        Dim v As Single
        Dim bear As Single
        Dim vdisp As Single

        On Error Resume Next
        If destion <= 0 Then Exit Sub
        'get to nearest units away

        bear = 45
        If xmode = 0 Then
            ' bear starts at 45 and is passed to lllltorb together with kmdest.
            Call lllltorb(latgps, longps, latdest, londest, kmdest, bear)
        Else
            Call lllltorb(latx, lonx, latdest, londest, kmdest, bear)
        End If

        unitswav = unitsmknwav
        If onmetric = 0 Then
            'miles
            v = kmdest / 1.61
            If onnautical = 1 Then v = v / 1.15
            ' Above 5 units the value is rounded to a whole number: 20 km is 12.42 miles and shows
            ' as 12.
            If v > 5 Then
                v = Int(v + 0.5)
                disboxv = Trim(Int(v).ToString)
                unitswav = unitsmknwav
                If onnautical = 0 Then
                    disboxu = "m"
                    disboxubig = "miles"
                Else
                    disboxu = "n"
                    disboxubig = "Nmiles"
                End If
            ElseIf v < 0.6 Then
                'yards
                ' Yards are counted from statute miles, so nautical miles are turned back first.
                If onnautical = 1 Then v = v * 1.15
                ' When faster than 10, yards are shown in steps of 10: 0.3 miles gives
                ' Int(52.8)*10 = 520. When slower, whole yards are shown: 528.
                vdisp = Int(v * 176) * 10
                If speed < 10 Then vdisp = Int(v * 1760)
                disboxv = Trim(vdisp.ToString)
                unitswav = unitsymwav
                disboxu = "y"
                disboxubig = "yards"
            Else
                'tenths of miles
                v = Int(v * 10) / 10
                disboxv = Trim(v.ToString)
                unitswav = unitsmknwav
                If onnautical = 0 Then
                    disboxu = "m"
                    disboxubig = "miles"
                Else
                    disboxu = "n"
                    disboxubig = "Nmiles"
                End If
            End If
        Else
            v = kmdest
            If v > 5 Then
                vdisp = Int(v + 0.5)
                disboxv = Trim(vdisp.ToString)
                unitswav = unitsmknwav
                disboxu = "k"
                disboxubig = "km"
            ElseIf v < 1 Then
                'metres
                vdisp = Int(v * 100) * 10
                If speed < 10 Then vdisp = Int(v * 1000)

                disboxv = Trim(vdisp.ToString)
                unitswav = unitsymwav
                disboxu = "m"
                disboxubig = "metres"
            Else
                'tenths of kms
                vdisp = Int(v * 10) / 10
                disboxv = Trim(vdisp.ToString)
                unitswav = unitsmknwav
                disboxu = "k"
                disboxubig = "km"
            End If

        End If
        If xmode = 0 Then
            ' Each 30-degree sector is one clock hour, and the +15 centres each sector on its
            ' hour. Bearing 100 with heading 10 gives Int(3.5) = 3 o'clock. Bearing 10 with
            ' heading 100 gives Int(-2.5) = -3, which the next line turns into 9.
            ocdest = Int((bear - _ownHeading + 15) / 30)
        Else
            ocdest = Int((bear - hdgx + 15) / 30)
        End If
        'oclock
        If ocdest < 1 Then ocdest = ocdest + 12
        ' A difference of -360 to -346 degrees gives -12 above, which is 12 o'clock too.
        If ocdest < 1 Then ocdest = 12
        dirbox = ocdest & "oc"
        ' The number text goes through comma2dot before the short and long strings are built.
        comma2dot(disboxv)
        disbox = disboxv & disboxu
        disboxbig = disboxv & " " & disboxubig
        translate(disboxbig, disboxbig)
        calceta()
    End Sub

    ''' <summary>
    ''' Starts from the form's client size. If DISPSIZE.TXT exists, a tall screen takes its first
    ''' two lines and a wide one takes lines three and four. A 480x640 screen gets a factor of 2, so
    ''' chafac is 1, and bsize is 480/7.5 = 64.
    ''' </summary>
    Public Sub getdwidth()
        On Error Resume Next
        dwidth = Me.ClientSize.Width
        dheight = Me.ClientSize.Height
        If File.Exists(_dataPath & "DISPSIZE.TXT") Then
            gotdispsize = 1
            Dim dfil As StreamReader = File.OpenText(_dataPath & "DISPSIZE.TXT")
            If dheight > dwidth Then
                dwidth = dfil.ReadLine()
                dheight = dfil.ReadLine()
            Else
                dwidth = dfil.ReadLine()
                dheight = dfil.ReadLine()
                dwidth = dfil.ReadLine()
                dheight = dfil.ReadLine()
            End If

            dfil.Close()
        Else
            gotdispsize = 0
        End If
        dsize.Text = dwidth & "x" & dheight
        _vgaFactor = 1
        If dwidth >= 240 And dheight > 600 Then _vgaFactor = 2
        If dwidth >= 320 And dheight > 370 Then _vgaFactor = 2
        chafac = dwidth / (240 * _vgaFactor)
        If dheight > dwidth Then bsize = dwidth / 7.5 Else bsize = dwidth / 10.0#
    End Sub

    Public Sub sayhello()
        Dim tim As Integer
        Dim res As String
        On Error Resume Next
        tim = Hour(Now)
        res = "hello"
        ' Greetings by hour: 5-11 morning, 12-17 afternoon, 18-21 evening, and "hello" otherwise.
        If tim >= 5 Then res = "goodmorn"
        If tim >= 12 Then res = "goodafte"
        If tim >= 18 Then res = "goodeven"
        If tim >= 22 Then res = "hello"
        playwav(res & ".wav")
    End Sub

    Public Sub logoscreen()
        Dim g As Graphics
        Dim p As Pen
        Dim b1 As Bitmap
        Dim txt As String
        On Error Resume Next
        g = Me.CreateGraphics
        If dheight > dwidth Then
            LogoPicture.Width = 64 * _vgaFactor
            LogoPicture.Height = 64 * _vgaFactor
        Else
            LogoPicture.Width = 32 * _vgaFactor
            LogoPicture.Height = 32 * _vgaFactor
        End If
        LogoPicture.Left = (dwidth - LogoPicture.Width) / 2
        LogoPicture.Top = 120 * _vgaFactor
        b1 = New Bitmap(_dataPath & "SHS.BMP")
        LogoPicture.Image = b1
        LogoPicture.Visible = True
        LogoPicture.Refresh()
        p = New Pen(Color.Yellow, 2)
        txt = "NavApp from Exampletown"
        textcentre(txt, Color.Yellow, 10! * _vgaFactor, 22)
        If dwidth = 320 * _vgaFactor Then
            g.DrawLine(p, CInt(50 + (_vgaFactor - 1) * 35), CInt(30 * _vgaFactor), CInt(85 + (_vgaFactor - 1) * 70), CInt(30 * _vgaFactor))
        Else
            g.DrawLine(p, CInt(10 + (_vgaFactor - 1) * 5), CInt(30 * _vgaFactor), CInt(45 + (_vgaFactor - 1) * 40), CInt(30 * _vgaFactor))
        End If
        txt = "www.navapp.example"

        textcentre(txt, Color.Yellow, 30! * _vgaFactor, 22)
        txt = tversion
        textcentre(txt, Color.Yellow, 50! * _vgaFactor, 22)
        Me.Text = txt
        txt = Chr(169) & " 1995-2011 Jane Example"
        textcentre(txt, Color.Yellow, 70! * _vgaFactor, 22)
        txt = "all rights reserved"
        textcentre(txt, Color.Yellow, 90! * _vgaFactor, 22)
        ' readregi has to run here, so that regtxt and unreg are set before the registration line
        ' is drawn in yellow (registered) or red.
        readregi() 'and trip stuff
        regtext.Text = regtxt

        Dim y As Single
        y = LogoPicture.Top + LogoPicture.Height + 5
        If unreg = 0 Then
            textcentre(regtxt, Color.Yellow, y, 22)

        Else
            textcentre(regtxt, Color.Red, y, 22)

        End If


    End Sub

    Public Sub readregi()

        Dim dat As Integer
        Dim x As Long
        Dim t1, t2, t3, t4, t5, t6, t7 As String
        Dim i, l As Integer
        Dim fina, datt, yr As String
        Dim dato As Integer
        On Error Resume Next
        pcidt = "74552"
        pcid = 74552
        fina = _dataPath & "REGFORM.TXT"
        unreg = 0
        If File.Exists(fina) Then
            Dim fp As StreamReader = File.OpenText(fina)
            t1 = fp.ReadLine() 'product version
            t2 = fp.ReadLine() 'registered name
            i = InStr(t2, ":")
            If i > 0 Then t2 = Mid(t2, i + 1, Len(t2) - i)
            t3 = fp.ReadLine() 'date blah
            i = InStr(t3, ":")
            If i > 0 Then t3 = Mid(t3, i + 1, 4)
            dato = CInt(t3)
            t4 = fp.ReadLine() 'pcid
            t5 = fp.ReadLine() 'code
            t6 = fp.ReadLine() 'last fix
            t7 = fp.ReadLine() 'key code
            fp.Close()
            l = 0
            ' A key of at most five characters that starts with 9 gets "9911" added, and l = 1
            ' then spares it from the expiry test below.
            If Len(t7) <= 5 Then
                If Mid(t7, 1, 1) = "9" Then
                    t7 = t7 & "9911"
                    t3 = "9911"
                    l = 1
                End If
            End If
            If Len(t7) >= 7 Then
                ' Keys of seven or more characters have their first character set to 9.
                Mid(t7, 1, 1) = "9" 'preserves length
            End If
            regtxt = t2
            unreg = 0

            regtxt2key((t2), x)
            datt = Trim(Str(x)) & t3
            ' The name's number from regtxt2key, followed by t3, is compared with the key over the
            ' first five characters.
            If Mid(datt, 1, 5) <> Mid(t7, 1, 5) Then unreg = 1

            yr = Now.Month
            If Len(yr) < 2 Then yr = "0" & yr
            ' The current date becomes two-digit year then month, so March 2025 gives 2503. Any
            ' value above dato counts as expired.
            yr = Mid(Now.Year, 3, 2) & yr
            dat = CInt(yr)
            If dat > dato Then
                'trip expired
                'but can carry on in bug moe
                If l = 0 Then unreg = 1
            End If
            Exit Sub
        End If

        regtxt = "UNREGISTERED"
        unreg = 1
    End Sub

    ''' <summary>
    ''' Rewrites REGFORM.TXT from scratch: it is deleted first, so AppendText starts a new file. The
    ''' file is then checked again with readregi, and the result is shown in a translated message.
    ''' </summary>
    Public Sub saveregi()
        Dim datt As String
        Dim lastfix As String
        Dim t6 As StreamReader
        Dim regfil As StreamWriter
        Dim code As String
        Dim msg As String
        Dim dayln, mon, yea As Integer
        On Error Resume Next

        If File.Exists(_dataPath & "GPSSLAST.TXT") Then
            t6 = File.OpenText(_dataPath & "GPSSLAST.TXT")
            lastfix = t6.ReadLine
            t6.Close()
        Else
            lastfix = "(no position yet)"
        End If
        File.Delete(_dataPath & "REGFORM.TXT")
        regfil = File.AppendText(_dataPath & "REGFORM.TXT")
        regfil.WriteLine(tversion)
        regtxt = regtext.Text
        regfil.WriteLine(regtxt)
        yea = Now.Year
        mon = Now.Month
        ' The stored date is year*100 + month, taken six months ahead: November 2024 gives month
        ' 17, which rolls over to 202505.
        mon = mon + 6 'extra half year bug moe
        If mon > 12 Then
            yea = yea + 1
            mon = mon - 12
        End If


        dayln = yea * 100 + mon
        datt = CStr(dayln)
        regfil.WriteLine("date:" & datt)
        regfil.WriteLine("PCID: 74552")
        regfil.WriteLine("Reg code:2243")

        regfil.WriteLine("last fix:" & lastfix)
        code = keycodet.Text
        regfil.WriteLine(code)
        regfil.Close()
        readregi()
        If unreg > 0 Then
            datt = "Sorry but the key code is not correct"
            translate(datt, msg)
            MsgBox(msg)
        Else
            datt = "Thankyou. I am now registered."
            translate(datt, msg)
            MsgBox(msg)
        End If

    End Sub

    ''' <summary>
    ''' Adds the character codes of the upper-cased name to 234 and keeps the low 12 bits plus
    ''' 90000, so the result is always between 90000 and 94095. For example, "ab" gives 234 + 65 +
    ''' 66 = 365, so 90365.
    ''' </summary>
    Public Sub regtxt2key(ByVal regtxt As String, ByRef keyout As Long)
        Dim x As Long
        Dim t As String
        Dim i As Integer

        x = 234
        t = UCase(regtxt)
        For i = 1 To Len(t)
            x = x + Asc(Mid(t, i, 1))
        Next i
        keyout = (x And 4095&) + 90000&
    End Sub

    Public Sub doctrlr()
        On Error Resume Next

    End Sub

    ''' <summary>
    ''' Draws t roughly centred across dwidth. The font size is 0.6 of fonsize (22 gives 13.2), and
    ''' each character is estimated at 0.59 of that. The estimated half-width, plus the extra shifts
    ''' that depend on _vgaFactor, is taken off the middle.
    ''' </summary>
    Public Sub textcentre(ByVal t As String, ByVal col As Color, ByVal y As Single, ByVal fonsize As Integer)
        Dim x As Single
        Dim g As Graphics
        Dim fon As Font
        Dim fonsiz, esiz As Object
        Dim brush As SolidBrush
        Dim vga
        On Error Resume Next
        g = Me.CreateGraphics
        vga = 1
        fonsiz = fonsize * vga * 0.6
        fon = New Font("Arial", CSng(fonsiz), FontStyle.Italic)
        esiz = fonsiz * 0.59
        x = (dwidth / 2) - (_vgaFactor * (Len(t) * esiz) / 2) - ((_vgaFactor - 1) * 10) - (_vgaFactor * esiz * 0.5)
        brush = New SolidBrush(Color.Red)
        brush.Color = col
        g.DrawString(t, fon, brush, x, y)
        g.Dispose() : fon.Dispose() : brush.Dispose()
    End Sub

    ''' <summary>
    ''' Stores a point in lathp/lonhp from index 1. Once maxnohp points are stored, each new one
    ''' overwrites the oldest, in turn. For example, with maxnohp 3, the fourth point goes to slot 1
    ''' and the fifth to slot 2.
    ''' </summary>
    Public Sub drophp(ByVal lat As Single, ByVal lon As Single)
        On Error Resume Next
        If _hpCount < maxnohp Then
            _hpCount = _hpCount + 1
            lathp(_hpCount) = lat
            lonhp(_hpCount) = lon
            hpin = 1
            Exit Sub
        End If
        lathp(hpin) = lat
        lonhp(hpin) = lon
        hpin = hpin + 1
        ' hpin wraps back to 1, which keeps the overwriting circular.
        If hpin > maxnohp Then hpin = 1
    End Sub

End Class
