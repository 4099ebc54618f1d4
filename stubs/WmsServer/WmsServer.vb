''' <summary>
''' Stand-in for the GeoServer WMS the program fetches from (not the real server): answers a GetMap
''' with an image of the asked size drawn from the request, anything else with a WMS
''' ServiceExceptionReport. Listens on 127.0.0.1 only; port from the first argument, 8080 by default.
''' </summary>
Module WmsServer

    Private ReadOnly _font As New Font(FontFamily.GenericSansSerif, 10)

    Sub Main(args As String())
        Dim sPort As String = If(args.Length > 0, args(0), "8080")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & sPort & "/")
        listener.Start()
        Console.WriteLine("WMS stand-in listening on http://127.0.0.1:" & sPort & "/")

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.Url.Query)
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        ' Parameter names are not case-sensitive in WMS, nor in this query collection.
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim sLayers As String = q("layers")
        Dim sBBox As String = q("bbox")
        Dim iWidth, iHeight As Integer

        If q("request") <> "GetMap" Then
            SendException(ctx, "Only GetMap is served")
        ElseIf sLayers = "" Or sBBox = "" Or Not Integer.TryParse(q("width"), iWidth) Or Not Integer.TryParse(q("height"), iHeight) Then
            SendException(ctx, "GetMap needs LAYERS, BBOX, WIDTH and HEIGHT")
        Else
            Dim bPNG As Boolean = ("" & q("format")).ToLower.Contains("png")
            Using bmp As New Bitmap(iWidth, iHeight), g As Graphics = Graphics.FromImage(bmp)
                Dim iHash As Integer = sLayers.GetHashCode
                g.Clear(Color.FromArgb(255, iHash And 255, (iHash >> 8) And 255, (iHash >> 16) And 255))
                ' A line every 16 px keeps even a small PNG well over 1000 bytes.
                For i As Integer = 0 To iWidth + iHeight Step 16
                    g.DrawLine(Pens.Black, i, 0, 0, i)
                Next
                g.DrawString(sLayers & vbCrLf & sBBox, _font, Brushes.White, 4, 4)
                ctx.Response.ContentType = If(bPNG, "image/png", "image/jpeg")
                bmp.Save(ctx.Response.OutputStream, If(bPNG, Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
            End Using
        End If
    End Sub

    Private Sub SendException(ctx As HttpListenerContext, sWhat As String)
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0""?><ServiceExceptionReport version=""1.1.1""><ServiceException>" & sWhat & "</ServiceException></ServiceExceptionReport>")
        ctx.Response.ContentType = "application/vnd.ogc.se_xml"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
    End Sub

End Module
