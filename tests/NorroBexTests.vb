''' <summary>
''' Tests of norroBex.exe, each run as the mapping application runs it, against the stand-in WMS
''' server.
''' </summary>
Public Class NorroBexTests
    Implements IClassFixture(Of WmsStandIn)

    ''' <summary>
    ''' Folder under Daldarix that receives the level 4 tiles of the OpenData VectorMap service,
    ''' shared by several tests; its forward slashes are joined as they stand by Path.Combine.
    ''' </summary>
    Private Const VectorMap As String = "MappingDesktop/WMS3-OpenData VectorMap/WMS4"
    ''' <summary>
    ''' One server process and one request log serve every test in the class, through the class
    ''' fixture.
    ''' </summary>
    Private ReadOnly _srv As WmsStandIn

    Public Sub New(srv As WmsStandIn)
        _srv = srv
    End Sub

    ''' <summary>
    ''' Counts the logged lines before the action and returns only those added after it; this holds
    ''' because xUnit runs the tests of one class one at a time and the list only grows.
    ''' </summary>
    Private Function RequestsDuring(a As Action) As String()
        Dim iBefore As Integer = _srv.Requests.Length
        a()
        Return _srv.Requests.Skip(iBefore).ToArray
    End Function

    <Fact>
    Public Sub OneLevelIsRoundedDownFetchedIndexedAndRedrawn()
        Dim h As Home = _srv.NewHome
        ' The argument is east,north,level.
        Dim sReq() As String = RequestsDuring(Sub() h.Run("395000,385000,5"))

        ' Level 5 runs as 4; the south-west corner snaps to 386250 x 378750 on 3750 m tiles.
        Dim sExpected As New List(Of String)
        ' Traced: 386250 to 397500 by 3750 gives 4 eastings, and 378750 to 390000 gives 4
        ' northings, so 16 expected tile names on a 4 x 4 grid.
        For iEast As Integer = 386250 To 397500 Step 3750
            For iNorth As Integer = 378750 To 390000 Step 3750
                sExpected.Add(iEast & "x" & iNorth & ".JPG")
            Next
        Next
        ' Both sides are sorted with the same OrderBy, so the comparison does not depend on the
        ' order the files were written.
        Assert.Equal(sExpected.OrderBy(Function(s) s), h.Tiles(VectorMap))
        Dim sIndex() As String = File.ReadAllLines(Path.Combine(h.Daldarix, VectorMap, "Index.INX"))
        Assert.Equal(16, sIndex.Length)
        ' The fields are name, west, north, east, south: north is 378750 + 3750 = 382500, and east
        ' is 386250 + 3750 = 390000.
        Assert.Contains("386250x378750.JPG,386250,382500,390000,378750", sIndex)
        ' WMSRedraw.TXT lands in tmp because Run points TMPDIR there, and GetTempFolder builds on
        ' Path.GetTempPath.
        Assert.Equal("REDRAW", File.ReadAllText(Path.Combine(h.Dir, "tmp", "WMSRedraw.TXT")))
        ' Each fetched tile is expected to add one log line naming this server's URL.
        Assert.Equal(16, File.ReadAllLines(Path.Combine(h.Daldarix, "k-Log.txt")).Count(Function(s) s.Contains("WMS:" & _srv.Url)))
        ' Matches against the query string the server prints for each request.
        Assert.Equal(16, sReq.Count(Function(s) s.Contains("layers=opendata") And s.Contains("srs=EPSG:27700") And s.Contains("width=1000")))
    End Sub

    <Fact>
    Public Sub AllLevelsRunWithTheProgressWindow()
        Dim h As Home = _srv.NewHome
        ' With no level given, every level runs.
        Dim sReq() As String = RequestsDuring(Sub() h.Run("395000,385000"))

        ' Tiles returns nothing for a missing folder, so this passes whether level 0's folder is
        ' absent or empty.
        Assert.Empty(h.Tiles("MappingDesktop/WMS1-MasterMap Topo/WMS0"))
        ' Level 2 is tiled: 256 px PNG, its corner on the cache grid from -84702.619 / -9272.577,
        ' stepped by the whole 358.4 m extent.
        Dim sLevel2() As String = h.Tiles("MappingDesktop/WMS2-OpenMapLocal/WMS2")
        Assert.Equal(16, sLevel2.Count(Function(s) s.EndsWith(".PNG")))
        ' Worked: 395194.981 - (-84702.619) = 479897.6 = 1339 x 358.4, and 385325.823 + 9272.577 =
        ' 394598.4 = 1101 x 358.4; adding 358.4 gives 395553.381 east and 385684.223 north.
        Assert.Contains("395194.981x385325.823.PNG,395194.981,385684.223,395553.381,385325.823", File.ReadAllLines(Path.Combine(h.Daldarix, "MappingDesktop/WMS2-OpenMapLocal/WMS2/Index.INX")))
        ' The colon of the layer name appears encoded as %3A in the printed query.
        Assert.Equal(16, sReq.Count(Function(s) s.Contains("layers=os_vml%3Avml_bd") And s.Contains("width=256")))
        Assert.Equal(16, h.Tiles(VectorMap).Length)
        Assert.Equal(16, h.Tiles("MappingDesktop/WMS4-OpenData StrategiPlus/WMS6").Length)
        Assert.Equal(16, h.Tiles("MappingDesktop/WMS5-OpenData Strategi/WMS8").Length)
    End Sub

    <Fact>
    Public Sub CustomServiceTakesItsUrlFromItsTxtFile()
        Dim h As Home = _srv.NewHome
        ' Saved with a line break at the end, as editors do.
        h.Write("MappingDesktop/Name.TXT", _srv.Url & "/wms?request=GetMap&layers=custom&format=image/png" & vbCrLf)
        ' Other has no .TXT file, so its run must not fetch anything; the total of 16 below shows
        ' it sent no request.
        Dim sReq() As String = RequestsDuring(Sub()
                                                  h.Run("395000,385000,2,Name")
                                                  h.Run("395000,385000,2,Other")
                                              End Sub)

        Assert.Equal(16, h.Tiles("MappingDesktop/Name/WMS2").Count(Function(s) s.EndsWith(".PNG")))
        Assert.Equal(16, sReq.Count(Function(s) s.Contains("layers=custom") And s.Contains("width=1000")))
        Assert.Equal(16, sReq.Length)
        ' Checks that the trailing CR LF of Name.TXT is not sent inside the URL.
        Assert.DoesNotContain(sReq, Function(s) s.Contains("%0D%0A"))
        Assert.False(Directory.Exists(Path.Combine(h.Daldarix, "MappingDesktop/Other")))
    End Sub

    <Fact>
    Public Sub IrishGridUsesOpenStreetMap()
        Dim h As Home = _srv.NewHome("SRID=EPSG-29903")
        Dim sReq() As String = RequestsDuring(Sub() h.Run("300000,200000,0"))

        ' Traced: 64 tiles of 250 m make an 8 x 8 grid, 2000 m wide, whose corner is 1000 m
        ' south-west of 300000,200000.
        Assert.Equal(64, h.Tiles("MappingDesktop/WMS1-Open StreetMap/WMS0").Length)
        Assert.Contains("299000x199000.JPG,299000,199250,299250,199000", File.ReadAllLines(Path.Combine(h.Daldarix, "MappingDesktop/WMS1-Open StreetMap/WMS0/Index.INX")))
        Assert.Equal(64, sReq.Count(Function(s) s.Contains("layers=osm_ie") And s.Contains("srs=EPSG:29903")))
    End Sub

    <Fact>
    Public Sub OverlayFileSaysWhichServicesALevelMayFetch()
        Dim h As Home = _srv.NewHome
        ' Level 4 reads LEVEL5.
        h.Write("k-Overlay.txt", "LEVEL4=OpenData VectorMap" & vbLf & "LEVEL5=OpenMapLocal")
        ' LEVEL5 lists only OpenMapLocal here, so the VectorMap folder stays empty.
        h.Run("395000,385000,4")
        Assert.Empty(h.Tiles(VectorMap))

        ' A lower-case key still matches, as GetSetting compares keys case-insensitively, and the
        ' value is a comma list.
        h.Write("k-Overlay.txt", "level5=OpenMapLocal,OpenData VectorMap")
        h.Run("395000,385000,4")
        Assert.Equal(16, h.Tiles(VectorMap).Length)
    End Sub

    <Fact>
    Public Sub PremiumLevelFetchesNothingWithoutPurchase()
        Dim h As Home = _srv.NewHome
        h.Write("MappingDesktop/CustomWMS.TXT", _srv.Url & "/wms?request=GetMap&layers=custom")
        ' No argument means 395000,385000,1,CustomWMS, and level 1 runs as premium level 0.
        Dim sReq() As String = RequestsDuring(Sub()
                                                  h.Run("395000,385000,0")
                                                  h.Run("")
                                              End Sub)

        Assert.Empty(sReq)
        Assert.False(File.Exists(Path.Combine(h.Daldarix, "k-Log.txt")))
        ' GetFiles lists files only, so empty folders created by the runs do not fail this check.
        Assert.Equal({"CustomWMS.TXT", "k-Config.txt"}, Directory.GetFiles(h.Daldarix, "*", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub RerunFetchesOnlyMissingTilesAndBadAnswersAreDeleted()
        Dim h As Home = _srv.NewHome
        h.Run("395000,385000,4")
        ' Removes one tile so that the rerun should fetch just that one.
        File.Delete(Path.Combine(h.Daldarix, VectorMap, "390000x382500.JPG"))
        Dim sReq() As String = RequestsDuring(Sub() h.Run("395000,385000,4"))
        Assert.Single(sReq)
        ' The bbox is west,south,east,north of tile 390000x382500 on 3750 m tiles.
        Assert.Contains("bbox=390000,382500,393750,386250", sReq(0))
        Assert.Equal(16, h.Tiles(VectorMap).Length)

        ' An XML exception report (under 1000 bytes), and a JPEG answer saved as PNG.
        h.Write("MappingDesktop/Report.TXT", _srv.Url & "/wms?request=GetMap&format=image/png")
        ' The server picks JPEG from the FORMAT value, whatever the case of its name; the layers
        ' value plays no part in that choice.
        h.Write("MappingDesktop/Jpeg.TXT", _srv.Url & "/wms?request=GetMap&layers=png&FORMAT=image/jpeg")
        h.Run("395000,385000,4,Report")
        h.Run("395000,385000,4,Jpeg")
        Assert.Empty(h.Tiles("MappingDesktop/Report/WMS4"))
        Assert.Empty(h.Tiles("MappingDesktop/Jpeg/WMS4"))
    End Sub

    <Fact>
    Public Sub MobileInstallSavesUnderMappingMobile()
        Dim h As Home = _srv.NewHome
        Dim sMobile As String = Path.Combine(h.Dir, "MyMobile")
        Directory.CreateDirectory(sMobile)
        File.Copy("norroBex.exe", Path.Combine(sMobile, "norroBex.exe"))
        ' Runs a copy from a folder named MyMobile, and expects its tiles under MappingMobile.
        h.Run("395000,385000,4", Path.Combine(sMobile, "norroBex.exe"))

        Assert.Equal(16, h.Tiles("MappingMobile/WMS3-OpenData VectorMap/WMS4").Length)
        Assert.Empty(h.Tiles(VectorMap))
    End Sub

End Class
