' Shared helper routines for an AutoCAD add-in that prepares room borders. prepareRoomBorders
' copies border curves into one destination layer from three sources: top-level xrefs, block
' references and plain model-space curves. Layers are matched against a filter string, and every
' copy is restyled to ByLayer. The other routines erase selections, freeze or thaw a layer,
' collect block names and border IDs, and find the partner of a picked detector through its
' extended entity data. There are also small polar-point, point-to-line distance and
' path-combining helpers. Errors are reported through the shared messaging log rather than thrown,
' and callers read the outcome from return values such as False, Nothing or -1. The border
' routines all run inside the single transaction that prepareRoomBorders opens, so the copies from
' one run are committed together or not at all.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices


''' <summary>
''' Holds only Shared members and declares no fields, so each call works only from its arguments,
''' the current document and the application settings.
''' </summary>
Public Class AppToolsInternal


    ''' <summary>
    ''' Erases every valid, not yet erased object in the selection inside one transaction. A null or
    ''' empty selection does nothing and still returns True. False is returned only when an
    ''' exception is caught, and in that case the transaction is disposed uncommitted, so none of
    ''' the erasures persist.
    ''' </summary>
    Friend Shared Function delAllBySelSet(ByRef SelSet As SelectionSet) As Boolean
        delAllBySelSet = True
        If (SelSet Is Nothing = False) AndAlso (SelSet.Count > 0) Then
            ' The transaction comes from the database of the first selected object, so every ID in
            ' the set is expected to belong to that same database.
            Using TrAct As Transaction = SelSet(0).ObjectId.Database.TransactionManager.StartTransaction()
                Try
                    For Each ID As ObjectId In SelSet.GetObjectIds()
                        ' Skipping already erased IDs matters because opening an erased object for
                        ' write raises an exception, which would discard the whole batch.
                        If ID.IsValid AndAlso ID.IsErased = False Then
                            TrAct.GetObject(ID, OpenMode.ForWrite).Erase()
                        End If
                    Next
                    ' Committing once after the loop makes the erase all-or-nothing: an exception
                    ' on any object jumps past this line.
                    TrAct.Commit()
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error deleting objects.", "TORTERIO.EldeFen.AppToolsInternal.delAllBySelSet", ex)
                    delAllBySelSet = False
                End Try
            End Using
        End If
    End Function
    ''' <summary>
    ''' Freezes or thaws a layer of the current document by name. A missing layer or an exception is
    ''' reported through the messaging log, and only the messages added during this call are shown
    ''' to the user at the end.
    ''' </summary>
    Friend Shared Sub changeLayerFrozenState(ByVal LayerName As String, Freeze As Boolean)
        ' Remembers the last message ID before any work, so that the check at the end can tell
        ' whether this call added messages.
        Dim MessagesLastID As Long = TORTERIOMessaging.MessagesLastID
        Dim AcadDoc As Document = TORTERIOAcConn.AcadDocument_Current
        ' The document lock is taken together with the transaction, because changing a layer
        ' record from outside a command context requires the document to be locked.
        Using DocLock As DocumentLock = AcadDoc.LockDocument, TrAct As Transaction = AcadDoc.TransactionManager.StartTransaction()
            Try
                Dim Lay As LayerTable = TrAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)

                If Lay.Has(LayerName) Then
                    Dim LayRec As LayerTableRecord = TrAct.GetObject(Lay(LayerName), OpenMode.ForRead)
                    ' A change is made only when the current state differs from the requested one.
                    ' Otherwise nothing is committed and the transaction is simply disposed, which
                    ' leaves the drawing untouched.
                    If LayRec.IsFrozen AndAlso Freeze = False Then
                        LayRec.UpgradeOpen()
                        LayRec.IsFrozen = False
                        TrAct.Commit()
                        ' After a thaw, a regen is run so that the entities on the layer are drawn
                        ' again. A freeze only needs a screen update (next branch).
                        AcadDoc.Editor.Regen()
                    ElseIf LayRec.IsFrozen = False AndAlso Freeze Then
                        LayRec.UpgradeOpen()
                        LayRec.IsFrozen = True
                        TrAct.Commit()
                        AcadDoc.Editor.UpdateScreen()
                    End If
                Else
                    TORTERIOMessaging.MessageAdd("Layer '" & LayerName & "' does not exist in current drawing.", "TORTERIO.EldeFen.AppToolsInternal.changeLayerFrozenState")
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error setting layer frozen state.", "TORTERIO.EldeFen.AppToolsInternal.changeLayerFrozenState", ex)
            End Try
        End Using

        ' Shows only the messages logged since the snapshot. For example, with IDs 10 before the
        ' call and 11 after, message 11 is shown.
        If MessagesLastID < TORTERIOMessaging.MessagesLastID Then
            TORTERIOMessaging.MessagesShow(MessagesLastID)
        End If
    End Sub

    ''' <summary>
    ''' Copies border curves on the layers matched by SourceLayerNames into model space, on a
    ''' destination layer created with the given colour, lineweight and transparency. The sources
    ''' are processed in order: xrefs, block references, then model space. The result is the total
    ''' number of copies. It stays -1 when the destination layer or a writable model space cannot be
    ''' obtained, in which case no copy pass runs.
    ''' </summary>
    Friend Shared Function prepareRoomBorders(ByRef AcadDoc As Document, includeBlockRefs As Boolean, includeXRefs As Boolean, SourceLayerNames As String, DestLayerName As String, DestLayerColor As Short, DestLayerLineWeight As Double, DestLayerTransparency As Short) As Integer
        ' -1 marks that no pass has produced a result yet. Each pass that returns a collection
        ' first lifts it to 0, so a run that finds nothing yields 0, not -1.
        prepareRoomBorders = -1
        Dim _OK As Boolean = True
        Using TrAct As Transaction = AcadDoc.Database.TransactionManager.StartTransaction
            Try
                'temp layer anlegen
                Dim DestLayerID As New ObjectId
                If _OK Then
                    ' The lineweight is scaled by 100, so a value in millimetres such as 0.25
                    ' becomes 25, the hundredths-of-a-millimetre unit of AutoCAD lineweights.
                    DestLayerID = TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, DestLayerName, DestLayerColor, -1, DestLayerLineWeight * 100, "", False, True, DestLayerTransparency)
                    If DestLayerID.IsValid = False Then
                        TORTERIOMessaging.MessageAdd("DestLayer could not be created ('" & DestLayerName & "').", "TORTERIO.EldeFen.AppToolsInternal.getOrigWallAndRoomBorders")
                        _OK = False
                    End If
                End If

                Dim BlTr As BlockTableRecord = Nothing
                ' Model space must be obtainable for write before any pass starts, since every
                ' pass appends its copies there.
                If _OK Then
                    BlTr = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                    If BlTr Is Nothing Then
                        TORTERIOMessaging.MessageAdd("ModelSpace could not be opened for write.", "TORTERIO.EldeFen.AppToolsInternal.getOrigWallAndRoomBorders")
                        _OK = False
                    End If
                End If

                ' Xref and block passes are optional, but the model-space pass below always runs
                ' once setup succeeds. This is why a successful run never returns -1.
                If _OK AndAlso includeXRefs Then
                    Dim IDsInXRefs As ObjectIdCollection = getBorderObjectsFromXRefs(AcadDoc.Database, TrAct, SourceLayerNames, DestLayerID)
                    If IDsInXRefs Is Nothing = False Then
                        If prepareRoomBorders = -1 Then prepareRoomBorders = 0
                        prepareRoomBorders += IDsInXRefs.Count
                    End If
                End If

                If _OK AndAlso includeBlockRefs Then
                    'MAIN ROUTINE: find borders in blocks
                    Dim IDsInBlockRefs As ObjectIdCollection = getBorderObjectsFromBlockRefs(AcadDoc.Database, TrAct, SourceLayerNames, DestLayerID)
                    If IDsInBlockRefs Is Nothing = False Then
                        If prepareRoomBorders = -1 Then prepareRoomBorders = 0
                        prepareRoomBorders += IDsInBlockRefs.Count
                    End If
                End If

                If _OK Then
                    'MAIN ROUTINE: find borders in modelspace
                    Dim IDsInModelspace As ObjectIdCollection = getBorderObjectsFromModelspace(AcadDoc.Database, TrAct, SourceLayerNames, DestLayerID)
                    If IDsInModelspace Is Nothing = False Then
                        If prepareRoomBorders = -1 Then prepareRoomBorders = 0
                        prepareRoomBorders += IDsInModelspace.Count
                    End If
                End If

                ' Commits only when setup succeeded. If an exception is caught, the using block
                ' disposes the transaction uncommitted and every copy appended so far is
                ' discarded.
                If _OK Then TrAct.Commit()
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error getting room borders.", "TORTERIO.EldeFen.AppToolsInternal.getOrigWallAndRoomBorders", ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Handles each top-level, loaded xref. It first collects cloned curves on the matching layers
    ''' from the xref's own model space, including curves exploded from block references there. It
    ''' then places one transformed copy of that set in the host model space for each model-space
    ''' insertion of the xref. Returns the IDs of all copies created.
    ''' </summary>
    Private Shared Function getBorderObjectsFromXRefs(ByRef DB As Database, ByRef TrAct As Transaction, ByRef SourceLayerNames As String, ByRef DestLayerID As ObjectId) As ObjectIdCollection
        getBorderObjectsFromXRefs = New ObjectIdCollection
        Dim XrefGraph As XrefGraph = DB.GetHostDwgXrefGraph(True)
        If XrefGraph Is Nothing = False AndAlso XrefGraph.NumNodes > 0 Then
            For i = 0 To XrefGraph.NumNodes - 1
                Dim curNode As XrefGraphNode = XrefGraph.GetXrefNode(i)
                ' Nested xrefs and nodes without a loaded database are skipped. Only xrefs with a
                ' database in memory can be read.
                If curNode.IsNested = False AndAlso (curNode.Database Is Nothing) = False Then
                    Dim refDB As Database = curNode.Database
                    ' Layer names are resolved in the xref's own layer table, because the entities
                    ' read below belong to that database.
                    Dim LayerNames As List(Of String) = getLayerNames(refDB, TrAct, SourceLayerNames)
                    If (LayerNames Is Nothing = False) AndAlso (LayerNames.Count > 0) Then
                        Dim RoomBorderObjects As New DBObjectCollection
                        Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, refDB, OpenMode.ForRead)
                        For Each ObjectID As ObjectId In ModelSpace
                            If ObjectID.IsValid AndAlso ObjectID.IsErased = False Then
                                Dim Obj As Entity = TryCast(TrAct.GetObject(ObjectID, OpenMode.ForRead), Entity)
                                If Obj Is Nothing = False Then
                                    If TypeOf Obj Is Curve Then
                                        ' Clones are held instead of the read objects. The clones
                                        ' are not database-resident, so they can be copied and
                                        ' transformed repeatedly without touching the xref.
                                        If LayerNames.Contains(Obj.Layer.ToUpper) Then RoomBorderObjects.Add(DirectCast(Obj.Clone, DBObject))
                                        Obj.Dispose()
                                    ElseIf TypeOf Obj Is BlockReference Then
                                        Dim BRef As BlockReference = Obj
                                        ' Block references inside the xref contribute their
                                        ' matching curves through the same explode routine used
                                        ' for host blocks.
                                        Dim BorderObjsByTorterio As DBObjectCollection = getBorderObjectsFromBlockRef(BRef, TrAct, LayerNames)
                                        If BorderObjsByTorterio Is Nothing = False AndAlso BorderObjsByTorterio.Count > 0 Then
                                            For Each ObjByTorterio As Object In BorderObjsByTorterio
                                                RoomBorderObjects.Add(ObjByTorterio)
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If RoomBorderObjects.Count > 0 Then
                            'get XRef BlockRefs in modelspace
                            Dim RefXRefs As DBObjectCollection = getXRefInsertions(DB, TrAct, curNode)
                            If (RefXRefs Is Nothing = False) AndAlso (RefXRefs.Count > 0) Then
                                Dim XRefModSpTr As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, DB, OpenMode.ForWrite)

                                For Each RefXRef As BlockReference In RefXRefs
                                    ' The insertion's block transform maps xref coordinates into
                                    ' host coordinates. For example, with an insertion at (100,0)
                                    ' and scale 1, a border point at (5,5) lands at (105,5). Two
                                    ' insertions give two copies of every border.
                                    Dim RefXRefMatrix As Geometry.Matrix3d = RefXRef.BlockTransform
                                    For Each _orig As Entity In RoomBorderObjects
                                        Dim _copy As Entity = DirectCast(_orig.Clone, Entity)
                                        _copy.TransformBy(RefXRefMatrix)
                                        ' Resets the fresh clone to the working database's default
                                        ' properties before appending. setCopiedEntsProperties
                                        ' then forces the destination layer and ByLayer styling.
                                        _copy.SetDatabaseDefaults()
                                        XRefModSpTr.AppendEntity(_copy)
                                        TrAct.AddNewlyCreatedDBObject(_copy, True)
                                        setCopiedEntsProperties(_copy, DestLayerID)
                                        getBorderObjectsFromXRefs.Add(_copy.ObjectId)
                                    Next
                                Next
                            End If

                            ' The collected originals were never added to any database, so they
                            ' are disposed here once all insertions have been copied.
                            For Each Obj As Entity In RoomBorderObjects
                                Obj.Dispose()
                            Next
                            RoomBorderObjects.Dispose()
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Explodes each model-space block reference whose block carries curves on the matching layers,
    ''' and appends those curves to model space. Returns the IDs of the appended curves. An
    ''' exception is logged and ends the pass, returning whatever IDs were added before it.
    ''' </summary>
    Private Shared Function getBorderObjectsFromBlockRefs(ByRef DB As Database, ByRef TrAct As Transaction, ByRef SourceLayerNames As String, ByRef DestLayerID As ObjectId) As ObjectIdCollection
        getBorderObjectsFromBlockRefs = New ObjectIdCollection
        Try
            'get all borders defined in blocks in the drawing
            Dim LayerNames As List(Of String) = getLayerNames(DB, TrAct, SourceLayerNames)
            If (LayerNames Is Nothing = False) AndAlso (LayerNames.Count > 0) Then
                Dim BlocknamesProcessed As New List(Of String)
                Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, DB, OpenMode.ForRead)
                For Each ObjectID As ObjectId In ModelSpace
                    ' The DXF class name test picks out block references without opening every
                    ' object. Xref insertions are also "INSERT" and are rejected later inside
                    ' getBorderObjectsFromBlockRef.
                    If ObjectID.IsValid AndAlso ObjectID.IsErased = False AndAlso ObjectID.ObjectClass.DxfName = "INSERT" Then
                        Dim BRef As BlockReference = TrAct.GetObject(ObjectID, OpenMode.ForRead)
                        ' Only names that yielded no borders are remembered, so later insertions
                        ' of such blocks are skipped. Blocks that do contain borders are exploded
                        ' at every insertion, because each insertion places its curves elsewhere.
                        If BlocknamesProcessed.Contains(BRef.Name.ToUpper) = False Then
                            Dim RoomBorders As DBObjectCollection = getBorderObjectsFromBlockRef(BRef, TrAct, LayerNames)
                            If (RoomBorders Is Nothing = False) AndAlso (RoomBorders.Count > 0) Then
                                For Each Obj As Entity In RoomBorders
                                    ' Model space is reopened for write only at the first curve to
                                    ' append, so a drawing without border blocks keeps it
                                    ' read-only.
                                    If ModelSpace.IsWriteEnabled = False Then ModelSpace = TORTERIOAcTools.getModelSpace(TrAct, DB, OpenMode.ForWrite)
                                    Obj.SetDatabaseDefaults()
                                    ModelSpace.AppendEntity(Obj)
                                    TrAct.AddNewlyCreatedDBObject(Obj, True)
                                    setCopiedEntsProperties(Obj, DestLayerID)
                                    getBorderObjectsFromBlockRefs.Add(Obj.ObjectId)
                                Next
                            Else
                                'Blockname no borderblock, remember processed blockname
                                BlocknamesProcessed.Add(BRef.Name.ToUpper)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting room borders from BlockRefs.", "TORTERIO.EldeFen.AppToolsInternal.getBorderObjectsFromBlockRefs", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns clones of the curves, on the given layers, that explode out of one block reference.
    ''' Proxies, xrefs, overlays and layout blocks yield an empty collection. An explode failure is
    ''' logged and also returns what was gathered.
    ''' </summary>
    Private Shared Function getBorderObjectsFromBlockRef(ByRef BlRef As BlockReference, ByRef TrAct As Transaction, ByRef LayerNames As List(Of String)) As DBObjectCollection
        getBorderObjectsFromBlockRef = New DBObjectCollection
        If BlRef Is Nothing = False AndAlso BlRef.IsAProxy = False Then
            Dim BlTr As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
            If BlTr.IsAProxy = False AndAlso BlTr.IsFromExternalReference = False AndAlso BlTr.IsFromOverlayReference = False AndAlso BlTr.IsLayout = False Then
                Dim ExplodedObjects As New DBObjectCollection
                Try
                    ' Explode places the pieces where the reference shows them, in the reference's
                    ' coordinate space, so no extra transform is needed. It works one level deep:
                    ' a nested block reference is not a Curve, so it is disposed and its contents
                    ' are not reached.
                    BlRef.Explode(ExplodedObjects)
                    If ExplodedObjects Is Nothing = False AndAlso ExplodedObjects.Count > 0 Then
                        For Each Obj As DBObject In ExplodedObjects
                            Dim RoomBorder As Curve = TryCast(Obj, Curve)
                            If RoomBorder Is Nothing = False Then
                                If LayerNames.Contains(RoomBorder.Layer.ToUpper) Then
                                    ' The kept object is a clone, and every exploded piece is
                                    ' disposed afterwards. This way no exploded temporary object
                                    ' outlives the call.
                                    getBorderObjectsFromBlockRef.Add(DirectCast(RoomBorder.Clone, Curve))
                                End If
                            End If
                            Obj.Dispose()
                        Next
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error getting objects by exploding blockref ('" & BlRef.Name & ").", "TORTERIO.EldeFen.AppToolsInternal.getBorderObjectsFromBlockRef", ex)
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends a clone of every model-space curve on a matching layer to model space and returns
    ''' the clones' IDs. Matching relies on the layer-name list, so both its upper-casing and its
    ''' return of Nothing on no match apply here.
    ''' </summary>
    Private Shared Function getBorderObjectsFromModelspace(ByRef DB As Database, ByRef TrAct As Transaction, SourceLayerNames As String, ByRef DestLayerID As ObjectId) As ObjectIdCollection
        getBorderObjectsFromModelspace = New ObjectIdCollection
        Try
            Dim LayerNames As List(Of String) = getLayerNames(DB, TrAct, SourceLayerNames)
            If (LayerNames Is Nothing = False) AndAlso (LayerNames.Count > 0) Then
                Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, DB, OpenMode.ForRead)
                For Each ObjectID As ObjectId In ModelSpace
                    If ObjectID.IsValid AndAlso ObjectID.IsErased = False Then
                        ' TryCast keeps only Curve-derived entities, such as lines, arcs, circles
                        ' and polylines. Hatches, text and block references yield Nothing and are
                        ' passed over.
                        Dim SourceCurve As Curve = TryCast(TrAct.GetObject(ObjectID, OpenMode.ForRead), Curve)
                        If SourceCurve Is Nothing = False Then
                            If LayerNames.Contains(SourceCurve.Layer.ToUpper) Then
                                If ModelSpace.IsWriteEnabled = False Then ModelSpace = TORTERIOAcTools.getModelSpace(TrAct, DB, OpenMode.ForWrite)
                                ' The clone becomes a new object with its own ID, and the source
                                ' curve stays where it is.
                                Dim DestCurve As Entity = DirectCast(SourceCurve.Clone, Entity)
                                DestCurve.SetDatabaseDefaults()
                                ModelSpace.AppendEntity(DestCurve)
                                TrAct.AddNewlyCreatedDBObject(DestCurve, True)
                                setCopiedEntsProperties(DestCurve, DestLayerID)
                                getBorderObjectsFromModelspace.Add(DestCurve.ObjectId)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting room borders from modelspace.", "TORTERIO.EldeFen.AppToolsInternal.getBorderObjectsFromModelspace", ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects the block references of the given xref node that sit directly in model space of DB.
    ''' The xref's block table record is found by comparing its name with the node name.
    ''' </summary>
    Private Shared Function getXRefInsertions(ByRef DB As Database, ByRef TrAct As Transaction, ByRef XRefNode As XrefGraphNode) As DBObjectCollection
        getXRefInsertions = New DBObjectCollection
        Dim ModelspaceID As ObjectId = ObjectId.Null
        Try
            Dim BlTabl As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead)
            For Each BlTrID As ObjectId In BlTabl
                If BlTrID.IsValid AndAlso BlTrID.IsErased = False Then
                    Dim BlTr As BlockTableRecord = TrAct.GetObject(BlTrID, OpenMode.ForRead)
                    If BlTr.IsFromExternalReference OrElse BlTr.IsFromOverlayReference Then
                        If BlTr.Name = XRefNode.Name Then
                            ' The first argument limits the result to direct references, and the
                            ' second asks AutoCAD to make the reference list valid first.
                            Dim RefXrefBrs As ObjectIdCollection = BlTr.GetBlockReferenceIds(True, True)
                            If (RefXrefBrs Is Nothing = False) AndAlso (RefXrefBrs.Count > 0) Then
                                For Each RefXrefBrID As ObjectId In RefXrefBrs
                                    If RefXrefBrID.IsValid AndAlso RefXrefBrID.IsErased = False Then
                                        Dim RefXrefBr As BlockReference = TrAct.GetObject(RefXrefBrID, OpenMode.ForRead)
                                        ' The model-space ID is looked up only once, at the first
                                        ' reference that needs the comparison.
                                        If ModelspaceID.IsValid = False Then ModelspaceID = TORTERIOAcTools.getModelSpaceID(DB)
                                        ' Insertions in paper-space layouts or inside other blocks
                                        ' are left out, because their owner is not model space.
                                        If RefXrefBr.OwnerId = ModelspaceID Then getXRefInsertions.Add(RefXrefBr)
                                    End If
                                Next
                            End If
                            ' Block names are unique in a block table, so the search stops at the
                            ' first record with a matching name.
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting BlockRefs from XRef.", "TORTERIO.EldeFen.AppToolsInternal.findXRefInsertions", ex)
        End Try
    End Function

    ''' <summary>
    ''' Moves a copied entity to the destination layer, when that layer ID is usable, and sets
    ''' colour, lineweight, linetype and transparency to ByLayer. This lets the layer settings
    ''' chosen in prepareRoomBorders control how all copies look.
    ''' </summary>
    Private Shared Sub setCopiedEntsProperties(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByRef DestLayID As ObjectId)
        If DestLayID.IsValid AndAlso DestLayID.IsErased = False Then Ent.LayerId = DestLayID
        If Ent.ColorIndex <> 256 Then Ent.ColorIndex = 256 'ByLayer
        If Ent.LineWeight <> LineWeight.ByLayer Then Ent.LineWeight = LineWeight.ByLayer
        ' The linetype comparison ignores case, so an entity already set to "BYLAYER" in any
        ' spelling is left as is.
        If (Ent.Linetype.ToUpper <> "BYLAYER") Then Ent.Linetype = "byLayer"
        If Ent.Transparency.IsByLayer = False Then Ent.Transparency = New Autodesk.AutoCAD.Colors.Transparency(Autodesk.AutoCAD.Colors.TransparencyMethod.ByLayer)
    End Sub

    ''' <summary>
    ''' Returns the upper-cased names of the layers in DB that match a comma- or semicolon-separated
    ''' filter, or Nothing when none match. For example, "wall,,room*" becomes "WALL;ROOM*" and is
    ''' split into "WALL" and "ROOM*".
    ''' </summary>
    Private Shared Function getLayerNames(ByRef DB As Database, ByRef TrAct As Transaction, LayerFilterNames As String) As List(Of String)
        getLayerNames = New List(Of String)
        Dim LayerFilterNamesCleaned As String = LayerFilterNames.ToUpper.Replace(",", ";")
        ' Collapses runs of separators, so empty filter entries do not appear between names.
        While LayerFilterNamesCleaned.Contains(";;")
            LayerFilterNamesCleaned = LayerFilterNamesCleaned.Replace(";;", ";")
        End While

        ' A filter made only of separators, or an empty one, matches nothing and leads straight to
        ' the Nothing result.
        If LayerFilterNamesCleaned.Replace(";", "").Length > 0 Then
            Dim SourcLayerFilterNames() As String = LayerFilterNamesCleaned.Split(";"c)
            Dim LayerTabl As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead)
            For Each LayerTableRecID As ObjectId In LayerTabl
                If LayerTableRecID.IsValid AndAlso LayerTableRecID.IsErased = False Then
                    Dim LayerTableRec As LayerTableRecord = TrAct.GetObject(LayerTableRecID, OpenMode.ForRead)

                    Dim LayerNameToCheck As String = LayerTableRec.Name.ToUpper
                    Dim LayerNameToCheckTrimmed As String = LayerTableRec.Name.ToUpper
                    ' Matching uses the part after the xref prefix. For "PLAN|WALL", IndexOf gives
                    ' 4, so Mid starts at position 6 (1-based) and returns "WALL".
                    If LayerNameToCheck.Contains("|") Then LayerNameToCheckTrimmed = Mid(LayerNameToCheck, LayerNameToCheck.IndexOf("|") + 2)
                    ' A bound-xref name such as "PLAN$0$WALL" is trimmed the same way: IndexOf
                    ' gives 4, Mid starts at position 8 and returns "WALL".
                    If LayerNameToCheckTrimmed.Contains("$0$") Then LayerNameToCheckTrimmed = Mid(LayerNameToCheckTrimmed, LayerNameToCheckTrimmed.IndexOf("$0$") + 4)

                    For Each SourcLayerFilterName As String In SourcLayerFilterNames
                        ' Entries containing * or ? are matched with the VB Like operator, and all
                        ' other entries must be equal. A layer that matches two entries is added
                        ' twice, which does not affect the Contains checks that callers make.
                        If SourcLayerFilterName.Contains("*") Or SourcLayerFilterName.Contains("?") Then
                            ' The full untrimmed name is added, because callers compare it with
                            ' the Layer property of entities in the same database.
                            If LayerNameToCheckTrimmed Like SourcLayerFilterName Then getLayerNames.Add(LayerNameToCheck)
                        Else
                            If LayerNameToCheckTrimmed = SourcLayerFilterName Then getLayerNames.Add(LayerNameToCheck)
                        End If
                    Next
                    LayerTableRec.Dispose()
                End If
            Next
        End If

        ' An empty result is turned into Nothing, so callers test for Nothing or a count before
        ' using the list.
        If (getLayerNames Is Nothing = False) AndAlso (getLayerNames.Count = 0) Then
            getLayerNames = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the names of ordinary named blocks in the database, skipping anonymous, proxy, xref,
    ''' overlay and layout records. Returns Nothing when there are none. The transaction only reads,
    ''' so it is disposed without a commit.
    ''' </summary>
    Friend Shared Function getBlockNames(ByRef AcadDocDB As Database) As List(Of String)
        getBlockNames = New List(Of String)
        Using TrAct As Transaction = AcadDocDB.TransactionManager.StartTransaction()
            Try
                Dim BlTabl As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
                For Each ObjID As ObjectId In BlTabl
                    If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                        Dim BlTR As BlockTableRecord = TryCast(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockTableRecord)
                        If BlTR Is Nothing = False Then
                            If BlTR.IsAnonymous = False AndAlso BlTR.IsAProxy = False AndAlso BlTR.IsFromExternalReference = False AndAlso BlTR.IsFromOverlayReference = False AndAlso BlTR.IsLayout = False Then
                                getBlockNames.Add(BlTR.Name)
                            End If
                            BlTR.Dispose()
                        End If
                    End If
                Next
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error getting blocknames from database", "TORTERIO.EldeFen.AppToolsInternal.getBlockNames", ex)
            End Try
        End Using
        If getBlockNames Is Nothing = False AndAlso getBlockNames.Count = 0 Then getBlockNames = Nothing
    End Function

    ''' <summary>
    ''' Fills RetObjIDs with the IDs selected on the given layer. When nothing is found, RetObjIDs
    ''' keeps its incoming value. The result is then False with a logged message, or still True when
    ''' ReturnZeroIsOK allows an empty result.
    ''' </summary>
    Friend Shared Function getBorderIDs(ByRef AcadDoc As Document, ByVal LayerName As String, ByVal ReturnZeroIsOK As Boolean, ByRef RetObjIDs As ObjectIdCollection) As Boolean
        getBorderIDs = True
        Dim BorderSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, LayerName, True, False, "")
        If BorderSelSet Is Nothing = False AndAlso BorderSelSet.Count > 0 Then
            RetObjIDs = New ObjectIdCollection(BorderSelSet.GetObjectIds)
        Else
            If ReturnZeroIsOK = False Then
                TORTERIOMessaging.MessageAdd("Error getting walls, no walls/room-borders found", "TORTERIO.EldeFen.AppToolsInternal.getBorderIDs")
                getBorderIDs = False
            End If
        End If
    End Function


    ''' <summary>
    ''' Builds a list of border items from the curves selected on the given layers. It reads them
    ''' through the caller's transaction, which must stay open while the items are created.
    ''' Non-curve selections are skipped. RetCachedBorders is assigned only when IDs were found, and
    ''' a caught exception returns False.
    ''' </summary>
    Friend Shared Function getBordersCached(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal LayerNames As String, ByVal ReturnZeroIsOK As Boolean, ByRef RetCachedBorders As List(Of AppObjects.BorderItem)) As Boolean
        getBordersCached = True

        Dim BorderIDs As ObjectIdCollection = Nothing
        If getBorderIDs(AcadDoc, LayerNames, ReturnZeroIsOK, BorderIDs) Then
            'createCache
            If BorderIDs Is Nothing = False AndAlso BorderIDs.Count > 0 Then
                RetCachedBorders = New List(Of AppObjects.BorderItem)
                Try
                    For Each BorderID As ObjectId In BorderIDs
                        Dim SourceCurve As Curve = TryCast(TrAct.GetObject(BorderID, OpenMode.ForRead), Curve)
                        If SourceCurve Is Nothing = False Then
                            RetCachedBorders.Add(New AppObjects.BorderItem(SourceCurve))
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error getting cache of borders", "TORTERIO.EldeFen.AppToolsInternal.getBordersCached", ex)
                    getBordersCached = False
                End Try
            End If
        Else
            'error getting borderids
        End If
    End Function

    ''' <summary>
    ''' Lets the user pick a detector (a hatch or block carrying detector extended data). It then
    ''' searches all entities with the configured application name for a different entity with the
    ''' same detector ID. Returns the picked ID and that partner's ID, or Nothing on cancel or when
    ''' no partner is found.
    ''' </summary>
    Friend Shared Function selectMelder(ByRef AcadDoc As Document) As ObjectIdCollection
        selectMelder = Nothing
        Dim ed As Editor = AcadDoc.Editor
        Dim TrAct As Transaction = Nothing
        Try
            Dim DetectorSelEnt As Entity = Nothing
            Dim DetectorDat As AppConfigFile.DetectorType.EEDdata = Nothing
            Dim detectorPEO As PromptEntityOptions = New PromptEntityOptions("Melder wählen (Block oder Schraffur): ")
            detectorPEO.SetRejectMessage("Ungültiger Objekttyp")
            detectorPEO.AddAllowedClass(GetType(Hatch), True)
            ' The second argument requests exact class matching, so only Hatch and BlockReference
            ' objects themselves can be picked.
            detectorPEO.AddAllowedClass(GetType(BlockReference), True)
            detectorPEO.AllowNone = False

            Dim DetectorEntSel As PromptEntityResult
            ' Repeats the prompt until an entity with readable detector data is picked. A cancel
            ' or any other non-OK status ends the loop. An OK pick with unusable data prints a
            ' notice and prompts again.
            Do
                DetectorEntSel = ed.GetEntity(detectorPEO)
                If DetectorEntSel Is Nothing = False Then
                    If DetectorEntSel.Status = PromptStatus.OK AndAlso DetectorEntSel.ObjectId.IsValid Then
                        ' The transaction is started at the first successful pick and reused for
                        ' later picks and for the partner search.
                        If TrAct Is Nothing Then TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                        Dim UnknownDBObj As DBObject = TrAct.GetObject(DetectorEntSel.ObjectId, OpenMode.ForRead)
                        Dim coreEnt As Entity = UnknownDBObj
                        Dim htchDat As AppConfigFile.DetectorType.EEDdata = AppConfigFile.DetectorType.EEDdata.createEEDdataItemFromEED(coreEnt)
                        If htchDat Is Nothing = False Then
                            DetectorSelEnt = UnknownDBObj
                            DetectorDat = htchDat
                        End If
                    ElseIf DetectorEntSel.Status <> PromptStatus.OK Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
                If DetectorSelEnt Is Nothing = False Then
                    Exit Do
                Else
                    ed.WriteMessage(vbNewLine & "Gewähltes Objekt kein Melder bzw. keine Melder-Deckungsschraffur..." & vbNewLine)
                End If
            Loop

            If DetectorSelEnt Is Nothing = False Then
                If TrAct Is Nothing Then TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                'get other ents with same detector-id
                Dim DetectorEntsSel As SelectionSet = TORTERIOAcTools.getSelectionSet_ByEEDAppName(ed, My.Settings.AppConfig_EEDAppName_MelderHatch, False, "")
                If DetectorEntsSel Is Nothing = False AndAlso DetectorEntsSel.Count > 0 Then
                    For Each ID As ObjectId In DetectorEntsSel.GetObjectIds
                        If ID.IsValid AndAlso ID.IsErased = False AndAlso ID <> DetectorSelEnt.ObjectId Then
                            Dim UnknownObj As DBObject = TrAct.GetObject(ID, OpenMode.ForRead)
                            Dim otherEnt As Entity = UnknownObj
                            Dim htchDat As AppConfigFile.DetectorType.EEDdata = AppConfigFile.DetectorType.EEDdata.createEEDdataItemFromEED(otherEnt)
                            ' Stops at the first partner found, so at most two IDs are returned
                            ' even if more entities share the same detector ID.
                            If htchDat Is Nothing = False AndAlso htchDat.ID = DetectorDat.ID Then
                                selectMelder = New ObjectIdCollection
                                selectMelder.Add(DetectorSelEnt.ObjectId)
                                selectMelder.Add(ID)
                                Exit For
                            End If
                        End If
                    Next
                Else
                    TORTERIOMessaging.MessageAdd("Error selecting objects by EldeFen object data.", "TORTERIO.EldeFen.AppToolsInternal.selectMelder")
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error selecting object", "TORTERIO.EldeFen.AppToolsInternal.selectMelder", ex)
        Finally
            ' Everything here only reads, so the transaction is disposed without a commit whether
            ' the method succeeded or failed.
            If TrAct Is Nothing = False Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        ' A collection without entries is disposed and replaced by Nothing, so callers only need
        ' to test for Nothing.
        If selectMelder Is Nothing = False Then
            If selectMelder.Count = 0 Then
                selectMelder.Clear()
                selectMelder.Dispose()
                selectMelder = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the point at the given distance from basepoint in the direction of angle, in
    ''' radians, keeping Z. For example, base (1,2), angle π/2 and distance 3 give (1,5).
    ''' </summary>
    Friend Shared Function getPolarPoint(ByVal basepoint As Geometry.Point3d, ByVal angle As Double, ByVal distance As Double) As Geometry.Point3d
        Dim point As New Geometry.Point3d(basepoint.X + distance * Math.Cos(angle), basepoint.Y + distance * Math.Sin(angle), basepoint.Z)
        Return point
    End Function

    ''' <summary>
    ''' Two-dimensional form of the same polar offset.
    ''' </summary>
    Friend Shared Function getPolarPoint(ByVal basepoint As Geometry.Point2d, ByVal angle As Double, ByVal distance As Double) As Geometry.Point2d
        Dim point As New Geometry.Point2d(basepoint.X + distance * Math.Cos(angle), basepoint.Y + distance * Math.Sin(angle))
        Return point
    End Function

    ''' <summary>
    ''' Same polar offset in the XY plane from a 2D base point, with the result's Z supplied
    ''' separately.
    ''' </summary>
    Friend Shared Function getPolarPoint_2Dto3D(ByVal basepoint As Geometry.Point2d, ByVal angle As Double, ByVal distance As Double, ByVal Z As Double) As Geometry.Point3d
        Dim point As New Geometry.Point3d(basepoint.X + distance * Math.Cos(angle), basepoint.Y + distance * Math.Sin(angle), Z)
        Return point
    End Function

    ''' <summary>
    ''' Returns the perpendicular distance from Pnt to the infinite line through LiPnt1 and LiPnt2.
    ''' </summary>
    Friend Shared Function getDistPntToLine2D(ByRef LiPnt1 As Geometry.Point2d, ByRef LiPnt2 As Geometry.Point2d, ByRef Pnt As Geometry.Point2d) As Double
        getDistPntToLine2D = Double.MaxValue
        ' If any two of the three points coincide, the result stays Double.MaxValue. This includes
        ' a point lying exactly on an end point, which would otherwise give 0.
        If LiPnt1.GetDistanceTo(LiPnt2) > 0 AndAlso LiPnt1.GetDistanceTo(Pnt) > 0 AndAlso LiPnt2.GetDistanceTo(Pnt) > 0 Then
            Dim LineAngle As Double = LiPnt1.GetVectorTo(LiPnt2).Angle
            Dim PntAngle As Double = LiPnt1.GetVectorTo(Pnt).Angle
            Dim WinkLiApnt As Double = PntAngle - LineAngle
            ' Uses the distance from LiPnt1 times the sine of the angle between point and line.
            ' For example, with the line (0,0)-(10,0) and point (3,4): 5 × sin(53.13°) = 5 × 0.8 =
            ' 4.
            getDistPntToLine2D = Math.Abs(LiPnt1.GetDistanceTo(Pnt) * Math.Sin(WinkLiApnt))
        End If
    End Function

    ''' <summary>
    ''' Forwards to AutoCAD's internal utility that pushes pending graphics to the screen. The
    ''' result does not depend on the document passed in.
    ''' </summary>
    Friend Shared Sub FlushGraphics(ByRef AcadDoc As Document)
        Internal.Utils.FlushGraphics()
    End Sub

    ''' <summary>
    ''' Joins two path parts, as Path.Combine does (a rooted second part replaces the first). Only
    ''' paths containing "\..\" are then normalised.
    ''' </summary>
    Friend Shared Function combinePathFile(ByVal Path1 As String, ByVal Path2 As String) As String
        combinePathFile = IO.Path.Combine(Path1, Path2)
        Try
            ' For example, "C:\a\b" and "..\c.txt" combine to "C:\a\b\..\c.txt", which FileInfo
            ' resolves to "C:\a\c.txt". If resolving throws, the combined string is returned
            ' unchanged.
            If combinePathFile.Contains("\..\") Then combinePathFile = New IO.FileInfo(combinePathFile).FullName
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Folder form of combinePathFile: DirectoryInfo resolves "\..\" parts in the same way, and a
    ''' failure leaves the combined string as is.
    ''' </summary>
    Friend Shared Function combinePathFolder(ByVal Path1 As String, ByVal Path2 As String) As String
        combinePathFolder = IO.Path.Combine(Path1, Path2)
        Try
            If combinePathFolder.Contains("\..\") Then combinePathFolder = New IO.DirectoryInfo(combinePathFolder).FullName
        Catch ex As Exception
        End Try
    End Function
End Class
