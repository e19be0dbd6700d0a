' Stand-in for the maker's helper module TORTERIOAcTools: selection sets over model space, layers, block definitions,
' block references with attributes, and the linetype names of a drawing.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcTools

#Region "Selection sets"

        ''' <summary>Entities on the given layers (comma or semicolon list, * and ?, case-insensitive); Nothing when none.</summary>
        Public Function getSelectionSet(ed As Editor, LayerNames As String, ModelSpaceOnly As Boolean, Optional SelectOnScreen As Boolean = False, Optional PromptMessage As String = "") As SelectionSet
            Return SelectEntities(ed, ModelSpaceOnly, SelectOnScreen, PromptMessage, Function(e) MatchesPatternList(e.Layer, LayerNames))
        End Function

        ''' <summary>Block references whose block name and layer match the lists; Nothing when none.</summary>
        Public Function getSelectionSet_ByBlockNames(ed As Editor, BlockNames As String, LayerNames As String, ModelSpaceOnly As Boolean, Optional SelectOnScreen As Boolean = False, Optional PromptMessage As String = "") As SelectionSet
            Return SelectEntities(ed, ModelSpaceOnly, SelectOnScreen, PromptMessage,
                                  Function(e) TypeOf e Is BlockReference AndAlso MatchesPatternList(DirectCast(e, BlockReference).Name, BlockNames) AndAlso MatchesPatternList(e.Layer, LayerNames))
        End Function

        ''' <summary>Entities whose DXF type name ("HATCH", "LWPOLYLINE", "CIRCLE", "INSERT"...) and layer match the lists; Nothing when none.</summary>
        Public Function getSelectionSet_ByObjectType(ed As Editor, DxfNames As String, LayerNames As String, ModelSpaceOnly As Boolean) As SelectionSet
            Return SelectEntities(ed, ModelSpaceOnly, False, "",
                                  Function(e) MatchesPatternList(e.ObjectId.ObjectClass.DxfName, DxfNames) AndAlso MatchesPatternList(e.Layer, LayerNames))
        End Function

        ''' <summary>Model-space entities that carry XData of that application; Nothing when none.</summary>
        Public Function getSelectionSet_ByEEDAppName(ed As Editor, AppName As String, SelectOnScreen As Boolean, PromptMessage As String) As SelectionSet
            Return SelectEntities(ed, True, SelectOnScreen, PromptMessage, Function(e) Not String.IsNullOrEmpty(AppName) AndAlso e.GetXDataForApplication(AppName) IsNot Nothing)
        End Function

        ''' <summary>
        ''' The matching entities (not erased) of model space, or of every layout when ModelSpaceOnly is False. With
        ''' SelectOnScreen the user picks entities one by one (an empty answer ends) and the matching picks are kept.
        ''' </summary>
        Private Function SelectEntities(ed As Editor, modelSpaceOnly As Boolean, selectOnScreen As Boolean, promptMessage As String, filter As Func(Of Entity, Boolean)) As SelectionSet
            If ed Is Nothing Then Return Nothing
            Dim db As Database = ed.Document.Database
            Dim ids As New List(Of ObjectId)
            If selectOnScreen Then
                Dim options As New PromptEntityOptions(If(String.IsNullOrEmpty(promptMessage), "Select objects: ", promptMessage))
                options.AllowNone = True
                Do
                    Dim picked As PromptEntityResult = ed.GetEntity(options)
                    If picked Is Nothing OrElse picked.Status <> PromptStatus.OK Then Exit Do
                    Dim e As Entity = TryCast(picked.ObjectId.GetObjectDirect(), Entity)
                    If e IsNot Nothing AndAlso Not ids.Contains(picked.ObjectId) AndAlso filter(e) Then ids.Add(picked.ObjectId)
                Loop
            Else
                Dim blocks As IEnumerable(Of BlockTableRecord)
                If modelSpaceOnly Then
                    blocks = {db.ModelSpaceDirect}
                Else
                    blocks = db.BlockTableDirect.Records.OfType(Of BlockTableRecord)().Where(Function(b) b.IsLayout)
                End If
                For Each block As BlockTableRecord In blocks
                    For Each e As Entity In block.Entities
                        If filter(e) Then ids.Add(e.ObjectId)
                    Next
                Next
            End If
            If ids.Count = 0 Then Return Nothing
            Return New SelectionSet(ids.ToArray())
        End Function

        ''' <summary>True when value matches one entry of a comma or semicolon list; * and ? are wildcards, case is ignored.</summary>
        Private Function MatchesPatternList(value As String, patterns As String) As Boolean
            If value Is Nothing OrElse patterns Is Nothing Then Return False
            For Each pattern As String In patterns.Split(","c, ";"c)
                Dim p As String = pattern.Trim()
                If p = "" Then Continue For
                Dim regexPattern As String = "^" & Global.System.Text.RegularExpressions.Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$"
                If Global.System.Text.RegularExpressions.Regex.IsMatch(value, regexPattern, Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase Or Global.System.Text.RegularExpressions.RegexOptions.Singleline) Then Return True
            Next
            Return False
        End Function

        ''' <summary>The objects of the selection set (erased ones left out), opened through the transaction.</summary>
        Public Function SelectionSet_to_DBObjectCollection(SelSet As SelectionSet, TrAct As Transaction, Mode As OpenMode) As DBObjectCollection
            Dim result As New DBObjectCollection()
            If SelSet Is Nothing Then Return result
            For Each id As ObjectId In SelSet.GetObjectIds()
                If id.IsValid AndAlso Not id.IsErased Then result.Add(TrAct.GetObject(id, Mode))
            Next
            Return result
        End Function

