Imports System.IO
Imports Xunit

' Start-up from the data folder, and the screens that bmenu steps through.
Public Class StartTests
    <Fact>
    Public Sub StartReadsTheDataFolderBesideTheExe()
        ResetData()
        Dim f = StartForm()
        Assert.Equal(ExeDir & Path.DirectorySeparatorChar, GetF(f, "_dataPath"))
        Assert.Equal("GPSSppc v14 21Nov11", f.Text)
        Assert.Equal("UNREGISTERED", Text(f, "regtext"))
        Assert.Equal(1, GetF(f, "unreg"))
        ' GPSS.CFG: destination, its name and the home position.
        Assert.Equal("Sampleton", GetF(f, "namdest"))
        Assert.Equal(51.26F, CSng(GetF(f, "latdest")), 3)
        Assert.Equal(-1.26F, CSng(GetF(f, "londest")), 3)
        Assert.Equal("51.240000 -1.300000", GetF(f, "ghome"))
        ' The built-in world map and the three .DES maps; SUMAP.DES is chosen for "SU 50000 50000".
        Assert.Equal(4, GetF(f, "_mapCount"))
        Assert.Equal("Example area", GetF(f, "mapname")(GetF(f, "mapn")))
        Assert.Equal(14, GetF(f, "dmode"))
        Assert.Contains("Example House - home of the navigation software", Said)
        Assert.NotNull(CType(GetF(f, "MapPicture"), Windows.Forms.PictureBox).Image)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub MenuButtonStepsThroughTheScreens()
        ResetData()
        Dim f = StartForm()
        AnswerNext(f, True)
        Dim seen As New List(Of Integer)
        For i = 1 To 7
            Click(f, "bmenu")
            seen.Add(GetF(f, "dmode"))
        Next
        Assert.Equal({1, 3, 5, 7, 9, 0, 14}, seen.ToArray())
        Assert.True(CType(GetF(f, "ZoomOutButton"), Windows.Forms.Control).Visible)
        f.Dispose()
    End Sub

    ' The files read at start, and GPSSLAST.TXT read again on the first fix, are closed again:
    ' each can then be opened with no sharing.
    <Fact>
    Public Sub FilesReadAtStartAreClosedAgain()
        ResetData()
        Dim files As New Dictionary(Of String, String()) From {
            {"SKIP22.TXT", {"1"}}, {"TAVSPEED.TXT", {"50"}}, {"PPCEXPT.TXT", {"30"}}, {"GPSSLOG.CFG", {"$GPRMC"}},
            {"GPSSLAST.TXT", {"51.247000 -1.285000", "12:00:00 01/12/11", "1", "100"}}, {"REFMORE.TXT", {""}},
            {"TALKUSER.TXT", {"TALKUSER.TXT waw, vel, tod, eta, alt, geo, speak", "1", "1", "1", "1", "1", "1"}}}
        For Each kv In files
            File.WriteAllLines(Path.Combine(ExeDir, kv.Key), kv.Value)
        Next
        Dim f = StartForm()
        SetF(f, "_gotGpsData", 1)
        SetF(f, "_lastGpsTime", Run(f, "seconds"))
        Run(f, "moniall")
        Assert.Equal(1, GetF(f, "_gotGpsDataLast"))
        For Each name In files.Keys.Concat({"ppchomes.txt", CStr(GetF(f, "selfile"))})
            Using s As New FileStream(Path.Combine(ExeDir, name), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
        Next
        f.Dispose()
    End Sub
End Class
