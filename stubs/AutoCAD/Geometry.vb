' Stand-in for Autodesk.AutoCAD.Geometry: points, vectors, matrices, planes and small collections the add-in uses.

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Private ReadOnly pX As Double
        Private ReadOnly pY As Double
        Private ReadOnly pZ As Double

        Friend Const EqualPointTolerance As Double = 0.0000000001

        Public Sub New(x As Double, y As Double, z As Double)
            pX = x
            pY = y
            pZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return pZ
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function DistanceTo(point As Point3d) As Double
            Return Math.Sqrt((point.pX - pX) ^ 2 + (point.pY - pY) ^ 2 + (point.pZ - pZ) ^ 2)
        End Function

        Public Function IsEqualTo(point As Point3d) As Boolean
            ' Equality here uses the fixed 1e-10 distance in EqualPointTolerance, whereas
            ' AutoCAD's IsEqualTo without a tolerance argument uses Tolerance.Global, which a
            ' caller can change.
            Return DistanceTo(point) <= EqualPointTolerance
        End Function

        Public Function TransformBy(transform As Matrix3d) As Point3d
            Return transform.TransformPoint(Me)
        End Function

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.pX - b.pX, a.pY - b.pY, a.pZ - b.pZ)
        End Operator

        Friend Function Add(v As Vector3d) As Point3d
            Return New Point3d(pX + v.X, pY + v.Y, pZ + v.Z)
        End Function

        Friend Function To2d() As Point2d
            Return New Point2d(pX, pY)
        End Function

    End Structure

    Public Structure Point2d
        Private ReadOnly pX As Double
        Private ReadOnly pY As Double

        Public Sub New(x As Double, y As Double)
            pX = x
            pY = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property

        Public Function GetDistanceTo(point As Point2d) As Double
            Return Math.Sqrt((point.pX - pX) ^ 2 + (point.pY - pY) ^ 2)
        End Function

        Public Function GetVectorTo(point As Point2d) As Vector2d
            Return New Vector2d(point.pX - pX, point.pY - pY)
        End Function

        Friend Function To3d(z As Double) As Point3d
            Return New Point3d(pX, pY, z)
        End Function

    End Structure

    Public Structure Vector2d
        Private ReadOnly pX As Double
        Private ReadOnly pY As Double

        Friend Sub New(x As Double, y As Double)
            pX = x
            pY = y
        End Sub

        Friend ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property

        Friend ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property

        ''' <summary>Angle to the X axis, counterclockwise, in [0, 2π).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(pY, pX)
                If a < 0 Then a += 2 * Math.PI
                Return a
            End Get
        End Property

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(pX * pX + pY * pY)
            End Get
        End Property
    End Structure

    Public Structure Vector3d
        Private ReadOnly pX As Double
        Private ReadOnly pY As Double
        Private ReadOnly pZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            pX = x
            pY = y
            pZ = z
        End Sub

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Friend ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property

        Friend ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property

        Friend ReadOnly Property Z As Double
            Get
                Return pZ
            End Get
        End Property

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(pX * pX + pY * pY + pZ * pZ)
            End Get
        End Property

        Friend Function Normalized() As Vector3d
            Dim l As Double = Length
            If l = 0 Then Throw New InvalidOperationException("Zero-length vector cannot be normalized.")
            Return New Vector3d(pX / l, pY / l, pZ / l)
        End Function

        Friend Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(pY * v.pZ - pZ * v.pY, pZ * v.pX - pX * v.pZ, pX * v.pY - pY * v.pX)
        End Function

        Friend Function DotProduct(v As Vector3d) As Double
            Return pX * v.pX + pY * v.pY + pZ * v.pZ
        End Function
    End Structure

    ''' <summary>4x4 transformation (row-major); a default instance acts as the identity.</summary>
    Public Structure Matrix3d
        Private ReadOnly pM As Double()

        Private Sub New(m As Double())
            pM = m
        End Sub

        Friend ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                If pM Is Nothing Then Return If(row = col, 1.0, 0.0)
                Return pM(row * 4 + col)
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z, 0, 0, 0, 1})
        End Function

        Public Shared Function Scaling(scaleAll As Double, center As Point3d) As Matrix3d
            Return Scaling3(scaleAll, scaleAll, scaleAll, center)
        End Function

        Friend Shared Function Scaling3(sx As Double, sy As Double, sz As Double, center As Point3d) As Matrix3d
            Return New Matrix3d(New Double() {sx, 0, 0, center.X * (1 - sx), 0, sy, 0, center.Y * (1 - sy), 0, 0, sz, center.Z * (1 - sz), 0, 0, 0, 1})
        End Function

        ''' <summary>Rotation by angle (radians, right-handed) about an axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.Normalized()
            Dim c As Double = Math.Cos(angle)
            Dim s As Double = Math.Sin(angle)
            Dim t As Double = 1 - c
            Dim r As Double() = {
                c + u.X * u.X * t, u.X * u.Y * t - u.Z * s, u.X * u.Z * t + u.Y * s,
                u.Y * u.X * t + u.Z * s, c + u.Y * u.Y * t, u.Y * u.Z * t - u.X * s,
                u.Z * u.X * t - u.Y * s, u.Z * u.Y * t + u.X * s, c + u.Z * u.Z * t}
            Dim m As Double() = New Double(15) {}
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    m(i * 4 + j) = r(i * 3 + j)
                Next
                m(i * 4 + 3) = (If(i = 0, center.X, If(i = 1, center.Y, center.Z))) - (r(i * 3) * center.X + r(i * 3 + 1) * center.Y + r(i * 3 + 2) * center.Z)
            Next
            m(15) = 1
            Return New Matrix3d(m)
        End Function

        ''' <summary>Maps world coordinates into the coordinate system of the plane (origin, arbitrary-axis X/Y, normal as Z).</summary>
        Public Shared Function WorldToPlane(plane As Plane) As Matrix3d
            Dim xAxis As Vector3d, yAxis As Vector3d
            Dim zAxis As Vector3d = plane.Normal.Normalized()
            ArbitraryAxes(zAxis, xAxis, yAxis)
            Dim o As Point3d = plane.PlaneOrigin
            Dim axes As Vector3d() = {xAxis, yAxis, zAxis}
            Dim m As Double() = New Double(15) {}
            For i As Integer = 0 To 2
                m(i * 4) = axes(i).X
                m(i * 4 + 1) = axes(i).Y
                m(i * 4 + 2) = axes(i).Z
                m(i * 4 + 3) = -(axes(i).X * o.X + axes(i).Y * o.Y + axes(i).Z * o.Z)
            Next
            m(15) = 1
            Return New Matrix3d(m)
        End Function

        ''' <summary>AutoCAD's arbitrary axis algorithm: X and Y axes of the plane with normal z.</summary>
        Friend Shared Sub ArbitraryAxes(z As Vector3d, ByRef xAxis As Vector3d, ByRef yAxis As Vector3d)
            If Math.Abs(z.X) < 1.0 / 64 AndAlso Math.Abs(z.Y) < 1.0 / 64 Then
                xAxis = New Vector3d(0, 1, 0).CrossProduct(z).Normalized()
            Else
                xAxis = New Vector3d(0, 0, 1).CrossProduct(z).Normalized()
            End If
            yAxis = z.CrossProduct(xAxis).Normalized()
        End Sub

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim m As Double() = New Double(15) {}
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim sum As Double = 0
                    For k As Integer = 0 To 3
                        sum += a.Item(i, k) * b.Item(k, j)
                    Next
                    m(i * 4 + j) = sum
                Next
            Next
            Return New Matrix3d(m)
        End Operator

        Friend Function TransformPoint(p As Point3d) As Point3d
            Dim x As Double = Item(0, 0) * p.X + Item(0, 1) * p.Y + Item(0, 2) * p.Z + Item(0, 3)
            Dim y As Double = Item(1, 0) * p.X + Item(1, 1) * p.Y + Item(1, 2) * p.Z + Item(1, 3)
            Dim z As Double = Item(2, 0) * p.X + Item(2, 1) * p.Y + Item(2, 2) * p.Z + Item(2, 3)
            Dim w As Double = Item(3, 0) * p.X + Item(3, 1) * p.Y + Item(3, 2) * p.Z + Item(3, 3)
            If w <> 1 AndAlso w <> 0 Then Return New Point3d(x / w, y / w, z / w)
            Return New Point3d(x, y, z)
        End Function

        Friend Function TransformVector(v As Vector3d) As Vector3d
            Return New Vector3d(Item(0, 0) * v.X + Item(0, 1) * v.Y + Item(0, 2) * v.Z,
                                Item(1, 0) * v.X + Item(1, 1) * v.Y + Item(1, 2) * v.Z,
                                Item(2, 0) * v.X + Item(2, 1) * v.Y + Item(2, 2) * v.Z)
        End Function

        ''' <summary>Determinant of the XY part: negative when the transform mirrors in the XY plane.</summary>
        Friend ReadOnly Property DeterminantXY As Double
            Get
                Return Item(0, 0) * Item(1, 1) - Item(0, 1) * Item(1, 0)
            End Get
        End Property

        ''' <summary>True when the transform keeps the XY plane parallel to itself (no tilt out of it).</summary>
        Friend ReadOnly Property KeepsXYPlane As Boolean
            Get
                Return Math.Abs(Item(2, 0)) < 0.000000001 AndAlso Math.Abs(Item(2, 1)) < 0.000000001 AndAlso
                       Math.Abs(Item(0, 2)) < 0.000000001 AndAlso Math.Abs(Item(1, 2)) < 0.000000001 AndAlso
                       Math.Abs(Item(3, 0)) < 0.000000001 AndAlso Math.Abs(Item(3, 1)) < 0.000000001 AndAlso Math.Abs(Item(3, 2)) < 0.000000001
            End Get
        End Property

        ''' <summary>Uniform XY scale factor; throws when the XY part is not a similarity (shear or unequal scale).</summary>
        Friend ReadOnly Property UniformScaleXY As Double
            Get
                Dim sx As Double = Math.Sqrt(Item(0, 0) ^ 2 + Item(1, 0) ^ 2)
                Dim sy As Double = Math.Sqrt(Item(0, 1) ^ 2 + Item(1, 1) ^ 2)
                Dim dot As Double = Item(0, 0) * Item(0, 1) + Item(1, 0) * Item(1, 1)
                If Math.Abs(sx - sy) > 0.000000001 * Math.Max(1, sx) OrElse Math.Abs(dot) > 0.000000001 * Math.Max(1, sx * sy) Then
                    Throw New InvalidOperationException("eCannotScaleNonUniformly")
                End If
                Return sx
            End Get
        End Property

        ''' <summary>Rotation about Z of the XY part (angle of the transformed X axis).</summary>
        Friend ReadOnly Property RotationXY As Double
            Get
                Return Math.Atan2(Item(1, 0), Item(0, 0))
            End Get
        End Property
    End Structure

    Public Class Plane
        Private ReadOnly pOrigin As Point3d
        Private ReadOnly pNormal As Vector3d

        ''' <summary>The XY plane through the origin.</summary>
        Public Sub New()
            pOrigin = Point3d.Origin
            pNormal = Vector3d.ZAxis
        End Sub

        Public Sub New(origin As Point3d, normal As Vector3d)
            pOrigin = origin
            pNormal = normal
        End Sub

        Friend ReadOnly Property PlaneOrigin As Point3d
            Get
                Return pOrigin
            End Get
        End Property

        Friend ReadOnly Property Normal As Vector3d
            Get
                Return pNormal
            End Get
        End Property
    End Class

    Public Structure Scale3d
        Private ReadOnly pX As Double
        Private ReadOnly pY As Double
        Private ReadOnly pZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            pX = x
            pY = y
            pZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property

        Friend ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property

        Friend ReadOnly Property Z As Double
            Get
                Return pZ
            End Get
        End Property
    End Structure

    Public Class Point3dCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly pPoints As List(Of Point3d)

        Public Sub New()
            pPoints = New List(Of Point3d)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pPoints.Count
            End Get
        End Property

        ''' <summary>
        ''' Add returns nothing in this stub, whereas AutoCAD's Point3dCollection.Add returns the
        ''' index of the added point.
        ''' </summary>
        Friend Sub Add(point As Point3d)
            pPoints.Add(point)
        End Sub

        Friend ReadOnly Property Item(index As Integer) As Point3d
            Get
                Return pPoints(index)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            pPoints.Clear()
        End Sub

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pPoints.ToList().GetEnumerator()
        End Function
    End Class

    Public Class LineSegment2d
        Private ReadOnly pStart As Point2d
        Private ReadOnly pEnd As Point2d

        Friend Sub New(startPoint As Point2d, endPoint As Point2d)
            pStart = startPoint
            pEnd = endPoint
        End Sub

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return pStart
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point2d
            Get
                Return pEnd
            End Get
        End Property
    End Class

End Namespace
