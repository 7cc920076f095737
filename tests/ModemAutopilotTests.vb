Imports System.IO
Imports System.Reflection
Imports System.Drawing
Imports Xunit

' Modem dialling and chase, and the sailing autopilot. The modem (comm2) and the servos (comm1)
' stay closed here.
Public Class ModemAutopilotTests
    ' An RMC fix as the GPS would send it (no checksum: accepted unchecked). The first fix after
    ' start jumps from 0,0 and is taken only when it comes again.
    Private Sub Fix(f As Object, time As String, lat As String, lon As String)
        For i = 1 To 2
            Run(f, "takenmea", "$GPRMC," & time & ",A," & lat & ",N," & lon & ",W,10.0,45.0,011211,,")
        Next
    End Sub

    ' Lets the next moniautop pass run its 10 s, 15 s and course-cycle steps at once.
    Private Sub Due(f As Object)
        Dim past As Single = CSng(Run(f, "seconds")) - 200
        For Each n In {"_lastCheckTime", "_lastWaypointCheckTime", "tautop"}
            SetF(f, n, past)
        Next
    End Sub

    Private Sub Ap(f As Object, wind As String)
        CType(GetF(f, "apwindt"), Windows.Forms.Control).Text = wind
        Click(f, "AutopilotButton")
    End Sub

    <Fact>
    Public Sub DialScreenCallsAndHangsUpOnTheModemPort()
        ResetData()
        Dim f = StartForm()
        AnswerNext(f, True)
        Click(f, "bmenu")
        Click(f, "bmenu")
        Assert.Equal(3, GetF(f, "dmode"))
        Assert.True(CType(GetF(f, "dialbut"), Windows.Forms.Control).Visible)
        Assert.Equal("Base", Text(f, "dialbut"))
        Assert.Equal("Boat", Text(f, "dialbut2"))
        Click(f, "dialbut2")
        Assert.Contains("calling Boat ...", Said)
        Assert.Equal("ATDT01632960002", Text(f, "sendtxt"))
        Assert.Equal(Color.Red, CType(GetF(f, "dialstat"), Windows.Forms.Control).BackColor)
        Assert.Equal(1, GetF(f, "chaseon"))
        Click(f, "hangupbut")
        Assert.Contains("ending call with Boat ...", Said)
        Assert.Equal(Color.Gray, CType(GetF(f, "dialstat"), Windows.Forms.Control).BackColor)
        ' MOD opens the second port: here it stays closed.
        CType(GetF(f, "compars2"), Windows.Forms.Control).Text = "2"
        Click(f, "comcmd2")
        Assert.Contains("Opening COM2 at 4800,N,8,1 ...", Traced)
        Assert.False(CType(GetF(f, "comm2"), Ports.SerialPort).IsOpen)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ChaseLineInAReplayBecomesTheDestination()
        ResetData()
        Dim f = StartForm()
        CType(GetF(f, "recftxt"), Windows.Forms.Control).Text = "CHASE.NME"
        Run(f, "dobutplay")
        ' Line 11 is the first CHASE line: the other unit at 5115.6109 N 00115.5863 W.
        For i = 1 To 11
            Run(f, "moniplay")
        Next
        Assert.Equal(1, GetF(f, "chaseon"))
        Assert.Equal(1, GetF(f, "destion"))
        Assert.Equal(51.26018F, CSng(GetF(f, "latdest")), 4)
        Assert.Equal(-1.259772F, CSng(GetF(f, "londest")), 4)
        Assert.Equal(10 * 1.85, CSng(GetF(f, "speedtgt")), 0)
        Assert.True(CType(GetF(f, "desti"), Windows.Forms.Control).Visible)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AutopilotSpeedAndBearingFromTwoFixes()
        ResetData()
        Dim f = StartForm()
        SetF(f, "_gotGpsData", 1)
        Fix(f, "120000", "5114.8200", "00117.1000")
        Ap(f, "090")
        Due(f)
        Run(f, "moniautop")
        ' 615 m on 045 in 120 s: 9.9 knots.
        Fix(f, "120200", "5115.0555", "00116.7237")
        Due(f)
        Run(f, "moniautop")
        Assert.Contains("AUTOPILOT:  615m direction 045", Said)
        Assert.Contains("Speed is 9.9 knots ( 120 secs)", Said)
        Assert.Contains("Wind direction is 090", Said)
        ' The state is saved, and the GPSS.CFG heading threshold is kept.
        Assert.Equal("43320", File.ReadAllLines(Path.Combine(ExeDir, "AUTOPDAT.TXT"))(10))
        Assert.Equal(5.0F, CSng(GetF(f, "_speedThreshold")))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AutopilotSwitchesToTheNextWaypoint()
        ResetData()
        Dim f = StartForm()
        SetF(f, "_gotGpsData", 1)
        Fix(f, "120000", "5115.6000", "00115.6000")
        Ap(f, "090")
        Due(f)
        Run(f, "moniautop")
        Assert.Contains("changing destination to Kingsworth", Said)
        Assert.Equal(51.28F, CSng(GetF(f, "latdest")), 4)
        Assert.Equal(-1.24F, CSng(GetF(f, "londest")), 4)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ApButtonTextCases()
        ResetData()
        Dim f = StartForm()
        SetF(f, "_gotGpsData", 1)
        Fix(f, "120000", "5114.8200", "00117.1000")
        Ap(f, "090")
        Assert.Contains("Autopilot is ON", Said)
        Ap(f, "0.3")
        Assert.Equal(0.3F, CSng(GetF(f, "kwind")), 3)
        Assert.Equal(1, GetF(f, "autopon"))
        ' A servo test writes to comm1, which is closed here: the error surfaces.
        Dim ex = Assert.Throws(Of TargetInvocationException)(Sub() Ap(f, "-64"))
        Assert.IsType(Of InvalidOperationException)(ex.InnerException)
        ' A course cycle with kwind writes a whole wind bearing back, so AP still switches off.
        CType(GetF(f, "apwindt"), Windows.Forms.Control).Text = "090"
        Fix(f, "120200", "5115.0555", "00116.7237")
        Due(f)
        Run(f, "moniautop")
        Assert.DoesNotContain(".", Text(f, "apwindt"))
        Assert.True(File.Exists(Path.Combine(ExeDir, "AUTOPDAT.TXT")))
        Click(f, "AutopilotButton")
        Assert.Contains("Autopilot is OFF", Said)
        Assert.False(File.Exists(Path.Combine(ExeDir, "AUTOPDAT.TXT")))
        ' An empty text is wind 0; the autopilot still reports.
        Ap(f, "")
        Said.Clear()
        Due(f)
        Run(f, "moniautop")
        Assert.Contains("Sampleton 1645 metres", Said)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub AutopilotSaysTheTrimmedPosition()
        ResetData()
        Dim f = StartForm()
        SetF(f, "onspeak", 1)
        SetF(f, "nsounds", 0)
        Run(f, "saylatlon", 51.2471F, -1.28512F)
        Dim clips = CType(GetF(f, "soundsmade"), String()).Skip(1).Take(CInt(GetF(f, "nsounds"))).ToList()
        Dim lon = clips.Skip(clips.IndexOf("longitud.wav")).ToList()
        Assert.Equal({"longitud.wav", "1.wav", "point.wav", "2.wav", "8.wav", "5.wav", "1.wav", "degrees.wav", "west.wav"}, lon.ToArray())
        f.Dispose()
    End Sub
End Class
