' Produces the spoken and on-screen announcements (ETA, clock times, numbers, map changes) and
' converts grid references to latitude and longitude. Text builds up in phrase through addshowsay,
' clrshowsay and display, while sound appends wav names to soundsmade and nsounds. showsay and
' endphrase then flush both: the text is translated through translat.txt, and either handed to
' qsound or shown in saytxt while the queued wavs play synchronously. Numbers are spoken by
' splitting their digit strings into wav names, with German and Portuguese word orders. Grid
' strings are parsed by length and turned into degrees by iteratively inverting a forward
' projection.
Option Strict Off
Option Explicit On
Partial Public Class GpsForm
	Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs only with a destination set and speed at least 1. calceta leaves timeta as "hh:mm" and
    ''' timetil as a number plus a unit letter. For example, timetil "1.5m" splits into tiltxt "1.5"
    ''' and hf "m", which gives "ETA is 14:05 in 1.5 minutes".
    ''' </summary>
    Public Sub calcandsayeta()
        On Error Resume Next
        If destion > 0 And speed >= 1 Then
            clrshowsay()
            calceta()
            Dim ha, ma, hf, mf As String
            Dim tiltxt As String
            ' An hour of "00" becomes "0" because sayinteger("00") reaches the two-digit branch of
            ' sayint10k, which skips zero and would stay silent; "0" takes the one-digit path and
            ' plays 0.wav.
            ha = Mid(timeta, 1, 2)

            If ha = "00" Then
                ha = "0"
            End If

            mf = Mid(timeta, 4, 2)
            tiltxt = timetil
            ' ma is reused here to hold the length of tiltxt, so the unit letter is the last
            ' character and the number is everything before it.
            ma = Len(tiltxt)
            hf = Mid(tiltxt, ma, 1)
            tiltxt = Mid(tiltxt, 1, ma - 1)
            Dim to_display As String
            to_display = "ETA is " & timeta
            to_display = to_display & " in " & tiltxt
            If hf = "s" Then to_display = to_display & " seconds"
            If hf = "m" Then to_display = to_display & " minutes"
            If hf = "h" Then to_display = to_display & " hours"
            drawinstru()
            If talketa > 0 Then
                addshowsay(to_display)
                sound("ETAIS.WAV")
                sayinteger(ha)
                ' A leading zero in the minutes is voiced separately: "07" plays 0.wav and then
                ' sayinteger turns "07" into 7.wav. "00" plays only 0.wav.
                If Mid(mf, 1, 1) = "0" Then
                    sound("0.wav")
                End If
                sayinteger(mf)
                sound("In.wav")
                ' saynumber handles the decimal form that calceta produces for minutes under two
                ' and for hours.
                saynumber(tiltxt)
                If hf = "s" Then sound("seconds.wav")
                If hf = "m" Then sound("minutes.wav")
                If hf = "h" Then sound("hours.wav")
                showsay()
            End If
        End If
    End Sub


    ''' <summary>
    ''' secseta is 3600 × km / avspeed; for example, 2 km at 40 gives 180 s. Below 120 s, 3 s are
    ''' taken off and the result is clamped at 0 before the land-vehicle factor of 1.2 applies.
    ''' </summary>
    Public Sub calceta()
        On Error Resume Next
        Dim ddistkm, bearing As Single
        If destion > 0 And avspeed >= 1 Then
            lllltorb(latgps, longps, latdest, londest, ddistkm, bearing)
            Dim secseta As Single
            secseta = 3600 * ddistkm / avspeed
            If secseta < 120 Then
                secseta = secseta - 3
            End If
            If secseta < 0 Then secseta = 0
            If platform = LANDVEHICLE Then
                secseta = secseta * 1.2
            End If
            ' Under 60 s, whole seconds are shown. From 60 to 119 s, minutes keep one decimal,
            ' since secseta/6 counts tenths of a minute (95 s gives Int(15.8) = 15, so "1.5m"). Up
            ' to an hour, whole minutes are shown. Beyond that, secseta/360 counts tenths of an
            ' hour (5400 s gives "1.5h").
            If secseta < 60 Then
                timetil = Trim(Str(Int(secseta))) & "s"
            Else
                If secseta < 3600 Then
                    If secseta < 120 Then
                        timetil = Trim(Str(Int(secseta / 6.0) / 10)) & "m"
                    Else
                        timetil = Trim(Str(Int(secseta / 60))) & "m"
                    End If
                Else
                    timetil = Trim(Str(Int(secseta / 360) / 10)) & "h"
                End If
            End If
            timefuture = Now().AddSeconds(secseta)
            timeta = Format(timefuture, "hh:mm")
        End If
    End Sub


    ''' <summary>
    ''' Expects t as "hh:mm" and speaks the hour unchanged, so "14:25" plays gogo, 14, ji, 25, fun.
    ''' Whole hours get no minute words, and :30 gets han.wav in place of a number. The counter
    ''' suffix depends on whether the minute's last digit is 5.
    ''' </summary>
    Public Sub sayjaptime(ByVal thetimeis As String, ByVal thetimewav As String, ByVal t As String)
        On Error Resume Next
        Dim ha, ma As String
        Dim hr As Single

        ha = Mid(t, 1, 2)
        ma = Mid(t, 4, 2)
        hr = Val(ha)
        If hr < 12 Then
            sound("gozen.wav")
        Else
            sound("gogo.wav")
        End If
        sayinteger(ha)
        sound("ji.wav")
        If Not ma = "00" And Not ma = "30" Then
            sayinteger(ma)
            If Mid(ma, 2, 1) = "5" Then
                sound("fun.wav")
            Else
                sound("pun.wav")
            End If
        End If
        If ma = "30" Then
            sound("han.wav")
        End If

        endphrase()
    End Sub


    ''' <summary>
    ''' The spoken part is skipped when no wav named after desname(mapn) exists in _dataPath. The
    ''' text is still displayed first. Japanese puts the map name before the phrase.
    ''' </summary>
    Public Sub saymapchange()
        On Error Resume Next
        Dim mapnowis As String
        mapnowis = mapname(mapn)
        display("Changing map To " & mapnowis & " ..")
        Dim soundfile As String
        soundfile = desname(mapn) & ".wav"
        If Not System.IO.File.Exists(_dataPath & soundfile) Then Exit Sub
        If syntax <> Japanese Then
            sound("chamap.wav")
            sound(soundfile)
        End If
        If syntax = Japanese Then
            sound(soundfile)
            sound("chamap.wav")
        End If
        endphrase()
    End Sub

    ''' <summary>
    ''' At most two decimals are spoken, because Mid takes the dot plus two characters: "3.456"
    ''' gives 3, point, 4, 5. An empty integer part, as in ".5", gives a silent sayinteger, so only
    ''' "point five" is heard.
    ''' </summary>
    Public Sub saynumber(ByVal txt As String)
        On Error Resume Next
        Dim ones As String
        Dim fraction, decimals, txt2 As String
        Dim i As Integer
        Dim decplace As Integer
        decplace = InStr(txt, ".")
        If decplace = 0 Then
            sayinteger(txt)
            Exit Sub
        End If
        txt2 = Mid(txt, 1, decplace - 1)
        fraction = Mid(txt, decplace, 3)
        sayinteger(txt2)
        sound("point.wav")
        For i = 2 To Len(fraction)
            ones = Mid(fraction, i, 1)
            decimals = ones & ".wav"
            sound(decimals)
        Next i
    End Sub

    ''' <summary>
    ''' Unlike saynumber, this speaks every digit after the dot, one wav per digit.
    ''' </summary>
    Public Sub saynumber5(ByVal txt As String)
        On Error Resume Next
        Dim ones As String
        Dim fraction, decimals, txt2 As String
        Dim i As Integer
        Dim decplace As Integer
        decplace = InStr(txt, ".")
        If decplace = 0 Then
            sayinteger(txt)
            Exit Sub
        End If
        txt2 = Mid(txt, 1, decplace - 1)
        fraction = Mid(txt, decplace, Len(txt) - decplace + 1)
        sayinteger(txt2)
        sound("point.wav")
        For i = 2 To Len(fraction)
            ones = Mid(fraction, i, 1)
            decimals = ones & ".wav"
            sound(decimals)
        Next i
    End Sub

    ''' <summary>
    ''' A negative value plays MINUS.WAV and is rebuilt without its sign. From 10000 upward, the
    ''' last three digits are spoken as a group after the thousands: 23456 becomes "23",
    ''' thousand.wav, then "456".
    ''' </summary>
    Public Sub sayinteger(ByVal intein As String)

        On Error Resume Next
        Dim intee As Integer
        intee = Val(intein)
        If intee < 0 Then
            intee = -intee
            sound("MINUS.WAV")
            intein = Trim(Str(intee))
        End If
        If intee < 10000 Then
            sayint10k(intein)
            Exit Sub
        End If

        Dim intebig As String
        Dim alpha As String
        Dim le As Integer
        alpha = Trim(intein)
        le = Len(alpha)
        intebig = Mid(alpha, le - 2, 3)
        ' Int floors the quotient, so 23456 gives 23 as the leading part.
        intee = Int(intee / 1000)
        intein = Trim(Str(intee))
        sayint10k(intein)
        sound("thousand.wav")
        sayint10k(intebig)

    End Sub
    ''' <summary>
    ''' Consumes the digit string from the left, dropping the handled digits and setting laa to the
    ''' number left, so each stage falls into the next. "1234" becomes 1, thousand, then "234",
    ''' which becomes 200, And, 30, 4.
    ''' </summary>
    Public Sub sayint10k(ByVal intein As String)
        On Error Resume Next
        Dim alpha As String
        alpha = Trim(intein)
        Dim laa As Integer
        laa = Len(alpha)
        Dim filena, intebig As String

        If laa = 5 Then
            intebig = Mid(alpha, 1, 2)
            sound(intebig & ".wav")
            sound("thousand.wav")
            alpha = Mid(alpha, 3, 3)
            laa = 3
        End If


        If laa = 4 Then
            intebig = Mid(alpha, 1, 1)
            sound(intebig & ".wav")
            sound("thousand.wav")
            alpha = Mid(alpha, 2, 3)
            laa = 3
        End If

        ' The hundreds file is "N00", and "000" is not spoken. And.wav follows only when the tens
        ' and units are not both zero. In Portuguese, a hundred followed by more digits uses
        ' "100e".
        If laa = 3 Then
            filena = Mid(alpha, 1, 1) & "00"
            If syntax = Portuguese Then
                If filena = "100" Then
                    If Not Mid(alpha, 2, 2) = "00" Then
                        filena = "100e"
                    End If
                End If
            End If
            If Not filena = "000" Then sound(filena & ".wav")
            If Not Mid(alpha, 2, 2) = "00" Then
                sound("And.wav")
            End If
            alpha = Mid(alpha, 2, 2)
            laa = 2
        End If

        If laa = 2 Then
            ' Option Strict Off lets this compare the digit string with a number. Values up to 20
            ' have their own wav files, and "07" is cut to "7". Zero inside a larger number is not
            ' spoken.
            If alpha <= 20 Then
                If alpha < 10 Then
                    alpha = Mid(alpha, 2, 1)
                End If
                If Not alpha = "0" And Not alpha = "" Then sound(alpha & ".wav")
            Else
                ' German says the units first, so 34 plays 4, and, 30. Other languages play the
                ' tens file, then the units file, with Portuguese inserting ee.wav between them.
                If syntax = German Then
                    filena = Mid(alpha, 1, 1) & "0"
                    intebig = Mid(alpha, 2, 1)
                    If Not intebig = "0" Then
                        sound(intebig & ".wav")
                        sound("and.wav")
                    End If
                    sound(filena & ".wav")
                Else
                    filena = Mid(alpha, 1, 1) & "0"
                    sound(filena & ".wav")
                    intebig = Mid(alpha, 2, 1)
                    If Not intebig = "0" Then
                        If syntax = Portuguese Then
                            sound("ee.wav")
                        End If
                        sound(intebig & ".wav")
                    End If
                End If
            End If
        End If

        If laa = 1 Then
            sound(alpha & ".wav")
        End If
    End Sub

    ''' <summary>
    ''' Queues only while onspeak is positive. soundsmade is filled from index 1, and any names
    ''' beyond maxnsounds are dropped until endphrase resets nsounds.
    ''' </summary>
    Public Sub sound(ByVal f As String)
        On Error Resume Next
        If onspeak > 0 Then
            Dim a As Integer
            If nsounds >= maxnsounds Then Exit Sub
            a = nsounds + 1
            soundsmade(a) = f
            nsounds = a
        End If
    End Sub

    Public Sub addshowsay(ByVal t As String)
        On Error Resume Next
        phrase = phrase & t
    End Sub

    Public Sub clrshowsay()
        On Error Resume Next
        phrase = ""
    End Sub

    ''' <summary>
    ''' Replaces the whole phrase rather than appending, and shows it at once, but only while speech
    ''' is enabled.
    ''' </summary>
    Public Sub display(ByVal t As String)
        On Error Resume Next
        If onspeak > 0 Then
            phrase = t
            showsay()
        End If
    End Sub

    ''' <summary>
    ''' Forces onspeak on for this call so the text shows even when speech is off, then restores the
    ''' earlier setting.
    ''' </summary>
    Public Sub displayit(ByVal t As String)
        On Error Resume Next
        Dim onbef As Integer
        onbef = onspeak
        onspeak = 1
        display(t)
        onspeak = onbef
    End Sub

    ''' <summary>
    ''' Pending output is flushed first and abortspeak is cleared so this message is not cut short.
    ''' Inside display, showsay already flushes the queue, so the wav added afterwards is played by
    ''' the second showsay call.
    ''' </summary>
    Public Sub sayanddisp(ByVal txt As String, ByVal wav As String)
        On Error Resume Next
        endphrase()
        Dim onbef As Integer
        onbef = onspeak
        onspeak = 1
        abortspeak = 0
        display(txt)
        sound(wav)
        showsay()
        onspeak = onbef
    End Sub


    ''' <summary>
    ''' With the sound queue in use, only the translated text goes to qsound here, and queued wavs
    ''' wait for endphrase. Otherwise the text is shown, tshowsay records when, and the queued wavs
    ''' play before the form repaints.
    ''' </summary>
    Public Sub showsay()
        On Error Resume Next
        If onspeak <= 0 Then Exit Sub
        translate(phrase, tranphrase)
        If usesoundq > 0 Then
            Call qsound(tranphrase)
        Else
            disphrase(tranphrase)
            tshowsay = seconds()
            endphrase()
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Longer text gets a smaller font: with dwidth 240, _vgaFactor 1 and 40 characters, the size
    ''' is 5.3 + 0.4 × 6 = 7.7. The size is never larger than 11.
    ''' </summary>
    Public Sub disphrase(ByVal ttranphrase As String)
        On Error Resume Next
        saytxt.Text = " "
        Dim fsi As Single
        fsi = 5.3 + 0.4 * dwidth / (_vgaFactor * Len(ttranphrase))
        If fsi > 11 Then fsi = 11
        Dim laf As Font
        laf = New Font("Arial", fsi, FontStyle.Bold)
        saytxt.Font = laf
        saytxt.Left = 0
        saytxt.Width = dwidth
        saytxt.Text = ttranphrase
        saytxt.Visible = True

    End Sub


    ''' <summary>
    ''' With language 0 the text passes through unchanged. Otherwise, each "from=to" line of
    ''' translat.txt is applied in file order until the first blank line, so later rules see earlier
    ''' replacements. A rule matching the whole text case-insensitively replaces it outright and
    ''' ends the search.
    ''' </summary>
    Public Sub translate(ByVal tin As String, ByRef tout As String)
        On Error Resume Next
        Dim filena, t_fr, t_to, dum, t As String
        Dim i, l, po, php As Integer
        Dim wordstart, wordend As Integer

        Dim ttrans As String
        ttrans = tin

        If language = 0 Then
            tout = tin
            Exit Sub
        End If

        filena = lanpath & "translat.txt"

        If System.IO.File.Exists(filena) Then
            Dim ss As System.IO.StreamReader = System.IO.File.OpenText(filena)


            While Not ss.EndOfStream
                t = ss.ReadLine()
                If Len(Trim(t)) = 0 Then Exit While

                i = InStr(t, "=")
                If i > 0 Then
                    t_fr = LCase(Mid(t, 1, i - 1))
                    ' Takes everything after the first "=" as the replacement, so the replacement
                    ' may itself contain "=".
                    t_to = Mid(t, i + 1, Len(t) - Len(t_fr) - 1)
                    If t_fr = LCase(ttrans) Then
                        ttrans = t_to
                        ss.Close()
                        GoTo exidd
                    End If
                    php = 1
                    Do
                        ' Searches the lowercased text because t_fr was lowercased. The splice
                        ' below still copies from the original-case text around the match.
                        po = InStr(php, LCase(ttrans), t_fr)
                        If po > 0 Then
                            wordstart = 0
                            If po = 1 Then
                                wordstart = 1
                            ElseIf Mid(ttrans, po - 1, 1) = " " Then
                                wordstart = 1
                            End If
                            wordend = 0
                            ' A match counts as a whole word if it starts the text or follows a
                            ' space, and ends before a space or leaves at most one character.
                            ' "north" at 4 in "go north." qualifies, since 4 + 5 >= 9.
                            If po + Len(t_fr) >= Len(ttrans) Then
                                wordend = 1
                            ElseIf Mid(ttrans, po + Len(t_fr), 1) = " " Then
                                wordend = 1
                            End If
                        End If


                        If po > 0 And wordstart = 1 And wordend = 1 Then
                            If po = 1 Then
                                dum = t_to & Mid(ttrans, Len(t_fr) + 1, Len(ttrans) - Len(t_fr))
                            Else
                                dum = Mid(ttrans, 1, po - 1) & t_to & Mid(ttrans, po + Len(t_fr), Len(ttrans) - Len(t_fr) - po + 1)
                            End If
                            ttrans = dum
                        End If

                        ' The search resumes after the match's end at its old position, and the
                        ' loop ends when no match remains or the end is reached.
                        php = po + Len(t_fr)
                    Loop While php < Len(ttrans) And po > 0


                End If
            End While

            ss.Close()
        End If

