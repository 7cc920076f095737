Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Each announcement as the text shown in saytxt and the clips it queues.
Public Class SpeechTests
    ' One Timer1 tick, with the given announcement timer (or timers) a minute old.
    Private Sub Tick(f As GpsApp.GpsForm, ParamArray timers() As String)
        For Each t In timers
            SetF(f, t, CSng(Run(f, "seconds")) - 61)
        Next
        Run(f, "Timer1_Tick", Nothing, EventArgs.Empty)
    End Sub

    ' Runs Timer3 until the sound queue is empty, and once more; returns what it held, in order.
    Private Function Drain(f As GpsApp.GpsForm) As List(Of String)
        Dim q As New List(Of String), sq = CType(GetF(f, "soundq"), String())
        Do While CInt(GetF(f, "ninq")) > 0
            q.Add(sq(CInt(GetF(f, "qpout")) Mod 100 + 1))
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Loop
        Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Return q
    End Function

    Private Function Clips(q As List(Of String)) As String
        Return String.Join(" ", q.Where(Function(s) s.ToLower.EndsWith(".wav")))
    End Function

    Private Sub Place(f As GpsApp.GpsForm, lat As Single, lon As Single)
        SetF(f, "latgps", lat) : SetF(f, "longps", lon) : SetF(f, "nsats", 8)
    End Sub

    <Fact>
    Public Sub WhereAreWeNamesTheBigAndTheNearPlace()
        ResetData()
        Dim f = StartForm()
        Place(f, 51.2535F, -1.2725F)
        Said.Clear()
        Tick(f, "tlastwaw")
        Dim q = Drain(f)
        Assert.Contains("we are 4.4 miles south west of Northbury", Said)
        Assert.Contains(" and 300 yards east of Oak Farm", Said)
        Assert.Contains("weare.wav 4.wav point.wav 4.wav miles.wav southwof.wav northbur.wav AND.WAV", Clips(q))
        ' A minute later, 1 mile south of Example House, inside the radius of Midchester.
        Place(f, 51.2318F, -1.285F)
        Tick(f, "tlastwaw")
        Drain(f)
        Assert.Contains(" and 1 mile south of Example House", Said)
        ' Zoomed out to the world map, its own places.
        Do While CInt(GetF(f, "mapn")) <> 1
            Click(f, "ZoomOutButton")
        Loop
        Assert.Equal("THEWORLD.WAW", GetF(f, "wawfile"))
        Tick(f, "tlastwaw")
        Drain(f)
        Assert.Contains("we are 53 miles west of London", Said)
        ' The "we are" sequence is over, so the next map tap moves the cursor.
        Run(f, "domaptap", 100.0F, 100.0F)
        Assert.Equal(1, CInt(GetF(f, "xmode")))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub MovementSaysDirectionAndSpeedInTheChosenUnits()
        ResetData()
        Dim f = StartForm()
        Place(f, 51.2535F, -1.2725F)
        SetF(f, "speed", 15) : SetF(f, "_ownHeading", 0)
        Said.Clear()
        Tick(f, "tsaydirmov")
        Dim q = Drain(f)
        Assert.Contains("moving north  at 9.3 mph", Said)
        Assert.Contains("movnorth.wav at.wav 9.wav point.wav 3.wav mph.WAV", Clips(q))
        Assert.Equal("9.3 mph", GetF(f, "speedtext"))
        Click(f, "butunits")
        Tick(f, "tsaydirmov")
        Drain(f)
        Assert.Contains("moving north  at 15 kmph", Said)
        ' Spoken directly (as while a question waits), the text shows too.
        Said.Clear()
        SetF(f, "usesoundq", 0) : SetF(f, "_ownHeading", 90)
        Run(f, "saydirmov")
        Assert.Contains("moving east  at 15 kmph", Said)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub DestinationDistanceAndClockDirection()
        ResetData()
        Dim cfg = File.ReadAllLines(Path.Combine(ExeDir, "GPSS.CFG"))
        cfg(2) = "samplton.wav"
        File.WriteAllLines(Path.Combine(ExeDir, "GPSS.CFG"), cfg)
        Dim f = StartForm()
        Assert.Equal("samplton.wav", GetF(f, "wavfind"))
        ' Explore mode at Example House, heading for Sampleton.
        SetF(f, "xmode", 1) : SetF(f, "ttap", Run(f, "seconds")) : SetF(f, "nsats", 8)
        SetF(f, "latx", 51.247F) : SetF(f, "lonx", -1.285F) : SetF(f, "hdgx", 50) : SetF(f, "_ownHeading", -1)
        Said.Clear()
        Tick(f, "tlastdest")
        Dim q = Drain(f)
        Assert.Equal("1.4m", GetF(f, "disbox"))
        Assert.Equal("12oc", GetF(f, "dirbox"))
        Assert.Contains("1.4 miles ahead of us at your 12 o'clock", Said)
        Assert.Contains("samplton.wav 1.wav point.wav 4.wav miles.wav aheadofu.wav 12c.wav", Clips(q))
        ' With the GPS just south of it, heading 359: 12 o'clock too.
        SetF(f, "xmode", 0) : Place(f, 51.25F, -1.2605F) : SetF(f, "_ownHeading", 359)
        Run(f, "caldisdirdes")
        Assert.Equal("0.6m", GetF(f, "disbox"))
        Assert.Equal("12oc", GetF(f, "dirbox"))
        ' 500 m south of it in nautical units: 545 yards.
        Click(f, "butunits") : Click(f, "butunits")
        Place(f, 51.2555F, -1.26F)
        Run(f, "caldisdirdes")
        Assert.Equal("545y", GetF(f, "disbox"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ArrivalWarningComesOncePerDestination()
        ResetData()
        Dim f = StartForm()
        ' Spoken directly, as while a question waits (askyesno runs moniall).
        Dim near = Sub()
                       Said.Clear()
                       SetF(f, "usesoundq", 0)
                       Run(f, "caldisdirdes")
                       Run(f, "moniwearenear")
                   End Sub
        ' 100 m short of Sampleton at 50 km/h, 11 s after the destination was set.
        Place(f, 51.2591F, -1.26F) : SetF(f, "speed", 50)
        SetF(f, "tdeson", CSng(Run(f, "seconds")) - 11)
        near()
        Assert.Contains("we are near our destination", Said)
        near()
        Assert.DoesNotContain("we are near our destination", Said)
        ' The destination switched off and on again: the warning waits 10 s, then comes again.
        Click(f, "DestinationButton") : Click(f, "DestinationButton")
        near()
        Assert.DoesNotContain("we are near our destination", Said)
        SetF(f, "tdeson", CSng(Run(f, "seconds")) - 11)
        near()
        Assert.Contains("we are near our destination", Said)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub EtaFromDistanceAndAverageSpeed()
        ResetData()
        Dim f = StartForm()
        Place(f, 51.247F, -1.285F)
        SetF(f, "speed", 50) : SetF(f, "avspeed", 50) : SetF(f, "_ownHeading", 50)
        Said.Clear()
        ' 2.26 km at 50 km/h, plus 20% on land: 195 s.
        Dim etas = {Format(Now.AddSeconds(195), "hh:mm"), ""}
        Tick(f, "tlasteta")
        Dim q = Drain(f)
        Dim eta = CStr(GetF(f, "timeta"))
        etas(1) = Format(Now.AddSeconds(195), "hh:mm")
        Assert.Contains(eta, etas)
        Assert.Contains("ETA is " & eta & " in 3 minutes", Said)
        Assert.Contains("In.wav 3.wav minutes.wav", Clips(q))
        ' The Japanese time is gozen (morning) before noon and gogo after it.
        SetF(f, "onspeak", 1)
        Run(f, "sayjaptime", "", "", "09:15")
        Run(f, "sayjaptime", "", "", "15:15")
        Dim jp = Clips(Drain(f))
        Assert.StartsWith("gozen.wav", jp)
        Assert.Contains(" gogo.wav", jp)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AltitudeFromTheLastFixAndClimbRate()
        ResetData()
        Dim f = StartForm()
        ' GPSSLAST.TXT as the program writes it, then a new fix reads it back.
        SetF(f, "_gotGpsData", 1) : SetF(f, "altavail", 1) : SetF(f, "altm", 150)
        Place(f, 51.247F, -1.285F)
        Run(f, "savegpsslast")
        SetF(f, "altavail", 0) : SetF(f, "altm", 0) : SetF(f, "_gotGpsDataLast", 0)
        SetF(f, "_lastGpsTime", Run(f, "seconds"))
        Tick(f)
        Assert.Equal(1, CInt(GetF(f, "altavail")))
        Assert.Equal(492, CInt(GetF(f, "altft")))
        ' Only altitude is on; it climbed 200 ft in the last 20 s.
        SetF(f, "talkwaw", 0) : SetF(f, "talkalt", 1)
        SetF(f, "_lastClimbAltFt", 292) : SetF(f, "_lastClimbTime", CSng(Run(f, "seconds")) - 20)
        Said.Clear()
        Tick(f, "tlastwaw")
        Dim q = Drain(f)
        Assert.Contains("Altitude is 492 ft above sea level", Said)
        Assert.Contains("Climbing at 600 ft/min", Said)
        Assert.Contains("altisabo.wav 400.wav And.wav 90.wav 2.wav ftaboves.wav climbing.wav at.wav 600.wav ftpermin.wav", Clips(q))
        ' Not again on the next pass: once a minute.
        Said.Clear()
        Tick(f)
        Drain(f)
        Assert.DoesNotContain(Said, Function(s) s.StartsWith("Altitude"))
        ' No altitude: said in its own turn.
        SetF(f, "altavail", 0)
        Tick(f, "tlastwaw")
        Assert.Equal({"Altitude is not available", "altisnot.wav"}, Drain(f).Where(Function(s) s <> ""))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TalkMenuTurnsAnnouncementsOffAndOn()
        ResetData()
        Dim f = StartForm()
        Place(f, 51.2535F, -1.2725F)
        SetF(f, "speed", 50) : SetF(f, "avspeed", 50) : SetF(f, "_ownHeading", 50)
        Click(f, "TalkMenuButton")
        Assert.Equal(13, CInt(GetF(f, "dmode")))
        Assert.True(CType(GetF(f, "talkmenu"), Control).Visible)
        For Each b In {"TalkWawButton", "btalkvel", "btalktod", "btalketa"}
            Click(f, b)
        Next
        Assert.Equal(0, CInt(GetF(f, "onspeak")))
        Said.Clear()
        Click(f, "bmenu")
        Assert.Contains("OK I'll be quiet", Said)
        Said.Clear()
        Tick(f, "tlastwaw", "tsaydirmov", "tlastdest", "tlasteta")
        Drain(f)
        Assert.DoesNotContain(Said, Function(s) s.StartsWith("we are") Or s.StartsWith("moving") Or s.StartsWith("ETA") Or s.Contains("o'clock"))
        ' A tap below the rows turns every announcement on; closing says them all.
        Click(f, "TalkMenuButton")
        Dim menu = CType(GetF(f, "talkmenu"), Control)
        Dim y = 7 * (CInt(GetF(f, "bsize")) + 2)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(menu, {New MouseEventArgs(MouseButtons.Left, 1, 50, y, 0)})
        Assert.Equal(1, CInt(GetF(f, "talkalt")))
        Click(f, "bmenu")
        Dim q = Drain(f)
        Assert.Contains("we are 4.4 miles south west of Northbury", Said)
        Assert.Contains("moving north east  at 31 mph", Said)
        Assert.Contains("0.7 miles ahead of us at your 12 o'clock", Said)
        Assert.Contains(Said, Function(s) s.StartsWith("ETA is "))
        Assert.Equal({"Altitude is not available", "altisnot.wav"}, q.Skip(q.Count - 2))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub QueueDeliversTextsAndClipsInOrder()
        ResetData()
        Dim f = StartForm()
        Dim sent As New List(Of String)
        Drain(f)
        Said.Clear()
        For i = 1 To 120
            sent.Add(If(i Mod 10 = 0, "text " & i, i & ".wav"))
        Next
        Dim got As New List(Of String)
        For Each s In sent.Take(60)
            Run(f, "qsound", s)
        Next
        For i = 1 To 30
            got.Add(CType(GetF(f, "soundq"), String())(CInt(GetF(f, "qpout")) Mod 100 + 1))
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Next
        For Each s In sent.Skip(60)
            Run(f, "qsound", s)
        Next
        got.AddRange(Drain(f))
        Assert.Equal(sent, got)
        Assert.Equal(sent.Where(Function(s) s.StartsWith("text")), Said.Where(Function(s) s.Trim.Length > 0))
        ' The busy lamp is blank while a pass runs, "?" after it.
        Dim lamp As New List(Of String)
        CType(GetF(f, "bbusy"), Control).Text = "?"
        AddHandler CType(GetF(f, "bbusy"), Control).TextChanged, Sub(c, e) lamp.Add(CType(c, Control).Text)
        Tick(f)
        Assert.Equal({" ", "?"}, lamp)
        ' Traced text is translated.
        Dim lan = Path.Combine(Path.GetTempPath(), "gpslang") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(lan)
        File.WriteAllText(lan & "translat.txt", "speed warnings loaded=Blitzer geladen" & vbLf)
        SetF(f, "language", 2) : SetF(f, "lanpath", lan)
        Run(f, "traceitran", " 3 speed warnings loaded")
        Assert.Equal("3 Blitzer geladen", Text(f, "trace").Trim)
        f.Dispose()
    End Sub
End Class
