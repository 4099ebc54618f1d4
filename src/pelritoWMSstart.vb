Imports System.Net
Imports System.IO
Imports norroBex.pelritoUtils

''' <summary>
''' Downloads a grid of WMS tiles around one point, saves them per level, rebuilds the folder index
''' and signals a redraw.
''' </summary>
Module pelritoWMSstart

    Private _sXY As String
    Private _f As Form1
    Private _sCustomWMSFolder As String
    Private _bShowProgress As Boolean = False
    Private _bTryOptimisedTiles As Boolean = True
    Private _bIsMobile As Boolean = False

    ''' <summary>
    ''' The mapping application is told to redraw through a text file in the temp folder, not a
    ''' direct call.
    ''' </summary>
    Private Sub SendCommand(sMsg As String)
        WriteCompleteFile(GetTempFolder() & "\WMSRedraw.TXT", sMsg)
    End Sub

    Private Function OverlayOn(sMappingFolder As String, sWMSName As String, iLevel As Integer) As Boolean

        Dim sOverlayFile As String = GetMyDaldarixFolder() & "\k-Overlay.txt"

        ' Without an overlay file every service is allowed on every level.
        If Not File.Exists(sOverlayFile) Then Return True

        ' "&" binds looser than "+", so level 4 reads key LEVEL5.
        Dim sKey As String = "LEVEL" & iLevel + 1
        Dim sWMSList As String = pelritoUtils.GetSetting(sKey, sOverlayFile, -1)

        ' Case-insensitive substring match, so a name contained in a longer listed name also
        ' passes.
        If sWMSList.ToUpper.Contains(sWMSName.ToUpper) Then Return True

        Return False

    End Function

    Private Sub ShowProgress(iLabel As Integer, sMsg As String)

        ' Only FullWMSRequest creates the window, so single-level runs show nothing.
        If _f Is Nothing Then Exit Sub

        If iLabel = 1 Then _f.lblOverlay.Text = sMsg
        If iLabel = 2 Then _f.lblRequest.Text = sMsg
        pauseForSecs(0.1)

    End Sub

    ''' <summary>
    ''' Requests levels 0, 2, 4, 6 and 8 in order. A label only advances when the previous level
    ''' fetched at least one new tile, but every level is still requested.
    ''' </summary>
    Function FullWMSRequest(ByVal CentreX As Double, ByVal CentreY As Double) As Boolean

        _f = New Form1
        _bShowProgress = True
        _f.Show()
        _f.Left = 0
        ' Bottom-left corner of the primary screen's working area.
        _f.Top = Screen.PrimaryScreen.WorkingArea.Height - _f.Height
        _f.BringToFront()

        ShowProgress(1, "Requesting Level 1")
        pauseForSecs(1)

        If DownloadWMS(0, CentreX, CentreY) > 0 Then ShowProgress(1, "Requesting Level 2")
        If DownloadWMS(2, CentreX, CentreY) > 0 Then ShowProgress(1, "Requesting Level 3")
        If DownloadWMS(4, CentreX, CentreY) > 0 Then ShowProgress(1, "Requesting Level 4")
        If DownloadWMS(6, CentreX, CentreY) > 0 Then ShowProgress(1, "Requesting Level 5")
        If DownloadWMS(8, CentreX, CentreY) > 0 Then ShowProgress(1, "Complete")

        ShowProgress(2, "")
        pauseForSecs(1)
        ' Cleared so later ShowProgress calls do nothing.
        _f.Close()
        _f = Nothing

    End Function

    ''' <summary>
    ''' Rewrites the whole index from every tile in the folder on each call.
    ''' </summary>
    Private Sub RebuildINX(ByVal sNewFolder As String, ByVal dTileExtentInM As Double)
        'build list of tiles
        Dim sTiles() As String = Directory.GetFiles(sNewFolder, "*.*")
        Dim sIndex As New List(Of String)

        'get the M coordinates from the entries,
        '???maybe for the .inx file you need to put the East coordinate first?
        '16376.9432235411,16076.4029086122,9505.5927541859,9205.0524392570,0,0.7071,0.7071,000000

        'we need to write X , X+Extent1 , Y+Extent2 , Y  
        Dim sFile As String
        For Each sFile In sTiles
            Select Case Path.GetExtension(sFile).ToUpper
                Case ".JPG", ".PNG"
                    If GetFileLength(sFile) <= 0 Then Continue For
                    Dim sFieldsOnly As String = Path.GetFileNameWithoutExtension(sFile)
                    ' Names must be two numbers split by a lowercase x; any other text in those
                    ' fields makes Convert.ToDouble throw.
                    Dim vFieldsOnly() As String = sFieldsOnly.Split("x"c)
                    If vFieldsOnly.Length < 2 Then Continue For
                    Dim dX As Double = Convert.ToDouble(vFieldsOnly(0))
                    Dim dY As Double = Convert.ToDouble(vFieldsOnly(1))

                    ' Entry is name, west, north, east, south; e.g. 395000x385000.PNG with extent
                    ' 250 gives "395000x385000.PNG,395000,385250,395250,385000".
                    Dim sNewEntry As String = System.IO.Path.GetFileName(sFile) & "," & dX.ToString & "," & (dY + dTileExtentInM).ToString & "," & (dX + dTileExtentInM).ToString & "," & (dY).ToString

                    sIndex.Add(sNewEntry)
            End Select
        Next

        File.WriteAllLines(sNewFolder & "\Index.INX", sIndex.ToArray)

    End Sub

    Private Sub ValidateJPG(sLocalFile As String)
        'check for push back, text, etc.
        'if any then delete it

        Dim bDelete As Boolean = False

        Dim iLen As Long = GetFileLength(sLocalFile)

        ' Files under 1000 bytes are treated as error responses.
        If iLen < 1000 Then
            bDelete = True
        Else
            Dim br As BinaryReader
            Try
                br = New BinaryReader(File.Open(sLocalFile, FileMode.Open, FileAccess.Read))
                Dim firstByte As Byte = br.ReadByte()

                If Path.GetExtension(sLocalFile).ToUpper = ".JPG" Then
                    ' 255 (0xFF) starts every JPEG file.
                    If firstByte <> 255 Then
                        bDelete = True
                    End If
                Else
                    ' Any extension other than .JPG is checked as PNG, whose signature starts with
                    ' 137 (0x89).
                    If firstByte <> 137 Then
                        bDelete = True
                    End If
                End If

                br.Close()
            Catch ex As Exception
            End Try
        End If

        If bDelete Then pelritoUtils.DeleteFile(sLocalFile)

    End Sub

    Private Function FindCustomURL(sMappingFolder As String, sWMSFolder As String) As String

        'a custom .txt file with the URL is held in the overlays folder
        Dim sWMSFile As String = sMappingFolder & "\" & sWMSFolder & ".TXT"

        If Not File.Exists(sWMSFile) Then Return ""

        ' The whole file text, less leading and trailing spaces and line breaks, becomes the URL,
        ' so the file must hold only the URL.
        Return File.ReadAllText(sWMSFile).Trim

    End Function
    ''' <summary>
    ''' make one WMS level
    ''' </summary>
    Private Function DownloadWMS(ByVal iLevel As Integer, ByVal dCenterX As Double, ByVal dCentreY As Double) As Integer
        Dim iXYExtent As Integer = 0
        Dim iOSExtent As Double = 0
        Dim sSaveFolder As String = ""
        Dim sURL As String = ""
        Dim sWMSName As String = ""

        ' Only even levels have a service; main rounds requested levels down to even.
        If iLevel > 8 Then iLevel = 8
        If iLevel < 0 Then iLevel = 0

        Dim iSize As Integer = 1000 'pixels
        Dim sFileType As String = "jpg"
        Dim bUsePNGProjection As Boolean = False
        Dim bPremiumWMS As Boolean = False
        Dim sSRSCode As String = ""

        'read SRID from the config file
        Dim sSRID As String = GetConfigSetting("SRID")
        Dim sPremiumWMS As String = GetConfigSetting("PREMIUMWMS")
        Dim sWMSServer As String = GetConfigSetting("WMSSERVER")

        ' Only the exact text "True" enables premium.
        If sPremiumWMS = "True" Then bPremiumWMS = True

        If sSRID = "" Then sSRID = "27700"
        ' Keeps the field after the first dash, e.g. prefix-27700 gives 27700.
        If sSRID.Contains("-") Then sSRID = pelritoUtils.getCSVField(1, sSRID, "-").Trim

        ' Module-level flag, so once a custom service is set the optimised path stays off for all
        ' later calls.
        If _sCustomWMSFolder <> "" Then _bTryOptimisedTiles = False

        Dim sWMSFolder As String = GetMyMappingDeskTopFolder()
        If _bIsMobile Then sWMSFolder = GetMyMappingMobileFolder()

        'BNG (British National Grid)
        If sSRID = "27700" Then
            If iLevel = 0 Then
                ' Level 0 needs premium; returning 0 also holds back the next progress label.
                If Not bPremiumWMS Then Return 0

                sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=mmtopo_bd&styles="
                iXYExtent = 8
                ' 8 x 8 tiles of 250 m cover 2 km; at 1000 px that is 0.25 m per pixel.
                iOSExtent = 250
                sWMSName = "MasterMap Topo"

                If _bTryOptimisedTiles Then
                    'OPTIMISED for Tiles
                    sURL = "http://203.0.113.10:8080/geoserver/gwc/service/wms?&service=WMS&request=GetMap&layers=mmtopo_bd&styles=&transparent=false&version=1.1.0&continuousWorld=true&tiled=true"
                    iXYExtent = 4
                    ' 89.6 m over 256 px is 0.35 m per pixel, matching the tile cache grid.
                    iOSExtent = 89.6
                    iSize = 256
                    sFileType = "png"
                    bUsePNGProjection = True
                End If

            ElseIf iLevel = 2 Then
                sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=os_vml:vml_bd&styles="
                iXYExtent = 4
                iOSExtent = 750
                sWMSName = "OpenMapLocal"

                If _bTryOptimisedTiles Then
                    'OPTIMISED for Tiles
                    sURL = "http://203.0.113.10:8080/geoserver/gwc/service/wms?&service=WMS&request=GetMap&layers=os_vml%3Avml_bd&styles=&format=image%2Fpng&transparent=false&version=1.1.0&continuousWorld=true&tiled=true"
                    iXYExtent = 4
                    ' 358.4 m over 256 px is 1.4 m per pixel.
                    iOSExtent = 358.4
                    iSize = 256
                    sFileType = "png"
                    bUsePNGProjection = True
                End If

            ElseIf iLevel = 4 Then
                sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles="
                iXYExtent = 4
                iOSExtent = 3750
                sWMSName = "OpenData VectorMap"
            ElseIf iLevel = 6 Then
                sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles="
                iXYExtent = 4
                iOSExtent = 31250
                sWMSName = "OpenData StrategiPlus"
            ElseIf iLevel = 8 Then
                sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=opendata&styles="
                iXYExtent = 4
                iOSExtent = 150000
                sWMSName = "OpenData Strategi"
            End If

            sSRSCode = "&srs=EPSG:27700"

            'IRISH GRID
        ElseIf sSRID = "29903" Or sSRID = "2157" Then   'irish/ITM
            sURL = "http://203.0.113.10:8080/geoserver/ows/wms?&version=1.1.0&request=GetMap&layers=osm_ie&styles="
            sWMSName = "Open StreetMap"

            If iLevel = 0 Then
                iXYExtent = 8
                iOSExtent = 250
            ElseIf iLevel = 2 Then
                iXYExtent = 4
                iOSExtent = 1000
            ElseIf iLevel = 4 Then
                iXYExtent = 4
                iOSExtent = 4000
            ElseIf iLevel = 6 Then
                iXYExtent = 4
                iOSExtent = 25000
            ElseIf iLevel = 8 Then
                iXYExtent = 4
                iOSExtent = 150000
            End If

            sSRSCode = "&srs=EPSG:" & sSRID
        End If

        ' A configured server replaces the built-in address of the standard services.
        If sWMSServer <> "" Then sURL = sURL.Replace("http://203.0.113.10:8080", sWMSServer)

        Dim sProjection As String = "jpeg"

        If sFileType = "png" Then sProjection = "png"

        If _sCustomWMSFolder <> "" Then
            sURL = FindCustomURL(sWMSFolder, _sCustomWMSFolder)
            If sURL = "" Then Return 0    'either the .txt file is not there, or there is a problem with the URL in it
            sWMSName = _sCustomWMSFolder

            ' Any "png" in a custom URL switches the saved type.
            If sURL.Contains("png") Then
                sFileType = "png"
                sProjection = "png"
            End If
        End If

        ' Not case-sensitive, as WMS parameter names are not: a &FORMAT or &format already in the
        ' URL stops the default being added; the same holds for &SRS.
        If Not sURL.ToUpper.Contains("&FORMAT") Then
            sURL = sURL & "&format=image%2F" & sProjection
        End If

        If Not sURL.ToUpper.Contains("&SRS") Then
            sURL = sURL & sSRSCode
        End If

        ' Must stay last, because each tile appends its coordinates straight after it.
        sURL = sURL & "&bbox="

        'check if this WMS file is allowed in the mapping on the current level
        If Not OverlayOn(sWMSFolder, sWMSName, iLevel) Then Return 0

        ' Any other SRID sets no tile extent, so there is nothing to fetch.
        If iOSExtent = 0 Then Return 0

        'everything OK to start the download
        '"WMS2-StrategiPlus"
        sSaveFolder = sWMSFolder & "\WMS" & ((iLevel + 2) / 2).ToString & "-" & sWMSName & "\WMS" & iLevel.ToString

        ' Standard folders are WMS<level/2+1>-<name>\WMS<level>, e.g. level 4 gives WMS3-OpenData
        ' VectorMap\WMS4; custom services drop the numbered prefix.
        If _sCustomWMSFolder <> "" Then sSaveFolder = sWMSFolder & "\" & sWMSName & "\WMS" & iLevel.ToString

        'Make an instance for the client
        Dim wc As New WebClient
        Dim dNewX As Double = dCenterX - (iXYExtent * iOSExtent / 2)
        Dim dNewY As Double = dCentreY - (iXYExtent * iOSExtent / 2)

        ' Snaps the south-west corner to whole tiles: centre 395000, 4 x 3750 m gives 387500,
        ' 103.33 tiles, rounded to 386250.
        Dim dTileX As Double = Convert.ToInt32(dNewX / iOSExtent) * iOSExtent
        Dim dTileY As Double = Convert.ToInt32(dNewY / iOSExtent) * iOSExtent

        ' Cached tiles only match on the server's grid, so the centre is floored onto that grid
        ' and then stepped back two tiles for a 4 x 4 block.
        If bUsePNGProjection Then
            Dim dXDiff As Double = dCenterX - -84702.619
            Dim dYDiff As Double = dCentreY - -9272.577
            Dim dXMult As Double = Math.Floor(dXDiff / iOSExtent)
            Dim dYMult As Double = Math.Floor(dYDiff / iOSExtent)

            dNewX = (dXMult * iOSExtent) + -84702.619
            dNewY = (dYMult * iOSExtent) + -9272.577

            dTileX = dNewX - (Math.Floor(iXYExtent / 2) * iOSExtent)
            dTileY = dNewY - (Math.Floor(iXYExtent / 2) * iOSExtent)
        End If

        Directory.CreateDirectory(sSaveFolder)

        Dim iTilesTried As Integer = 0
        Dim iNewTiles As Integer = 0
        Dim dRowStartX As Double = dTileX
        Dim lNow As Long = DateTime.Now.Ticks
        Dim lPrev As Long = DateTime.Now.Ticks
        Dim m_stopWatch As New Stopwatch
        Dim iCount As Integer

        m_stopWatch.Start()

        ' Requests go direct, without any system proxy.
        wc.Proxy = Nothing

        For Y As Integer = 0 To iXYExtent - 1
            dTileX = dRowStartX

            For X As Integer = 0 To iXYExtent - 1
                ' Named <east>x<north>, the form RebuildINX parses.
                Dim sCheck As String = sSaveFolder & "/" & dTileX.ToString & "x" & dTileY.ToString & "." & sFileType.ToUpper
                Dim sRequest As String = sURL & dTileX.ToString & "," & dTileY.ToString & "," & (dTileX + iOSExtent).ToString & "," & (dTileY + iOSExtent).ToString & "&width=" & iSize.ToString & "&height=" & iSize.ToString

                logtofile("WMS:" & sRequest)

                Try
                    ' Existing tiles are never requested again, so a rerun only fills gaps,
                    ' including tiles deleted by validation.
                    If Not File.Exists(sCheck) Then

                        Debug.WriteLine(m_stopWatch.ElapsedMilliseconds.ToString("0") & " req start:" & iCount)

                        m_stopWatch.Reset()
                        m_stopWatch.Start()

                        If _bShowProgress Then ShowProgress(2, "Req:" & System.IO.Path.GetFileNameWithoutExtension(sCheck))
                        wc.DownloadFile(sRequest, sCheck)
                        Debug.WriteLine(m_stopWatch.ElapsedMilliseconds.ToString("0") & " DownOK")

                        m_stopWatch.Reset()
                        m_stopWatch.Start()

                        'check it's not a pushback image
                        ValidateJPG(sCheck)

                        Debug.WriteLine(m_stopWatch.ElapsedMilliseconds.ToString("0") & " Validated")

                        m_stopWatch.Reset()
                        m_stopWatch.Start()

                        'update the index file
                        RebuildINX(sSaveFolder, iOSExtent)

                        ' Rebuilt and redrawn after each new tile so the map fills in
                        ' progressively; each rebuild rescans the whole folder.
                        SendCommand("REDRAW")

                        Debug.WriteLine(m_stopWatch.ElapsedMilliseconds.ToString("0") & " Indexed")
                        m_stopWatch.Reset()
                        m_stopWatch.Start()

                        ' Counts new downloads, including any that validation then deleted.
                        iNewTiles = iNewTiles + 1
                    End If

                    iTilesTried = iTilesTried + 1
                Catch ex As System.Exception
                    ' Any file left by a failed request gets the same check, so a short or
                    ' non-image file is removed and requested on the next run.
                    ValidateJPG(sCheck)
                    iTilesTried = iTilesTried + 1
                    Console.WriteLine(ex.Message)
                End Try

                dTileX = dTileX + iOSExtent
                iCount = iCount + 1
            Next

            dTileY = dTileY + iOSExtent

        Next

        'show last batch of files AFTER all the tiles have been requested
        If iNewTiles > 0 Then
            RebuildINX(sSaveFolder, iOSExtent)
        End If

        ' 0 when nothing was configured, the overlay list excludes it, or every tile already
        ' existed.
        Return iNewTiles

    End Function

    <STAThreadAttribute()> _
    Public Sub main()

        _sXY = Command()

        ' With no arguments a fixed point is used, with level 1 (rounded to 0) and a custom
        ' service named CustomWMS.
        If _sXY = "" Then _sXY = "395000,385000,1,CustomWMS"

        Dim sCurrentFolder As String = pelritoUtils.getAppPath.ToLower

        ' An install path containing "mobile" or "graf" selects the mobile mapping folder.
        If sCurrentFolder.Contains("mobile") Or sCurrentFolder.Contains("graf") Then _bIsMobile = True

        Dim dCentreX As Double = pelritoUtils.getCSVFieldN(0, _sXY, ",")
        Dim dCentreY As Double = pelritoUtils.getCSVFieldN(1, _sXY, ",")
        Dim sLevel As String = pelritoUtils.getCSVField(2, _sXY, ",")
        _sCustomWMSFolder = pelritoUtils.getCSVField(3, _sXY, ",")
        Dim iHLevel As Integer

        If sLevel = "" Then
            FullWMSRequest(dCentreX, dCentreY)
        Else
            iHLevel = pelritoUtils.ToInt(sLevel)
            ' Rounds down to an even level, e.g. 5 gives 4 and 1 gives 0.
            iHLevel = Math.Floor(iHLevel / 2)
            iHLevel = iHLevel * 2
            DownloadWMS(iHLevel, dCentreX, dCentreY)
        End If

    End Sub

End Module