#End Region

#Region "Layers and linetypes"

        ''' <summary>The existing layer (ReturnExisting; UpdateExisting applies the values to it) or a new one in TrAct. Colour 1-255, lineweight in
        ''' 1/100 mm, linetype "" = Continuous, transparency 0-90 %, Frozen -1 keep / 0 thaw / 1 freeze. ObjectId.Null on invalid input.</summary>
        Public Function createLayer(TrAct As Transaction, DB As Database, LayerName As String, LayerColor As Short, LayerFrozen As Integer, LayerLineWeight As Integer, LayerLinetype As String, UpdateExisting As Boolean, ReturnExisting As Boolean, LayerTransparency As Short) As ObjectId
            Try
                If TrAct Is Nothing OrElse DB Is Nothing OrElse String.IsNullOrWhiteSpace(LayerName) Then Return ObjectId.Null
                Dim name As String = LayerName.Trim()
                Dim lineWeight As LineWeight = LineWeights.Nearest(LayerLineWeight)
                If LayerColor < 1 OrElse LayerColor > 255 Then Return ObjectId.Null
                If lineWeight = LineWeight.ByLayer OrElse lineWeight = LineWeight.ByBlock OrElse Not LineWeights.IsValid(lineWeight) Then Return ObjectId.Null
                If LayerTransparency < 0 OrElse LayerTransparency > 90 Then Return ObjectId.Null
                Dim linetype As String = If(LayerLinetype, "").Trim()
                If linetype <> "" AndAlso Not DB.LinetypeTableDirect.HasName(linetype) Then Return ObjectId.Null

                Dim table As LayerTable = DirectCast(TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead), LayerTable)
                Dim record As LayerTableRecord
                If table.Has(name) Then
                    If Not ReturnExisting Then Return ObjectId.Null
                    record = DirectCast(TrAct.GetObject(table(name), OpenMode.ForRead), LayerTableRecord)
                    If UpdateExisting OrElse LayerFrozen >= 0 Then record.UpgradeOpen()
                    If UpdateExisting Then SetLayerProperties(record, LayerColor, lineWeight, linetype, LayerTransparency)
                Else
                    record = New LayerTableRecord()
                    record.Name = name
                    table.UpgradeOpen()
                    table.Add(record)
                    TrAct.AddNewlyCreatedDBObject(record, True)
                    SetLayerProperties(record, LayerColor, lineWeight, If(linetype = "", "Continuous", linetype), LayerTransparency)
                End If
                If LayerFrozen >= 0 Then record.IsFrozen = LayerFrozen > 0
                Return record.ObjectId
            Catch ex As Exception
                Return ObjectId.Null
            End Try
        End Function

        Private Sub SetLayerProperties(record As LayerTableRecord, color As Short, lineWeight As LineWeight, linetype As String, transparency As Short)
            record.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, color)
            record.LineWeight = lineWeight
            If linetype <> "" Then record.Linetype = linetype
            record.Transparency = Autodesk.AutoCAD.Colors.Transparency.FromPercent(transparency)
        End Sub

        ''' <summary>The linetype names of the drawing (read through TrAct when given); ByLayer and ByBlock only with IncludeByLayerByBlock.</summary>
        Public Function getLinetypesNameList(TrAct As Transaction, DB As Database, IncludeByLayerByBlock As Boolean) As List(Of String)
            Dim names As New List(Of String)
            If DB Is Nothing Then Return names
            Dim table As SymbolTable = If(TrAct Is Nothing, DB.LinetypeTableDirect, DirectCast(TrAct.GetObject(DB.LinetypeTableId, OpenMode.ForRead), SymbolTable))
            For Each record As SymbolTableRecord In table.Records
                Dim isByName As Boolean = String.Equals(record.Name, "ByLayer", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(record.Name, "ByBlock", StringComparison.OrdinalIgnoreCase)
                If IncludeByLayerByBlock OrElse Not isByName Then names.Add(record.Name)
            Next
            Return names
        End Function

#End Region

#Region "Model space and blocks"

        ''' <summary>Model space opened in the given mode; Nothing on failure.</summary>
        Public Function getModelSpace(TrAct As Transaction, DB As Database, Mode As OpenMode) As BlockTableRecord
            Try
                Dim table As BlockTable = DirectCast(TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead), BlockTable)
                Return DirectCast(TrAct.GetObject(table(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function getModelSpaceID(DB As Database) As ObjectId
            If DB Is Nothing Then Return ObjectId.Null
            Return DB.ModelSpaceDirect.ObjectId
        End Function

        ''' <summary>The block definition of that name (case-insensitive) opened in the given mode; Nothing when unknown.</summary>
        Public Function getBlockDef(TrAct As Transaction, DB As Database, BlockName As String, Mode As OpenMode) As BlockTableRecord
            Try
                Dim table As BlockTable = DirectCast(TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead), BlockTable)
                Return DirectCast(TrAct.GetObject(table(BlockName), Mode), BlockTableRecord)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Inserts a reference of the block into BlTr (layer, scale, rotation in radians) in the caller's transaction;
        ''' with WithAttributes each ATTDEF of the block gives an attribute with its default value. Null id on failure.
        ''' </summary>
        Public Function BlockRefInsert(TrAct As Transaction, BlTr As BlockTableRecord, BlockName As String, InsertPoint As Point3d, LayerId As ObjectId, ScaleFactors As Scale3d, Rotation As Double, WithAttributes As Boolean) As ObjectId
            Try
                Dim definition As BlockTableRecord = getBlockDef(TrAct, BlTr.Database, BlockName, OpenMode.ForRead)
                If definition Is Nothing OrElse definition.IsLayout Then Return ObjectId.Null
                Dim reference As New BlockReference(InsertPoint, definition.ObjectId)
                reference.SetDatabaseDefaults()
                If LayerId.IsValid Then reference.LayerId = LayerId
                reference.ScaleFactors = ScaleFactors
                reference.Rotation = Rotation
                If Not BlTr.IsWriteEnabled Then TrAct.GetObject(BlTr.ObjectId, OpenMode.ForWrite)
                Dim id As ObjectId = BlTr.AppendEntity(reference)
                TrAct.AddNewlyCreatedDBObject(reference, True)
                If WithAttributes Then
                    For Each attributeDefinition As AttributeDefinition In definition.AttributeDefinitions
                        Dim attribute As New AttributeReference()
                        attribute.SetAttributeFromBlock(attributeDefinition, reference.BlockTransform)
                        reference.AttributeCollection.AppendAttribute(attribute)
                        TrAct.AddNewlyCreatedDBObject(attribute, True)
                    Next
                End If
                Return id
            Catch ex As Exception
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>
        ''' Sets the value of the attribute with that tag (case-insensitive; with TagIsPattern * and ? match); only the
        ''' first match unless SetAll. True when a value was set.
        ''' </summary>
        Public Function BlockRefSetAttValue(TrAct As Transaction, AttColl As AttributeCollection, AttTag As String, AttValue As String, Optional SetAll As Boolean = False, Optional TagIsPattern As Boolean = False) As Boolean
            Dim done As Boolean = False
            Try
                If AttColl Is Nothing OrElse AttTag Is Nothing Then Return False
                For Each id As ObjectId In AttColl
                    Dim attribute As AttributeReference = TryCast(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference)
                    If attribute Is Nothing Then Continue For
                    Dim matches As Boolean = If(TagIsPattern, MatchesPatternList(attribute.Tag, AttTag), String.Equals(attribute.Tag, AttTag.Trim(), StringComparison.OrdinalIgnoreCase))
                    If matches Then
                        attribute.UpgradeOpen()
                        attribute.TextString = AttValue
                        done = True
                        If Not SetAll Then Exit For
                    End If
                Next
            Catch ex As Exception
                Return False
            End Try
            Return done
        End Function

        ''' <summary>Moves the block reference (and its attributes) so that its insertion point lies at InsertPoint.</summary>
        Public Function BlockRefMove(TrAct As Transaction, BlRef As BlockReference, InsertPoint As Point3d) As Boolean
            Try
                If Not BlRef.IsWriteEnabled Then TrAct.GetObject(BlRef.ObjectId, OpenMode.ForWrite)
                BlRef.TransformBy(Matrix3d.Displacement(InsertPoint - BlRef.Position))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

    End Module

End Namespace
