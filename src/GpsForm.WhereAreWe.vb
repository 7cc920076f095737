' Turns a position into spoken and displayed place descriptions, and supplies the distance,
' bearing, compass and clock-direction helpers that this work relies on. saywherell reads the
' place file three times: first for the largest population and the BIGPLACE threshold, then for
' the nearest place at or above that threshold, then for the nearest place with a different sound
' name. It builds each sentence with addshowsay, takes the text back from phrase, and plays it
' through sound, saydist and endphrase. lllltorb and caldir give flat-earth distances in km and
' bearings clockwise from north, and getdir turns these into eight compass words. saydirdes,
' saydirmov and calspdtxt speak the destination and our own movement, using shared settings such
' as syntax, onmetric, onnautical and xmode.
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

    '*****************************************************************
    '*** gpss - GPS speaking software ***
    '*****************************************************************

    '

    ' The term BIGPLACE refers to... " the nearest bigplace ... " when talking in detail
    ' about the traffic aircraft positions and directions. "Bigplaces" are those
    ' greater than this population amount setting, which by default is 15.

    '***
    '*** Routine for saying a place that is on item, e.g. a waypoint of the current
    '      position and the direction to it. Note that the position and direction
    '      that joins those positions may not be the same.
    Public Sub saywherell(ByVal lat0 As Single, ByVal lon0 As Single, ByVal whattxt As String, ByRef whatwav As String, ByRef z As String)
        'z=the string of what to put in front of the place that was said, e.g over Jandakot

        On Error Resume Next

        ' When talkwaw is 0 the routine returns at once, before any file is read or anything is
        ' shown or said.
        If talkwaw = 0 Then Exit Sub
        'lat0,lon0=the lat/lon of what we are talking from.

        Dim rx As Single
        '
        Dim bigplx As String
        Dim big As Integer
        Dim idirbx As Single
        Dim vbx As Single
        Dim x0 As Single
        Dim cosl As Single
        Dim xgyg As Integer
        '
        Dim oneg As String
        Dim onerr As String
        '
        Dim str5 As String
        Dim str6 As String
        Dim str7 As String
        Dim wawpth As String
        Dim ix As Integer
        Dim ddf As Single
        Dim knt As Single
        Dim popx As Single
        Dim sout As String
        '
        Dim i As Integer
        Dim xxg As String
        Dim yyg As String
        Dim rwaw As Single
        Dim bearg As Single
        Dim b As Integer
        Dim rw As Single
        Dim rift As Integer
        Dim rift2 As Integer
        Dim rbg As Single, rbgs As String
        Dim ddg As Integer
        Dim velgp As Single
        Dim rb As Single
        Dim rxwag As Single
        Dim bearwg As Single
        Dim vbxg As Single
        Dim u As String
        Dim ids As String
        Dim d As String
        Dim speedtxt As String
        Dim km As Single
        Dim kms As Single
        Dim kmx As Single
        Dim kmunit As String
        Dim tl As Single
        Dim tn As Single
        Dim t2l As Single
        Dim nmix As Integer
        Dim dd As Single
        Dim vbg As Single
        Dim big0 As Integer
        Dim whr As String
        Dim km3 As String
        Dim igot As Integer
        Dim q As Single
        Dim p As Single
        Dim lonl As Single
        Dim latl As Single
        Dim tdiag As Single, tdiag2 As Single
        Dim t2u As String, t2 As String
        Dim tlr As String, tur As String, tdirr As String
        Dim tgr As String
        Dim igr As Integer
        Dim tnu As String, kmabr As String
        Dim dirtxt As String
        Dim dirtxt2 As String
        Dim finhgt As String
        Dim wrm As Single
        Dim spdtxt As String
        Dim cvek As String
        Dim ahg As Single
        Dim tbg As String
        Dim tblr As String
        Dim tlu As String
        Dim t2l2 As Single
        Dim t2s2 As String
        Dim bbg As String
        Dim blr As String
        Dim blu As String
        Dim also As Integer
        Dim ug2 As String
        Dim snd1 As String
        Dim snd2 As String
        Dim hsnd1 As String
        Dim snd3 As Object


        tl = seconds()
        tlastwaw = seconds()
        'And reset the timer when we refresh all this
        monigps()


        cosl = Math.Cos((lat0 * 3.14159) / 180.0#)

        xgyg = 0
        ' xgyg is 1 only when whattxt is "C". It then selects the short compass abbreviations such
        ' as " NE " for the text, and it skips every sound call further down.
        If whattxt = "C" Then xgyg = 1

        bigplace = 0

        Dim infile0 As IO.StreamReader
        '
        wawpth = _dataPath & wawfile
        infile0 = IO.File.OpenText(wawpth)

        ' str5 is primed with a non-blank value so the loop starts. Each scan stops at end of file
        ' or at the first line whose first field is blank.
        str5 = "?"
        str6 = "?"
        vbg = 0.0#
        bigplace = 15.0! 'The default population of the bigplace


        While (Not infile0.EndOfStream) And (Len(Trim(str5)) > 0)
1000:
            sout = infile0.ReadLine
            unscramble(sout)

            ' Each line is unscrambled before parsing, and lines containing mextras are skipped by
            ' jumping back to read the next line. All three scans do this.
            If InStr(sout, mextras) > 0 Then GoTo 1000
            nmix = 1 'Start at the start of the string & go through.
            ' Fields come in this order: the position string (str5), the text name (onerr), the
            ' sound name (oneg), and then the rest of the line as the population figure. getstr
            ' moves nmix past each field.
            getstr(sout, nmix, str5)
            getstr(sout, nmix, onerr)
            getstr(sout, nmix, oneg)
            str6 = Mid(sout, nmix, Len(sout) - nmix + 1)

            getval(str6, knt)

            If knt > vbg Then vbg = knt 'Set it to the largest amount found
            ' A BIGPLACE line takes its threshold from character 12 onward and ends this first
            ' scan at once. Places after it therefore do not count toward the largest population
            ' vbg.
            If Mid(sout, 1, 8) = "BIGPLACE" Then
                str6 = Mid(sout, 11 + 1, Len(sout) - 11)
                getval(str6, knt)
                bigplace = knt
                GoTo 1001
            End If
        End While
1001:
        infile0.Close()


        ' If no place reaches the threshold, the threshold drops to the largest population seen,
        ' so the biggest places still qualify. For example, threshold 15 with populations 3, 8 and
        ' 10 becomes 10.
        If vbg < bigplace Then bigplace = vbg

        velgp = seconds()

        Dim infile1 As IO.StreamReader

        ' rx is a sentinel far above any expected distance. If no place qualifies, rb and rbg keep
        ' it, big stays 1, and the first sentence is never built.
        rx = 999999.0!
        rb = rx
        vbx = 0.0#
        bigplx = "no big?"
        whr = "?"
        '
        '
        'First, find the nearest big place.
        rw = rx
        rbg = rx
        big0 = 0
        infile1 = IO.File.OpenText(wawpth)
        str5 = "?"
        big = 1
        While (Not infile1.EndOfStream) And (Len(Trim(str5)) > 0)
2000:
            sout = infile1.ReadLine
            unscramble(sout)

            If InStr(sout, mextras) > 0 Then GoTo 2000
            nmix = 1 'Start at the start of the string & go through.
            getstr(sout, nmix, str5)
            If str5.ToUpper = "BIGPLACE" Then
                str7 = "0" 'If they are just saying where something is (not in detail)
                'then the BIGPLACE parameter is 0 for the minor items.
            Else
                getstr(sout, nmix, onerr)
                getstr(sout, nmix, oneg)
                str7 = Mid(sout, nmix, Len(sout) - nmix + 1)
            End If
            getval(str7, popx)

            ' The same tiny offset on both sides cancels, so this is a plain popx >= bigplace
            ' test. A BIGPLACE line, given population 0, passes only when the threshold is 0 or
            ' less.
            If popx + 0.000001 >= bigplace + 0.000001 Then

                g2latlon(str5, latl, lonl)
                ' Distance and bearing are measured from the place to the given position. rbg is
                ' therefore the direction of the position as seen from the place, which matches
                ' wording such as "north of".
                lllltorb(latl, lonl, lat0, lon0, rwaw, bearg)

                ' Because the test is <=, the later line in the file wins among equally distant
                ' places.
                If rwaw <= rw Then

                    If lonl > lon0 Then rift = 1 Else rift = 0 '=1 if pl east of template
                    big = 0
                    rw = rwaw
                    whr = oneg
                    bigplx = onerr
                    rb = rwaw
                    rbg = bearg
                    vbx = popx
                End If
            End If
        End While
        infile1.Close()

        tn = seconds()

        '***
        '*** Now go find the absolutely nearest one.
        Dim infilex As IO.StreamReader

        If rb < 805.0 Then
            igr = 0
        Else
            igr = 1
        End If
        '
        rx = 99999.0!
        ' The second search restarts from a smaller sentinel of 99999 km. rxwag keeps that value
        ' when no other place is found.
        rw = rx
        rxwag = rx

        ids = "no any?"
        infilex = IO.File.OpenText(wawpth)
        str5 = "?"
        While (Not infilex.EndOfStream) And (Len(Trim(str5)) > 0)
3000:
            sout = infilex.ReadLine
            unscramble(sout)

            If InStr(sout, mextras) > 0 Then GoTo 3000
            nmix = 1 'Start at the start of the string & go through.
            getstr(sout, nmix, str5)
            ' The BIGPLACE line is given the big place's sound name, so the exclusion test below
            ' drops it.
            If str5.ToUpper = "BIGPLACE" Then
                onerr = ""
                oneg = whr
                str7 = "0" 'If they are just saying where something is (not in detail)
                'then the BIGPLACE parameter is 0 for the minor items.
                popx = 0.0#
            Else
                getstr(sout, nmix, onerr)
                getstr(sout, nmix, oneg)
                str7 = Mid(sout, nmix, Len(sout) - nmix + 1)
                getval(str7, popx)
            End If
            '
            If oneg <> whr Then
                g2latlon(str5, latl, lonl)
                lllltorb(latl, lonl, lat0, lon0, rwaw, bearg)
            Else
                rwaw = rx
                bearg = 0
            End If
            If rwaw < rw Then

                If lonl > lon0 Then rift2 = 1 Else rift2 = 0

                If oneg <> whr Then
                    rw = rwaw
                    vbxg = popx
                    tnu = oneg
                    ids = onerr
                    rxwag = rwaw
                    bearwg = bearg
                End If
            End If
            getstrv(latl, cvek)
        End While

        infilex.Close()


        t2l = seconds()

        ddg = 0
        '***
        '*** Now show the coordinates or the city, town or village that we
        '      are going to. ***

        monigps()
        ' The text line is cleared and starts with whattxt. Everything appended below is read back
        ' from phrase and later split into the two sentences.
        clrshowsay()
        addshowsay(whattxt + " ")

        ' The first sentence is built only when a big place was found (big = 0).
        If big = 0 Then
            km = (rb / 1.61) 'Distances must be said in miles, not clicks.

            If onnautical = 1 Then
                ' Nautical mode divides statute miles by a further 1.15 to give nautical miles.
                ' For example, 18.5 km becomes 11.49 mi and then 9.99 nm.
                km = (km / 1.15)
            End If


            ' The place's population figure is compared directly with the distance in km, so it
            ' also acts as the radius within which we count as in or over the place. For example,
            ' population 15 at 12 km gives "over" plus the name.
            If rb + 0.000001 <= vbx + 0.000001 Then 'See if we are pretty close
                ddg = 1
                big0 = 1

                If platform = AIRCRAFT Or platform = BALLOON Then
                    addshowsay("over ")
                Else
                    addshowsay("in ")
                End If
            Else

                'Else if we are some way from the next city or village
                ddg = 0
                ' Imperial wording uses yards below 0.6 mile, tenths of a mile up to 5 miles, and
                ' whole miles beyond that. t2u is the compact token that saydist speaks, and its
                ' last letter names the unit.
                If onmetric = 0 Then

                    kmx = km - 5.0!
                    If kmx < 0 Then
                        kms = Int(km * 10.0!) / 10.0
                        ' The "1 mile" case is tested on the truncated tenths first, so for
                        ' example 1.04 miles reads "1 mile".
                        If kms = 1.0! Then
                            km3 = "1 mile"
                            t2u = "1m"
                        ElseIf (km < 0.6) Then
                            ' Yards are cut down to the 10 below: 0.3 mile gives Int(52.8)=52, so
                            ' 520 yards. Under 30 the exact count is used instead: 0.01 mile gives
                            ' 10, then Int(17.6)=17 yards.
                            kms = Int(km * 176.0) * 10.0
                            If kms < 30.0! Then kms = Int(km * 1760.0)
                            getstrv(kms, kmabr)
                            km3 = kmabr + " yards"
                            t2u = kmabr + "y"
                        Else

                            ' Tenths are truncated, not rounded, so 2.37 miles is shown as "2.3
                            ' miles" and spoken from "2.3m".
                            kms = Int(km * 10.0) / 10.0
                            getstrv(kms, kmabr)
                            km3 = kmabr + " miles"
                            t2u = kmabr + "m"
                        End If
                    Else


                        ' Adding 0.5 before Int rounds to the nearest whole mile, so 7.6 becomes
                        ' 8.
                        km = Int(km + 0.5)
                        getstrv(km, kmabr)
                        t2u = kmabr + "m"
                        km3 = kmabr + " miles"
                    End If
                Else
                    ' Metric wording starts again from rb in km, so the nautical division above
                    ' has no effect here. For example, 0.437 km gives Int(43.7)=43, so 430 m; 3.46
                    ' km gives 3.4 km; 12.5 km gives 13 km. The "m" in t2u is read by saydist as
                    ' metres because onmetric is set.
                    km = rb
                    If km < 5.0 Then
                        If km < 1.0 Then
                            kms = Int(km * 100.0) * 10.0
                            If kms < 30.0! Then kms = Int(km * 1000.0)
                            getstrv(kms, kmabr)
                            t2u = kmabr + "m"
                            km3 = kmabr + " m"
                        Else
                            km = Int(km * 10.0) / 10.0
                            getstrv(km, kmabr)
                            t2u = kmabr + "k"
                            If km = 1.0! Then
                                km3 = "1 km"
                                t2u = "1k"
                            Else
                                km3 = kmabr + " km"
                            End If
                        End If
                    Else
                        km = Int(km + 0.5)
                        getstrv(km, kmabr)
                        t2u = kmabr + "k"
                        km3 = kmabr + " km"
                    End If
                End If
                addshowsay(km3)

                ' getdir returns the sound file, the long words and the abbreviation for the
                ' bearing from the big place. xgyg decides which of the two texts is shown.
                getdir(rbg, dirtxt, dirtxt2, tdirr)
                If xgyg = 0 Then
                    addshowsay(dirtxt2)
                Else
                    addshowsay(tdirr)
                End If

            End If


            addshowsay(z + bigplx)

        End If
        ' The first sentence's text is taken from phrase, and phrase is emptied so the second
        ' sentence can be collected separately into snd2.
        snd1 = phrase
        phrase = ""
        snd2 = ""
        '
        '
        also = 0
        ' The second place is mentioned only when it is strictly nearer than the big place.
        If rxwag < rb Then also = 1
        '

        If also = 1 Then

            If xgyg = 0 Then
                addshowsay(" and ")
            Else
                addshowsay(z + " ")
            End If
            km = (rxwag / 1.61) 'Distances must be said in miles, not clicks.

            If onnautical = 1 Then
                km = (km / 1.15)
            End If

            Dim t2abr As String, t3 As String
            getdir(bearwg, tlr, t3, blr)

            ' This test is strict <, unlike the <= used for the big place. A distance exactly
            ' equal to the population figure therefore gives a distance and direction instead of
            ' "in" or "over".
            If rxwag + 0.00001 < vbxg + 0.00001 Then

                'Write in the name of the small place (e.g. village, named road etc.)
                igot = 1
                big0 = 1

                If platform = AIRCRAFT Or platform = BALLOON Then
                    addshowsay("over ")
                Else
                    addshowsay("in ")
                End If
            Else
                igot = 0
                If onmetric = 0 Then
                    If km < 5.0! Then
                        If km < 0.6 Then
                            kms = Int(km * 176) * 10.0!
                            If kms < 30 Then kms = Int(km * 1760)
                            getstrv(kms, kmabr)
                            t2abr = kmabr + " yards"
                            ug2 = kmabr + "y"
                        Else
                            kms = Int(km * 10.0!) / 10.0!
                            getstrv(kms, kmabr)
                            t2abr = kmabr + " miles"
                            If kms = 1.0! Then t2abr = "1 mile"
                            ug2 = kmabr + "m"
                        End If
                    Else
                        km = Int(km + 0.5)
                        getstrv(km, kmabr)
                        t2abr = kmabr + " miles"
                        ug2 = kmabr + "m"
                    End If
                Else
                    ' Metric again starts from the raw km. For example, 0.25 km gives the token
                    ' "250m" and 2.48 km gives "2.4 km" with "2.4k".
                    km = rxwag
                    If km < 5.0! Then
                        kms = Int(km * 10.0!) / 10.0!
                        getstrv(kms, kmabr)
                        t2abr = kmabr + " km "
                        If kms = 1.0! Then t2abr = "1 km "
                        If km < 1.0! Then
                            kms = Int(km * 100.0!) * 10.0!
                            If kms < 30.0! Then kms = Int(km * 1000.0!)
                            getstrv(kms, kmabr)
                            t2abr = kmabr + " m"
                            ug2 = kmabr + "m"
                        Else
                            km = Int(km * 10.0!) / 10.0!
                            getstrv(km, kmabr)
                            t2abr = kmabr + " km"
                            ug2 = kmabr + "k"
                        End If
                    Else
                        km = Int(km + 0.5)
                        getstrv(km, kmabr)
                        t2abr = kmabr + " km "
                        ug2 = kmabr + "k"
                    End If
                End If

                addshowsay(t2abr)

                If xgyg = 0 Then
                    addshowsay(t3)
                Else
                    addshowsay(blr)
                End If
            End If

            addshowsay(z + ids)
            snd2 = phrase
        End If
        snd3 = snd1 & snd2
        ' phrase is set back to the first sentence, so that is the text translated and shown
        ' before the first spoken part.
        phrase = snd1


        ' translate turns the text into hsnd1, which is spoken when usesoundq is positive and only
        ' displayed otherwise. whatwav then names the item being described.
        If xgyg = 0 Then
            translate(phrase, hsnd1)
            If usesoundq > 0 Then
                sound(hsnd1)
            Else : display(hsnd1)
            End If

            sound(whatwav)

            ' Non-Japanese order is the item, then "over"/"in" or the distance and direction, then
            ' the place sound. The Japanese order below is place, direction, distance.
            If syntax <> Japanese Then

                If ddg = 1 Then
                    If platform = AIRCRAFT Or platform = BALLOON Then
                        sound("over.wav")
                    Else
                        sound("in.wav")
                    End If

                Else
                    saydist(t2u)
                    sound(dirtxt)
                End If

                sound(whr)


            End If


            If syntax = Japanese Then
                sound(whr)
                sound(dirtxt)
                saydist(t2u)
            End If
            endphrase()
            monigps()


            ' The second sentence repeats the pattern, starting with "AND.WAV", and in Japanese
            ' ends with "is.wav". Distance and direction are said only when we are not inside the
            ' small place.
            If also = 1 Then
                phrase = snd2

                translate(phrase, hsnd1)
                If usesoundq > 0 Then
                    sound(hsnd1)
                Else : display(hsnd1)
                End If

                sound("AND.WAV")

                If syntax <> Japanese Then

                    If igot = 1 Then
                        If platform = AIRCRAFT Or platform = BALLOON Then
                            sound("over.wav")
                        Else
                            sound("in.wav")
                        End If

                    Else
                        saydist(ug2)
                        sound(tlr)
                    End If

                    sound(tnu)
                End If


                If syntax = Japanese Then
                    sound(tnu)
                    If igot = 0 Then
                        sound(tlr)
                        saydist(ug2)
                    End If
                    sound("is.wav")
                End If

            End If
        End If


        ' The phrase is finished and the text cleared, so nothing built here stays in place for
        ' the next report.
        endphrase()
        monigps()

        clrshowsay()


    End Sub
    '
    '
    ' This extracts the next value-bit from string t. e.g.
    '       getval t, v
    '        '150'
    '        '17.5'
    Public Sub getval(ByVal t As String, ByRef v As Single)
        On Error Resume Next
        Dim tb As String


        ' The routine works on a copy so the caller's string is untouched. dot2comma adjusts the
        ' separator before Val reads the leading number.
        tb = t
        dot2comma(tb)
        v = Val(tb)

    End Sub
    Public Sub getstrv(ByVal v As Single, ByRef t As String)

        On Error Resume Next
        Dim tb As String


        ' Str puts a leading space before non-negative numbers, and Trim removes it. comma2dot
        ' then gives the text a dot separator, so 2.3 becomes "2.3".
        tb = Trim(Str(v))
        comma2dot(tb)
        t = tb

    End Sub
    ' "." is used in the rea file, and for the windows machine we need to use
    ' commas i.e. "," in the mathematical expressions.
    Public Sub dot2comma(ByRef t As String)
        On Error Resume Next

        Dim i As Integer
        ' This does nothing unless usecomma is positive. Even then, at most one character is
        ' rewritten: the first match that InStr finds.
        If usecomma <= 0 Then Exit Sub

        i = InStr(t, ",", CompareMethod.Binary)
        If i <= 0 Then Exit Sub
        Mid(t, i, 1) = ","

    End Sub
    '
    Public Sub sayok()
        On Error Resume Next

        Dim x As Integer
        ' onspeak is forced to 1 only for this confirmation and then restored, so the caller's
        ' setting is kept.
        x = onspeak
        onspeak = 1
        sound("ok.wav")
        endphrase()
        onspeak = x

    End Sub
    '
    Public Sub gridtoxy(ByVal g As String, ByRef x As Single, ByRef y As Single)

        On Error Resume Next

        Dim lat2 As Single, lon1 As Single
        ' The grid reference is turned into latitude and longitude first, then projected to
        ' easting and northing in x and y.
        g2latlon(g, lat2, lon1)
        LatLonToEastNorth(lat2, lon1, x, y)

    End Sub

    Public Sub getdir(ByVal hdg As Single, ByRef tmp As String, ByRef dtmp As String, ByRef shtmp As String)
        On Error Resume Next

        ' The defaults cover north, which takes every heading not caught below: above 337, 0 to 22
        ' inclusive, and negative values. Each sector spans 45 degrees with its upper edge
        ' included, so 67 gives NE and 67.5 gives E.
        tmp = "northof.wav"
        dtmp = " north of "
        shtmp = " N "
        'So 22-67 degs is NE 1
        If hdg > 22.0! And hdg <= 67.0! Then
            tmp = "northeof.wav"
            dtmp = " north east of "
            shtmp = " NE "
        End If
        If hdg > 67.0! And hdg <= 112.0! Then
            tmp = "eastof.wav"
            dtmp = " east of "
            shtmp = " E "
        End If
        If hdg > 112.0! And hdg <= 157.0! Then
            tmp = "southeof.wav"
            dtmp = " south east of "
            shtmp = " SE "
        End If
        If hdg > 157.0! And hdg <= 202.0! Then
            tmp = "southof.wav"
            dtmp = " south of "
            shtmp = " S "
        End If
        If hdg > 202.0! And hdg <= 247.0! Then
            tmp = "southwof.wav"
            dtmp = " south west of "
            shtmp = " SW "
        End If
        If hdg > 247.0! And hdg <= 292.0! Then
            tmp = "westof.wav"
            dtmp = " west of "
            shtmp = " W "
        End If
        If hdg > 292.0! And hdg <= 337.0! Then
            tmp = "northwof.wav"
            dtmp = " north west of "
            shtmp = " NW "
        End If

    End Sub

    '****************************************
    '
    Public Sub calrb(ByVal x0 As Single, ByVal y0 As Single, ByVal X1 As Single, ByVal Y1 As Single, ByRef rxx As Single, ByRef idirxx As Single)
        On Error Resume Next

        Dim brgxx As Single
        Dim lat0xx As Single
        Dim lon0xx As Single
        Dim lat1xx As Single
        Dim lon1xx As Single

        ' Both grid points go through latitude and longitude to lllltorb. rxx is therefore in km,
        ' and idirxx is the bearing from the first point to the second.
        XyGridToLatLon(x0, y0, lat0xx, lon0xx)
        XyGridToLatLon(X1, Y1, lat1xx, lon1xx)

        lllltorb(lat0xx, lon0xx, lat1xx, lon1xx, rxx, brgxx)

        idirxx = brgxx

    End Sub
    '
    Public Sub lllltorb(ByVal lat0xx As Single, ByVal lon0xx As Single, ByVal lat1xx As Single, ByVal lon1xx As Single, ByRef rxx As Single, ByRef brgxx As Single)
        On Error Resume Next

        '
        Dim dx As Single
        Dim lon1d As Single
        Dim lon1s As Single
        Dim rhd As Single
        Dim dy As Single

        Dim direct As Single


        rhd = 0.017453277! 'degs to rad conversion.

        lon1d = lon1xx - lon0xx 'West longns +, e long -ve
        lon1s = 0
        ' A longitude difference over 180 degrees is replaced by the gap the other way round,
        ' keeping its sign, so −358 becomes −2. The bearing then gets 180 added, and dy is negated
        ' below.
        If Math.Abs(lon1d) > 180.0! Then
            lon1d = Math.Sign(lon1d) * (360.0! - Math.Abs(lon1d))
            lon1s = 180.0!
        End If

        ' Equal latitudes use a straight east-west distance of 111.05 km per degree of longitude,
        ' scaled by the cosine of the latitude. The bearing is 90 or 270, chosen from the raw
        ' longitudes.
        If lat0xx = lat1xx Then
            rxx = 111.05 * Math.Abs(lon1d) * Math.Cos(lat1xx * rhd) 'Distance from long to km.
            If lon1xx > lon0xx Then
                brgxx = 90.0! 'due east
            Else
                brgxx = 270.0!
            End If
        Else
            ' Otherwise a flat-earth estimate is used: 111 km per degree of latitude, with
            ' longitude scaled by the cosine of the second latitude. From (0,0) to (1,1) this
            ' gives dx ≈ 110.98 and dy = 111, so rxx ≈ 157 km, and caldir returns about 45.5.
            dx = lon1d * Math.Cos(lat1xx * rhd) * 111.0
            dy = (lat1xx - lat0xx) * 111.0!
            rxx = Math.Sqrt(dx * dx + dy * dy)

            If lon1s = 180 Then dy = -dy 'Adjust the slope for that flip
            Call caldir(dx, dy, direct)
            brgxx = direct + lon1s

            ' These two steps keep the bearing from 0 up to, but not including, 360.
            If brgxx >= 360.0! Then brgxx = brgxx - 360.0!
            If brgxx < 0.0! Then brgxx = brgxx + 360.0!
        End If

    End Sub
    '
    Public Sub caldir(ByVal xdif As Single, ByVal ydif As Single, ByRef idir As Single)
        On Error Resume Next

        Dim phi As Single
        Dim fx As Single
        Dim fxy As Single


        ' x points east and y points north, so atan(x/y) is the bearing clockwise from north, and
        ' the quadrant checks add π or 2π. For example, x = −1 and y = −1 give atan(1)+π ≈ 3.927
        ' rad, which is 225 degrees before the extra half degree.
        fx = ydif

        ' A near-zero north difference is taken as due east or due west. If x is also exactly
        ' zero, idir keeps the value the caller passed in.
        If Math.Abs(fx) < 0.001 Then


            If xdif > 0.0! Then
                idir = 90.0!
            ElseIf xdif < 0.0! Then 'North is positive y.
                idir = 270.0!
            End If
        Else

            fxy = xdif / ydif
            If xdif > 0.0! Then

                If ydif > 0.0! Then
                    phi = Math.Atan(fxy)
                Else
                    phi = 3.14159 + Math.Atan(fxy)
                End If
            Else
                If ydif > 0.0! Then
                    phi = 6.28318 + Math.Atan(fxy)
                Else
                    phi = 3.14159 + Math.Atan(fxy)
                End If
            End If

            phi = phi * 180.0! / 3.14159
            idir = phi + 0.5

        End If

        If idir >= 360.0! Then idir = idir - 360.0!
        If idir < 0.0! Then idir = idir + 360.0!


    End Sub


    '
    ' Say the position & label we are heading to.

    Public Sub saydirdes() 'Parameter passing is done via the variables Dirdest

        On Error Resume Next

        Dim o2c As String
        Dim at1 As String

        ' Nothing is said or shown when talktod is 0.
        If talktod = 0 Then Exit Sub

        clrshowsay()
        addshowsay(namdest)

        'If we are in Japanese the syntax is Waypoint, "toki" direction to here dist
        If syntax = Japanese Then
            ' In Japanese order the destination word comes first, unless the waypoint's own sound
            ' is that same file, so it is not played twice.
            If wavdest <> destinatwav Then sound(destinatwav)
            sound(wavdest)

        Else
            sound(wavdest)
        End If
        endphrase()
        ' tlastdest records when the destination was last announced.
        tlastdest = seconds()

        'Next also give the direction to here from there (i.e. where we are)
        at1 = disbox
        Dim dirtxt2 As String, oc2txt As String

        ' Only the text form o2c is used from this call; the spoken form comes from saydirect
        ' below.
        getsaydirect(ocdest, o2c, dirtxt2, oc2txt)

        clrshowsay()

        ' xmode decides whose heading counts: _ownHeading when xmode is 0, hdgx otherwise. A value
        ' of −1 means no heading, and the clock direction is then left out of both the text and
        ' the speech.
        If xmode = 0 Then
            If _ownHeading <> -1 Then
                addshowsay(disboxbig + " " + o2c)
            Else
                addshowsay(disboxbig)
            End If
        Else
            If hdgx <> -1 Then
                addshowsay(disboxbig + " " + o2c)
            Else
                addshowsay(disboxbig)
            End If
        End If


        If syntax <> Japanese Then

            saydist(disbox)
            If (xmode = 0 And _ownHeading <> -1) Or (xmode <> 0 And hdgx <> -1) Then saydirect(ocdest)
        End If


        ' Japanese order is "from here", then the direction, then the distance saved in at1, then
        ' "is".
        If syntax = Japanese Then
            sound("fromhere.wav")
            If (xmode = 0 And _ownHeading <> -1) Or (xmode <> 0 And hdgx <> -1) Then saydirect(ocdest)
            saydist(at1)
            sound("is.wav")
        End If

        endphrase()
        showsay()

    End Sub

    ' Gives the direction to the item from the plane's direction
    'Here, left,right of us ahead, behind as a direction.
    Public Sub getsaydirect(ByVal ocdest As Integer, ByRef txt As String, ByRef side As String, ByRef oc As String)
        On Error Resume Next

        '
        'txt$ is the text that is said on the screen (e.g. "..., the hill to our north")
        'side$ is the stuff that is said just in front of the "at your 1 o'clock" item.
        'e.g. "away to our right", etc.
        'oc$ is the "at your 9 o'clock" item.
        If ocdest = 0 Then ocdest = 12


        If (ocdest >= 11) Or (ocdest <= 1) Then

            If syntax <> Japanese Then side = "aheadofu.wav"
            If syntax = Japanese Then side = "ahead.wav"
            txt = "ahead of us "
        End If

        If (ocdest >= 2) And (ocdest <= 4) Then
            If syntax <> Japanese Then side = "toourrig.wav"
            If syntax = Japanese Then side = "onourrig.wav"
            txt = "to our right "
        End If

        ' 5 to 7 o'clock is behind; 8 up to 10 is to the left.
        If (ocdest >= 5) And (ocdest <= 7) Then

            If syntax <> Japanese Then side = "behindus.wav"
            If syntax = Japanese Then side = "behind.wav"
            txt = "behind us "
        End If

        If (ocdest >= 8) And (ocdest <= 10) Then
            If syntax <> Japanese Then side = "toourlef.wav"
            If syntax = Japanese Then side = "onourlef.wav"
            txt = "to our left "
        End If


        ' txt is appended to, not replaced. An hour outside 0 to 12 matches no bucket and keeps
        ' the caller's starting text in front. A normal hour such as 3 gives "to our right at your
        ' 3 o'clock".
        txt = txt & "at your " & ocdest & " o'clock"

        ' Non-Japanese speech uses an hour file such as "3c.wav". Japanese gets an empty name,
        ' which saydirect skips.
        If syntax <> Japanese Then oc = ocdest & "c.wav"
        If syntax = Japanese Then oc = ""

    End Sub
    Public Sub saydirect(ByVal ocdest As Single)
        On Error Resume Next

        Dim dirtxt As String, dirtxt2 As String, oc As String

        ' The Single argument is converted to the Integer parameter, so a fractional hour is
        ' rounded. The side phrase is spoken first, then the hour file if there is one.
        getsaydirect(ocdest, oc, dirtxt2, dirtxt)
        sound(dirtxt2)
        If dirtxt <> "" Then sound(dirtxt)

    End Sub

    'This will give the direction to the item (if there is any motion)
    Public Sub saydirmov()
        On Error Resume Next

        Dim spdtxt As String
        Dim uni As String
        Dim hdg As Single
        Dim movx As String
        Dim dirmov As String

        'And movement
        If talkvel = 0 Then Exit Sub

        ' The heading comes from _ownHeading or hdgx, chosen by xmode. A negative heading jumps to
        ' the "not moving" wording.
        If xmode = 0 Then
            hdg = _ownHeading
        Else
            hdg = hdgx
        End If

        If hdg < 0 Then GoTo 2055

        ' These are the same 45-degree sectors as getdir, with north as the default.
        movx = "movnorth.wav"
        dirmov = "moving north "
        If hdg > 22.0! And hdg <= 67.0! Then
            movx = "movneast.wav"
            dirmov = "moving north east "
        End If
        If hdg > 67.0! And hdg <= 112.0! Then
            movx = "moveast.wav"
            dirmov = "moving east "
        End If
        If hdg > 112.0! And hdg <= 157.0! Then
            movx = "movseast.wav"
            dirmov = "moving south east "
        End If
        If hdg > 157.0! And hdg <= 202.0! Then
            movx = "movsouth.wav"
            dirmov = "moving south "
        End If
        If hdg > 202.0! And hdg <= 247.0! Then
            movx = "movswest.wav"
            dirmov = "moving south west "
        End If
        If hdg > 247.0! And hdg <= 292.0! Then
            movx = "movwest.wav"
            dirmov = "moving west "
        End If
        If hdg > 292.0! And hdg <= 337.0! Then
            movx = "movnwest.wav"
            dirmov = "moving north west "
        End If
        GoTo 2056

2055:
        movx = "notmove.wav"
        dirmov = "not moving"
2056:
        clrshowsay()

        addshowsay(dirmov)
        Call calspdtxt(spdtxt, uni)

        ' The speed is added only for a known heading and a positive speed, giving for example
        ' "moving east at 15 mph".
        If spdtxt > 0 And hdg >= 0 Then
            dirmov = " at " + spdtxt + " " + uni
            addshowsay(dirmov)
        End If


        ' Sounds are played only outside Japanese; in Japanese the movement is only shown as text.
        If syntax <> Japanese Then
            sound(movx)

            If spdtxt > 0 And hdg >= 0 Then
                sound("at.wav")

                saynumber(spdtxt)
                sound(uni + ".WAV")
            End If
        End If
        showsay()
        endphrase()
    End Sub

    ' spdtxt is the speed as a text
    'uni = variable to hold the text of the unit e.g. knt, Mph or km
    Public Sub calspdtxt(ByRef spdtxt As String, ByRef uni As String)
        On Error Resume Next

        Dim spd As Single, dbx As Single

        ' speed or speedx, chosen by xmode, is divided by 1.61 for mph or 1.85 for knots, and
        ' otherwise stays in kmph. The knots check runs second, so it sets the unit whenever
        ' onnautical is 1.
        If xmode = 0 Then
            spd = speed
        Else
            spd = speedx
        End If

        If onmetric = 0 And onnautical = 0 Then
            uni = "mph"
            spd = (spd / 1.61)
        Else : uni = "kmph"
        End If
        If onnautical = 1 Then
            uni = "knots"
            spd = (spd / 1.85)
        End If

        ' Above 10 the speed is truncated to a whole number, otherwise to one decimal. For
        ' example, 25 km/h in mph is 15.53, giving "15"; 12 km/h is 7.45, giving "7.4".
        If spd > 10.0! Then
            dbx = Int(spd)
            spdtxt = dbx.ToString
        Else
            dbx = Int(spd * 10.0!) / 10.0!
            spdtxt = dbx.ToString
        End If


        ' speedtext is also set to the number and the unit together, for example "15 mph".
        speedtext = spdtxt + " " + uni

    End Sub
    '
    Public Sub saydist(ByVal inds As String)
        On Error Resume Next

        Dim dc As String
        Dim finp As String
        Dim string1 As String
        Dim nmix As Integer
        Dim t As Object
        Dim k As Object
        Dim mnt As Object
        Dim ust As Object
        Dim j As Object
        Dim di As Object
        Dim dispwav As Object

        Dim zinp As String
        ' inds is a compact distance token such as "2.3m", "520y" or "4k": digits with an optional
        ' decimal part, followed by one unit letter.
        finp = LCase(Trim(inds))

        '#**** New version: say 1 2 3 4 etc separately then the units

        If syntax = Japanese Then
            'see if the string beginning is xx. where xx are nmbers.
            'If it is 10. 8. or 1. then put them on as separate digits.
            string1 = Mid(finp, 1, 1)
            ' In Japanese a leading dot gets a 0 in front. A leading "1.", "8." or "10." is said
            ' with its own sound file and removed before the rest is spoken.
            If string1 = "." Then
                finp = "0" + finp
            End If
            nmix = Len(finp)
            If nmix >= 2 Then
                If Mid(finp, 1, 2) = "1." Then
                    finp = Mid(finp, 3, nmix - 2)
                    sound("1P.WAV")
                End If
                If Mid(finp, 1, 2) = "8." Then
                    finp = Mid(finp, 3, nmix - 2)
                    sound("8P.WAV")
                End If
            End If
            If nmix >= 3 Then
                If Mid(finp, 1, 3) = "10." Then
                    finp = Mid(finp, 4, nmix - 3)
                    sound("10P.WAV")
                End If
            End If
        End If
        If finp <> "" Then
            nmix = Len(finp)
            ' The last character picks the unit word. "m" means miles when onmetric is 0 and
            ' metres otherwise, and exactly "1m", "1n" or "1k" uses the singular.
            dc = LCase(Mid(finp, nmix, 1))
            If onmetric = 0 Then
                If dc = "m" Then zinp = "miles"
                If finp = "1m" Then zinp = "mile"
                If dc = "n" Then zinp = "miles"
                If finp = "1n" Then zinp = "mile"
                If dc = "y" Then zinp = "yards"
            Else
                If dc = "m" Then zinp = "metres"
                If dc = "k" Then zinp = "kilomets"
                If finp = "1k" Then zinp = "kilometr"
            End If

            ' Everything before the unit letter is split at the first dot. sayinteger says the
            ' whole part, then "point" and each following digit are played from their own files,
            ' so "2.35k" gives 2, point, 3, 5, kilomets.
            t = Mid(finp, 1, nmix - 1)
            k = InStr(t, ".", CompareMethod.Binary)
            If k > 0 Then
                mnt = Mid(t, 1, k - 1)
                ust = Mid(t, k + 1, nmix - k)
            Else
                mnt = t
                ust = 0
            End If
            'make 2 or 34 etc. It is a whole number
            sayinteger(mnt)

            If k > 0 Then
                sound("point.wav")
                For j = 1 To Len(ust)

                    di = Mid(ust, j, 1)
                    dispwav = di & ".wav"
                    sound(dispwav)
                Next
            End If

            sound(zinp + ".wav")
        End If
    End Sub

End Class