exidd:
        dum = ttrans
        ttrans = ""

        ' Copies each character unless it and the next are both spaces, so runs of spaces shrink
        ' to one: "a   b" becomes "a b". The last character is added after the loop because the
        ' pair test stops one short.
        For l = 1 To Len(dum) - 1
            If Not Mid(dum, l, 2) = "  " Then
                ttrans = ttrans & Mid(dum, l, 1)
            End If
        Next l
        ttrans = ttrans & Mid(dum, Len(dum), 1)
        tout = ttrans
    End Sub

    ''' <summary>
    ''' In queue mode (and not during help), the translated phrase and then each queued wav name go
    ''' to qsound in order. Otherwise the wavs play one by one, stopping on stopwaw or on
    ''' abortspeak, which is cleared once it is acted on. Both paths empty the queue but leave
    ''' phrase as it is.
    ''' </summary>
    Public Sub endphrase()
        On Error Resume Next
        Dim grr As Integer
        If usesoundq <> 0 AndAlso helpinprogress <= 0 Then
            Dim t As String
            translate(phrase, t)
            qsound(t)
            Dim i As Integer

            For i = 1 To nsounds
                t = soundsmade(i)
                qsound(t)
            Next i
            nsounds = 0
            Exit Sub
        End If
        ' Repaints saytxt before playback, which blocks until each wav ends.
        saytxt.Refresh()
        For grr = 1 To nsounds
            If stopwaw > 0 Then Exit For
            If abortspeak > 0 Then
                abortspeak = 0
                Exit For
            End If
            Dim t As String
            t = soundsmade(grr)
            playwav(t)
        Next grr
        nsounds = 0
    End Sub
    ''' <summary>
    ''' The language folder in lanpath takes precedence, and _dataPath is the fallback for files it
    ''' lacks. SND_SYNC makes each call wait for the sound to finish.
    ''' </summary>
    Public Sub playwav(ByVal wavfile As String)
        On Error Resume Next
        If System.IO.File.Exists(lanpath & wavfile) Then
            PlaySound(lanpath & wavfile, 0, SND_SYNC)
        Else
            PlaySound(_dataPath & wavfile, 0, SND_SYNC)
        End If

    End Sub

    ''' <summary>
    ''' Points that isirish accepts are shifted into the frame ixytoll expects. Other points get a
    ''' linear first guess in degrees. Inside the UK that guess is refined by projecting forward
    ''' with LatLonToEastNorth and subtracting the scaled residual, until the squared residual is at
    ''' most 0.001 or 1000 passes are done.
    ''' </summary>
    Public Sub XyGridToLatLon(ByVal x As Single, ByVal y As Single, ByRef latout As Single, ByRef lonout As Single)
        On Error Resume Next
        Dim xdegfac, ydegfac, lon, lat As Single
        If isirish(x, y) = 1 Then
            ixytoll(x + 320, y - 173.5, lat, lon)
            latout = lat
            lonout = lon
            Exit Sub
        End If
        xdegfac = 0.013976436F
        ydegfac = 0.008989144F
        lon = x * xdegfac - 7.5581
        lat = y * ydegfac + 49.7668
        Dim isuk As Single
        Dim xf, yf As Single
        Dim dum, ddeltlon
        Const tol As Double = 0.001
        isuk = isinuk(lat, lon)
        If isuk > 0 Then
            Dim a, b, c, niter
            a = tol
            b = 1000
            niter = 0
            c = 99999

            While c > a And niter < b
                If lon < -180 Then lon = lon + 360
                If lon > 180 Then lon = lon - 360
                If lat < -90 Then lat = -90
                If lat > 90 Then lat = 90
                LatLonToEastNorth(lat, lon, xf, yf)
                dum = xf - x
                ddeltlon = yf - y
                lon = lon - xdegfac * dum * 0.999
                lat = lat - ydegfac * ddeltlon * 0.999
                niter = niter + 1
                c = dum * dum + ddeltlon * ddeltlon
            End While
        End If
        If lon > 180 Then lon = lon - 360
        latout = lat
        lonout = lon
    End Sub


    ''' <summary>
    ''' Inverts lltoixy starting from latitude 54, longitude -7, with the correction damped by 0.99.
    ''' It stops once the summed absolute residual is at most 0.001 or after 1000 passes. The locals
    ''' lon and lat receive lltoixy's x and y in km, not degrees.
    ''' </summary>
    Public Sub ixytoll(ByVal x As Single, ByVal y As Single, ByRef latout As Single, ByRef lonout As Single)
        On Error Resume Next
        Dim real_xdegfac, real_ydegfac, x_init, y_init, lon_init, lat_init As Single
        Dim tol, lat, lon As Single
        real_xdegfac = 0.013976436F
        real_ydegfac = 0.008989144F
        y_init = 54
        x_init = -7
        tol = 0.001
        lat_init = y_init
        lon_init = x_init
        Dim niter As Integer
        Const maxiters As Integer = 1000
        Dim ddeltlon0, ddeltlat0, deltmax As Single
        deltmax = 9999
        niter = 0
        While niter < maxiters And deltmax > tol
            niter = niter + 1
            lltoixy(lat_init, lon_init, lon, lat)
            ddeltlon0 = lon - x
            ddeltlat0 = lat - y
            deltmax = Math.Abs(ddeltlon0) + Math.Abs(ddeltlat0)
            lon_init = lon_init - real_xdegfac * ddeltlon0 * 0.99
            lat_init = lat_init - real_ydegfac * ddeltlat0 * 0.99
        End While
        latout = lat_init
        lonout = lon_init

    End Sub


    ''' <summary>
    ''' Computes a Transverse Mercator-style forward projection. A meridian arc is taken from the
    ''' latitude offset from 53.5, radii of curvature nu and rho come from latitude, and series in
    ''' pp (arc-seconds east of longitude -8) give the northing and easting. Fixed offsets of 250000
    ''' and 200000 are added, and both results are divided by 1000.
    ''' </summary>
    Public Sub lltoixy(ByVal lat As Single, ByVal lon As Single, ByRef xkm As Single, ByRef ykm As Single)
        On Error Resume Next
        Dim sigin, cosi, tSng, a, sq, arc, alat0, rho, nu, p2, pp, K1, K2, K3, K4, K5, yfin, y, xfin As Single
        cosi = Math.Cos(lat / 57.2957795129)
        tSng = Math.Tan(lat / 57.2957795129)
        a = lat - 53.5
        arc = 1.0016767256884052 * a * 0.017453292519998834 - 0.005028072045695441 * Math.Sin(a / 57.2957795129) * Math.Cos((107 + a) / 57.2957795129)
        arc = arc + 4.2065256959333326E-05 * Math.Sin(2 * a / 57.2957795129) * Math.Cos((214 + a * 2) / 57.2957795129) / 8 - 1.63956024944425E-07 * Math.Sin(3 * a / 57.2957795129) * Math.Cos((321 + 3 * a) / 57.2957795129) / 24
        alat0 = 6356256.91 * arc
        sigin = Math.Sin(lat / 57.2957795129)
        sq = Math.Pow(1 - 0.00667053976160256 * Math.Pow(sigin, 2), 0.5)
        nu = 6377563.396 / sq
        p2 = Math.Pow(sq, 2) / 0.9933294602383974 - 1
        rho = nu * 0.9933294602383974 / Math.Pow(sq, 2)
        pp = (lon + 8) * 3600
        K1 = nu * 2.3504430538913757E-11 * sigin * cosi / 2
        K2 = nu * 5.524582549586216E-22 * sigin * Math.Pow(cosi, 3) * (5 - Math.Pow(tSng, 2) + 9 * p2) / 24
        yfin = alat0 + Math.Pow(pp, 2) * K1 + Math.Pow(pp, 4) * K2
        y = yfin + 250000
        K3 = nu * 4.84813681107637E-06 * cosi
        K4 = -nu * 1.1395269491909538E-16 * Math.Pow(cosi, 3) * (nu / rho - Math.Pow(tSng, 2)) / 6
        K5 = -nu * 2.6783932024479082E-27 * Math.Pow(cosi, 5) * (5 - 18 * Math.Pow(tSng, 2) + Math.Pow(tSng, 4) + 14 * p2 - 58 * p2 * Math.Pow(tSng, 2) + 2 * p2 * Math.Pow(tSng, 4)) / 120
        xfin = 200000 + pp * K3 - Math.Pow(pp, 3) * K4 - Math.Pow(pp, 5) * K5
        xkm = xfin / 1000
        ykm = y / 1000
    End Sub

    ''' <summary>
    ''' Dispatches on the trimmed length. Lengths 6, 8, 10, 12 and 14 hold digit pairs of different
    ''' precision, which are scaled and passed through addzonexy before XyGridToLatLon. "SU123456"
    ''' gives x 12.3 and y 45.6. Lengths 7 and 13 take the gridtoixy and ixytoll path. Length 0 uses
    ''' the defaults -250 and 950. Other lengths leave lat and lon unchanged.
    ''' </summary>
    Public Sub gridtolatlon(ByVal gridin As String, ByRef lat As Single, ByRef lon As Single)
        On Error Resume Next
        Dim i, l As Integer
        Dim x As Single = -250
        Dim y As Single = 950
        Dim x2I, y2I As String
        Dim gridtxt As String
        i = 0
        gridtxt = gridin
        gridtxt = Trim(gridtxt.ToUpper)
        l = Len(gridtxt)
        If l = 6 Then
            x = Val(Mid(gridtxt, 3, 2))
            y = Val(Mid(gridtxt, 5, 2))

            addzonexy(gridtxt, x, y)
            XyGridToLatLon(x, y, lat, lon)
            Exit Sub
        End If


        If l = 11 Then
            ' Length 11 reads five-digit fields from gridin as given, not from the trimmed
            ' upper-case copy.
            x = Mid(gridin, 2, 5) / 100
            y = Mid(gridin, 7, 5) / 100
            XyGridToLatLon(x, y, lat, lon)
            Exit Sub
        End If

        If l = 0 Then
            XyGridToLatLon(x, y, lat, lon)
            Exit Sub
        End If

        If l = 8 Then
            x = Mid(gridtxt, 3, 3)
            x = x / 10.0
            y = Mid(gridtxt, 6, 3)
            y = y / 10.0
            i = 1
        End If
        If l = 14 Then
            x = Mid(gridtxt, 4, 5)
            x = x / 1000.0
            y = Mid(gridtxt, 10, 5)
            y = y / 1000.0
            i = 1
        End If
        If l = 13 Or l = 7 Then
            gridtoixy(gridtxt, x2I, y2I)
            ixytoll(x2I, y2I, lat, lon)
            Exit Sub
        End If
        If l = 10 Then
            x = Mid(gridtxt, 3, 4)
            x = x / 100.0
            y = Mid(gridtxt, 7, 4)
            y = y / 100.0
            i = 1
        End If
        If l = 12 Then
            x = Mid(gridtxt, 3, 5)
            x = x / 1000.0
            y = Mid(gridtxt, 8, 5)
            y = y / 1000.0
            i = 1
        End If
        If i > 0 Then
            addzonexy(gridtxt, x, y)
            XyGridToLatLon(x, y, lat, lon)
        End If
    End Sub

    ''' <summary>
    ''' The 25 letters form a 5 × 5 table of 100-unit squares, where the zero-based position j gives
    ''' column j mod 5 and row j div 5. "H" is j = 17, so ix is 2 and iy is 3, and "H123456" gives x
    ''' 212.3 and y 345.6. An unknown letter returns -1, -1. Lengths other than 7 or 13 leave x and
    ''' y untouched.
    ''' </summary>
    Public Sub gridtoixy(ByVal g As String, ByRef x As Single, ByRef y As Single)
        On Error Resume Next
        Dim i, j, iy, ix As Integer
        Dim s As String
        Dim gridone As String
        gridone = UCase(Mid(g, 1, 1))
        s = "VWXYZQRSTULMNOPFGHJKABCDE"
        If Len(g) = 7 Then
            For i = 1 To Len(s)
                If gridone = Mid(s, i, 1) Then
                    j = i - 1
                    iy = Int(j / 5)
                    ix = j - iy * 5
                    x = 100 * ix + Mid(g, 2, 3) / 10
                    y = 100 * iy + Mid(g, 5, 3) / 10
                    Exit Sub
                End If
            Next i
            x = -1
            y = -1
        Else
            If Len(g) = 13 Then
                For i = 1 To Len(s)
                    If gridone = Mid(s, i, 1) Then
                        j = i - 1
                        iy = Int(j / 5)
                        ix = j - iy * 5
                        x = 100 * ix + Mid(g, 3, 5) / 1000
                        y = 100 * iy + Mid(g, 9, 5) / 1000
                        Exit Sub
                    End If
                Next i
                x = -1
                y = -1
            End If
        End If
    End Sub
End Class
