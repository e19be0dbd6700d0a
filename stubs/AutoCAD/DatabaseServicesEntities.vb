' Stand-in for Autodesk.AutoCAD.DatabaseServices (entities): Entity, curves, hatch, texts, block references, viewport and their enums.

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Lineweights in hundredths of a millimetre.</summary>
    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Friend Module LineWeights
        Friend Function IsValid(value As LineWeight) As Boolean
            Return [Enum].IsDefined(GetType(LineWeight), value)
        End Function

        ''' <summary>The standard lineweight nearest to a value in hundredths of a millimetre (negative values kept as they are).</summary>
        Friend Function Nearest(hundredths As Integer) As LineWeight
            If hundredths < 0 Then Return CType(hundredths, LineWeight)
            Dim best As LineWeight = LineWeight.LineWeight000
            For Each v As LineWeight In [Enum].GetValues(GetType(LineWeight))
                If CInt(v) >= 0 AndAlso Math.Abs(CInt(v) - hundredths) < Math.Abs(CInt(best) - hundredths) Then best = v
            Next
            Return best
        End Function
    End Module

    Public Enum Intersect
        OnBothOperands = 0
    End Enum

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
    End Enum

    Public Enum HatchPatternType
        PreDefined = 1
    End Enum

    Public Enum HatchLoopTypes
        [Default] = 0
        Outermost = 16
    End Enum

    Public Enum TextHorizontalMode
        TextCenter = 1
    End Enum

    Public Enum TextVerticalMode
        TextVerticalMid = 2
    End Enum

    ''' <summary>Something drawn in a block: layer, colour, linetype, lineweight, transparency and geometry.</summary>
    Public MustInherit Class Entity
        Inherits DBObject

        Private pLayerId As ObjectId
        Private pColor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 256)
        Private pLinetype As String = "ByLayer"
        Private pLineWeight As LineWeight = LineWeight.ByLayer
        Private pTransparency As New Colors.Transparency(Colors.TransparencyMethod.ByLayer)

        ''' <summary>
        ''' AutoCAD's Layer can also be set by name; in this stub it is read-only, and the layer
        ''' changes only through LayerId, SetDatabaseDefaults or the internal loaders.
        ''' </summary>
        Public ReadOnly Property Layer As String
            Get
                Dim record As LayerTableRecord = TryCast(pLayerId.GetObjectDirect(), LayerTableRecord)
                If record Is Nothing Then Return "0"
                Return record.Name
            End Get
        End Property

        Public Property LayerId As ObjectId
            Get
                Return pLayerId
            End Get
            Set(value As ObjectId)
                AssertWriteEnabled()
                Dim record As LayerTableRecord = TryCast(value.GetObjectDirect(), LayerTableRecord)
                If record Is Nothing OrElse value.IsErased Then Throw New ArgumentException("eInvalidInput: not a layer.")
                If pDatabase IsNot Nothing AndAlso record.pDatabase IsNot pDatabase Then Throw New ArgumentException("eWrongDatabase")
                pLayerId = value
            End Set
        End Property

        Public Property ColorIndex As Integer
            Get
                Return pColor.ColorIndex
            End Get
            Set(value As Integer)
                AssertWriteEnabled()
                pColor = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        ''' <summary>
        ''' In AutoCAD, Color has a public setter. Here only code in the same assembly can set it,
        ''' and other callers must go through ColorIndex.
        ''' </summary>
        Public Property Color As Colors.Color
            Get
                Return pColor
            End Get
            Friend Set(value As Colors.Color)
                AssertWriteEnabled()
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                pColor = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return pLineWeight
            End Get
            Set(value As LineWeight)
                AssertWriteEnabled()
                If Not LineWeights.IsValid(value) Then Throw New ArgumentException("eInvalidInput: invalid lineweight " & CInt(value).ToString() & ".")
                pLineWeight = value
            End Set
        End Property

        ''' <summary>Linetype name; it must exist in the entity's (or the working) drawing.</summary>
        Public Property Linetype As String
            Get
                Return pLinetype
            End Get
            Set(value As String)
                AssertWriteEnabled()
                If String.IsNullOrEmpty(value) Then Throw New ArgumentException("eInvalidInput: empty linetype.")
                Dim db As Database = If(pDatabase, Database.WorkingDatabase)
                If db IsNot Nothing Then value = db.LinetypeTableDirect.RecordName(value)
                pLinetype = value
            End Set
        End Property

        Public Property Transparency As Colors.Transparency
            Get
                Return pTransparency
            End Get
            Set(value As Colors.Transparency)
                AssertWriteEnabled()
                pTransparency = value
            End Set
        End Property

        ''' <summary>Layer "0", colour, linetype, lineweight and transparency ByLayer, from the entity's (or the working) drawing.</summary>
        Public Sub SetDatabaseDefaults()
            ' AutoCAD's SetDatabaseDefaults takes the drawing's current layer, colour, linetype,
            ' lineweight and transparency settings. This stub always uses layer "0" and ByLayer
            ' values (colour index 256), and it leaves LayerId null when there is neither an
            ' owning nor a working drawing.
            AssertWriteEnabled()
            Dim db As Database = If(pDatabase, Database.WorkingDatabase)
            pLayerId = If(db Is Nothing, ObjectId.Null, db.LayerTableDirect.GetRecordId("0"))
            pColor = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 256)
            pLinetype = "ByLayer"
            pLineWeight = LineWeight.ByLayer
            pTransparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
        End Sub

        ''' <summary>Takes layer, colour, linetype, lineweight and transparency of another entity as they are.</summary>
        Friend Sub CopyEntityPropertiesFrom(other As Entity)
            AssertWriteEnabled()
            pLayerId = other.pLayerId
            pColor = other.pColor
            pLinetype = other.pLinetype
            pLineWeight = other.pLineWeight
            pTransparency = other.pTransparency
        End Sub

        ''' <summary>Sets layer, colour, linetype, lineweight and transparency as read from a drawing file (already checked).</summary>
        Friend Sub LoadProperties(layerId As ObjectId, color As Colors.Color, linetype As String, lineWeight As LineWeight, transparency As Colors.Transparency)
            pLayerId = layerId
            pColor = color
            pLinetype = linetype
            pLineWeight = lineWeight
            pTransparency = transparency
        End Sub

        ''' <summary>Extents, or no points for an entity without geometry.</summary>
        Friend Function ExtentCorners() As List(Of Point3d)
            Try
                Dim ext As Extents3d = ComputeExtents()
                Return New List(Of Point3d) From {ext.MinPoint, ext.MaxPoint}
            Catch ex As InvalidOperationException
                Return New List(Of Point3d)
            End Try
        End Function

        ''' <summary>Before the entity joins db: a missing layer becomes "0", layers and linetypes of another drawing are found by name.</summary>
        Friend Sub PrepareForDatabase(db As Database)
            Dim record As LayerTableRecord = TryCast(pLayerId.GetObjectDirect(), LayerTableRecord)
            If record Is Nothing Then
                pLayerId = db.LayerTableDirect.GetRecordId("0")
            ElseIf record.pDatabase IsNot db Then
                Dim same As ObjectId = db.LayerTableDirect.GetRecordId(record.Name)
                pLayerId = If(same.IsValid, same, db.LayerTableDirect.GetRecordId("0"))
            End If
            Dim lt As ObjectId = db.LinetypeTableDirect.GetRecordId(pLinetype)
            pLinetype = If(lt.IsValid, DirectCast(lt.GetObjectDirect(), SymbolTableRecord).Name, "ByLayer")
        End Sub

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Return ComputeExtents()
            End Get
        End Property

        Friend MustOverride Function ComputeExtents() As Extents3d

        Public Sub TransformBy(transform As Matrix3d)
            AssertWriteEnabled()
            TransformGeometry(transform)
        End Sub

        Friend MustOverride Sub TransformGeometry(transform As Matrix3d)

        ''' <summary>Outline used for intersections; by default the rectangle of the extents.</summary>
        Friend Overridable Function GetIntersectSegments() As List(Of CurveSegment)
            Dim ext As Extents3d = ComputeExtents()
            Dim z As Double = ext.MinPoint.Z
            Dim p1 As New Point3d(ext.MinPoint.X, ext.MinPoint.Y, z), p2 As New Point3d(ext.MaxPoint.X, ext.MinPoint.Y, z)
            Dim p3 As New Point3d(ext.MaxPoint.X, ext.MaxPoint.Y, z), p4 As New Point3d(ext.MinPoint.X, ext.MaxPoint.Y, z)
            Return New List(Of CurveSegment) From {CurveSegment.FromLine(p1, p2), CurveSegment.FromLine(p2, p3), CurveSegment.FromLine(p3, p4), CurveSegment.FromLine(p4, p1)}
        End Function

        ''' <summary>Adds to points where this entity meets the other in a plane parallel to XY (the plane must be one).</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, projectionPlane As Plane, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            If entityPointer Is Nothing Then Throw New ArgumentNullException(NameOf(entityPointer))
            If points Is Nothing Then Throw New ArgumentNullException(NameOf(points))
            ' AutoCAD finds true 3D intersections or projects onto any given plane. This stub
            ' throws for a plane that is not parallel to XY, and otherwise always meets the two
            ' outlines in XY, ignoring their Z values.
            If projectionPlane IsNot Nothing Then
                Dim n As Vector3d = projectionPlane.Normal
                If Math.Abs(n.X) > CurveSegment.Tolerance OrElse Math.Abs(n.Y) > CurveSegment.Tolerance Then Throw New ArgumentException("eInvalidInput: only projection planes parallel to XY are supported.")
            End If
            ' intersectType and both graphic-system markers are ignored, so every call behaves as
            ' OnBothOperands, whereas AutoCAD can also extend this entity, the argument or both.
            Dim others As List(Of CurveSegment) = entityPointer.GetIntersectSegments()
            For Each mine As CurveSegment In GetIntersectSegments()
                For Each other As CurveSegment In others
                    For Each t As Double In CurveMath.IntersectParameters(mine, other)
                        CurveMath.AddUniquePoint(points, mine.PointAt(t))
                    Next
                Next
            Next
        End Sub
    End Class

    ''' <summary>A curve made of line and arc segments.</summary>
    Public MustInherit Class Curve
        Inherits Entity

        Friend MustOverride Function GetSegments() As List(Of CurveSegment)

        ''' <summary>Curve parameter of point t on segment index (a polyline counts segment index plus fraction).</summary>
        Friend Overridable Function SegmentParameter(index As Integer, t As Double) As Double
            Return index + t
        End Function

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCurve()
            End Get
        End Property

        Friend MustOverride Function IsClosedCurve() As Boolean

        ''' <summary>Area enclosed by the curve (an open curve is closed by a straight line).</summary>
        Public ReadOnly Property Area As Double
            Get
                Return CurveMath.EnclosedArea(GetSegments())
            End Get
        End Property

        Friend Overrides Function GetIntersectSegments() As List(Of CurveSegment)
            Return GetSegments()
        End Function

        Friend Overrides Function ComputeExtents() As Extents3d
            Return Extents3d.FromPoints(GetSegments().SelectMany(Function(s) s.ExtentPoints()))
        End Function

        ''' <summary>The point of the curve nearest to the given one; extend prolongs the straight ends of open curves.</summary>
        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim segments As List(Of CurveSegment) = GetSegments()
            If segments.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry")
            Dim best As Point3d = segments(0).PointAt(0)
            Dim bestDistance As Double = Double.MaxValue
            For i As Integer = 0 To segments.Count - 1
                Dim s As CurveSegment = segments(i)
                Dim t As Double = s.ClosestParameter(givenPoint, False)
                If extend AndAlso Not Closed AndAlso Not s.IsArc Then
                    Dim free As Double = s.ClosestParameter(givenPoint, True)
                    If (i = 0 AndAlso free < 0) OrElse (i = segments.Count - 1 AndAlso free > 1) Then t = free
                End If
                Dim p As Point3d = s.PointAt(t)
                Dim d As Double = p.DistanceTo(givenPoint)
                If d < bestDistance Then
                    bestDistance = d
                    best = p
                End If
            Next
            Return best
        End Function

        ''' <summary>Parameter of a point on the curve; throws when the point is not on it.</summary>
        Public Function GetParameterAtPoint(point As Point3d) As Double
            Dim segments As List(Of CurveSegment) = GetSegments()
            Dim bestDistance As Double = Double.MaxValue
            Dim bestParameter As Double = 0
            For i As Integer = 0 To segments.Count - 1
                Dim t As Double = segments(i).ClosestParameter(point, False)
                Dim d As Double = segments(i).PointAt(t).DistanceTo(point)
                If d < bestDistance - CurveSegment.Tolerance Then
                    bestDistance = d
                    bestParameter = SegmentParameter(i, t)
                End If
            Next
            Dim tolerance As Double = 0.000001 * Math.Max(1, Math.Abs(point.X) + Math.Abs(point.Y) + Math.Abs(point.Z))
            If bestDistance > tolerance Then Throw New ArgumentException("eInvalidInput: the point is not on the curve.")
            Return bestParameter
        End Function
    End Class

    Public NotInheritable Class Line
        Inherits Curve

        Private pStart As Point3d
        Private pEnd As Point3d

        Public Sub New()
            pStart = Point3d.Origin
            pEnd = Point3d.Origin
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            pStart = pointer1
            pEnd = pointer2
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Public Property StartPoint As Point3d
            Get
                Return pStart
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pStart = value
            End Set
        End Property

        Public Property EndPoint As Point3d
            Get
                Return pEnd
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pEnd = value
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return pStart.DistanceTo(pEnd)
            End Get
        End Property

        ''' <summary>Direction in XY, counterclockwise from the X axis, in [0, 2π).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Return New Point2d(pStart.X, pStart.Y).GetVectorTo(New Point2d(pEnd.X, pEnd.Y)).Angle
            End Get
        End Property

        Friend Overrides Function IsClosedCurve() As Boolean
            Return False
        End Function

        Friend Overrides Function GetSegments() As List(Of CurveSegment)
            Return New List(Of CurveSegment) From {CurveSegment.FromLine(pStart, pEnd)}
        End Function

        ''' <summary>A line's parameter is the distance from its start point.</summary>
        Friend Overrides Function SegmentParameter(index As Integer, t As Double) As Double
            Return t * Length
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            pStart = transform.TransformPoint(pStart)
            pEnd = transform.TransformPoint(pEnd)
        End Sub
    End Class

    Public NotInheritable Class Polyline
        Inherits Curve

        Private pVertices As List(Of PolyVertex)
        Private pClosed As Boolean
        Private pElevation As Double

        Public Sub New()
            pVertices = New List(Of PolyVertex)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pVertices = New List(Of PolyVertex)(pVertices)
        End Sub

        Friend ReadOnly Property Vertices As List(Of PolyVertex)
            Get
                Return pVertices
            End Get
        End Property

        ''' <summary>
        ''' AutoCAD exposes Polyline.Elevation as a public read-write property. In this stub it is
        ''' internal and read-only, and it changes only when TransformBy moves the vertices.
        ''' </summary>
        Friend ReadOnly Property Elevation As Double
            Get
                Return pElevation
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            AssertWriteEnabled()
            If index < 0 OrElse index > pVertices.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            pVertices.Insert(index, New PolyVertex(pt, bulge, startWidth, endWidth))
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return pVertices.Count
            End Get
        End Property

        Public Shadows Property Closed As Boolean
            Get
                Return pClosed
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                pClosed = value
            End Set
        End Property

        Friend Overrides Function IsClosedCurve() As Boolean
            Return pClosed
        End Function

        Private ReadOnly Property SegmentCount As Integer
            Get
                If pVertices.Count < 2 Then Return 0
                Return If(pClosed, pVertices.Count, pVertices.Count - 1)
            End Get
        End Property

        Public Function GetSegmentType(index As Integer) As SegmentType
            If index < 0 OrElse index >= SegmentCount Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Dim p1 As Point2d = pVertices(index).Point
            Dim p2 As Point2d = pVertices((index + 1) Mod pVertices.Count).Point
            If p1.GetDistanceTo(p2) < CurveSegment.Tolerance Then Return SegmentType.Coincident
            If pVertices(index).Bulge <> 0 Then Return SegmentType.Arc
            Return SegmentType.Line
        End Function

        Public Function GetLineSegment2dAt(index As Integer) As LineSegment2d
            If GetSegmentType(index) <> SegmentType.Line Then Throw New InvalidOperationException("eInvalidInput: segment " & index.ToString() & " is not a line.")
            Return New LineSegment2d(pVertices(index).Point, pVertices((index + 1) Mod pVertices.Count).Point)
        End Function

        Friend Overrides Function GetSegments() As List(Of CurveSegment)
            If pVertices.Count = 1 Then Return New List(Of CurveSegment) From {CurveSegment.FromLine(pVertices(0).Point.To3d(pElevation), pVertices(0).Point.To3d(pElevation))}
            Return CurveMath.SegmentsOfVertices(pVertices, pClosed AndAlso pVertices.Count > 1, pElevation)
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            pVertices = CurveMath.TransformVertices(pVertices, pElevation, transform)
        End Sub
    End Class

    ''' <summary>An old-style 2D polyline (vertices with bulges). src/ only tests for the type; no drawing record creates one, so none is saved.</summary>
    Public NotInheritable Class Polyline2d
        Inherits Curve

        Private pVertices As List(Of PolyVertex)
        Private pClosed As Boolean
        Private pElevation As Double

        Friend Sub New(vertices As IEnumerable(Of PolyVertex), closed As Boolean, elevation As Double)
            pVertices = New List(Of PolyVertex)(vertices)
            pClosed = closed
            pElevation = elevation
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pVertices = New List(Of PolyVertex)(pVertices)
        End Sub

        Friend Overrides Function IsClosedCurve() As Boolean
            Return pClosed
        End Function

        Friend Overrides Function GetSegments() As List(Of CurveSegment)
            Return CurveMath.SegmentsOfVertices(pVertices, pClosed AndAlso pVertices.Count > 1, pElevation)
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            pVertices = CurveMath.TransformVertices(pVertices, pElevation, transform)
        End Sub
    End Class

    Public NotInheritable Class Circle
        Inherits Curve

        Private pCenter As Point3d
        Private pNormal As Vector3d
        Private pRadius As Double

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            ' The normal is stored but nothing reads it. Segments, extents, areas and
            ' intersections always treat the circle as lying in a plane parallel to XY, whereas
            ' AutoCAD places the circle in the plane of its normal.
            If radius < 0 Then Throw New ArgumentException("eInvalidInput: negative radius.")
            pCenter = center
            pNormal = normal
            pRadius = radius
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "CIRCLE"
            End Get
        End Property

        Public Property Center As Point3d
            Get
                Return pCenter
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pCenter = value
            End Set
        End Property

        ''' <summary>
        ''' AutoCAD's Radius is public and writable. Here it is internal and read-only, and only the
        ''' constructor and TransformBy set it.
        ''' </summary>
        Friend ReadOnly Property Radius As Double
            Get
                Return pRadius
            End Get
        End Property

        Public ReadOnly Property Diameter As Double
            Get
                Return 2 * pRadius
            End Get
        End Property

        Friend Overrides Function IsClosedCurve() As Boolean
            Return True
        End Function

        Friend Overrides Function GetSegments() As List(Of CurveSegment)
            Return New List(Of CurveSegment) From {CurveSegment.FullCircle(pCenter, pRadius)}
        End Function

        ''' <summary>A circle's parameter is the angle from the X axis.</summary>
        Friend Overrides Function SegmentParameter(index As Integer, t As Double) As Double
            Return CurveSegment.NormalizeAngle(2 * Math.PI * t)
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            If Not transform.KeepsXYPlane Then Throw New InvalidOperationException("eCannotTransform: only transforms that keep the XY plane are supported.")
            pRadius *= transform.UniformScaleXY
            pCenter = transform.TransformPoint(pCenter)
        End Sub
    End Class

    ''' <summary>One hatch boundary: a circle or a closed chain of vertices with bulges (copied from the boundary curves).</summary>
    Friend NotInheritable Class HatchLoop
        Friend ReadOnly LoopType As HatchLoopTypes
        Friend ReadOnly IsCircle As Boolean
        Friend ReadOnly Center As Point3d
        Friend ReadOnly Radius As Double
        Friend ReadOnly Vertices As List(Of PolyVertex)
        Friend ReadOnly Elevation As Double

        Friend Sub New(loopType As HatchLoopTypes, center As Point3d, radius As Double)
            Me.LoopType = loopType
            IsCircle = True
            Me.Center = center
            Me.Radius = radius
            Vertices = New List(Of PolyVertex)
            Elevation = center.Z
        End Sub

        Friend Sub New(loopType As HatchLoopTypes, vertices As List(Of PolyVertex), elevation As Double)
            Me.LoopType = loopType
            Me.Vertices = vertices
            Me.Elevation = elevation
        End Sub

        Friend Function Segments() As List(Of CurveSegment)
            If IsCircle Then Return New List(Of CurveSegment) From {CurveSegment.FullCircle(Center, Radius)}
            Return CurveMath.SegmentsOfVertices(Vertices, Vertices.Count > 2 OrElse Vertices.Any(Function(v) v.Bulge <> 0), Elevation)
        End Function

        Friend Function Area() As Double
            Return CurveMath.EnclosedArea(Segments())
        End Function

        Friend Function Transformed(m As Matrix3d) As HatchLoop
            If IsCircle Then
                If Not m.KeepsXYPlane Then Throw New InvalidOperationException("eCannotTransform: only transforms that keep the XY plane are supported.")
                Return New HatchLoop(LoopType, m.TransformPoint(Center), Radius * m.UniformScaleXY)
            End If
            Dim z As Double = Elevation
            Dim moved As List(Of PolyVertex) = CurveMath.TransformVertices(Vertices, z, m)
            Return New HatchLoop(LoopType, moved, z)
        End Function
    End Class

    Public NotInheritable Class Hatch
        Inherits Entity

        Private pPatternType As HatchPatternType
        Private pPatternName As String = ""
        Private pLoops As List(Of HatchLoop)
        Private pEvaluated As Boolean

        Public Sub New()
            pLoops = New List(Of HatchLoop)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "HATCH"
            End Get
        End Property

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pLoops = New List(Of HatchLoop)(pLoops)
        End Sub

        Friend ReadOnly Property PatternName As String
            Get
                Return pPatternName
            End Get
        End Property

        Friend ReadOnly Property Loops As List(Of HatchLoop)
            Get
                Return pLoops
            End Get
        End Property

        Friend Sub AddLoop(hatchLoop As HatchLoop)
            AssertWriteEnabled()
            pLoops.Add(hatchLoop)
        End Sub

        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            AssertWriteEnabled()
            If String.IsNullOrWhiteSpace(patName) Then Throw New ArgumentException("eInvalidInput: empty pattern name.")
            pPatternType = patType
            pPatternName = patName.Trim().ToUpperInvariant()
        End Sub

        ''' <summary>Copies the geometry of resident boundary curves into a loop, so the curves may be erased afterwards.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            AssertWriteEnabled()
            If dbObjIds Is Nothing OrElse dbObjIds.Count = 0 Then Throw New ArgumentException("eInvalidInput: no boundary objects.")
            Dim vertices As New List(Of PolyVertex)
            Dim elevation As Double = 0
            For i As Integer = 0 To dbObjIds.Count - 1
                Dim id As ObjectId = dbObjIds(i)
                Dim obj As DBObject = id.GetObjectDirect()
                If obj Is Nothing OrElse Not obj.IsResident Then Throw New InvalidOperationException("eNotInDatabase: hatch boundaries must be in the database.")
                If id.IsErased Then Throw New InvalidOperationException("eWasErased")
                If TypeOf obj Is Circle Then
                    If dbObjIds.Count <> 1 Then Throw New ArgumentException("eInvalidInput: a circle forms a loop on its own.")
                    Dim c As Circle = DirectCast(obj, Circle)
                    pLoops.Add(New HatchLoop(loopType, c.Center, c.Radius))
                    Return
                ElseIf TypeOf obj Is Polyline Then
                    Dim p As Polyline = DirectCast(obj, Polyline)
                    vertices.AddRange(p.Vertices)
                    elevation = p.Elevation
                ElseIf TypeOf obj Is Line Then
                    Dim l As Line = DirectCast(obj, Line)
                    vertices.Add(New PolyVertex(l.StartPoint.To2d(), 0, 0, 0))
                    ' With several boundary objects, only each line's start point is kept, so the
                    ' loop runs through those start points in the order of dbObjIds; a single line
                    ' contributes both ends. AutoCAD builds the loop from the boundary curves
                    ' themselves.
                    If dbObjIds.Count = 1 Then vertices.Add(New PolyVertex(l.EndPoint.To2d(), 0, 0, 0))
                    elevation = l.StartPoint.Z
                Else
                    Throw New ArgumentException("eInvalidInput: " & obj.GetType().Name & " cannot bound a hatch.")
                End If
            Next
            pLoops.Add(New HatchLoop(loopType, vertices, elevation))
            pEvaluated = False
        End Sub

        ''' <summary>Checks that every loop encloses an area (at least three vertices, or arcs); throws otherwise.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            ' AutoCAD computes the pattern lines to display here. This stub only validates the
            ' loops, ignores underEstimateNumLines and produces no fill geometry.
            AssertWriteEnabled()
            If pPatternName = "" Then Throw New InvalidOperationException("eInvalidInput: no hatch pattern set.")
            If pLoops.Count = 0 Then Throw New InvalidOperationException("eInvalidInput: the hatch has no loop.")
            For Each hl As HatchLoop In pLoops
                If Not hl.IsCircle Then
                    Dim distinct As Integer = hl.Vertices.Select(Function(v) v.Point).Distinct().Count()
                    Dim hasArcs As Boolean = hl.Vertices.Any(Function(v) v.Bulge <> 0)
                    If distinct < 2 OrElse (distinct < 3 AndAlso Not hasArcs) Then Throw New InvalidOperationException("eInvalidInput: a hatch loop needs at least three vertices.")
                End If
                If hl.Area() <= CurveSegment.Tolerance Then Throw New InvalidOperationException("eInvalidInput: a hatch loop encloses no area.")
            Next
            pEvaluated = True
        End Sub

        ''' <summary>Area of the first loop minus the further loops (islands).</summary>
        Friend ReadOnly Property Area As Double
            Get
                ' AutoCAD exposes Hatch.Area publicly. Here it is internal, and islands are
                ' handled by loop order alone: the first loop counts as the outer boundary and
                ' every later loop is subtracted, whatever its LoopType.
                If pLoops.Count = 0 Then Return 0
                Return Math.Max(0, pLoops(0).Area() - pLoops.Skip(1).Sum(Function(l) l.Area()))
            End Get
        End Property

        Friend Overrides Function GetIntersectSegments() As List(Of CurveSegment)
            Return pLoops.SelectMany(Function(l) l.Segments()).ToList()
        End Function

        Friend Overrides Function ComputeExtents() As Extents3d
            Return Extents3d.FromPoints(GetIntersectSegments().SelectMany(Function(s) s.ExtentPoints()))
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            pLoops = pLoops.Select(Function(l) l.Transformed(transform)).ToList()
        End Sub
    End Class

    ''' <summary>Single-line text. Width is estimated as 0.6 × height per character (the stand-in has no fonts).</summary>
    Public Class DBText
        Inherits Entity

        Friend Const CharacterWidthFactor As Double = 0.6

        Private pPosition As Point3d
        Private pAlignmentPoint As Point3d
        Private pHeight As Double
        Private pTextString As String = ""
        Private pRotation As Double
        Private pHorizontalMode As TextHorizontalMode
        Private pVerticalMode As TextVerticalMode

        Public Sub New()
            pHeight = 0
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Public Property Height As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                If value < 0 Then Throw New ArgumentException("eInvalidInput: negative text height.")
                pHeight = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return pTextString
            End Get
            Set(value As String)
                AssertWriteEnabled()
                pTextString = If(value, "")
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return pHorizontalMode
            End Get
            Set(value As TextHorizontalMode)
                AssertWriteEnabled()
                pHorizontalMode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return pVerticalMode
            End Get
            Set(value As TextVerticalMode)
                AssertWriteEnabled()
                pVerticalMode = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                pRotation = value
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pPosition = value
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return pAlignmentPoint
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pAlignmentPoint = value
            End Set
        End Property

        Friend ReadOnly Property TextWidth As Double
            Get
                Return pTextString.Length * pHeight * CharacterWidthFactor
            End Get
        End Property

        Friend ReadOnly Property IsLeftBaseline As Boolean
            Get
                Return CInt(pHorizontalMode) = 0 AndAlso CInt(pVerticalMode) = 0
            End Get
        End Property

        ''' <summary>Recomputes Position from AlignmentPoint for justified text (left/baseline text is left as it is).</summary>
        Public Sub AdjustAlignment(alignmentDatabase As Database)
            If alignmentDatabase Is Nothing Then Throw New ArgumentNullException(NameOf(alignmentDatabase))
            AssertWriteEnabled()
            If IsLeftBaseline Then Return
            Dim h As Integer = CInt(pHorizontalMode)
            Dim v As Integer = CInt(pVerticalMode)
            ' Aligned (3) and Fit (5) text keep their Position unchanged here, whereas AutoCAD
            ' derives the text's rotation and size from Position and AlignmentPoint for these
            ' modes.
            If h = 3 OrElse h = 5 Then Return
            Dim dx As Double = If(h = 1 OrElse h = 4, TextWidth / 2, If(h = 2, TextWidth, 0))
            ' Bottom alignment (vertical mode 1) gets the same zero offset as the baseline.
            ' AutoCAD places the bottom below the baseline by the font's descent, which this stub,
            ' having no fonts, does not model.
            Dim dy As Double = If(h = 4 OrElse v = 2, pHeight / 2, If(v = 3, pHeight, 0))
            Dim c As Double = Math.Cos(pRotation), s As Double = Math.Sin(pRotation)
            pPosition = New Point3d(pAlignmentPoint.X - (dx * c - dy * s), pAlignmentPoint.Y - (dx * s + dy * c), pAlignmentPoint.Z)
        End Sub

        Friend Overrides Function ComputeExtents() As Extents3d
            Dim c As Double = Math.Cos(pRotation), s As Double = Math.Sin(pRotation)
            Dim w As Double = TextWidth
            Dim corners As New List(Of Point3d)
            For Each corner As Point2d In {New Point2d(0, 0), New Point2d(w, 0), New Point2d(w, pHeight), New Point2d(0, pHeight)}
                corners.Add(New Point3d(pPosition.X + corner.X * c - corner.Y * s, pPosition.Y + corner.X * s + corner.Y * c, pPosition.Z))
            Next
            Return Extents3d.FromPoints(corners)
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            Dim yAxis As Vector3d = transform.TransformVector(New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0))
            pHeight *= yAxis.Length
            pRotation = CurveSegment.NormalizeAngle(pRotation + transform.RotationXY)
            pPosition = transform.TransformPoint(pPosition)
            pAlignmentPoint = transform.TransformPoint(pAlignmentPoint)
        End Sub
    End Class

    ''' <summary>An attribute of a block reference (its value is TextString).</summary>
    Public NotInheritable Class AttributeReference
        Inherits DBText

        Private pTag As String = ""

        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property

        Public ReadOnly Property Tag As String
            Get
                Return pTag
            End Get
        End Property

        Friend WriteOnly Property TagDirect As String
            Set(value As String)
                pTag = value
            End Set
        End Property

        ''' <summary>Takes tag, default value, text properties and layer of the definition, placed by the block transform.</summary>
        Friend Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            AssertWriteEnabled()
            pTag = definition.Tag
            CopyTextFrom(definition)
            TransformGeometry(blockTransform)
        End Sub

        Private Sub CopyTextFrom(definition As AttributeDefinition)
            TextString = definition.TextString
            Height = definition.Height
            Rotation = definition.Rotation
            Position = definition.Position
            AlignmentPoint = definition.AlignmentPoint
            HorizontalMode = definition.HorizontalMode
            VerticalMode = definition.VerticalMode
            CopyEntityPropertiesFrom(definition)
        End Sub
    End Class

    ''' <summary>An attribute definition (ATTDEF) inside a block: tag and default value (TextString).</summary>
    Friend NotInheritable Class AttributeDefinition
        Inherits DBText

        Private pTag As String = ""

        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Friend Property Tag As String
            Get
                Return pTag
            End Get
            Set(value As String)
                AssertWriteEnabled()
                If String.IsNullOrWhiteSpace(value) OrElse value.Contains(" ") Then Throw New ArgumentException("eInvalidInput: invalid attribute tag.")
                pTag = value
            End Set
        End Property
    End Class

    ''' <summary>Multi-line text; Contents carries the formatting codes, Text is the plain text.</summary>
    Public NotInheritable Class MText
        Inherits Entity

        Private pLocation As Point3d
        Private pTextHeight As Double
        Private pRotation As Double
        Private pContents As String

        Friend Sub New(location As Point3d, textHeight As Double, rotation As Double, contents As String)
            pLocation = location
            pTextHeight = textHeight
            pRotation = rotation
            pContents = If(contents, "")
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "MTEXT"
            End Get
        End Property

        Friend ReadOnly Property Location As Point3d
            Get
                Return pLocation
            End Get
        End Property

        Friend ReadOnly Property TextHeight As Double
            Get
                Return pTextHeight
            End Get
        End Property

        Friend ReadOnly Property Contents As String
            Get
                Return pContents
            End Get
        End Property

        Public ReadOnly Property Rotation As Double
            Get
                Return pRotation
            End Get
        End Property

        ''' <summary>Contents without formatting codes; \P becomes a line break.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim s As String = pContents.Replace("\\", ChrW(1)).Replace("\{", ChrW(2)).Replace("\}", ChrW(3))
                s = s.Replace("\P", vbCrLf).Replace("\~", " ")
                s = Global.System.Text.RegularExpressions.Regex.Replace(s, "\\[A-Za-z][^;\\{}]*;", "")
                s = Global.System.Text.RegularExpressions.Regex.Replace(s, "\\[LlOoKk]", "")
                s = s.Replace("{", "").Replace("}", "")
                Return s.Replace(ChrW(1), "\").Replace(ChrW(2), "{").Replace(ChrW(3), "}")
            End Get
        End Property

        Friend Overrides Function ComputeExtents() As Extents3d
            Dim lines As String() = Text.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim w As Double = lines.Max(Function(l) l.Length) * pTextHeight * DBText.CharacterWidthFactor
            ' Each extra line adds 5/3 of the text height, and widths come from character counts,
            ' not from AutoCAD's font metrics or the MText's own line-spacing settings.
            Dim h As Double = pTextHeight * (1 + (lines.Length - 1) * 5.0 / 3.0)
            Dim c As Double = Math.Cos(pRotation), s As Double = Math.Sin(pRotation)
            Dim corners As New List(Of Point3d)
            For Each corner As Point2d In {New Point2d(0, 0), New Point2d(w, 0), New Point2d(w, -h), New Point2d(0, -h)}
                corners.Add(New Point3d(pLocation.X + corner.X * c - corner.Y * s, pLocation.Y + corner.X * s + corner.Y * c, pLocation.Z))
            Next
            Return Extents3d.FromPoints(corners)
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            Dim yAxis As Vector3d = transform.TransformVector(New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0))
            pTextHeight *= yAxis.Length
            pRotation = CurveSegment.NormalizeAngle(pRotation + transform.RotationXY)
            pLocation = transform.TransformPoint(pLocation)
        End Sub
    End Class

    ''' <summary>The attribute references of a block reference, enumerated as ObjectIds (erased ones skipped).</summary>
    Public NotInheritable Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly pOwner As BlockReference

        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                Return pOwner.OwnedIds().Where(Function(id) Not id.IsErased).Count()
            End Get
        End Property

        ''' <summary>Adds a new attribute to the (resident, write-enabled) block reference; part of the current transaction.</summary>
        Friend Function AppendAttribute(attribute As AttributeReference) As ObjectId
            If pOwner.Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase: append the block reference first.")
            If Not pOwner.IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
            If attribute.IsResident Then Throw New InvalidOperationException("eAlreadyInDb")
            attribute.PrepareForDatabase(pOwner.Database)
            pOwner.Database.AddObject(attribute, 0, pOwner.ObjectId)
            pOwner.OwnedIds().Add(attribute.ObjectId)
            Dim tr As Transaction = Transaction.ContextFor(pOwner)
            If tr IsNot Nothing Then tr.RecordAdded(attribute)
            Return attribute.ObjectId
        End Function

        ''' <summary>Adds an attribute while a drawing is built (no transaction); handle 0 allocates one.</summary>
        Friend Function AppendAttributeDirect(attribute As AttributeReference, handle As Long) As ObjectId
            attribute.PrepareForDatabase(pOwner.Database)
            pOwner.Database.AddObject(attribute, handle, pOwner.ObjectId)
            pOwner.OwnedIds().Add(attribute.ObjectId)
            Return attribute.ObjectId
        End Function

        Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pOwner.OwnedIds().Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class BlockReference
        Inherits Entity

        Private pPosition As Point3d
        Private pBlockId As ObjectId
        Private pScale As Scale3d
        Private pRotation As Double
        Private pAttributeIds As List(Of ObjectId)

        Friend Sub New(position As Point3d, blockTableRecord As ObjectId)
            If Not TypeOf blockTableRecord.GetObjectDirect() Is BlockTableRecord Then Throw New ArgumentException("eInvalidInput: not a block definition.")
            pPosition = position
            pBlockId = blockTableRecord
            pScale = New Scale3d(1, 1, 1)
            pAttributeIds = New List(Of ObjectId)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        Friend Overrides Function OwnedIds() As List(Of ObjectId)
            Return pAttributeIds
        End Function

        Protected Overrides Sub DeepenCopy(forClone As Boolean)
            MyBase.DeepenCopy(forClone)
            pAttributeIds = If(forClone, New List(Of ObjectId), New List(Of ObjectId)(pAttributeIds))
        End Sub

        ''' <summary>
        ''' Position, ScaleFactors and Rotation are public read-write properties in AutoCAD. Here
        ''' Position changes only through TransformBy, and the other two setters are internal.
        ''' </summary>
        Public ReadOnly Property Position As Point3d
            Get
                Return pPosition
            End Get
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return pScale
            End Get
            Friend Set(value As Scale3d)
                AssertWriteEnabled()
                If value.X = 0 OrElse value.Y = 0 OrElse value.Z = 0 Then Throw New ArgumentException("eInvalidInput: zero scale factor.")
                pScale = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Friend Set(value As Double)
                AssertWriteEnabled()
                pRotation = value
            End Set
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBlockId
            End Get
        End Property

        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return DirectCast(pBlockId.GetObjectDirect(), BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Block coordinates to world: move the base point to the origin, scale, rotate about Z, move to Position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim basePoint As Point3d = Definition.Origin
                Return Matrix3d.Displacement(pPosition - Point3d.Origin) *
                       Matrix3d.Rotation(pRotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling3(pScale.X, pScale.Y, pScale.Z, Point3d.Origin) *
                       Matrix3d.Displacement(Point3d.Origin - basePoint)
            End Get
        End Property

        ''' <summary>The definition's entities, or for an xref the model space of the xref drawing (empty when not loaded).</summary>
        Private Function DefinitionEntities() As List(Of Entity)
            Dim btr As BlockTableRecord = Definition
            If btr.IsFromExternalReference Then
                If btr.XrefDatabase Is Nothing Then Return New List(Of Entity)
                Return btr.XrefDatabase.ModelSpaceDirect.Entities
            End If
            Return btr.Entities
        End Function

        ''' <summary>Transformed non-resident copies of the definition's entities, one level deep.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            If entitySet Is Nothing Then Throw New ArgumentNullException(NameOf(entitySet))
            If Definition.IsFromExternalReference Then Throw New InvalidOperationException("eCannotExplodeEntity: an xref cannot be exploded.")
            For Each piece As Entity In ExplodedPieces()
                entitySet.Add(piece)
            Next
        End Sub

        Private Function ExplodedPieces() As List(Of Entity)
            Dim m As Matrix3d = BlockTransform
            Dim pieces As New List(Of Entity)
            For Each e As Entity In DefinitionEntities()
                Dim copy As Entity = DirectCast(e.Clone(), Entity)
                copy.TransformGeometry(m)
                pieces.Add(copy)
            Next
            Return pieces
        End Function

        Private ReadOnly Property Attributes As List(Of AttributeReference)
            Get
                Return pAttributeIds.Where(Function(id) Not id.IsErased).Select(Function(id) DirectCast(id.GetObjectDirect(), AttributeReference)).ToList()
            End Get
        End Property

        Friend Overrides Function ComputeExtents() As Extents3d
            Dim pieces As List(Of Entity) = ExplodedPieces()
            pieces.AddRange(Attributes)
            Return Extents3d.FromPoints(pieces.SelectMany(Function(e) e.ExtentCorners()))
        End Function

        Friend Overrides Function GetIntersectSegments() As List(Of CurveSegment)
            Return ExplodedPieces().SelectMany(Function(e) e.GetIntersectSegments()).ToList()
        End Function

        ''' <summary>Moves, rotates and scales the reference (the transform must keep the XY plane); its attributes follow.</summary>
        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            If Not transform.KeepsXYPlane Then Throw New InvalidOperationException("eCannotTransform: only transforms that keep the XY plane are supported.")
            Dim basePoint As Point3d = Definition.Origin
            Dim combined As Matrix3d = transform * BlockTransform
            Dim rotation As Double = Math.Atan2(combined.Item(1, 0), combined.Item(0, 0))
            Dim c As Double = Math.Cos(rotation), s As Double = Math.Sin(rotation)
            Dim sx As Double = Math.Sqrt(combined.Item(0, 0) ^ 2 + combined.Item(1, 0) ^ 2)
            Dim sy As Double = -s * combined.Item(0, 1) + c * combined.Item(1, 1)
            Dim shear As Double = c * combined.Item(0, 1) + s * combined.Item(1, 1)
            If Math.Abs(shear) > CurveSegment.Tolerance * Math.Max(1, Math.Abs(sy)) Then Throw New InvalidOperationException("eCannotScaleNonUniformly")
            pPosition = combined.TransformPoint(basePoint)
            pRotation = CurveSegment.NormalizeAngle(rotation)
            pScale = New Scale3d(sx, sy, combined.Item(2, 2))
            For Each att As AttributeReference In Attributes
                OpenSubObjectForWrite(att)
                att.TransformGeometry(transform)
            Next
        End Sub
    End Class

    ''' <summary>A paper-space viewport onto model space.</summary>
    Public NotInheritable Class Viewport
        Inherits Entity

        Private pCenterPoint As Point3d
        Private pWidth As Double
        Private pHeight As Double
        Private pViewCenter As Point2d
        Private pCustomScale As Double
        Private pTwistAngle As Double
        Private pViewTarget As Point3d
        Private pViewDirection As Vector3d

        Friend Sub New(centerPoint As Point3d, width As Double, height As Double, viewCenter As Point2d, customScale As Double, twistAngle As Double, viewTarget As Point3d, viewDirection As Vector3d)
            pCenterPoint = centerPoint
            pWidth = width
            pHeight = height
            pViewCenter = viewCenter
            pCustomScale = customScale
            pTwistAngle = twistAngle
            pViewTarget = viewTarget
            pViewDirection = viewDirection
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "VIEWPORT"
            End Get
        End Property

        Public ReadOnly Property CenterPoint As Point3d
            Get
                Return pCenterPoint
            End Get
        End Property

        Public ReadOnly Property ViewCenter As Point2d
            Get
                Return pViewCenter
            End Get
        End Property

        Public ReadOnly Property CustomScale As Double
            Get
                Return pCustomScale
            End Get
        End Property

        Public ReadOnly Property TwistAngle As Double
            Get
                Return pTwistAngle
            End Get
        End Property

        Public ReadOnly Property ViewTarget As Point3d
            Get
                Return pViewTarget
            End Get
        End Property

        Public ReadOnly Property ViewDirection As Vector3d
            Get
                Return pViewDirection
            End Get
        End Property

        Friend Overrides Function ComputeExtents() As Extents3d
            Return Extents3d.FromPoints({New Point3d(pCenterPoint.X - pWidth / 2, pCenterPoint.Y - pHeight / 2, pCenterPoint.Z), New Point3d(pCenterPoint.X + pWidth / 2, pCenterPoint.Y + pHeight / 2, pCenterPoint.Z)})
        End Function

        Friend Overrides Sub TransformGeometry(transform As Matrix3d)
            Dim factor As Double = transform.UniformScaleXY
            pCenterPoint = transform.TransformPoint(pCenterPoint)
            pWidth *= factor
            pHeight *= factor
        End Sub
    End Class

End Namespace
