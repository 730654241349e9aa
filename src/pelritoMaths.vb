Public Module pelritoMaths

    Public Class Point3D
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub

        ''' <summary>The first point of a WKT text.</summary>
        Public Sub New(ByVal sWKT As String)
            clone(WKTtoPT(sWKT))
        End Sub

        ''' <summary>Copies the other point's X, Y and Z into this one.</summary>
        Public Sub clone(ByVal dptOther As Point3D)
            X = dptOther.X
            Y = dptOther.Y
            Z = dptOther.Z
        End Sub
    End Class

    Public Function GetDist(ByVal dX1 As Double, ByVal dY1 As Double, ByVal dX2 As Double, ByVal dY2 As Double) As Double
        Return Math.Sqrt((dX2 - dX1) ^ 2 + (dY2 - dY1) ^ 2)
    End Function

    Public Function WKTtoPT(ByVal sWKT As String) As Point3D
        Dim lstPoints As New List(Of Point3D)
        WKTtoPTS(sWKT, lstPoints)
        If lstPoints.Count = 0 Then Return New Point3D
        Return lstPoints(0)
    End Function

    ''' <summary>Adds every point of a POINT or LINESTRING text to the list, in order.</summary>
    Public Sub WKTtoPTS(ByVal sWKT As String, ByVal lstPoints As List(Of Point3D))
        Dim iStart As Integer = sWKT.IndexOf("(")
        Dim iEnd As Integer = sWKT.LastIndexOf(")")
        If iStart = -1 Or iEnd < iStart Then Exit Sub
        For Each sPoint As String In sWKT.Substring(iStart + 1, iEnd - iStart - 1).Replace("(", "").Replace(")", "").Split(","c)
            Dim sCoords As String() = sPoint.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sCoords.Length < 2 Then Continue For
            lstPoints.Add(New Point3D(ToDouble(sCoords(0)), ToDouble(sCoords(1)), If(sCoords.Length > 2, ToDouble(sCoords(2)), 0)))
        Next
    End Sub

    ''' <summary>Projects the point onto the nearest segment of the line: the chainage from the line's
    ''' first point to the foot, and the offset from the line, positive to the left.</summary>
    Public Sub CalcChainageDownLine(ByVal lstLine As List(Of Point3D), ByVal pt As Point3D, ByRef dChainage As Double, ByRef dShift As Double)
        Dim dNearest As Double = -1
        Dim dLineSoFar As Double = 0
        For i As Integer = 0 To lstLine.Count - 2
            Dim dptA As Point3D = lstLine(i)
            Dim dptB As Point3D = lstLine(i + 1)
            Dim dLen As Double = GetDist(dptA.X, dptA.Y, dptB.X, dptB.Y)
            If dLen = 0 Then Continue For
            Dim dAlong As Double = ((pt.X - dptA.X) * (dptB.X - dptA.X) + (pt.Y - dptA.Y) * (dptB.Y - dptA.Y)) / dLen
            dAlong = Math.Max(0, Math.Min(dLen, dAlong))
            Dim dDist As Double = GetDist(pt.X, pt.Y, dptA.X + (dptB.X - dptA.X) * dAlong / dLen, dptA.Y + (dptB.Y - dptA.Y) * dAlong / dLen)
            If dNearest = -1 Or dDist < dNearest Then
                dNearest = dDist
                dChainage = dLineSoFar + dAlong
                dShift = ((dptB.X - dptA.X) * (pt.Y - dptA.Y) - (dptB.Y - dptA.Y) * (pt.X - dptA.X)) / dLen
            End If
            dLineSoFar += dLen
        Next
    End Sub
End Module
