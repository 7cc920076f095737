Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Units, language, dials; position entry; maintenance; help; registration; saving on exit.
Public Class SettingsTests
    ''' <summary>
    ''' Paths a file in the data folder beside the test exe. ResetData copies that folder back
    ''' before each test, so files written or deleted through these paths don't carry over.
    ''' </summary>
    Private Function Data(name As String) As String
        Return Path.Combine(ExeDir, name)
    End Function

    ' LL says its text through the sound queue, which Timer3 empties one entry per tick.
    Private Function Queued(f As Object) As String
        ' StartForm stops Timer3, so its tick is run by hand until ninq reaches zero. The result
        ' is the last text said; if nothing was queued, it is whatever was said before, and
        ' Said.Last throws on an empty list.
        Do While CInt(GetF(f, "ninq")) > 0
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Loop
        Return Said.Last()
    End Function

    <Fact>
    Public Sub UnitsCycleAndTheDialShowsTheNewUnit()
        ResetData()
        Dim f = StartForm()
        ' Three presses go round km, nautical miles and miles. Each press both says the unit names
        ' and changes the unit ending of disboxbig.
        Click(f, "butunits")
        Assert.Contains("km,metres", Said)
        Assert.EndsWith(" km", CStr(GetF(f, "disboxbig")))
        Click(f, "butunits")
        Assert.Equal("nautical miles, yards", Said.Last())
        Assert.EndsWith(" Nmiles", CStr(GetF(f, "disboxbig")))
        Click(f, "butunits")
        Assert.Equal("miles,yards", Said.Last())
        Assert.EndsWith(" miles", CStr(GetF(f, "disboxbig")))
        ' The dial: butdials hides and shows it, a tap on it hides it.
        Dim instru = CType(GetF(f, "instru"), Control)
        ' butdials toggles instru, and a click on instru itself hides it. So the last assert needs
        ' the second press to have shown it again.
        Click(f, "butdials")
        Assert.False(instru.Visible)
        Click(f, "butdials")
        Assert.True(instru.Visible)
        Click(f, "instru")
        Assert.False(instru.Visible)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub LanguageButtonSwitchesToTheLanguageFolderAndBack()
        ResetData()
        Dim f = StartForm()
        ' The flag image is held so NotSame can prove butlang put a different image object in the
        ' box.
        Dim flag = CType(GetF(f, "butlang"), PictureBox).Image
        Click(f, "butlang")
        Assert.Equal(1, GetF(f, "language"))
        Assert.Equal(Path.Combine(ExeDir, "german/"), GetF(f, "lanpath"))
        Assert.NotSame(flag, CType(GetF(f, "butlang"), PictureBox).Image)
        Assert.Equal("links", GetF(f, "tleft"))
        Click(f, "butunits")
        ' butunits now says the German unit text, so the said strings follow lanpath.
        Assert.Equal("km,Meter", Said.Last())
        ' Only English and German are in language.cfg, so the next press is English again.
        Click(f, "butlang")
        Assert.Equal(0, GetF(f, "language"))
        Assert.Equal("left", GetF(f, "tleft"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ClosingSavesTheSettingsAndTheNextStartReadsThemBack()
        ResetData()
        Dim f = StartForm()
        Click(f, "butunits")
        Click(f, "butlang")
        ' Units, language and platform are each changed once. The files below are written by
        ' Close, so every check of them comes after it and before Dispose.
        Click(f, "PlatformButton")
        SetF(f, "_gotGpsData", 1)
        SetF(f, "latgps", 51.26F)
        SetF(f, "longps", -1.26F)
        f.Close()
        ' The exit text is matched by substring because it carries more than this phrase.
        Assert.Contains(Said, Function(s) s.Contains("UNREGISTERED why not get a key code ?"))
        Assert.True(File.Exists(Data("METRIC.CFG")))
        Assert.False(File.Exists(Data("NAUTICAL.CFG")))
        Assert.Equal("1", File.ReadAllLines(Data("LANGUSER.TXT"))(1))
        Assert.StartsWith("1 ", File.ReadAllLines(Data("GPSS.CFG"))(9))
        Assert.StartsWith("51.26", File.ReadAllLines(Data("GPSSLAST.TXT"))(0))
        Assert.Equal(8, File.ReadAllLines(Data("TALKUSER.TXT")).Length)
        f.Dispose()
        ' SKIP22.TXT makes the next start begin at the last position instead of the demo.
        File.WriteAllText(Data("SKIP22.TXT"), "")
        ' The second start must read back every saved setting. Metric from the first press plus
        ' one more press gives nautical, said in German, so units and language are checked
        ' together.
        f = StartForm()
        Assert.Equal(1, GetF(f, "onmetric"))
        Assert.Equal(1, GetF(f, "language"))
        Assert.Equal(1, GetF(f, "platform"))
        Assert.Equal(51.26F, CSng(GetF(f, "latpos")), 3)
        Assert.Equal(-1.26F, CSng(GetF(f, "lonpos")), 3)
        Click(f, "butunits")
        Assert.Equal("Seemeilen, Yards", Said.Last())
        f.Dispose()
    End Sub

    <Fact>
    Public Sub PositionTextGoesToTheMapAndIsSaidInEachFormat()
        ResetData()
        Dim f = StartForm()
        ' A grid reference in inbox; poscmd sets dmode and xmode to 1 and puts the converted
        ' position in both latx/lonx and latpos.
        CType(GetF(f, "inbox"), Control).Text = "SU 51000 51000"
        Click(f, "poscmd")
        Assert.Equal(1, GetF(f, "dmode"))
        Assert.Equal(1, GetF(f, "xmode"))
        Assert.Equal(51.256F, CSng(GetF(f, "latx")), 3)
        Assert.Equal(-1.2707F, CSng(GetF(f, "lonx")), 3)
        Assert.Equal(51.256F, CSng(GetF(f, "latpos")), 3)
        ' Empties what poscmd queued, so each later Queued returns only what LatLonButton said.
        Queued(f)
        ' Each press moves to the next format: decimal degrees, then the grid reference (trimmed),
        ' then a 15-character text.
        Click(f, "LatLonButton")
        Assert.StartsWith("51.25", Queued(f))
        Click(f, "LatLonButton")
        Assert.Equal("SU 51000 51000", Queued(f).Trim())
        Click(f, "LatLonButton")
        Assert.Equal(15, Queued(f).Length)
        Click(f, "PlatformButton")
        Assert.Equal("boat", Said.Last())
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ResetSavesTheDefaultsItSets()
        ResetData()
        Dim f = StartForm()
        ' One press turns the form's MinimizeBox on and relabels the button ">OK".
        Click(f, "MinimizeBoxButton")
        Assert.Equal(">OK", Text(f, "MinimizeBoxButton"))
        Assert.True(f.MinimizeBox)
        ' talkwaw and talkgeo are set away from the values reset writes. The file check then
        ' proves reset both sets and saves them; Skip(1) drops the file's first line.
        SetF(f, "talkwaw", 0)
        SetF(f, "talkgeo", 1)
        Click(f, "resetcmd")
        Assert.Equal({"1", "1", "1", "1", "0", "0", "1"}, File.ReadAllLines(Data("TALKUSER.TXT")).Skip(1).ToArray())
        Assert.True(File.Exists(Data("METRIC.CFG")))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub HelpWalksTheButtonsOfTheSettingsScreen()
        ResetData()
        Dim f = StartForm()
        ' One bmenu step waits in askyesno, so the Yes press is posted before the clicks; three
        ' presses reach dmode 5.
        AnswerNext(f, True)
        Click(f, "bmenu")
        Click(f, "bmenu")
        Click(f, "bmenu")
        Assert.Equal(5, GetF(f, "dmode"))
        Dim ptr = CType(GetF(f, "helpptr"), Control)
        Dim lefts As New List(Of Integer)
        ' Each time the pointer appears its Left is kept. After the first showing, the positions
        ' must match the six buttons in this order.
        AddHandler ptr.VisibleChanged, Sub(c, e) If ptr.Visible Then lefts.Add(ptr.Left)
        Dim n = Said.Count
        Click(f, "bbusy")
        Assert.Equal(7, Said.Skip(n).Where(Function(s) s.StartsWith("This ")).Distinct().Count())
        Assert.Contains("This button changes the units", Said)
        Dim slots = {"butmaint", "butunits", "butdials", "butlang", "brecordi", "TalkMenuButton"}
        Assert.Equal(slots.Select(Function(b) CType(GetF(f, b), Control).Left).ToArray(), lefts.Skip(1).ToArray())
        Assert.Equal(0, GetF(f, "helpinprogress"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub HelpFileWithoutEndDoesNotHoldTheSpeechQueue()
        ResetData()
        ' 101 help lines with no end entry. Help must report the file error and still clear
        ' helpinprogress.
        File.WriteAllLines(Data("PPCHELP.TXT"), Enumerable.Repeat("99,0,x,x,never shown", 101))
        Dim f = StartForm()
        Click(f, "bbusy")
        Assert.Contains("Error in file PPCHELP.TXT ?", Said)
        Assert.Equal(0, GetF(f, "helpinprogress"))
        f.Dispose()
    End Sub

    ' With AA.TMP the two warnings show, the window closes and start-up goes no further.
    <Fact>
    Public Sub CopyCheckWarnsAndEndsTheProgram()
        ResetData()
        File.WriteAllText(Data("AA.TMP"), "made for this test" & vbLf)
        ' The form is made directly because start-up closes it. BoxCloser shuts each modal box,
        ' and the loop pumps messages until the form is disposed or 60 s pass.
        Dim f As New GpsApp.GpsForm(), answer = BoxCloser()
        f.Show()
        Dim t0 As Date = Now
        Do While Not f.IsDisposed And (Now - t0).TotalSeconds < 60
            Application.DoEvents()
        Loop
        answer.Dispose()
        ' Deleted before the asserts, so it is gone even when one fails.
        File.Delete(Data("AA.TMP"))
        ' Two boxes closed. Timer1, which StartForm waits on as the sign that start-up is done,
        ' was never enabled.
        Assert.Equal(2, answer.Tag)
        Assert.True(f.IsDisposed)
        Assert.False(CType(GetF(f, "Timer1"), Timer).Enabled)
    End Sub

    ' saveregi always ends in a MsgBox, so the wrong key is tested as the next start reads it.
    <Fact>
    Public Sub WrongKeyLeavesTheProgramUnregistered()
        ResetData()
        ' Seven lines with a reg code the program does not accept. regtext still shows the name
        ' from the second line, while unreg stays 1.
        File.WriteAllLines(Data("REGFORM.TXT"), {"GPSSppc v14 21Nov11", "Jane Tester", "date:209912", "PCID: 74552", "Reg code:2243", "last fix:", "12345"})
        Dim f = StartForm()
        Assert.Equal("Jane Tester", Text(f, "regtext"))
        Assert.Equal(1, GetF(f, "unreg"))
        f.Dispose()
    End Sub
End Class
