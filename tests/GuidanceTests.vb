Imports System.IO
Imports Xunit

' Landmarks and roads, speed cameras and route guidance, on the sample trip's path
' (51.247 -1.285 to Sampleton 51.26 -1.26 at heading 50).
Public Class GuidanceTests
    ' Puts the car at lat lon, moving at 50 km/h with this heading, as the GPS fixes do; the
    ' RGI position 4 s ahead is set to the same point. moniall runs monirgi and moniref with
    ' usesoundq 0.
    Private Sub Drive(f As Object, lat As Single, lon As Single, hdg As Single)
        SetF(f, "xmode", 0) : SetF(f, "usesoundq", 0)
        SetF(f, "latgps", lat) : SetF(f, "longps", lon)
        SetF(f, "latgpsp", lat) : SetF(f, "longpsp", lon)
        SetF(f, "_ownHeading", hdg) : SetF(f, "_lastOwnHeading", hdg)
        SetF(f, "speed", 50)
    End Sub

    ' Timer3 shows the queued texts one by one.
    Private Sub Drain(f As Object)
        For i = 1 To 200
            If GetF(f, "ninq") = 0 Then Exit For
            Run(f, "Timer3_Tick", Nothing, EventArgs.Empty)
        Next
    End Sub

    <Fact>
    Public Sub RoadAndLandmarkFoundForPositionAndHeading()
        ResetData()
        File.AppendAllText(Path.Combine(ExeDir, "SU5050.GEO"), "R,51.250000 -1.290000,$2$#B3000 North Rd#" & vbLf)
        Dim f = StartForm()
        SetF(f, "talkgeo", 1) : SetF(f, "onspeak", 1)
        Drive(f, 51.24765F, -1.28375F, 50)
        Run(f, "moniref")
        Assert.Contains("We are on A343 Sampleton Rd", Said)
        Drive(f, 51.25259F, -1.27425F, 50)
        Run(f, "moniref")
        Assert.Contains("church called ""St Mary""", Said)
        ' A road at 2 degrees is the road we drive on at heading 358.
        Drive(f, 51.25F, -1.29F, 358)
        Run(f, "moniref")
        Assert.Contains("We are on B3000 North Rd", Said)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SpeedCameraWarnedWithAndWithoutLimit()
        ResetData()
        Dim f = StartForm()
        Assert.Contains(" 2 speed warnings loaded.", Traced)
        Assert.True(File.Exists(Path.Combine(ExeDir, "WARNINGD.DAT")))
        f.Dispose()
        f = StartForm()
        Assert.Contains("reading warnings from WARNINGD.DAT ...", Said)
        Assert.Equal("Kingsworth Road camera", GetF(f, "namwarn")(2))
        ' The clips queued when the camera picture is taken down again.
        Dim clips As String() = {}
        Dim pic = CType(GetF(f, "RgiButton"), Windows.Forms.Control)
        AddHandler pic.VisibleChanged, Sub() If Not pic.Visible Then clips = CType(GetF(f, "soundsmade"), String()).Skip(1).Take(2).ToArray()
        ' 150 m before the camera "NE-Sampleton Road camera @30", heading 50.
        Drive(f, 51.25588F, -1.2679F, 50)
        Run(f, "monispeed")
        Assert.Contains(Said, Function(s) s.EndsWith("(NE-Sampleton Road camera @30)"))
        Assert.Equal({"SPEEDLIM.WAV", "30.wav"}, clips)
        ' 150 m before "Kingsworth Road camera", heading 32: no limit is said.
        SetF(f, "tlastcam", CSng(Run(f, "seconds")) - 20)
        Drive(f, 51.26885F, -1.25114F, 32)
        Run(f, "monispeed")
        Assert.Contains(Said, Function(s) s.EndsWith("(Kingsworth Road camera)"))
        Assert.Equal("$LR.WAV", clips(0))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub BlankWarningLineEndsTheListWithoutAnEntry()
        ResetData()
        File.WriteAllText(Path.Combine(ExeDir, "WARNING.TXT"), "-1.266250,51.256750,A @30" & vbLf & vbLf & "-1.25,51.27,B" & vbLf)
        Dim f = StartForm()
        Assert.Contains(" 1 speed warnings loaded.", Traced)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub RgiFileOfTheDestinationGuidesTheTrip()
        ResetData()
        Dim f = StartForm()
        ' GPSS.CFG's destination Sampleton: SAMPLETO.RGI and its route SAMPLETO.RGD.
        Assert.Equal("SAMPLETO.RGI", GetF(f, "rgifile"))
        Assert.Equal(2L, GetF(f, "_rgiCount"))
        Assert.Equal(51.2509F, CSng(GetF(f, "latrgi")(1)), 4)
        Assert.Equal(50, GetF(f, "_rgiHeadings")(1))
        Assert.Equal(30, GetF(f, "hthrgi")(1))
        Assert.Equal(60.0F, CSng(GetF(f, "_rgiTriggerDistances")(1)))
        Assert.Equal("RGI$TL", GetF(f, "bmprgi")(2))
        Assert.Equal("straight.wav", GetF(f, "_rgiWavFiles")(1))
        Assert.Equal({0L, 2L, 3L, 4L, 5L, 0L, 5L, 6L, 0L}, CType(GetF(f, "nextnode"), Long()).Take(9).ToArray())
        Assert.Equal(7, GetF(f, "nnodes"))
        ' Coming the other way the sign is not shown; at heading 50 it is, with its text.
        Drive(f, 51.25067F, -1.27794F, 230)
        Run(f, "monirgi")
        Assert.DoesNotContain("Keep straight on for Sampleton", Said)
        Drive(f, 51.25067F, -1.27794F, 50)
        Run(f, "monirgi")
        Assert.Contains("Keep straight on for Sampleton", Said)
        Assert.Contains("Straight on", Traced)
        Assert.Equal(2, GetF(f, "nodeneargps"))
        ' The route line from node 2 on to Sampleton, in light green on the map.
        Assert.True(Pixels(GetF(f, "mapbit"), Drawing.Color.LightGreen) > 0)
        Drive(f, 51.25886F, -1.26219F, 50)
        Run(f, "monirgi")
        Assert.Contains("At Sampleton bear left for Kingsworth", Said)
        Assert.Contains("Bear left", Traced)
        ' A node file that is missing is not opened: there are no nodes, and no error.
        Run(f, "readnodes", 8)
        Assert.Equal(0, GetF(f, "gotnodes"))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TypedRgiReplaysTheSignsOrSaysThereIsNoFile()
        ResetData()
        Dim f = StartForm()
        SetF(f, "searchtxt", "RGI")
        Run(f, "doenter")
        Drain(f)
        Assert.Contains("Keep straight on for Sampleton", Said)
        Assert.Contains("At Sampleton bear left for Kingsworth", Said)
        ' Home 2 "Work" as destination has no RGI file.
        Click(f, "bhome2")
        Assert.Equal("Work", GetF(f, "namdest"))
        Said.Clear()
        SetF(f, "searchtxt", "RGI")
        Run(f, "doenter")
        Drain(f)
        Assert.Contains("Sorry: no RGI file is yet selected.", Said)
        Assert.DoesNotContain("Keep straight on for Sampleton", Said)
        f.Dispose()
    End Sub
End Class
