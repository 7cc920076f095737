Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Homes, My places (GPSS.GTX) and the geocache import at start.
Public Class HomeTests
    Private Function DataFile(name As String) As String
        Return File.ReadAllText(Path.Combine(ExeDir, name))
    End Function

    <Fact>
    Public Sub HomesAreUsedStoredAndReadBackAfterASave()
        ResetData()
        ' A home position in GPSS.CFG longer than 20 characters is read back whole.
        Dim cfg = File.ReadAllLines(Path.Combine(ExeDir, "GPSS.CFG"))
        cfg(3) = "51.2412345 -1.30012345  Home Location"
        File.WriteAllLines(Path.Combine(ExeDir, "GPSS.CFG"), cfg)
        Dim f = StartForm()
        Assert.Equal("51.2412345 -1.30012345", GetF(f, "ghome"))
        Click(f, "buthome")
        Assert.Equal(11, GetF(f, "dmode"))
        Click(f, "bhome2")
        Assert.Equal("Work", GetF(f, "namdest"))
        Assert.Equal(51.265F, CSng(GetF(f, "latdest")), 4)
        Assert.Contains(Said, Function(s) s.Contains("miles to our left"))
        ' Here into home 3.
        Click(f, "bhomeg")
        Assert.Equal(12, GetF(f, "dmode"))
        Click(f, "bhome3")
        Assert.Contains("position is stored to School", Said)
        Dim here As String = GetF(f, "homegn")(3)
        Assert.StartsWith("51.2469", here)
        ' Home 4 into My places.
        Click(f, "butmyph")
        AnswerNext(f, True)
        Click(f, "bhome4")
        Assert.Contains("L,,51.250000 -1.270000,Shop," & vbLf & "END", DataFile("GPSS.GTX"))
        f.Close()
        f.Dispose()
        Assert.Contains("BHOME3.BMP,HOME3.WAV," & here & ",School", DataFile("ppchomes.txt"))
        f = StartForm()
        Assert.Equal(here, GetF(f, "homegn")(3))
        Assert.Equal("51.2412345 -1.30012345", GetF(f, "ghome"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub MyPlacesSaveAndDeleteTheNamedPlace()
        ResetData()
        Dim f = StartForm()
        ' Category 4 of gpssfind.txt, My places (right half of the second row).
        Run(f, "whatmenu_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, CInt(GetF(f, "dwidth")) - 5, CInt(95 * GetF(f, "_vgaFactor")), 0))
        Assert.Equal("GPSS.GTX", GetF(f, "selfile"))
        Dim name = CType(GetF(f, "gps2myplacesnam"), Control)
        name.Text = "Alpha"
        AnswerNext(f, False)
        Click(f, "butmypg")
        Assert.DoesNotContain("Alpha", DataFile("GPSS.GTX"))
        ' The tap on butmypg holds the mouse; YES must get it while the question waits.
        Dim button = CType(GetF(f, "butmypg"), Control), held As Boolean = True
        button.Capture = True
        f.BeginInvoke(New MethodInvoker(Sub()
                                            held = button.Capture
                                            Click(f, "YesButton")
                                        End Sub))
        Click(f, "butmypg")
        Assert.False(held)
        Assert.Contains("Shall I save this as Alpha ?", Said)
        Assert.Contains(",Alpha," & vbLf & "END", DataFile("GPSS.GTX"))
        AnswerNext(f, False)
        Run(f, "dobutsearch", "alp")
        Assert.Equal("Alpha", GetF(f, "namfind"))
        ' Saving the destination refreshes the menu; the found place stays the one to delete.
        name.Text = "Beta"
        AnswerNext(f, True)
        Click(f, "butmypd")
        Assert.Contains("L,,51.260000 -1.260000,Beta,", DataFile("GPSS.GTX"))
        ' A TMP.GTX that cannot be written stops the delete, and GPSS.GTX keeps every place.
        Dim tmp = Path.Combine(ExeDir, "TMP.GTX")
        File.Delete(tmp)
        Directory.CreateDirectory(tmp)
        AnswerNext(f, True)
        Click(f, "DeleteMyPlacePicture")
        Directory.Delete(tmp)
        Assert.Contains("Error copying GPSS.GTX to TMP.GTX", Said)
        Assert.Contains(",Alpha,", DataFile("GPSS.GTX"))
        AnswerNext(f, True)
        Click(f, "DeleteMyPlacePicture")
        Assert.Contains("are you sure we should delete Alpha ?", Said)
        Dim gtx = DataFile("GPSS.GTX")
        Assert.DoesNotContain("Alpha", gtx)
        Assert.Contains("Castle Ruins", gtx)
        Assert.Contains(",Beta," & vbLf & "END", gtx)
        Assert.Equal(0, GetF(f, "linemyp"))
        Assert.StartsWith("Village Hall", GetF(f, "MenuItem2").Text)
        f.Dispose()
    End Sub

    ' geocache ends in a MsgBox, so the program itself converts the file at its start in a
    ' process of its own, which is ended once geocaching.loc is gone; the caches are then found.
    <Fact>
    Public Sub GeocachingLocIsConvertedAtStart()
        ResetData()
        File.WriteAllText(Path.Combine(ExeDir, "geocaching.loc"),
            "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<loc version=""1.0"" src=""Groundspeak"">" & vbLf &
            "<waypoint><name id=""GC2001""><![CDATA[Oak Tree Cache by Someone]]></name>" & vbLf &
            "<coord lat=""51.252"" lon=""-1.281"" /></waypoint>" & vbLf &
            "<waypoint><name id=""GC2002""><![CDATA[Bridge Cache by Other]]></name>" & vbLf &
            "<coord lat=""51.241"" lon=""-1.292"" /></waypoint>" & vbLf & "</loc>" & vbLf)
        Dim p As New Process()
        p.StartInfo = New ProcessStartInfo("mono", "GpsApp.exe") With {.WorkingDirectory = ExeDir, .UseShellExecute = False}
        p.Start()
        Dim t0 As Date = Now
        Do While File.Exists(Path.Combine(ExeDir, "geocaching.loc")) And (Now - t0).TotalSeconds < 60
            Threading.Thread.Sleep(200)
        Loop
        p.Kill()
        p.WaitForExit()
        Assert.Contains("LGEO,,51.241 -1.292,Bridge Cache,GC2002" & vbLf & "END", DataFile("$LGEO.GTX"))
        Dim f = StartForm()
        For Each c In {"Oak Tree Cache", "Bridge Cache", "Church Cache"}
            AnswerNext(f, False)
            Run(f, "dobutsearch", c)
            Assert.Equal(c, GetF(f, "namfind"))
        Next
        f.Dispose()
    End Sub
End Class
