' Stand-in for Autodesk.AutoCAD.DatabaseServices (curve mathematics): line and arc segments in the XY plane, used by the entities.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A polyline vertex: 2D point, bulge (tan of a quarter of the arc angle) and widths.</summary>
    Friend Structure PolyVertex
        Friend ReadOnly Point As Point2d
        Friend ReadOnly Bulge As Double
        Friend ReadOnly StartWidth As Double
        Friend ReadOnly EndWidth As Double

        Friend Sub New(point As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Me.Point = point
            Me.Bulge = bulge
            Me.StartWidth = startWidth
            Me.EndWidth = endWidth
        End Sub
    End Structure

    ''' <summary>A straight segment (3D end points) or a circular arc in a plane parallel to XY (signed sweep, + = counterclockwise).</summary>
    Friend NotInheritable Class CurveSegment
        Friend Const Tolerance As Double = 0.000000001

        Friend ReadOnly IsArc As Boolean
        Friend ReadOnly LineStart As Point3d
        Friend ReadOnly LineEnd As Point3d
        Friend ReadOnly Center As Point2d
        Friend ReadOnly Radius As Double
        Friend ReadOnly StartAngle As Double
        Friend ReadOnly Sweep As Double
        Friend ReadOnly Elevation As Double

        Private Sub New(isArc As Boolean, lineStart As Point3d, lineEnd As Point3d, center As Point2d, radius As Double, startAngle As Double, sweep As Double, elevation As Double)
            Me.IsArc = isArc
            Me.LineStart = lineStart
            Me.LineEnd = lineEnd
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.Sweep = sweep
            Me.Elevation = elevation
        End Sub

        Friend Shared Function FromLine(p1 As Point3d, p2 As Point3d) As CurveSegment
            Return New CurveSegment(False, p1, p2, Nothing, 0, 0, 0, p1.Z)
        End Function

        Friend Shared Function FromArc(center As Point2d, radius As Double, startAngle As Double, sweep As Double, elevation As Double) As CurveSegment
            Return New CurveSegment(True, Nothing, Nothing, center, radius, startAngle, sweep, elevation)
        End Function

        Friend Shared Function FullCircle(center As Point3d, radius As Double) As CurveSegment
            Return FromArc(center.To2d(), radius, 0, 2 * Math.PI, center.Z)
        End Function

        ''' <summary>The segment from p1 to p2 of a polyline; a bulge makes it an arc.</summary>
        Friend Shared Function FromBulge(p1 As Point2d, p2 As Point2d, bulge As Double, elevation As Double) As CurveSegment
            Dim chord As Double = p1.GetDistanceTo(p2)
            If bulge = 0 OrElse chord < Tolerance Then Return FromLine(p1.To3d(elevation), p2.To3d(elevation))
            Dim theta As Double = 4 * Math.Atan(bulge)
            Dim mid As New Point2d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
            Dim nx As Double = -(p2.Y - p1.Y) / chord
            Dim ny As Double = (p2.X - p1.X) / chord
            Dim h As Double = chord / 2 / Math.Tan(theta / 2)
            Dim c As New Point2d(mid.X + nx * h, mid.Y + ny * h)
            Dim r As Double = chord / (2 * Math.Abs(Math.Sin(theta / 2)))
            Return FromArc(c, r, Math.Atan2(p1.Y - c.Y, p1.X - c.X), theta, elevation)
        End Function

        Friend ReadOnly Property IsFullCircle As Boolean
            Get
                Return IsArc AndAlso Math.Abs(Math.Abs(Sweep) - 2 * Math.PI) < Tolerance
            End Get
        End Property

        Friend ReadOnly Property Length As Double
            Get
                If IsArc Then Return Radius * Math.Abs(Sweep)
                Return LineStart.DistanceTo(LineEnd)
            End Get
        End Property

        ''' <summary>Point at t in [0, 1] (start to end).</summary>
        Friend Function PointAt(t As Double) As Point3d
            If IsArc Then
                Dim a As Double = StartAngle + Sweep * t
                Return New Point3d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a), Elevation)
            End If
            Return New Point3d(LineStart.X + (LineEnd.X - LineStart.X) * t, LineStart.Y + (LineEnd.Y - LineStart.Y) * t, LineStart.Z + (LineEnd.Z - LineStart.Z) * t)
        End Function

        ''' <summary>t of a point lying on the arc's circle, or -1 when it lies outside the arc's sweep.</summary>
        Friend Function ArcParameter(x As Double, y As Double) As Double
            If Radius <= 0 Then Return 0
            Dim a As Double = Math.Atan2(y - Center.Y, x - Center.X)
            Dim delta As Double = NormalizeAngle((a - StartAngle) * Math.Sign(Sweep))
            Dim angleTolerance As Double = Tolerance / Math.Max(Radius, Tolerance)
            If IsFullCircle Then Return delta / (2 * Math.PI)
            If delta > Math.Abs(Sweep) + angleTolerance Then
                If 2 * Math.PI - delta <= angleTolerance Then Return 0
                Return -1
            End If
            Return Math.Min(1, delta / Math.Abs(Sweep))
        End Function

        ''' <summary>t of the point of the segment nearest to p (3D for lines, in the arc's plane for arcs); unclamped lines when extend.</summary>
        Friend Function ClosestParameter(p As Point3d, extendLine As Boolean) As Double
            If Not IsArc Then
                Dim d As Vector3d = LineEnd - LineStart
                Dim len2 As Double = d.DotProduct(d)
                If len2 = 0 Then Return 0
                Dim t As Double = (p - LineStart).DotProduct(d) / len2
                If extendLine Then Return t
                Return Math.Max(0, Math.Min(1, t))
            End If
            If Math.Abs(p.X - Center.X) < Tolerance AndAlso Math.Abs(p.Y - Center.Y) < Tolerance Then Return 0
            Dim onArc As Double = ArcParameter(p.X, p.Y)
            If onArc >= 0 Then Return onArc
            Return If(PointAt(0).DistanceTo(p) <= PointAt(1).DistanceTo(p), 0, 1)
        End Function

        ''' <summary>Points bounding the segment: end points and, for arcs, the quadrant points on the arc.</summary>
        Friend Function ExtentPoints() As List(Of Point3d)
            Dim points As New List(Of Point3d) From {PointAt(0), PointAt(1)}
            If IsArc Then
                For k As Integer = 0 To 3
                    Dim a As Double = k * Math.PI / 2
                    Dim px As Double = Center.X + Radius * Math.Cos(a)
                    Dim py As Double = Center.Y + Radius * Math.Sin(a)
                    If ArcParameter(px, py) >= 0 Then points.Add(New Point3d(px, py, Elevation))
                Next
            End If
            Return points
        End Function

        ''' <summary>Twice the signed area contribution (x dy - y dx integrated along the segment).</summary>
        Friend Function DoubleSignedArea() As Double
            If Not IsArc Then Return LineStart.X * LineEnd.Y - LineEnd.X * LineStart.Y
            Dim a1 As Double = StartAngle + Sweep
            Return Radius * Radius * Sweep + Radius * Center.X * (Math.Sin(a1) - Math.Sin(StartAngle)) + Radius * Center.Y * (Math.Cos(StartAngle) - Math.Cos(a1))
        End Function

        Friend Shared Function NormalizeAngle(a As Double) As Double
            Dim r As Double = a Mod (2 * Math.PI)
            If r < 0 Then r += 2 * Math.PI
            Return r
        End Function
    End Class

    Friend Module CurveMath

        ''' <summary>Parameters on a of the points where a and b meet in XY (tangent points included, overlaps not).</summary>
        Friend Function IntersectParameters(a As CurveSegment, b As CurveSegment) As List(Of Double)
            If Not a.IsArc AndAlso Not b.IsArc Then Return LineLine(a, b)
            If Not a.IsArc Then Return LineArc(a, b).Select(Function(tt) tt.Item1).ToList()
            If Not b.IsArc Then Return LineArc(b, a).Select(Function(tt) tt.Item2).ToList()
            Return ArcArc(a, b)
        End Function

        Private Function LineLine(a As CurveSegment, b As CurveSegment) As List(Of Double)
            Dim result As New List(Of Double)
            Dim d1x As Double = a.LineEnd.X - a.LineStart.X, d1y As Double = a.LineEnd.Y - a.LineStart.Y
            Dim d2x As Double = b.LineEnd.X - b.LineStart.X, d2y As Double = b.LineEnd.Y - b.LineStart.Y
            Dim den As Double = d1x * d2y - d1y * d2x
            Dim scale As Double = Math.Sqrt(d1x * d1x + d1y * d1y) * Math.Sqrt(d2x * d2x + d2y * d2y)
            If scale = 0 OrElse Math.Abs(den) <= CurveSegment.Tolerance * scale Then Return result
            Dim ex As Double = b.LineStart.X - a.LineStart.X, ey As Double = b.LineStart.Y - a.LineStart.Y
            Dim t As Double = (ex * d2y - ey * d2x) / den
            Dim u As Double = (ex * d1y - ey * d1x) / den
            Dim epsA As Double = CurveSegment.Tolerance / Math.Max(Math.Sqrt(d1x * d1x + d1y * d1y), CurveSegment.Tolerance)
            Dim epsB As Double = CurveSegment.Tolerance / Math.Max(Math.Sqrt(d2x * d2x + d2y * d2y), CurveSegment.Tolerance)
            If t >= -epsA AndAlso t <= 1 + epsA AndAlso u >= -epsB AndAlso u <= 1 + epsB Then result.Add(Math.Max(0, Math.Min(1, t)))
            Return result
        End Function

        ''' <summary>Pairs (t on the line, t on the arc).</summary>
        Private Function LineArc(line As CurveSegment, arc As CurveSegment) As List(Of Tuple(Of Double, Double))
            Dim result As New List(Of Tuple(Of Double, Double))
            Dim dx As Double = line.LineEnd.X - line.LineStart.X, dy As Double = line.LineEnd.Y - line.LineStart.Y
            Dim fx As Double = line.LineStart.X - arc.Center.X, fy As Double = line.LineStart.Y - arc.Center.Y
            Dim qa As Double = dx * dx + dy * dy
            If qa = 0 Then Return result
            Dim qb As Double = 2 * (fx * dx + fy * dy)
            Dim qc As Double = fx * fx + fy * fy - arc.Radius * arc.Radius
            Dim disc As Double = qb * qb - 4 * qa * qc
            Dim lineLength As Double = Math.Sqrt(qa)
            Dim roots As New List(Of Double)
            Dim tangentTolerance As Double = 4 * qa * 2 * arc.Radius * CurveSegment.Tolerance
            If disc < -tangentTolerance Then Return result
            If disc <= tangentTolerance Then
                roots.Add(-qb / (2 * qa))
            Else
                Dim s As Double = Math.Sqrt(disc)
                roots.Add((-qb - s) / (2 * qa))
                roots.Add((-qb + s) / (2 * qa))
            End If
            Dim eps As Double = CurveSegment.Tolerance / lineLength
            For Each t As Double In roots
                If t < -eps OrElse t > 1 + eps Then Continue For
                t = Math.Max(0, Math.Min(1, t))
                Dim u As Double = arc.ArcParameter(line.LineStart.X + dx * t, line.LineStart.Y + dy * t)
                If u >= 0 Then result.Add(Tuple.Create(t, u))
            Next
            Return result
        End Function

        Private Function ArcArc(a As CurveSegment, b As CurveSegment) As List(Of Double)
            Dim result As New List(Of Double)
            Dim dx As Double = b.Center.X - a.Center.X, dy As Double = b.Center.Y - a.Center.Y
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
            If d < CurveSegment.Tolerance Then Return result
            If d > a.Radius + b.Radius + CurveSegment.Tolerance OrElse d < Math.Abs(a.Radius - b.Radius) - CurveSegment.Tolerance Then Return result
            Dim along As Double = (a.Radius * a.Radius - b.Radius * b.Radius + d * d) / (2 * d)
            Dim h As Double = Math.Sqrt(Math.Max(0, a.Radius * a.Radius - along * along))
            Dim footX As Double = a.Center.X + along * dx / d, footY As Double = a.Center.Y + along * dy / d
            Dim candidates As New List(Of Point2d) From {New Point2d(footX - h * dy / d, footY + h * dx / d)}
            If h > CurveSegment.Tolerance Then candidates.Add(New Point2d(footX + h * dy / d, footY - h * dx / d))
            For Each p As Point2d In candidates
                Dim ta As Double = a.ArcParameter(p.X, p.Y)
                If ta >= 0 AndAlso b.ArcParameter(p.X, p.Y) >= 0 Then result.Add(ta)
            Next
            Return result
        End Function

        ''' <summary>The segments of a closed or open chain of polyline vertices.</summary>
        Friend Function SegmentsOfVertices(vertices As List(Of PolyVertex), closed As Boolean, elevation As Double) As List(Of CurveSegment)
            Dim result As New List(Of CurveSegment)
            Dim n As Integer = vertices.Count
            Dim count As Integer = If(closed, n, n - 1)
            For i As Integer = 0 To count - 1
                result.Add(CurveSegment.FromBulge(vertices(i).Point, vertices((i + 1) Mod n).Point, vertices(i).Bulge, elevation))
            Next
            Return result
        End Function

        ''' <summary>Area enclosed by the segments, closing an open chain with a straight line.</summary>
        Friend Function EnclosedArea(segments As List(Of CurveSegment)) As Double
            If segments.Count = 0 Then Return 0
            Dim twice As Double = segments.Sum(Function(s) s.DoubleSignedArea())
            Dim lastEnd As Point3d = segments(segments.Count - 1).PointAt(1)
            Dim firstStart As Point3d = segments(0).PointAt(0)
            twice += lastEnd.X * firstStart.Y - firstStart.X * lastEnd.Y
            Return Math.Abs(twice) / 2
        End Function

        ''' <summary>Transforms polyline vertices by a transform that keeps the XY plane; arcs need a uniform scale.</summary>
        Friend Function TransformVertices(vertices As List(Of PolyVertex), ByRef elevation As Double, m As Matrix3d) As List(Of PolyVertex)
            ' This stub throws for any transform that moves the vertices out of the XY plane,
            ' while an AutoCAD polyline can be transformed into another plane and takes a new
            ' normal.
            If Not m.KeepsXYPlane Then Throw New InvalidOperationException("eCannotTransform: only transforms that keep the XY plane are supported.")
            Dim widthScale As Double = 1
            If vertices.Any(Function(v) v.Bulge <> 0 OrElse v.StartWidth <> 0 OrElse v.EndWidth <> 0) Then widthScale = m.UniformScaleXY
            Dim mirror As Double = If(m.DeterminantXY < 0, -1, 1)
            Dim result As New List(Of PolyVertex)
            Dim newElevation As Double = elevation
            For Each v As PolyVertex In vertices
                Dim p As Point3d = m.TransformPoint(v.Point.To3d(elevation))
                newElevation = p.Z
                result.Add(New PolyVertex(p.To2d(), v.Bulge * mirror, v.StartWidth * widthScale, v.EndWidth * widthScale))
            Next
            If vertices.Count = 0 Then newElevation = m.TransformPoint(New Point3d(0, 0, elevation)).Z
            elevation = newElevation
            Return result
        End Function

        Friend Sub AddUniquePoint(points As Point3dCollection, p As Point3d)
            For i As Integer = 0 To points.Count - 1
                If points.Item(i).DistanceTo(p) <= CurveSegment.Tolerance * Math.Max(1, Math.Abs(p.X) + Math.Abs(p.Y)) Then Return
            Next
            points.Add(p)
        End Sub
    End Module

End Namespace
