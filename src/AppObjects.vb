' Draws detector coverage hatches in AutoCAD: a circle of the detector's coverage radius is
' clipped against nearby border curves by casting rays from the detector point and stopping each
' ray at its nearest border hit. drawHatch does this once for an existing detector block
' reference, while BlockDrawJig repeats it on every cursor move as a live preview during a drag.
' Both paths follow the same steps. First they keep only borders whose enlarged extents contain
' the point and that at least one ray actually hits. Then they build a closed polyline from the
' shortened ray ends, hatch it, and record its area and the shortest hit distance. BorderItem
' supplies the cached extents test and reopens its curve in whichever transaction is passed in, so
' every curve access happens inside the caller's open transaction. drawHatch then writes the
' results into block attributes and object data, while the jig shows them as text and
' wall-distance lines.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

Public Class AppObjects

#Region "Hatch"
    ''' <summary>
    ''' Wraps one border curve with its ObjectId and the extents read at construction; the extents
    ''' are not refreshed, so a curve edited afterwards keeps its old bounding box here.
    ''' </summary>
    Public Class BorderItem
        Private pObjID As ObjectId
        Private pCurve As Curve = Nothing
        Private pCurveExtents As Extents3d

        ''' <summary>
        ''' Reads ObjectId and GeometricExtents from the curve immediately, so the curve must be
        ''' open and database resident when the item is created.
        ''' </summary>
        Public Sub New(ByRef Curve As Curve)
            pObjID = Curve.ObjectId
            pCurve = Curve
            pCurveExtents = Curve.GeometricExtents
        End Sub

        ''' <summary>
        ''' Inclusive 2D box test on the stored extents grown by Radius on every side, used as a
        ''' cheap pre-filter before any intersection work; Z is ignored. Example: extents
        ''' (0,0)-(10,10), Radius 3, point (12,5) passes because 12 &lt;= 13.
        ''' </summary>
        Public Function isPntInExtents(ByRef Pnt As Point3d, Radius As Double) As Boolean
            Dim isInExtents As Boolean = False
            If Pnt.X >= pCurveExtents.MinPoint.X - Radius Then
                If Pnt.X <= pCurveExtents.MaxPoint.X + Radius Then
                    If Pnt.Y >= pCurveExtents.MinPoint.Y - Radius Then
                        If Pnt.Y <= pCurveExtents.MaxPoint.Y + Radius Then
                            isInExtents = True
                        End If
                    End If
                End If
            End If

            Return isInExtents
        End Function

        ''' <summary>
        ''' Returns the cached curve, or reopens it read-only through TrAct when the cached object
        ''' is gone or disposed, so callers can use it after the transaction that built the item has
        ''' ended.
        ''' </summary>
        Public Function getCurve(TrAct As Transaction) As Curve
            If pCurve Is Nothing OrElse pCurve.IsDisposed Then
                pCurve = TrAct.GetObject(pObjID, OpenMode.ForRead)
            End If
            Return pCurve
        End Function

        ''' <summary>
        ''' Projects Pnt onto the curve without extending it, then compares the flattened XY
        ''' distance; the test is strict, so a distance exactly equal to Tolerance counts as off the
        ''' curve.
        ''' </summary>
        Public Function isPntOnCurve(ByRef TrAct As Transaction, Pnt As Point3d, Tolerance As Double) As Boolean
            Dim pIs As Boolean = False

            Dim pCurvePnt As Point3d = getCurve(TrAct).GetClosestPointTo(Pnt, False)
            Dim pCurvePnt2d As New Point2d(pCurvePnt.X, pCurvePnt.Y)
            Dim Pnt2d As New Point2d(Pnt.X, Pnt.Y)
            pIs = pCurvePnt2d.GetDistanceTo(Pnt2d) < Tolerance

            Return pIs
        End Function
    End Class

    ''' <summary>
    ''' Returns the new hatch's ObjectId, or ObjectId.Null when the block name matches no detector,
    ''' the detector has no coverage, or the clipped outline ends with two or fewer vertices. TrAct
    ''' must be open, and ModSp must be open for write because entities are appended to it.
    ''' </summary>
    Public Shared Function drawHatch(ByRef DetectorBlRefID As ObjectId, ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByRef BorderItems As List(Of BorderItem)) As ObjectId
        Dim pID As ObjectId = ObjectId.Null

        Dim pBlRef As BlockReference = TrAct.GetObject(DetectorBlRefID, OpenMode.ForRead)
        ' Flattened to Z = 0 so the rays and polygon vertices lie in the XY plane regardless of
        ' the block's elevation.
        Dim pInsertPnt As Point3d = New Point3d(pBlRef.Position.X, pBlRef.Position.Y, 0)

        Dim pDetectorType As AppConfigFile.DetectorType = AppConfigFile.getDetectorByBlockName(pBlRef.Name)
        If pDetectorType IsNot Nothing AndAlso pDetectorType.hasCoverage Then
            Dim pElev As Double = pDetectorType.ElevDefault
            ' The coverage radius comes from the detector's default elevation; pMinLen starts at
            ' this radius, so it remains the radius whenever no ray hits a border.
            Dim pRadius As Double = pDetectorType.getCovRadiusByElev(pElev, True)
            Dim pMinLen As Double = pRadius

            'Destination Layer of Hatch
            Dim pHatchPattern As String = "SOLID"
            Dim pDestLayerID As ObjectId
            ' Each mount type has its own hatch pattern and layer from the settings. For any other
            ' mount type, the pattern stays "SOLID" and pDestLayerID keeps its default value.
            Select Case pDetectorType.MountType
                Case AppConfigFile.DetectorType.MountingType.STD
                    pHatchPattern = My.Settings.AppConfig_DetectorSTD_HatchPattern
                    pDestLayerID = TORTERIOAcTools.createLayer(TrAct, DetectorBlRefID.Database, My.Settings.AppConfig_DetectorSTD_HatchLayer, My.Settings.AppConfig_DetectorSTD_HatchLayerColor, -1, 0, "", True, True, My.Settings.AppConfig_DetectorSTD_HatchLayerTransparency)
                Case AppConfigFile.DetectorType.MountingType.ZWB
                    pHatchPattern = My.Settings.AppConfig_DetectorZWB_HatchPattern
                    pDestLayerID = TORTERIOAcTools.createLayer(TrAct, DetectorBlRefID.Database, My.Settings.AppConfig_DetectorZWB_HatchLayer, My.Settings.AppConfig_DetectorZWB_HatchLayerColor, -1, 0, "", True, True, My.Settings.AppConfig_DetectorZWB_HatchLayerTransparency)
                Case AppConfigFile.DetectorType.MountingType.ZWD
                    pHatchPattern = My.Settings.AppConfig_DetectorZWD_HatchPattern
                    pDestLayerID = TORTERIOAcTools.createLayer(TrAct, DetectorBlRefID.Database, My.Settings.AppConfig_DetectorZWD_HatchLayer, My.Settings.AppConfig_DetectorZWD_HatchLayerColor, -1, 0, "", True, True, My.Settings.AppConfig_DetectorZWD_HatchLayerTransparency)
            End Select

            'Calculate Circle
            Dim fCircle1 As New Circle(pBlRef.Position, Vector3d.ZAxis, pRadius)
            ' Collects only the borders that a coverage ray really crosses. Passing the extents
            ' test alone is not enough, since a box corner can come within the radius while the
            ' curve itself stays outside the circle.
            Dim fBorderObjs As New List(Of BorderItem)
            If BorderItems IsNot Nothing Then
                For Each vBorderItem In BorderItems
                    If vBorderItem.isPntInExtents(pInsertPnt, pRadius) Then
                        Dim pLine As New Line(pInsertPnt, pInsertPnt)
                        Dim pIntersectPoints As Point3dCollection = Nothing
                        ' The segmentation setting is in degrees and is converted to radians.
                        ' Example: 10 becomes 0.1745 rad, giving roughly 36 rays around the full
                        ' turn. The value must be positive for the angle loop to advance.
                        Dim pAngle As Double = My.Settings.AppConfig_Detector_HatchSegmentationAngle / 180 * Math.PI
                        For i As Double = 0 To Math.PI * 2 Step pAngle
                            pLine.EndPoint = AppToolsInternal.getPolarPoint(pInsertPnt, i, pRadius)
                            pIntersectPoints = New Point3dCollection
                            vBorderItem.getCurve(TrAct).IntersectWith(pLine, Intersect.OnBothOperands, New Plane, pIntersectPoints, IntPtr.Zero, IntPtr.Zero)
                            If pIntersectPoints IsNot Nothing AndAlso pIntersectPoints.Count > 0 Then
                                If pIntersectPoints.Count > 0 Then
                                    fBorderObjs.Add(vBorderItem)
                                    ' Leaves only the angle loop, so each border is added at most
                                    ' once, as soon as any ray hits it.
                                    Exit For
                                Else
                                    pIntersectPoints.Dispose()
                                    pIntersectPoints = Nothing
                                End If
                            End If
                        Next
                        pLine.Dispose()
                        pLine = Nothing
                    End If
                Next
            End If
            Dim pArea As Double = 0

            Dim pHatch As Hatch = Nothing
            If fBorderObjs.Count > 0 Then
                'Calculate Circle with Borders
                Dim vPoly As New Polyline
                Dim pAngle As Double = My.Settings.AppConfig_Detector_HatchSegmentationAngle / 180 * Math.PI
                ' Vertex order follows the ray angles, so the resulting outline is star-shaped
                ' around the detector point.
                For fWinkel As Double = 0 To Math.PI * 2 Step pAngle
                    Dim vLine As New Line(pInsertPnt, AppToolsInternal.getPolarPoint(pInsertPnt, fWinkel, pRadius))
                    For Each vBorderItem In fBorderObjs
                        Dim pIntersectPoints As New Point3dCollection
                        vLine.IntersectWith(vBorderItem.getCurve(TrAct), Intersect.OnBothOperands, New Plane, pIntersectPoints, IntPtr.Zero, IntPtr.Zero)
                        If pIntersectPoints IsNot Nothing AndAlso pIntersectPoints.Count > 0 Then
                            For Each vPnt As Point3d In pIntersectPoints
                                Dim fDist As Double = pInsertPnt.DistanceTo(vPnt)
                                ' Each accepted hit shortens vLine, which tightens the bound for
                                ' later hits. After all borders are checked, the endpoint is the
                                ' nearest hit beyond the start point. Example: hits at 4 and 2.5
                                ' on a ray of radius 6 leave the ray at 2.5.
                                If fDist > 0 AndAlso fDist < vLine.Length Then
                                    vLine.EndPoint = vPnt
                                End If
                                ' pMinLen tracks the shortest hit over all rays, without the > 0
                                ' guard, so a border passing through the detector point itself
                                ' yields 0.
                                If fDist < pMinLen Then
                                    pMinLen = fDist
                                End If
                            Next
                        End If
                        If pIntersectPoints IsNot Nothing Then
                            pIntersectPoints.Dispose()
                            pIntersectPoints = Nothing
                        End If
                    Next
                    ' Inserting at index 0 reverses the ray order, but the closed outline covers
                    ' the same area either way.
                    vPoly.AddVertexAt(0, New Point2d(vLine.EndPoint.X, vLine.EndPoint.Y), 0, 0, 0)
                    vLine.Dispose()
                Next

                ' Fewer than three vertices cannot enclose an area; pHatch then stays Nothing, so
                ' no attributes or object data are written.
                If vPoly.NumberOfVertices > 2 Then
                    vPoly.Closed = True
                    ' The polyline must be in the database before AppendLoop can reference it by
                    ' ObjectId.
                    ModSp.AppendEntity(vPoly)
                    TrAct.AddNewlyCreatedDBObject(vPoly, True)

                    'Hatchen
                    pHatch = New Hatch
                    pHatch.SetDatabaseDefaults()
                    pHatch.SetHatchPattern(HatchPatternType.PreDefined, pHatchPattern)
                    pHatch.LayerId = pDestLayerID
                    pHatch.ColorIndex = 256
                    pHatch.Linetype = "byLayer"
                    pHatch.LineWeight = LineWeight.ByLayer
                    pHatch.Transparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
                    Dim vObjColl As New ObjectIdCollection
                    vObjColl.Add(vPoly.ObjectId)
                    pHatch.AppendLoop(HatchLoopTypes.Default, vObjColl)
                    ModSp.AppendEntity(pHatch)
                    TrAct.AddNewlyCreatedDBObject(pHatch, True)

                    pID = pHatch.ObjectId

                    ' The area is read before the boundary polyline is erased; after that, only
                    ' the hatch remains in the drawing.
                    pArea = vPoly.Area
                    vPoly.Erase()
                    vPoly = Nothing
                Else
                    pArea = 0
                End If
            Else
                'Only Circle
                ModSp.AppendEntity(fCircle1)
                TrAct.AddNewlyCreatedDBObject(fCircle1, True)

                'Hatchen
                pHatch = New Hatch
                pHatch.SetHatchPattern(HatchPatternType.PreDefined, pHatchPattern)
                pHatch.SetDatabaseDefaults()
                pHatch.LayerId = pDestLayerID
                pHatch.ColorIndex = 256
                pHatch.Linetype = "byLayer"
                pHatch.LineWeight = LineWeight.ByLayer
                pHatch.Transparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
                Dim vObjColl As New ObjectIdCollection(New ObjectId() {fCircle1.ObjectId})
                pHatch.AppendLoop(HatchLoopTypes.Outermost, vObjColl)
                ModSp.AppendEntity(pHatch)
                TrAct.AddNewlyCreatedDBObject(pHatch, True)

                pID = pHatch.ObjectId

                pArea = fCircle1.Area()
                fCircle1.Erase()
                fCircle1 = Nothing
            End If

            If pHatch IsNot Nothing Then
                ' The attribute is written only when a target tag name is configured; a blank
                ' setting skips it.
                If My.Settings.AppConfig_CoverArea_DestAtt.Trim.Length > 0 Then
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, pBlRef.AttributeCollection, My.Settings.AppConfig_CoverArea_DestAtt, DetectorJIG.BlockDrawJig.AreaStr(pArea), False, False)
                End If
                If My.Settings.AppConfig_MinLenRay_DestAtt.Trim.Length > 0 Then
                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, pBlRef.AttributeCollection, My.Settings.AppConfig_MinLenRay_DestAtt, DetectorJIG.BlockDrawJig.MinLenStr(pMinLen), False, False)
                End If

                ' The object data is built from the block reference's geometry and attached to the
                ' new hatch. A missing data object or a failed write only produces a message; the
                ' hatch is kept and its ObjectId is still returned.
                Dim pEEDdata As AppConfigFile.DetectorType.EEDdata = AppConfigFile.DetectorType.EEDdata.createEEDFromBlRefGeom(pDetectorType, TrAct, DetectorBlRefID)
                Dim pEEDset As Boolean
                If pEEDdata IsNot Nothing Then
                    pEEDset = pEEDdata.writeEED(TrAct, pDetectorType, DetectorBlRefID, pHatch.ObjectId)
                Else
                    pEEDset = False
                End If
                If Not pEEDset Then
                    MessageAdd("Error assigning object data to hatch.", "TORTERIO.EldeFen.AppObjects.drawHatch", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
            End If
        ElseIf pDetectorType Is Nothing Then
            MessageAdd("Blockname does not match to a Detector in the Config ('" & pBlRef.Name & "').", "TORTERIO.EldeFen.AppObjects.drawHatch", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
        End If

        Return pID
    End Function

    Public Class DetectorJIG
        ''' <summary>
        ''' JIG and Draw Of Detector-Coverage
        ''' </summary>
        ''' <remarks></remarks>
        Public Class BlockDrawJig
            Inherits DrawJig

            Private pTrAct As Transaction = Nothing
            Private pModSp As BlockTableRecord = Nothing
            ''' <summary>
            ''' The last sampled cursor point; it starts at the origin, so a first sample exactly at
            ''' the origin reports no change.
            ''' </summary>
            Private pBasePt As Point3d = Point3d.Origin

            Private pBorderObjs As List(Of BorderItem) = Nothing
            ''' <summary>
            ''' Curves whose nearby intersections are ignored. A hit lying within pTolerance of one
            ''' of these curves neither clips a ray nor counts toward MinLen.
            ''' </summary>
            Private pBorderIgnoreObjs As List(Of BorderItem) = Nothing
            ''' <summary>
            ''' Serves two purposes: the on-curve distance for ignored borders, and the minimum
            ''' polygon area below which no hatch is built.
            ''' </summary>
            Private pTolerance As Double = 0
            Private pRadius As Double = 0
            ''' <summary>
            ''' Any negative value disables wall-distance lines, because a ray length can never be
            ''' below it.
            ''' </summary>
            Private pDistMinToWall As Double = -1 'no distance
            Private pCircle1 As Circle = Nothing
            Private pHatchPattern As String = "SOLID"
            ''' <summary>
            ''' Read once when the jig is constructed, so a settings change takes effect only for a
            ''' new jig.
            ''' </summary>
            Private pHatchSegAngle As Double = My.Settings.AppConfig_Detector_HatchSegmentationAngle / 180 * Math.PI
            Private pHatch As Hatch = Nothing
            Private pArea As Double
            Private pMinLen As Double
            Private pDestLayerID As ObjectId

            Private pOpts As JigPromptPointOptions

            ''' <summary>
            ''' Wall-distance lines built by the latest createHatch call. pOffsetObjectsPrev holds
            ''' the ones drawn in the previous frame, so WorldDraw can erase them before drawing the
            ''' new set.
            ''' </summary>
            Private pOffsetObjects As DBObjectCollection = Nothing
            ''' <summary>
            ''' One entry per used segment, in the form "handle,segmentIndex,L|R"; it ensures each
            ''' border segment gets at most one distance line per frame.
            ''' </summary>
            Private pOffsetSegmentInfos As List(Of String) = Nothing
            Private pOffsetObjectsPrev As DBObjectCollection = Nothing

            ''' <summary>
            ''' TrAct and ModSp must remain open for the whole drag, because every frame appends
            ''' polylines and lines through them. DestLayerID is used as the layer of every preview
            ''' hatch.
            ''' </summary>
            Public Function StartJig(ByRef BorderObjs As List(Of BorderItem), ByRef BorderIgnoreObjs As List(Of BorderItem), Radius As Double, DistMinToWall As Double, ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByRef DestLayerID As ObjectId, Tolerance As Double) As PromptPointResult
                pTrAct = TrAct
                pModSp = ModSp
                pBorderObjs = BorderObjs
                pBorderIgnoreObjs = BorderIgnoreObjs
                pTolerance = Tolerance
                pRadius = Radius
                pDistMinToWall = DistMinToWall

                'HatchLayer
                pDestLayerID = DestLayerID

                pOpts = New JigPromptPointOptions("Punkt zeigen: ")
                ' The preview circle is added to the database so the circle-only hatch in
                ' createHatch can reference its ObjectId. WorldDraw moves its center on every
                ' frame.
                pCircle1 = New Circle(pOpts.BasePoint, Vector3d.ZAxis, pRadius)

                pModSp.AppendEntity(pCircle1)
                pTrAct.AddNewlyCreatedDBObject(pCircle1, True)

                Dim res As PromptPointResult = AcadDocEditor_Current.Drag(Me)
                ' The preview circle is erased after the drag whatever the result, so only the
                ' caller's later actions leave lasting entities.
                pCircle1.Erase()
                pCircle1 = Nothing

                Return res
            End Function

            Public ReadOnly Property HatchResult As Hatch
                Get
                    Return pHatch
                End Get
            End Property

            Public ReadOnly Property Area As Double
                Get
                    Return pArea
                End Get
            End Property

            ''' <summary>
            ''' Formats with the configured pattern, or "0.00" when none is set. Example: 78.5398
            ''' becomes "78.54".
            ''' </summary>
            Public Shared Function AreaStr(AreaValue As Double) As String
                Dim formatStr As String = "0.00"
                If My.Settings.AppConfig_CoverArea_Format.Trim.Length > 0 Then
                    formatStr = My.Settings.AppConfig_CoverArea_Format.Trim
                End If
                Return Format(AreaValue, formatStr)
            End Function

            Public ReadOnly Property MinLen As Double
                Get
                    Return pMinLen
                End Get
            End Property

            Public Shared Function MinLenStr(MinDistValue As Double) As String
                Dim formatStr As String = "0.00"
                If My.Settings.AppConfig_MinLenRay_Format.Trim.Length > 0 Then
                    formatStr = My.Settings.AppConfig_MinLenRay_Format.Trim
                End If
                Return Format(MinDistValue, formatStr)
            End Function

            ''' <summary>
            ''' Returning NoChange for an unchanged point suppresses WorldDraw, so the ray casting
            ''' and hatch rebuild run only when the cursor actually moves.
            ''' </summary>
            Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
                Dim pointRes As PromptPointResult = prompts.AcquirePoint(pOpts)

                If pointRes.Value.IsEqualTo(pBasePt) Then
                    Return SamplerStatus.NoChange
                Else
                    pBasePt = pointRes.Value
                End If

                Return SamplerStatus.OK
            End Function

            ''' <summary>
            ''' The circle center must be moved before createHatch runs, because the circle-only
            ''' branch hatches and measures pCircle1 at its current position.
            ''' </summary>
            Protected Overrides Function WorldDraw(ByVal draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
                pCircle1.Center = New Point3d(pBasePt.X, pBasePt.Y, pBasePt.Z)
                draw.Geometry.Draw(pCircle1)

                'Hatch draw
                Dim pHatch As Hatch = createHatch(pBasePt, pTrAct, pModSp, pDestLayerID)
                If pHatch IsNot Nothing Then
                    draw.Geometry.Draw(pHatch)

                    'draw Offset-Objects
                    If pOffsetObjectsPrev IsNot Nothing Then
                        ' These lines were added to the database in the previous frame, so erasing
                        ' them removes last frame's preview before the new set is drawn.
                        For Each vObj As Entity In pOffsetObjectsPrev
                            vObj.Erase()
                        Next
                        pOffsetObjectsPrev.Clear()
                        pOffsetObjectsPrev.Dispose()
                    End If
                    pOffsetObjectsPrev = New DBObjectCollection

                    If pOffsetObjects IsNot Nothing AndAlso pOffsetObjects.Count > 0 Then
                        For Each vEnt As Entity In pOffsetObjects
                            Try
                                draw.Geometry.Draw(vEnt)
                                ' Each line is remembered for erasure only after it draws without
                                ' an exception; a line that fails is neither shown nor erased on
                                ' the next frame.
                                AcadDocument_Current.TransactionManager.FlushGraphics()
                                pOffsetObjectsPrev.Add(vEnt)
                            Catch ex As Exception

                            End Try
                        Next
                    End If

                    'Text draw
                    Dim pView As ViewTableRecord = AcadDocEditor_Current.GetCurrentView
                    Dim fText1 As New DBText
                    ' Text height follows the current view, so the label keeps a constant screen
                    ' size. Example: a view height of 100 gives a height of 2.
                    fText1.Height = pView.Height / 50

                    fText1.TextString = AreaStr(Me.Area) & " / " & MinLenStr(Me.MinLen)
                    fText1.HorizontalMode = TextHorizontalMode.TextCenter
                    fText1.VerticalMode = TextVerticalMode.TextVerticalMid

                    ' Negating the view twist keeps the label horizontal on screen in a rotated
                    ' view.
                    fText1.Rotation = -pView.ViewTwist
                    fText1.Position = pCircle1.Center
                    fText1.AlignmentPoint = pCircle1.Center
                    fText1.AdjustAlignment(pCircle1.Database)
                    fText1.ColorIndex = 7
                    pView = Nothing

                    draw.Geometry.Draw(fText1)
                    fText1.Dispose()
                End If
                ' Stores the newest hatch, or Nothing, so HatchResult reflects the last frame and
                ' the next createHatch call can dispose it.
                Me.pHatch = pHatch

                Return False
            End Function

            ''' <summary>
            ''' Computes the preview for one cursor point and also sets pArea, pMinLen,
            ''' pOffsetObjects and pOffsetSegmentInfos as side effects that WorldDraw and the
            ''' properties read. The returned hatch is not appended to the database.
            ''' </summary>
            Private Function createHatch(ByRef Pnt As Point3d, ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByRef DestLayID As ObjectId) As Hatch
                Dim pHatch As Hatch = Nothing

                ' Reset on every call, so MinLen describes only the current cursor position.
                pMinLen = pRadius

                If Me.pHatch IsNot Nothing Then
                    Me.pHatch.Dispose()
                    Me.pHatch = Nothing
                End If

                ' This filtering repeats the drawHatch step: a border is kept only if its extents
                ' are near and at least one ray actually crosses it.
                Dim fBorderObjs As New List(Of BorderItem)
                If pBorderObjs IsNot Nothing Then
                    For Each vBorderItem In pBorderObjs
                        If vBorderItem.isPntInExtents(Pnt, pRadius) Then
                            Dim pLine As New Line(Pnt, Pnt)
                            Dim pIntersectPoints As Point3dCollection = Nothing
                            For i As Double = 0 To Math.PI * 2 Step pHatchSegAngle
                                pLine.EndPoint = AppToolsInternal.getPolarPoint(Pnt, i, pRadius)
                                pIntersectPoints = New Point3dCollection
                                vBorderItem.getCurve(TrAct).IntersectWith(pLine, Intersect.OnBothOperands, New Plane, pIntersectPoints, IntPtr.Zero, IntPtr.Zero)
                                If pIntersectPoints IsNot Nothing AndAlso pIntersectPoints.Count > 0 Then
                                    If pIntersectPoints.Count > 0 Then
                                        fBorderObjs.Add(vBorderItem)
                                        Exit For
                                    Else
                                        pIntersectPoints.Dispose()
                                        pIntersectPoints = Nothing
                                    End If
                                End If
                            Next
                            pLine.Dispose()
                        End If
                    Next
                End If

                Dim fBorderIgnoreObjs As New List(Of BorderItem)
                If pBorderIgnoreObjs IsNot Nothing Then
                    For Each vBorderItem In pBorderIgnoreObjs
                        If vBorderItem.isPntInExtents(Pnt, pRadius) Then
                            Dim pLine As New Line(Pnt, Pnt)
                            Dim pIntersectPoints As Point3dCollection = Nothing
                            For i As Double = 0 To Math.PI * 2 Step pHatchSegAngle
                                pLine.EndPoint = AppToolsInternal.getPolarPoint(Pnt, i, pRadius)
                                pIntersectPoints = New Point3dCollection
                                vBorderItem.getCurve(TrAct).IntersectWith(pLine, Intersect.OnBothOperands, New Plane, pIntersectPoints, IntPtr.Zero, IntPtr.Zero)
                                If pIntersectPoints IsNot Nothing AndAlso pIntersectPoints.Count > 0 Then
                                    If pIntersectPoints.Count > 0 Then
                                        fBorderIgnoreObjs.Add(vBorderItem)
                                        Exit For
                                    Else
                                        pIntersectPoints.Dispose()
                                        pIntersectPoints = Nothing
                                    End If
                                End If
                            Next
                            pLine.Dispose()
                        End If
                    Next
                End If

                If fBorderObjs.Count > 0 Then
                    'Calculate Circle with Borders
                    Dim pPoly As New Polyline
                    ' Cleared per call; the previous frame's lines remain reachable through
                    ' pOffsetObjectsPrev for erasure.
                    pOffsetObjects = Nothing
                    pOffsetSegmentInfos = Nothing
                    For pWinkel As Double = 0 To Math.PI * 2 Step pHatchSegAngle
                        Dim pLine As New Line(Pnt, AppToolsInternal.getPolarPoint(Pnt, pWinkel, pRadius))
                        Dim fBorderItemCur As BorderItem = Nothing
                        For Each vBorderItem In fBorderObjs
                            Dim pIntersectPoints As New Point3dCollection
                            pLine.IntersectWith(vBorderItem.getCurve(TrAct), Intersect.OnBothOperands, New Plane, pIntersectPoints, IntPtr.Zero, IntPtr.Zero)
                            If pIntersectPoints IsNot Nothing AndAlso pIntersectPoints.Count > 0 Then
                                ' Each hit is first checked against every ignored border. A hit on
                                ' any of them is skipped entirely, so the ray passes through that
                                ' spot.
                                For Each vPnt As Point3d In pIntersectPoints

                                    'check Point On border or not
                                    Dim PntIsOnBorder As Boolean = False
                                    If pBorderIgnoreObjs IsNot Nothing Then
                                        For Each vBorderItemIgnore In pBorderIgnoreObjs
                                            If vBorderItemIgnore.isPntOnCurve(TrAct, vPnt, pTolerance) Then
                                                PntIsOnBorder = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If Not PntIsOnBorder Then
                                        Dim fDist As Double = Pnt.DistanceTo(vPnt)
                                        ' Among the accepted hits, the nearest one both shortens
                                        ' the ray and records which border clipped it, so the
                                        ' distance-line logic below knows which curve to offset.
                                        If fDist > 0 AndAlso fDist < pLine.Length Then
                                            fBorderItemCur = vBorderItem
                                            pLine.EndPoint = vPnt
                                        End If
                                        If fDist < pMinLen Then
                                            pMinLen = fDist
                                        End If
                                    End If
                                Next
                            End If
                            If pIntersectPoints IsNot Nothing Then
                                pIntersectPoints.Dispose()
                                pIntersectPoints = Nothing
                            End If
                        Next

                        ' The ray ended closer to a border than the required wall distance. The
                        ' vertex is still added, and an offset line is built to show the limit on
                        ' that border segment.
                        If pLine.Length < pDistMinToWall Then
                            pPoly.AddVertexAt(0, New Point2d(pLine.EndPoint.X, pLine.EndPoint.Y), 0, 0, 0)

                            'Offset-Line
                            Dim fCurve As Curve = fBorderItemCur.getCurve(TrAct)
                            Dim pCurveHandle As String = Hex(fCurve.Handle.Value).ToUpper
                            ' A Line's parameter is a length along it; a Line is one segment.
                            Dim pSegIdx As Double = If(TypeOf fCurve Is DatabaseServices.Line, 0, fCurve.GetParameterAtPoint(pLine.EndPoint))

                            'take Integer when parameter from Polyline
                            Dim pSegmentIdx As Integer = CInt(pSegIdx - 0.499999)
                            ' The trailing comma keeps the prefix test exact. Without it, key
                            ' "1A,1" would also match an entry for segment 12, "1A,12,L".
                            Dim pSegmentKey As String = pCurveHandle & "," & pSegmentIdx.ToString & ","
                            If pOffsetSegmentInfos Is Nothing OrElse Not pOffsetSegmentInfos.Exists(Function(vInfo) vInfo.StartsWith(pSegmentKey)) Then
                                'only use one distance line per Segment
                                Dim pIsLineSegmentOkay As Boolean = False
                                Dim pStartPnt As Point2d
                                Dim pEndPnt As Point2d
                                ' Offset lines are built only for straight pieces: a whole Line,
                                ' or a line segment of a Polyline. Arc segments, Polyline2d and
                                ' other curve types produce no distance line.
                                If TypeOf fCurve Is DatabaseServices.Line Then
                                    Dim fLine As DatabaseServices.Line = CType(fCurve, DatabaseServices.Line)
                                    pStartPnt = New Point2d(fLine.StartPoint.X, fLine.StartPoint.Y)
                                    pEndPnt = New Point2d(fLine.EndPoint.X, fLine.EndPoint.Y)
                                    pIsLineSegmentOkay = True
                                ElseIf TypeOf fCurve Is DatabaseServices.Polyline Then
                                    Dim fPoly As DatabaseServices.Polyline = CType(fCurve, DatabaseServices.Polyline)
                                    Dim pSegmType As SegmentType = fPoly.GetSegmentType(pSegmentIdx)
                                    If SegmentType.Line = pSegmType Then
                                        Dim pLineSeg As LineSegment2d = fPoly.GetLineSegment2dAt(pSegmentIdx)
                                        pStartPnt = pLineSeg.StartPoint
                                        pEndPnt = pLineSeg.EndPoint
                                        pIsLineSegmentOkay = True
                                    Else
                                        pIsLineSegmentOkay = False
                                    End If
                                ElseIf TypeOf fCurve Is DatabaseServices.Polyline2d Then
                                    pIsLineSegmentOkay = False
                                End If
                                If pIsLineSegmentOkay Then
                                    ' Both parallels are built at pDistMinToWall, one on each side
                                    ' of the segment, and the side nearer the detector point is
                                    ' kept. Example: segment (0,0)-(10,0), point (5,3), distance 1
                                    ' gives left y=1 (distance 2) and right y=-1 (distance 4), so
                                    ' "L" is chosen.
                                    Dim pWinkelCur As Double = pStartPnt.GetVectorTo(pEndPnt).Angle
                                    Dim pStartLeft As Point2d = AppToolsInternal.getPolarPoint(pStartPnt, pWinkelCur + Math.PI / 2, pDistMinToWall)
                                    Dim pEndLeft As Point2d = AppToolsInternal.getPolarPoint(pEndPnt, pWinkelCur + Math.PI / 2, pDistMinToWall)
                                    Dim pStartRight As Point2d = AppToolsInternal.getPolarPoint(pStartPnt, pWinkelCur - Math.PI / 2, pDistMinToWall)
                                    Dim pEndRight As Point2d = AppToolsInternal.getPolarPoint(pEndPnt, pWinkelCur - Math.PI / 2, pDistMinToWall)
                                    Dim pLineStart2d As New Point2d(pLine.StartPoint.X, pLine.StartPoint.Y)
                                    Dim pDistLStartPnt As Double = AppToolsInternal.getDistPntToLine2D(pStartLeft, pEndLeft, pLineStart2d)
                                    Dim pDistRStartPnt As Double = AppToolsInternal.getDistPntToLine2D(pStartRight, pEndRight, pLineStart2d)
                                    Dim pStrDirection As String = ""
                                    Dim pLine1 As New Line
                                    If pDistLStartPnt < pDistRStartPnt Then
                                        Debug.Print(pDistLStartPnt.ToString & " (" & Pnt.X.ToString & "," & Pnt.Y.ToString & ")")
                                        pLine1.StartPoint = New Point3d(pStartLeft.X, pStartLeft.Y, 0)
                                        pLine1.EndPoint = New Point3d(pEndLeft.X, pEndLeft.Y, 0)
                                        pStrDirection = "L"
                                    Else
                                        Debug.Print(pDistRStartPnt.ToString & " (" & Pnt.X.ToString & "," & Pnt.Y.ToString & ")")
                                        pLine1.StartPoint = New Point3d(pStartRight.X, pStartRight.Y, 0)
                                        pLine1.EndPoint = New Point3d(pEndRight.X, pEndRight.Y, 0)
                                        pStrDirection = "R"
                                    End If

                                    If pOffsetObjects Is Nothing Then pOffsetObjects = New DBObjectCollection
                                    pOffsetObjects.Add(pLine1)

                                    If pOffsetSegmentInfos Is Nothing Then pOffsetSegmentInfos = New List(Of String)
                                    ' Recording the chosen side completes the one-line-per-segment
                                    ' rule checked at the start of this block.
                                    pOffsetSegmentInfos.Add(pCurveHandle & "," & pSegmentIdx.ToString & "," & pStrDirection)
                                End If
                            Else
                                'already use same Segment for one distance line
                            End If
                        Else
                            pPoly.AddVertexAt(0, New Point2d(pLine.EndPoint.X, pLine.EndPoint.Y), 0, 0, 0)
                        End If
                        pLine.Dispose()
                        pLine = Nothing
                    Next

                    If pPoly.NumberOfVertices > 2 Then
                        ' Rejects outlines whose area is at or below the tolerance, so an almost
                        ' collapsed polygon produces no hatch.
                        If pPoly.Area > pTolerance Then
                            pPoly.Closed = True
                            ModSP.AppendEntity(pPoly)
                            TrAct.AddNewlyCreatedDBObject(pPoly, True)

                            'Hatchen
                            Dim fHatch As New Hatch
                            ' The polyline is already in the database here, which AppendLoop
                            ' requires for referencing it by ObjectId.
                            fHatch.SetDatabaseDefaults()
                            fHatch.SetHatchPattern(HatchPatternType.PreDefined, pHatchPattern)
                            fHatch.LayerId = DestLayID
                            fHatch.ColorIndex = 256
                            fHatch.Linetype = "byLayer"
                            fHatch.LineWeight = LineWeight.ByLayer
                            fHatch.Transparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
                            Dim vObjColl As New ObjectIdCollection
                            vObjColl.Add(pPoly.ObjectId)
                            Try
                                fHatch.AppendLoop(HatchLoopTypes.Default, vObjColl)
                                ' If appending the loop or evaluating the hatch fails, the frame
                                ' simply has no hatch; pArea is still set from the polyline below.
                                fHatch.EvaluateHatch(True)
                                pHatch = fHatch
                            Catch ex As Exception
                                pHatch = Nothing
                            End Try

                            pArea = pPoly.Area
                            pPoly.Erase()
                            pPoly = Nothing
                        Else
                            pArea = 0
                        End If
                    Else
                        pArea = 0
                    End If

                    'Offset-Line
                    ' Distance lines go with a hatch only: WorldDraw draws, keeps and erases
                    ' them again only when there is one.
                    If pHatch IsNot Nothing AndAlso pOffsetObjects IsNot Nothing AndAlso pOffsetObjects.Count > 0 Then
                        ' The configured lineweight setting is multiplied by 100 before being
                        ' passed on. Example: 0.25 becomes 25.
                        Dim pLayId As ObjectId = TORTERIOAcTools.createLayer(TrAct, ModSP.Database, My.Settings.AppConfig_WallDistLines_Layer, My.Settings.AppConfig_WallDistLines_LayerColor, -1, CInt(My.Settings.AppConfig_WallDistLines_LayerLineweight * 100), "", True, True, 0)

                        For Each vEnt As Entity In pOffsetObjects
                            vEnt.SetDatabaseDefaults()
                            If pLayId.IsValid Then vEnt.LayerId = pLayId
                            ModSP.AppendEntity(vEnt)
                            ' The lines are added to the database so they can be drawn; WorldDraw
                            ' erases them on the next frame that has a hatch.
                            TrAct.AddNewlyCreatedDBObject(vEnt, True)
                        Next
                    End If
                Else
                    'only Circle
                    pOffsetObjects = Nothing
                    Dim fHatch As New Hatch
                    fHatch.SetHatchPattern(HatchPatternType.PreDefined, pHatchPattern)
                    fHatch.SetDatabaseDefaults()
                    fHatch.LayerId = DestLayID
                    fHatch.ColorIndex = 256
                    fHatch.Linetype = "byLayer"
                    fHatch.LineWeight = LineWeight.ByLayer
                    fHatch.Transparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
                    ' The circle-only path needs no new boundary, because pCircle1 was added to
                    ' the database in StartJig and already sits at the cursor position.
                    Dim vObjColl As New ObjectIdCollection(New ObjectId() {pCircle1.ObjectId})
                    fHatch.AppendLoop(HatchLoopTypes.Outermost, vObjColl)
                    fHatch.EvaluateHatch(True)
                    pHatch = fHatch

                    ' The full circle area is πr². Example: radius 5 gives about 78.54, and
                    ' pMinLen stays at the radius.
                    pArea = pCircle1.Area
                End If

                Return pHatch
            End Function
        End Class
    End Class

#End Region
End Class
