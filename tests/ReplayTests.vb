Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' GPS sentences, the port, recording, trip replay and bearing lines.
Public Class ReplayTests
    Const Rmc1 = "$GPRMC,120000,A,5115.0000,N,00116.0000,W,20.0,90.0,011211,,*03"
    Const Gga1 = "$GPGGA,120000,5115.0000,N,00116.0000,W,1,07,0.9,120.5,M,47.0,M,,*5E"
    Const Rmc2 = "$GPRMC,120001,A,5115.0000,N,00115.9900,W,20.0,90.0,011211,,*01"

    ' FILE lists the trips and takes the one picked; PLAY feeds it as the GPS would.
    <Fact>
    Public Sub FileAndPlayReplayThePickedTrip()
        ResetData()
        File.WriteAllLines(Path.Combine(ExeDir, "SHORT.NME"), {Rmc1, Gga1, Rmc2})
        Dim f = StartForm()
        Click(f, "brecordi")
        Dim listed As New List(Of String)
        PickNext(f, "SHORT.NME", listed)
        Click(f, "filecmd")
        Assert.Contains("NEWTRIP.NME", listed)
        Assert.Equal("SHORT.NME", Text(f, "recftxt"))
        Click(f, "BUTPLAY")
        Assert.Contains("OK - playing back SHORT.NME", Said)
        ' bmenu leads from the replay screen to the map screen: 2, 14, 1, 3, 5, 7, 9, 0.
        Do While CInt(GetF(f, "dmode")) <> 0
            If CInt(GetF(f, "dmode")) = 14 Then AnswerNext(f, True)
            Click(f, "bmenu")
        Loop
        For i = 1 To 3
            Run(f, "moniplay")
            Run(f, "moniall")
        Next
        Assert.Equal("511500N0011599W", Traced.Last())
        Assert.Equal(51.25F, CSng(GetF(f, "latgps")), 4)
        Assert.Equal(-1.2665F, CSng(GetF(f, "longps")), 4)
        Assert.Equal(37.0F, CSng(GetF(f, "speed")), 2)
        Assert.Equal(90.0F, CSng(GetF(f, "_ownHeading")), 2)
        Assert.Equal(7, GetF(f, "nsats"))
        Assert.Equal(Color.LightGreen, CType(GetF(f, "bbusy"), Control).BackColor)
        Run(f, "savegpsslast")
        Assert.StartsWith("51.25", File.ReadAllLines(Path.Combine(ExeDir, "GPSSLAST.TXT"))(0))
        Run(f, "moniplay")
        Assert.Equal(0, GetF(f, "playon"))
        f.Dispose()
    End Sub

    ' GGA gives position, satellites and altitude; an RMC course of 0.00 is taken as missing.
    <Fact>
    Public Sub SentencesGiveTheFix()
        ResetData()
        Dim f = StartForm()
        Run(f, "takenmea", Rmc1)
        Run(f, "takenmea", Rmc1)
        Run(f, "takenmea", "$GPRMC,120002,A,5115.0000,N,00115.9800,W,20.0,0.00,011211,,*0A")
        Assert.Equal(90.0F, CSng(GetF(f, "_ownHeading")), 0)
        Run(f, "takenmea", "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47")
        Assert.Equal(48.1173F, CSng(GetF(f, "latgps")), 4)
        Assert.Equal(11.51667F, CSng(GetF(f, "longps")), 4)
        Assert.Equal(8, GetF(f, "nsats"))
        Assert.Equal(545, CInt(GetF(f, "altm")))
        f.Dispose()
    End Sub

    ' RWD pauses and FWD resumes; reverse play steps back line by line; after STOP nothing moves.
    <Fact>
    Public Sub RewindResumeAndStop()
        ResetData()
        Dim f = StartForm()
        Click(f, "BUTPLAY")
        For i = 1 To 10
            Run(f, "moniplay")
        Next
        Click(f, "BUTRWD")
        Click(f, "BUTFWD")
        Assert.Equal(1.0F, CSng(GetF(f, "playspeed")))
        Click(f, "BUTRWD")
        Click(f, "BUTRWD")
        Run(f, "moniplay")
        Run(f, "moniplay")
        Assert.Equal(51.24732F, CSng(GetF(f, "latgps")), 5)
        Click(f, "butstop")
        Dim lat = GetF(f, "latgps")
        Run(f, "moniplay")
        Run(f, "moniplay")
        Assert.Equal(lat, GetF(f, "latgps"))
        For Each t In {"||", "x 1 >>", "<< x 1", "stopping play back of NEWTRIP.NME"}
            Assert.Contains(t, Said)
        Next
        f.Dispose()
    End Sub

    ' A pause keeps the chase that a replayed CHASE line turned on.
    <Fact>
    Public Sub PauseKeepsTheChase()
        ResetData()
        File.WriteAllLines(Path.Combine(ExeDir, "CHASE.NME"), {Rmc1, "CHASE" & Rmc2})
        Dim f = StartForm()
        CType(GetF(f, "recftxt"), Control).Text = "CHASE.NME"
        Click(f, "BUTPLAY")
        Run(f, "moniplay")
        Run(f, "moniplay")
        Assert.Equal(1, GetF(f, "chaseon"))
        Click(f, "BUTPAUSE")
        Run(f, "moniplay")
        Assert.Equal(1, GetF(f, "chaseon"))
        f.Dispose()
    End Sub

    ' A replay keeps the fix; live data arriving later ends the replay and closes the trip.
    <Fact>
    Public Sub LiveFixEndsAPausedReplay()
        ResetData()
        Dim f = StartForm()
        Click(f, "BUTPLAY")
        Run(f, "moniplay")
        Run(f, "moniall")
        Assert.Equal(1, GetF(f, "playon"))
        Click(f, "BUTPAUSE")
        SetF(f, "_lastGpsTime", CSng(Run(f, "seconds")) - 61)
        Run(f, "moniall")
        Assert.Equal(Color.Red, CType(GetF(f, "bbusy"), Control).BackColor)
        ' A live RMC on comm1, as monicom1 takes it.
        SetF(f, "_gotGpsData", 1)
        SetF(f, "_lastGpsTime", Run(f, "seconds"))
        Run(f, "moniall")
        Drain(f)
        Assert.Contains("I am receiving GPS data ! :-)", Said)
        Assert.Equal(0, GetF(f, "playon"))
        Assert.Equal(0.0F, CSng(GetF(f, "playspeed")))
        Assert.Null(CType(GetF(f, "srplay"), StreamReader).BaseStream)
        f.Dispose()
    End Sub

    ' COM opens COM+compars at the comrate baud rate and writes GPSS.COM; COM12 is read back.
    <Fact>
    Public Sub ComOpensThePortAndKeepsItsNumber()
        ResetData()
        Dim f = StartForm()
        CType(GetF(f, "compars"), Control).Text = "12"
        CType(GetF(f, "comrate"), Control).Text = "9600,N,8,1"
        Click(f, "comcmd")
        Drain(f)
        Dim port = CType(GetF(f, "comm1"), IO.Ports.SerialPort)
        Assert.Equal("COM12", port.PortName)
        Assert.Equal(9600, port.BaudRate)
        Assert.False(port.IsOpen)
        Assert.Contains("Opening COM12 at 9600,N,8,1 ...", Said)
        Assert.Equal("9600,N,8,1", File.ReadAllLines(Path.Combine(ExeDir, "GPSS.COM"))(0))
        Run(f, "savecfg")
        Run(f, "readcfg")
        Assert.Equal("12", Text(f, "compars"))
        f.Dispose()
    End Sub

    ' REC refuses without a fix, records with one, and STOP ends it.
    <Fact>
    Public Sub RecordNeedsAFix()
        ResetData()
        Dim f = StartForm()
        Click(f, "BUTREC")
        Assert.Contains("we need the GPS to be working", Said)
        Assert.Equal(0, GetF(f, "recon"))
        SetF(f, "_gotGpsData", 1)
        Click(f, "BUTREC")
        Assert.Contains("I am recording GPS data to NEWTRIP.NME", Said)
        Assert.Equal(Color.Red, CType(GetF(f, "recftxt"), Control).BackColor)
        Click(f, "butstop")
        Assert.Contains("I'm not recording GPS data to NEWTRIP.NME", Said)
        Assert.Equal(0, GetF(f, "recon"))
        f.Dispose()
    End Sub

    ' A typed bearing and a "%nnn/" trip line each draw a white line from the car.
    <Fact>
    Public Sub BearingsDrawLines()
        ResetData()
        File.WriteAllLines(Path.Combine(ExeDir, "DF.NME"), {Rmc1, "%090/"})
        Dim f = StartForm()
        For Each k In {Keys.D0, Keys.D9, Keys.D0, Keys.Enter}
            Run(f, "drabedex_KeyDown", f, New KeyEventArgs(k))
        Next
        Assert.Equal(1, GetF(f, "_dfbCount"))
        Dim car() As Object = {GetF(f, "latgps"), GetF(f, "longps"), 0.0F, 0.0F}
        Run(f, "mapll2xdyd", car)
        Dim img = CType(CType(GetF(f, "MapPicture"), PictureBox).Image, Bitmap)
        Assert.Equal(Color.White.ToArgb(), img.GetPixel(CInt(car(2)) + 20, CInt(car(3))).ToArgb())
        CType(GetF(f, "recftxt"), Control).Text = "DF.NME"
        Click(f, "BUTPLAY")
        Run(f, "moniplay")
        Run(f, "moniplay")
        Assert.Contains(" rel090 = 180 abs", Traced)
        Assert.True(CInt(GetF(f, "_dfbCount")) > 1)
        f.Dispose()
    End Sub

    ' Shows what Timer3 would show from the speech queue.
    Private Sub Drain(f As Form)
        Do While CInt(GetF(f, "ninq")) > 0
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Loop
    End Sub

    ' Answers the FILE dialog as a user would: picks the file in its list and presses Open
    ' (Cancel when the list lacks it).
    Private Sub PickNext(f As Form, name As String, listed As List(Of String))
        f.BeginInvoke(New MethodInvoker(
            Sub()
                Dim all As New List(Of Control)
                Dim add As Action(Of Control) = Sub(c)
                                                    all.Add(c)
                                                    For Each k As Control In c.Controls : add(k) : Next
                                                End Sub
                For Each dlg As Form In Application.OpenForms
                    If dlg IsNot f Then add(dlg)
                Next
                Dim lv = all.OfType(Of ListView).FirstOrDefault()
                If lv Is Nothing OrElse lv.Items.Count = 0 Then Threading.Thread.Sleep(100) : PickNext(f, name, listed) : Return
                For Each it As ListViewItem In lv.Items
                    listed.Add(it.Text)
                    it.Selected = (it.Text = name)
                Next
                all.OfType(Of Button).First(Function(b) b.Text = If(listed.Contains(name), "Open", "Cancel")).PerformClick()
            End Sub))
    End Sub
End Class
