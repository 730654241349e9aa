''' <summary>
''' Draws a depth-of-cover profile image for a pipeline from a file of JSON lines, reading each
''' line's "_CLASS" and "_GEOM" fields. GenProfile draws the depth grid and the pipe band, then
''' calls LoadChnDepth. LoadChnDepth first calls LoadAlignment to build the route, using PIPE
''' geometry or, failing that, the RD8K points, then measures each RD8K reading's chainage along
''' that route. ChnToPix maps the resulting chainage/depth pairs to pixels using graph-area fields
''' that GenProfile sets before calling it. The loaders share _dptAlignment and _RDData, and each
''' one clears them before refilling.
''' </summary>
Public Class clsProfileGraph


    Private xMargin As Integer = 150
    Private yMargin As Integer = 50
    Private yLines As Integer = 26
    Private PipeSize As Integer = 32
    Private iGraphAreaX As Integer
    Private iGraphAreaY As Integer
    Private pixBottomAxis As Integer

    Private Class RDdataClass
        Public dDistFromFirstPoint As Double
        Public RawJson As String
    End Class
    Private _dptAlignment As New List(Of pelritoMaths.Point3D)
    Private _RDData As New List(Of RDdataClass)

    Private Function LoadAlignment(sJFL As String) As Boolean

        _RDData.Clear()
        _dptAlignment.Clear()

        Dim dptFirstRD As New pelritoMaths.Point3D(0, 0, 0)
        Dim fr As New IO.StreamReader(sJFL)
        Do
            Dim line = fr.ReadLine
            If line Is Nothing Then Exit Do
            Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", line).ToUpper
            Dim sGeom = pelritoUtils.ExtractJSONfield("_GEOM", line)
            If sClass = "RD8K" Then
                Dim dptCurr As New pelritoMaths.Point3D(sGeom)
                ' A zero X marks the origin as not yet set, so the first RD8K line in file order
                ' becomes the origin and later points measure straight-line distance from it.
                If dptFirstRD.X = 0 Then dptFirstRD.clone(dptCurr)
                Dim rdData As New RDdataClass()
                rdData.dDistFromFirstPoint = pelritoMaths.GetDist(dptFirstRD.X, dptFirstRD.Y, dptCurr.X, dptCurr.Y)
                rdData.RawJson = line
                _RDData.Add(rdData)
            ElseIf sClass.StartsWith("PIPE") Then
                ' Each PIPE line's WKT points are appended to the route, so several pipe lines
                ' join in file order.
                pelritoMaths.WKTtoPTS(sGeom, _dptAlignment)
            End If

        Loop
        fr.Close()

        ' With pipe geometry present, the method returns at once and leaves the RD rows unsorted.
        ' Otherwise the route is rebuilt from the RD points ordered by distance from the origin;
        ' for example, an origin at (100,200) puts (103,204) at 5 m.
        If _dptAlignment.Count > 0 Then
            Return True
        Else
            'sort list
            _RDData = _RDData.OrderBy(Function(x) x.dDistFromFirstPoint).ToList
            'reload aligment
            For Each rdCurr In _RDData
                Dim sGeom = pelritoUtils.ExtractJSONfield("_GEOM", rdCurr.RawJson)
                Dim dptCurr As New pelritoMaths.Point3D(sGeom)
                _dptAlignment.Add(dptCurr)
            Next
            If _dptAlignment.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If


    End Function


    ''' <summary>
    ''' Returns one point per RD8K reading that has a depth, with X as chainage and Y as depth,
    ''' sorted by chainage.
    ''' </summary>
    Private Function LoadChnDepth(sJFL As String) As List(Of pelritoMaths.Point3D)
        LoadAlignment(sJFL)

        Dim chndepth As New List(Of pelritoMaths.Point3D)
        Dim fr As New IO.StreamReader(sJFL)
        ' The rows LoadAlignment left here hold straight-line distances, so they are dropped and
        ' refilled with chainage values.
        _RDData.Clear()
        Do
            Dim line = fr.ReadLine
            If line Is Nothing Then Exit Do
            Dim sClass = pelritoUtils.ExtractJSONfield("_CLASS", line)
            ' Unlike LoadAlignment, the class match here is case-sensitive.
            If sClass = "RD8K" Then
                Dim sGeom = pelritoUtils.ExtractJSONfield("_GEOM", line)
                Dim dpt As New pelritoMaths.Point3D(sGeom)
                Dim RDdata As New RDdataClass()
                Dim rdChn As Double = 0 : Dim dShift As Double = 0
                ' The chainage is read back from rdChn after the call; dShift is not used
                ' afterwards.
                pelritoMaths.CalcChainageDownLine(_dptAlignment, dpt, rdChn, dShift)
                RDdata.dDistFromFirstPoint = rdChn
                RDdata.RawJson = line
                _RDData.Add(RDdata)
            End If
        Loop
        fr.Close()

        ' ChnToPix takes the first and last entries as the span ends, and DrawLines joins points
        ' in list order, so the list must be sorted by chainage.
        _RDData = _RDData.OrderBy(Function(x) x.dDistFromFirstPoint).ToList
        For Each rdCurr In _RDData



            Dim sGeom = pelritoUtils.ExtractJSONfield("_GEOM", rdCurr.RawJson)
            Dim dpt As New pelritoMaths.Point3D(sGeom)
            _dptAlignment.Add(dpt)


            Dim sDepth = pelritoUtils.ExtractJSONfield("Depth", rdCurr.RawJson)
            ' This reads as (sDepth = "") = False, so a reading with an empty Depth is skipped and
            ' chndepth can be shorter than _RDData.
            If sDepth = "" = False Then
                Dim pt3d As New pelritoMaths.Point3D(rdCurr.dDistFromFirstPoint, pelritoUtils.ToDouble(sDepth, DP:=3), 0)
                chndepth.Add(pt3d)
            End If
        Next

        Return chndepth
    End Function

    Private Function ChnToPix(chndep As List(Of pelritoMaths.Point3D)) As List(Of Point)
        Dim lpts As New List(Of Point)

        Dim firstChn = chndep.First.X
        ' The span needs at least one point and two different chainages, or
        ' the ratio below has no finite value.
        Dim chainageSpan = chndep.Last.X - chndep.First.X

        ' 1.3 matches the grid's 26 lines at 50 mm each, which is 1300 mm, so depths are plotted
        ' in metres and clipped at the top line.
        Dim yMax As Double = 1.3
        Dim yDepthScale = (iGraphAreaY / yMax)

        Dim chainageMargin As Integer = 20
        Dim iChainageStart = xMargin + chainageMargin
        Dim iChainageWidth = (iGraphAreaX - (chainageMargin * 2))

        For Each pt In chndep
            Dim pix As New Point
            ' For example, with xSize 1000 the plot runs from 170 px across 660 px. A point at
            ' chainage 50 in a 0–200 span gives a ratio of 0.25, so x = 170 + 165 = 335.
            Dim chainageRatio = (pt.X - firstChn) / chainageSpan
            pix.X = iChainageStart + (chainageRatio * iChainageWidth)
            If pt.Y > yMax Then pt.Y = yMax
            Dim depthRatio = (pt.Y / yMax)
            ' With ySize 600, the axis is at 550 and the area is 500 px high, so a depth of 0.65
            ' gives y = 550 − 250 = 300.
            pix.Y = pixBottomAxis - (depthRatio * iGraphAreaY)
            lpts.Add(pix)
        Next

        Return lpts

    End Function

    ''' <summary>
    ''' Returns False without writing an image if the old JPG cannot be deleted or there is no
    ''' chainage span to plot; in the second case the old file is already gone.
    ''' </summary>
    Public Function GenProfile(sJFL As String, sJPG As String, xSize As Integer, ySize As Integer) As Boolean

        If pelritoUtils.DeleteFile(sJPG) = False Then Return False
        Dim bmp As New Bitmap(xSize, ySize, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.White)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' These fields must be set before ChnToPix runs, because it reads them.
        pixBottomAxis = ySize - yMargin
        ' The gap keeps its fraction, so the top line sits the whole graph area above the axis, where
        ' the deepest reading is drawn.
        Dim lineGap As Double = (ySize - (yMargin * 2)) / yLines
        Dim MarkLocationPen As New Pen(Color.Black, 1)

        Dim pixLeftdepthAxis As Integer = xMargin
        Dim pixRightdepthAxis As Integer = xSize - xMargin
        iGraphAreaX = pixRightdepthAxis - pixLeftdepthAxis
        iGraphAreaY = ySize - (yMargin * 2)
        Dim markerfont As New Font("Ariel", 10, Drawing.FontStyle.Regular, GraphicsUnit.Pixel, 0)

        Dim leftstringformat As New StringFormat
        leftstringformat.Alignment = StringAlignment.Near
        leftstringformat.LineAlignment = StringAlignment.Center
        Dim rightstringFormat As New StringFormat
        rightstringFormat.Alignment = StringAlignment.Far
        rightstringFormat.LineAlignment = StringAlignment.Center
        For i = 0 To yLines
            If i < 12 Then
                MarkLocationPen.Color = Color.Red
            ElseIf i < 19 Then
                MarkLocationPen.Color = Color.Yellow
            Else
                MarkLocationPen.Color = Color.Lime
            End If
            Dim y As Integer = pixBottomAxis - (i * lineGap)
            g.DrawLine(MarkLocationPen, pixLeftdepthAxis, y, pixRightdepthAxis, y)
            Dim strMarker As String = (i * 50).ToString & "mm"
            If i = 0 Then strMarker = "Top of Pipe - 0mm"
            If i = yLines Then strMarker = ">" & strMarker
            If pelritoUtils.isOdd(i) = False Then
                g.DrawString(strMarker, markerfont, Brushes.Black, pixRightdepthAxis + 4, y, leftstringformat)
                g.DrawString(strMarker, markerfont, Brushes.Black, pixLeftdepthAxis - 4, y, rightstringFormat)
            End If
        Next

        ' The pipe band sits 4 px below the axis, with a bar running between end circles of one
        ' pipe diameter.
        Dim pipeTop = pixBottomAxis + 4
        Dim PipePen As New Pen(Color.DarkKhaki, 4)
        g.FillRectangle(New SolidBrush(Color.DarkKhaki), New Rectangle(pixLeftdepthAxis + (PipeSize / 2), pipeTop, iGraphAreaX - PipeSize, PipeSize))
        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(pixLeftdepthAxis, pipeTop, PipeSize, PipeSize))
        g.DrawEllipse(PipePen, New Rectangle(pixLeftdepthAxis, pipeTop, PipeSize, PipeSize))
        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(pixRightdepthAxis - PipeSize, pipeTop, PipeSize, PipeSize))
        g.DrawEllipse(PipePen, New Rectangle(pixRightdepthAxis - PipeSize, pipeTop, PipeSize, PipeSize))

        'get mp chainage and depth
        Dim chndepth = LoadChnDepth(sJFL)
        ' The drawing objects are disposed and nothing is saved, which also keeps ChnToPix from
        ' dividing by a zero span.
        If chndepth.Count = 0 OrElse chndepth.Last.X = chndepth.First.X Then
            g.Dispose()
            bmp.Dispose()
            Return False
        End If


        'convert to pix
        Dim lpixpts = ChnToPix(chndepth)


        Dim gpfont As New Font("Ariel", 14, Drawing.FontStyle.Regular, GraphicsUnit.Pixel, 0)
        Dim gpstringFormat As New StringFormat
        gpstringFormat.Alignment = StringAlignment.Center
        gpstringFormat.LineAlignment = StringAlignment.Center
        Dim sGasPipetext = "Gas Pipeline (" & chndepth.First.X.ToString("0") & " - " & chndepth.Last.X.ToString("0") & "m)"
        g.DrawString(sGasPipetext, gpfont, Brushes.Black, pixLeftdepthAxis + iGraphAreaX / 2, pipeTop + PipeSize / 2, gpstringFormat)

        ' The polygon runs from the image top down to the depth curve, and filling it white erases
        ' the grid above each reading, so coloured lines show only between the pipe and the
        ' ground.
        Dim lpoly As New List(Of Point)
        lpoly.Add(New Point(lpixpts.First.X, 0))
        For Each pc In lpixpts
            lpoly.Add(pc)
        Next
        lpoly.Add(New Point(lpixpts.Last.X, 0))
        g.FillPolygon(New SolidBrush(Color.White), lpoly.ToArray)

        Dim GasPen As New Pen(Color.Brown, 4)
        ' DrawLines needs at least two points; this holds because the guard above requires two
        ' distinct chainages.
        g.DrawLines(GasPen, lpixpts.ToArray)
        g.Dispose()

        bmp.Save(IO.Path.GetFullPath(sJPG))
        bmp.Dispose() : MarkLocationPen.Dispose() : PipePen.Dispose() : GasPen.Dispose() : markerfont.Dispose() : gpfont.Dispose()

        Return True

    End Function


End Class
