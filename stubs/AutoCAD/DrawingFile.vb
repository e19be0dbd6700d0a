' Stand-in for the host's drawing files: loads and saves the stand-in's own text drawing format (one record a line, see README).

Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module DrawingFile

        Private ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Private ReadOnly CommonKeys As String() = {"handle", "layer", "color", "ltype", "lw", "transp", "xdata"}
        Private ReadOnly RecordKeys As New Dictionary(Of String, String()) From {
            {"LTYPE", {"name", "handle"}},
            {"REGAPP", {"name", "handle"}},
            {"LAYER", {"name", "color", "frozen", "lw", "ltype", "transp", "handle"}},
            {"BLOCK", {"name", "xref", "overlay", "handle"}},
            {"ENDBLOCK", {}},
            {"ATTDEF", {"tag", "text", "pos", "height", "rotation"}},
            {"LINE", {"start", "end"}},
            {"LWPOLYLINE", {"verts", "closed"}},
            {"CIRCLE", {"center", "radius"}},
            {"TEXT", {"pos", "height", "rotation", "text", "hmode", "vmode", "align"}},
            {"MTEXT", {"pos", "height", "rotation", "text"}},
            {"INSERT", {"block", "pos", "scale", "rotation"}},
            {"ATTRIB", {"tag", "text", "pos", "height", "rotation"}},
            {"HATCH", {"pattern", "boundary", "circle"}}}

        ''' <summary>One line of the file: keyword and its raw (still escaped) fields.</summary>
        Private NotInheritable Class FileRecord
            Friend ReadOnly Keyword As String
            Friend ReadOnly Fields As New Dictionary(Of String, String)
            Friend ReadOnly LineNumber As Integer
            Friend ReadOnly Path As String

            Friend Sub New(keyword As String, lineNumber As Integer, path As String)
                Me.Keyword = keyword
                Me.LineNumber = lineNumber
                Me.Path = path
            End Sub

            Friend Function Fail(message As String) As Exception
                Return New FormatException(Path & ":" & LineNumber.ToString(Invariant) & ": " & Keyword & ": " & message)
            End Function

            Friend Function Has(key As String) As Boolean
                Return Fields.ContainsKey(key)
            End Function

            Friend Function Text(key As String, defaultValue As String) As String
                If Not Fields.ContainsKey(key) Then Return defaultValue
                Return Unescape(Fields(key))
            End Function

            Friend Function Required(key As String) As String
                If Not Fields.ContainsKey(key) Then Throw Fail("missing " & key & "=")
                Return Unescape(Fields(key))
            End Function

            Friend Function Number(key As String, defaultValue As Double) As Double
                If Not Fields.ContainsKey(key) Then Return defaultValue
                Return ParseNumber(Unescape(Fields(key)))
            End Function

            Friend Function ParseNumber(s As String) As Double
                Dim d As Double
                If Not Double.TryParse(s.Trim(), Globalization.NumberStyles.Float, Invariant, d) Then Throw Fail("not a number: '" & s & "'")
                Return d
            End Function

            Friend Function Int(key As String, defaultValue As Integer) As Integer
                If Not Fields.ContainsKey(key) Then Return defaultValue
                Dim i As Integer
                If Not Integer.TryParse(Unescape(Fields(key)).Trim(), Globalization.NumberStyles.Integer, Invariant, i) Then Throw Fail("not an integer: " & key & "=" & Fields(key))
                Return i
            End Function

            Friend Function Point(key As String, defaultValue As Point3d?) As Point3d
                If Not Fields.ContainsKey(key) Then
                    If defaultValue.HasValue Then Return defaultValue.Value
                    Throw Fail("missing " & key & "=")
                End If
                Dim parts As String() = Unescape(Fields(key)).Split(","c)
                If parts.Length < 2 OrElse parts.Length > 3 Then Throw Fail("a point is x,y or x,y,z: " & key & "=" & Fields(key))
                Return New Point3d(ParseNumber(parts(0)), ParseNumber(parts(1)), If(parts.Length = 3, ParseNumber(parts(2)), 0))
            End Function

            Friend Function Handle() As Long
                If Not Fields.ContainsKey("handle") Then Return 0
                Dim h As Long
                If Not Long.TryParse(Fields("handle").Trim(), Globalization.NumberStyles.HexNumber, Invariant, h) OrElse h <= 0 Then Throw Fail("invalid handle '" & Fields("handle") & "'")
                Return h
            End Function
        End Class

#Region "Reading"

        ''' <summary>Loads the drawing at fullPath; xref drawings are loaded into their own databases (cache by path, cycles end unresolved).</summary>
        Friend Function Read(fullPath As String, cache As Dictionary(Of String, Database)) As Database
            If Not IO.File.Exists(fullPath) Then Throw New IO.FileNotFoundException("Drawing not found.", fullPath)
            cache(fullPath) = Nothing
            Dim records As List(Of FileRecord) = ParseLines(fullPath)
            Dim fileHandles As New HashSet(Of Long)
            For Each r As FileRecord In records
                Dim h As Long = r.Handle()
                If h <> 0 AndAlso Not fileHandles.Add(h) Then Throw r.Fail("duplicate handle " & h.ToString("X"))
            Next
            Dim db As New Database(fileHandles)
            db.SetFileName(fullPath)
            db.IsLoading = True
            Try
                ReadRecords(db, records, fullPath, cache)
            Finally
                db.IsLoading = False
            End Try
            cache(fullPath) = db
            Return db
        End Function

        Private Sub ReadRecords(db As Database, records As List(Of FileRecord), fullPath As String, cache As Dictionary(Of String, Database))
            For Each keyword As String In {"LTYPE", "REGAPP", "LAYER", "BLOCK"}
                For Each r As FileRecord In records.Where(Function(x) x.Keyword = keyword)
                    ReadTableRecord(db, r, cache)
                Next
            Next
            Dim currentBlock As BlockTableRecord = Nothing
            Dim lastInsert As BlockReference = Nothing
            For Each r As FileRecord In records
                Select Case r.Keyword
                    Case "LTYPE", "REGAPP", "LAYER"
                        lastInsert = Nothing
                    Case "BLOCK"
                        If currentBlock IsNot Nothing Then Throw r.Fail("BLOCK inside BLOCK")
                        currentBlock = DirectCast(db.BlockTableDirect.GetRecordId(r.Required("name")).GetObjectDirect(), BlockTableRecord)
                        lastInsert = Nothing
                    Case "ENDBLOCK"
                        If currentBlock Is Nothing Then Throw r.Fail("ENDBLOCK without BLOCK")
                        currentBlock = Nothing
                        lastInsert = Nothing
                    Case "ATTRIB"
                        If lastInsert Is Nothing Then Throw r.Fail("ATTRIB must follow its INSERT")
                        ReadAttribute(db, r, lastInsert)
                    Case Else
                        Dim owner As BlockTableRecord = If(currentBlock, db.ModelSpaceDirect)
                        If owner.IsFromExternalReference Then Throw r.Fail("an xref block holds no entities")
                        If r.Keyword = "ATTDEF" AndAlso currentBlock Is Nothing Then Throw r.Fail("ATTDEF belongs inside BLOCK ... ENDBLOCK")
                        Dim e As Entity = ReadEntity(db, r)
                        owner.AppendEntityDirect(e, r.Handle())
                        lastInsert = TryCast(e, BlockReference)
                End Select
            Next
            If currentBlock IsNot Nothing Then Throw New FormatException(fullPath & ": BLOCK '" & currentBlock.Name & "' has no ENDBLOCK")
        End Sub

        Private Function ParseLines(fullPath As String) As List(Of FileRecord)
            Dim result As New List(Of FileRecord)
            Dim lines As String() = IO.File.ReadAllLines(fullPath, Global.System.Text.Encoding.UTF8)
            For i As Integer = 0 To lines.Length - 1
                Dim line As String = lines(i).TrimEnd(ChrW(13))
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim parts As String() = line.Split(ControlChars.Tab)
                Dim r As New FileRecord(parts(0).Trim(), i + 1, fullPath)
                If Not RecordKeys.ContainsKey(r.Keyword) Then Throw r.Fail("unknown record")
                Dim allowed As IEnumerable(Of String) = RecordKeys(r.Keyword)
                If Not {"LTYPE", "REGAPP", "LAYER", "BLOCK", "ENDBLOCK"}.Contains(r.Keyword) Then allowed = allowed.Concat(CommonKeys)
                For fieldIndex As Integer = 1 To parts.Length - 1
                    If parts(fieldIndex) = "" Then Continue For
                    Dim eq As Integer = parts(fieldIndex).IndexOf("="c)
                    If eq <= 0 Then Throw r.Fail("field without key=value: '" & parts(fieldIndex) & "'")
                    Dim key As String = parts(fieldIndex).Substring(0, eq)
                    If Not allowed.Contains(key) Then Throw r.Fail("unknown key '" & key & "'")
                    If r.Fields.ContainsKey(key) Then Throw r.Fail("key given twice: " & key)
                    r.Fields.Add(key, parts(fieldIndex).Substring(eq + 1))
                Next
                result.Add(r)
            Next
            Return result
        End Function

        Private Sub ReadTableRecord(db As Database, r As FileRecord, cache As Dictionary(Of String, Database))
            Dim name As String = r.Required("name")
            If name.Trim() = "" Then Throw r.Fail("empty name")
            Select Case r.Keyword
                Case "LTYPE"
                    EnsureRecord(db.LinetypeTableDirect, name, r.Handle(), Function() New LinetypeTableRecord())
                Case "REGAPP"
                    EnsureRecord(db.RegAppTableDirect, name, r.Handle(), Function() New RegAppTableRecord())
                Case "LAYER"
                    Dim layer As LayerTableRecord = DirectCast(EnsureRecord(db.LayerTableDirect, name, r.Handle(), Function() New LayerTableRecord()), LayerTableRecord)
                    Dim color As Integer = r.Int("color", 7)
                    If color < 1 OrElse color > 255 Then Throw r.Fail("layer colour must be 1-255")
                    Dim lw As Integer = r.Int("lw", LineWeight.ByLineWeightDefault)
                    If lw = LineWeight.ByLayer OrElse lw = LineWeight.ByBlock OrElse Not LineWeights.IsValid(CType(lw, LineWeight)) Then Throw r.Fail("invalid layer lineweight " & lw.ToString(Invariant))
                    Dim transp As Integer = r.Int("transp", 0)
                    If transp < 0 OrElse transp > 90 Then Throw r.Fail("layer transparency must be 0-90")
                    Dim ltName As String = r.Text("ltype", "Continuous")
                    EnsureRecord(db.LinetypeTableDirect, ltName, 0, Function() New LinetypeTableRecord())
                    Dim frozen As Integer = r.Int("frozen", 0)
                    If frozen <> 0 AndAlso frozen <> 1 Then Throw r.Fail("frozen is 0 or 1")
                    layer.IsFrozen = frozen = 1
                    layer.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, CShort(color))
                    layer.LineWeight = CType(lw, LineWeight)
                    layer.Linetype = ltName
                    layer.Transparency = Colors.Transparency.FromPercent(transp)
                Case "BLOCK"
                    If db.BlockTableDirect.HasName(name) Then Throw r.Fail("block defined twice: " & name)
                    Dim btr As New BlockTableRecord With {.NameDirect = name}
                    If r.Has("xref") Then
                        Dim xrefPath As String = r.Required("xref")
                        btr.XrefPath = xrefPath
                        btr.XrefDatabase = LoadXref(IO.Path.GetDirectoryName(r.Path), xrefPath, cache)
                        btr.IsOverlay = r.Int("overlay", 0) = 1
                    End If
                    db.BlockTableDirect.AddRecordDirect(btr, r.Handle())
            End Select
        End Sub

        ''' <summary>The record with that name (given the file's handle if it has one), created when missing.</summary>
        Private Function EnsureRecord(table As SymbolTable, name As String, handle As Long, create As Func(Of SymbolTableRecord)) As SymbolTableRecord
            Dim id As ObjectId = table.GetRecordId(name)
            If id.IsValid Then
                Dim existing As SymbolTableRecord = DirectCast(id.GetObjectDirect(), SymbolTableRecord)
                If handle <> 0 AndAlso existing.pHandle <> handle Then table.Database.ChangeHandle(existing, handle)
                Return existing
            End If
            Dim record As SymbolTableRecord = create()
            record.NameDirect = name
            table.AddRecordDirect(record, handle)
            Return record
        End Function

        Private Function LoadXref(hostFolder As String, xrefPath As String, cache As Dictionary(Of String, Database)) As Database
            Dim localPath As String = xrefPath.Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("/"c, IO.Path.DirectorySeparatorChar)
            ' The xref path is resolved only against the host drawing's folder; Path.Combine keeps
            ' an absolute path as it is. AutoCAD also searches its support and project paths,
            ' which this stub never does.
            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(hostFolder, localPath))
            If cache.ContainsKey(fullPath) Then Return cache(fullPath)
            If Not IO.File.Exists(fullPath) Then Return Nothing
            Return Read(fullPath, cache)
        End Function

        Private Function ReadEntity(db As Database, r As FileRecord) As Entity
            Dim e As Entity
            Select Case r.Keyword
                Case "LINE"
                    e = New Line(r.Point("start", Nothing), r.Point("end", Nothing))
                Case "LWPOLYLINE"
                    Dim pl As New Polyline()
                    For Each v As String In r.Required("verts").Split(";"c).Where(Function(x) x.Trim() <> "")
                        Dim coords As String() = v.Split(","c)
                        If coords.Length < 2 OrElse coords.Length > 3 Then Throw r.Fail("a vertex is x,y,bulge: '" & v & "'")
                        ' Vertex start and end widths are always read as 0, and the writer never
                        ' saves them, so widths do not survive a save and reload.
                        pl.AddVertexAt(pl.NumberOfVertices, New Point2d(r.ParseNumber(coords(0)), r.ParseNumber(coords(1))), If(coords.Length = 3, r.ParseNumber(coords(2)), 0), 0, 0)
                    Next
                    Dim closed As Integer = r.Int("closed", 0)
                    If closed <> 0 AndAlso closed <> 1 Then Throw r.Fail("closed is 0 or 1")
                    pl.Closed = closed = 1
                    e = pl
                Case "CIRCLE"
                    Dim radius As Double = r.Number("radius", -1)
                    If radius < 0 Then Throw r.Fail("missing or negative radius")
                    ' The normal is always the Z axis on read, and the writer saves no normal, so
                    ' a circle in any other plane comes back flattened into the XY plane.
                    e = New Circle(r.Point("center", Nothing), Vector3d.ZAxis, radius)
                Case "TEXT"
                    Dim t As New DBText()
                    t.Position = r.Point("pos", Nothing)
                    t.Height = r.Number("height", Database.DefaultTextSize)
                    t.Rotation = r.Number("rotation", 0)
                    t.TextString = r.Text("text", "")
                    t.HorizontalMode = CType(r.Int("hmode", 0), TextHorizontalMode)
                    t.VerticalMode = CType(r.Int("vmode", 0), TextVerticalMode)
                    t.AlignmentPoint = r.Point("align", t.Position)
                    e = t
                Case "MTEXT"
                    e = New MText(r.Point("pos", Nothing), r.Number("height", Database.DefaultTextSize), r.Number("rotation", 0), r.Text("text", ""))
                Case "ATTDEF"
                    Dim def As New AttributeDefinition()
                    def.Tag = r.Required("tag")
                    def.TextString = r.Text("text", "")
                    def.Position = r.Point("pos", Point3d.Origin)
                    def.AlignmentPoint = def.Position
                    def.Height = r.Number("height", Database.DefaultTextSize)
                    def.Rotation = r.Number("rotation", 0)
                    e = def
                Case "INSERT"
                    Dim blockId As ObjectId = db.BlockTableDirect.GetRecordId(r.Required("block"))
                    If Not blockId.IsValid Then Throw r.Fail("unknown block '" & r.Required("block") & "'")
                    If DirectCast(blockId.GetObjectDirect(), BlockTableRecord).IsLayout Then Throw r.Fail("a layout block cannot be inserted")
                    Dim br As New BlockReference(r.Point("pos", Point3d.Origin), blockId)
                    If r.Has("scale") Then
                        Dim s As String() = r.Required("scale").Split(","c)
                        If s.Length < 1 OrElse s.Length > 3 Then Throw r.Fail("scale is sx,sy,sz")
                        Dim sx As Double = r.ParseNumber(s(0))
                        br.ScaleFactors = New Scale3d(sx, If(s.Length > 1, r.ParseNumber(s(1)), sx), If(s.Length > 2, r.ParseNumber(s(2)), If(s.Length > 1, 1, sx)))
                    End If
                    br.Rotation = r.Number("rotation", 0)
                    e = br
                Case "HATCH"
                    Dim h As New Hatch()
                    h.SetHatchPattern(HatchPatternType.PreDefined, r.Text("pattern", "SOLID"))
                    If r.Has("boundary") = r.Has("circle") Then Throw r.Fail("a hatch has either boundary= or circle=")
                    If r.Has("circle") Then
                        Dim c As String() = r.Required("circle").Split(","c)
                        If c.Length <> 3 Then Throw r.Fail("circle is cx,cy,r")
                        h.AddLoop(New HatchLoop(HatchLoopTypes.Outermost, New Point3d(r.ParseNumber(c(0)), r.ParseNumber(c(1)), 0), r.ParseNumber(c(2))))
                    Else
                        Dim vertices As New List(Of PolyVertex)
                        For Each v As String In r.Required("boundary").Split(";"c).Where(Function(x) x.Trim() <> "")
                            Dim coords As String() = v.Split(","c)
                            If coords.Length <> 2 Then Throw r.Fail("a boundary point is x,y: '" & v & "'")
                            vertices.Add(New PolyVertex(New Point2d(r.ParseNumber(coords(0)), r.ParseNumber(coords(1))), 0, 0, 0))
                        Next
                        h.AddLoop(New HatchLoop(HatchLoopTypes.Default, vertices, 0))
                    End If
                    e = h
                Case Else
                    Throw r.Fail("unknown record")
            End Select
            ReadCommonFields(db, r, e)
            Return e
        End Function

        Private Sub ReadAttribute(db As Database, r As FileRecord, owner As BlockReference)
            Dim att As New AttributeReference()
            Dim tag As String = r.Required("tag")
            Dim btr As BlockTableRecord = DirectCast(owner.BlockTableRecord.GetObjectDirect(), BlockTableRecord)
            Dim def As AttributeDefinition = btr.AttributeDefinitions.FirstOrDefault(Function(d) String.Equals(d.Tag, tag, StringComparison.OrdinalIgnoreCase))
            If def IsNot Nothing Then
                att.SetAttributeFromBlock(def, owner.BlockTransform)
            Else
                att.Position = owner.Position
                att.AlignmentPoint = owner.Position
                att.Height = Database.DefaultTextSize
            End If
            att.TagDirect = tag
            att.TextString = r.Text("text", "")
            If r.Has("pos") Then
                att.Position = r.Point("pos", Nothing)
                att.AlignmentPoint = att.Position
            End If
            If r.Has("height") Then att.Height = r.Number("height", 0)
            If r.Has("rotation") Then att.Rotation = r.Number("rotation", 0)
            ReadCommonFields(db, r, att)
            owner.AttributeCollection.AppendAttributeDirect(att, r.Handle())
        End Sub

        Private Sub ReadCommonFields(db As Database, r As FileRecord, e As Entity)
            Dim layerName As String = r.Text("layer", "0")
            Dim layerRecord As SymbolTableRecord = EnsureRecord(db.LayerTableDirect, layerName, 0, Function() New LayerTableRecord())
            Dim color As Integer = r.Int("color", 256)
            If color < 0 OrElse color > 256 Then Throw r.Fail("colour must be 0-256")
            Dim ltName As String = r.Text("ltype", "ByLayer")
            Dim lt As SymbolTableRecord = EnsureRecord(db.LinetypeTableDirect, ltName, 0, Function() New LinetypeTableRecord())
            Dim lw As Integer = r.Int("lw", LineWeight.ByLayer)
            If Not LineWeights.IsValid(CType(lw, LineWeight)) Then Throw r.Fail("invalid lineweight " & lw.ToString(Invariant))
            Dim transparency As Colors.Transparency
            Dim transpText As String = r.Text("transp", "bylayer").Trim().ToLowerInvariant()
            If transpText = "bylayer" Then
                transparency = New Colors.Transparency(Colors.TransparencyMethod.ByLayer)
            ElseIf transpText = "byblock" Then
                transparency = Colors.Transparency.ByBlockValue
            Else
                Dim alpha As Integer = r.Int("transp", 255)
                If alpha < 0 OrElse alpha > 255 Then Throw r.Fail("transparency alpha must be 0-255")
                transparency = New Colors.Transparency(CByte(alpha))
            End If
            e.LoadProperties(layerRecord.ObjectId, Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, CShort(color)), lt.Name, CType(lw, LineWeight), transparency)
            If r.Has("xdata") Then
                Dim values As New ResultBuffer()
                For Each group As String In r.Fields("xdata").Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim items As String() = group.Split("|"c)
                    Dim appName As String = Unescape(items(0))
                    EnsureRecord(db.RegAppTableDirect, appName, 0, Function() New RegAppTableRecord())
                    values.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
                    For i As Integer = 1 To items.Length - 1
                        Dim colon As Integer = items(i).IndexOf(":"c)
                        If colon <= 0 Then Throw r.Fail("xdata value is code:value: '" & items(i) & "'")
                        Dim code As Integer
                        If Not Integer.TryParse(items(i).Substring(0, colon), code) OrElse code < 1000 OrElse code > 1071 OrElse code = DxfCode.ExtendedDataRegAppName Then Throw r.Fail("invalid xdata code '" & items(i) & "'")
                        values.Add(New TypedValue(CType(code, DxfCode), XDataValue(r, code, Unescape(items(i).Substring(colon + 1)))))
                    Next
                Next
                e.XData = values
            End If
        End Sub

        Private Function XDataValue(r As FileRecord, code As Integer, text As String) As Object
            If code >= 1010 AndAlso code <= 1059 Then Return r.ParseNumber(text)
            If code >= 1060 AndAlso code <= 1070 Then Return Short.Parse(text, Invariant)
            If code = 1071 Then Return Integer.Parse(text, Invariant)
            Return text
        End Function

        Private Function Unescape(raw As String) As String
            Dim sb As New Global.System.Text.StringBuilder()
            Dim i As Integer = 0
            While i < raw.Length
                Dim ch As Char = raw(i)
                If ch = "\"c AndAlso i + 1 < raw.Length Then
                    Select Case raw(i + 1)
                        Case "\"c : sb.Append("\"c)
                        Case "t"c : sb.Append(ControlChars.Tab)
                        Case "n"c : sb.Append(ControlChars.Lf)
                        Case "r"c : sb.Append(ControlChars.Cr)
                        Case "p"c : sb.Append("|"c)
                        Case Else : sb.Append(ch).Append(raw(i + 1))
                    End Select
                    i += 2
                Else
                    sb.Append(ch)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

#End Region

#Region "Writing"

        ''' <summary>Writes every table record, block definition and model-space entity (erased ones left out), each with its handle.</summary>
        Friend Sub Write(db As Database, fullPath As String)
            Dim lines As New List(Of String) From {"# Drawing written by the stand-in host (text drawing format, see README)."}
            For Each lt As SymbolTableRecord In db.LinetypeTableDirect.Records
                lines.Add("LTYPE" & Field("name", lt.Name) & Field("handle", lt.pHandle.ToString("X")))
            Next
            For Each app As SymbolTableRecord In db.RegAppTableDirect.Records
                lines.Add("REGAPP" & Field("name", app.Name) & Field("handle", app.pHandle.ToString("X")))
            Next
            For Each layer As LayerTableRecord In db.LayerTableDirect.Records.Cast(Of LayerTableRecord)()
                lines.Add("LAYER" & Field("name", layer.Name) & Field("color", layer.Color.ColorIndex.ToString(Invariant)) &
                          Field("frozen", If(layer.IsFrozen, "1", "0")) & Field("lw", CInt(layer.LineWeight).ToString(Invariant)) &
                          Field("ltype", layer.Linetype) & Field("transp", layer.Transparency.Percent.ToString(Invariant)) & Field("handle", layer.pHandle.ToString("X")))
            Next
            ' Layout blocks are skipped here, and afterwards only model space entities are
            ' written. Anything owned by a paper-space block is therefore lost on save, while a
            ' real drawing save keeps every layout's contents.
            For Each btr As BlockTableRecord In db.BlockTableDirect.Records.Cast(Of BlockTableRecord)()
                If btr.IsLayout Then Continue For
                lines.Add("BLOCK" & Field("name", btr.Name) & If(btr.IsFromExternalReference, Field("xref", btr.XrefPath) & If(btr.IsOverlay, Field("overlay", "1"), ""), "") & Field("handle", btr.pHandle.ToString("X")))
                If Not btr.IsFromExternalReference Then
                    For Each e As Entity In btr.Entities
                        lines.AddRange(EntityLines(e))
                    Next
                End If
                lines.Add("ENDBLOCK")
            Next
            For Each e As Entity In db.ModelSpaceDirect.Entities
                lines.AddRange(EntityLines(e))
            Next
            IO.File.WriteAllLines(fullPath, lines, New Global.System.Text.UTF8Encoding(False))
        End Sub

        Private Function EntityLines(e As Entity) As List(Of String)
            Dim result As New List(Of String)
            Dim record As String
            Select Case True
                Case TypeOf e Is Line
                    Dim l As Line = DirectCast(e, Line)
                    record = "LINE" & Field("start", P(l.StartPoint)) & Field("end", P(l.EndPoint))
                Case TypeOf e Is Polyline
                    Dim pl As Polyline = DirectCast(e, Polyline)
                    ' Only each vertex's point and bulge are written. Widths are left out, unlike
                    ' a real drawing save.
                    record = "LWPOLYLINE" & Field("verts", String.Join(";", pl.Vertices.Select(Function(v) N(v.Point.X) & "," & N(v.Point.Y) & "," & N(v.Bulge)))) & Field("closed", If(pl.Closed, "1", "0"))
                Case TypeOf e Is Circle
                    Dim c As Circle = DirectCast(e, Circle)
                    record = "CIRCLE" & Field("center", P(c.Center)) & Field("radius", N(c.Radius))
                Case TypeOf e Is AttributeDefinition
                    Dim d As AttributeDefinition = DirectCast(e, AttributeDefinition)
                    record = "ATTDEF" & Field("tag", d.Tag) & Field("text", d.TextString) & Field("pos", P(d.Position)) & Field("height", N(d.Height)) & If(d.Rotation <> 0, Field("rotation", N(d.Rotation)), "")
                Case TypeOf e Is AttributeReference
                    Return result
                Case TypeOf e Is DBText
                    Dim t As DBText = DirectCast(e, DBText)
                    record = "TEXT" & Field("pos", P(t.Position)) & Field("height", N(t.Height)) & Field("rotation", N(t.Rotation)) & Field("text", t.TextString)
                    If Not t.IsLeftBaseline Then record &= Field("hmode", CInt(t.HorizontalMode).ToString(Invariant)) & Field("vmode", CInt(t.VerticalMode).ToString(Invariant)) & Field("align", P(t.AlignmentPoint))
                Case TypeOf e Is MText
                    Dim m As MText = DirectCast(e, MText)
                    record = "MTEXT" & Field("pos", P(m.Location)) & Field("height", N(m.TextHeight)) & Field("rotation", N(m.Rotation)) & Field("text", m.Contents)
                Case TypeOf e Is BlockReference
                    Dim br As BlockReference = DirectCast(e, BlockReference)
                    record = "INSERT" & Field("block", br.Name) & Field("pos", P(br.Position)) & Field("scale", N(br.ScaleFactors.X) & "," & N(br.ScaleFactors.Y) & "," & N(br.ScaleFactors.Z)) & Field("rotation", N(br.Rotation))
                Case TypeOf e Is Hatch
                    Dim h As Hatch = DirectCast(e, Hatch)
                    record = "HATCH" & Field("pattern", h.PatternName) & HatchBoundary(h)
                Case Else
                    ' An entity of any other type writes no line at all, so it silently disappears
                    ' from the saved drawing, unlike a real save, which keeps every object.
                    Return result
            End Select
            result.Add(record & CommonFields(e))
            Dim insert As BlockReference = TryCast(e, BlockReference)
            If insert IsNot Nothing Then
                For Each id As ObjectId In insert.AttributeCollection
                    Dim a As AttributeReference = DirectCast(id.GetObjectDirect(), AttributeReference)
                    result.Add("ATTRIB" & Field("tag", a.Tag) & Field("text", a.TextString) & Field("pos", P(a.Position)) & Field("height", N(a.Height)) & If(a.Rotation <> 0, Field("rotation", N(a.Rotation)), "") & CommonFields(a))
                Next
            End If
            Return result
        End Function

        ''' <summary>The first loop: circle=cx,cy,r or boundary=x,y;... (arc segments written as points every 5 degrees at most).</summary>
        Private Function HatchBoundary(h As Hatch) As String
            If h.Loops.Count = 0 Then Return ""
            ' Any loops after the first are dropped. Arcs come back as straight segments, e.g. an
            ' arc sweeping 90 degrees becomes ceiling(90/5) = 18 points. So a reloaded hatch has a
            ' single polygon loop, while a real drawing keeps every loop and its arcs.
            Dim hl As HatchLoop = h.Loops(0)
            If hl.IsCircle Then Return Field("circle", N(hl.Center.X) & "," & N(hl.Center.Y) & "," & N(hl.Radius))
            Dim points As New List(Of String)
            For Each s As CurveSegment In hl.Segments()
                Dim steps As Integer = If(s.IsArc, Math.Max(1, CInt(Math.Ceiling(Math.Abs(s.Sweep) / (Math.PI / 36)))), 1)
                For k As Integer = 0 To steps - 1
                    Dim pt As Point3d = s.PointAt(k / steps)
                    points.Add(N(pt.X) & "," & N(pt.Y))
                Next
            Next
            If hl.Segments().Count = 0 Then points.AddRange(hl.Vertices.Select(Function(v) N(v.Point.X) & "," & N(v.Point.Y)))
            Return Field("boundary", String.Join(";", points))
        End Function

        Private Function CommonFields(e As Entity) As String
            Dim s As String = Field("handle", e.pHandle.ToString("X")) & Field("layer", e.Layer)
            If e.ColorIndex <> 256 Then s &= Field("color", e.ColorIndex.ToString(Invariant))
            If Not String.Equals(e.Linetype, "ByLayer", StringComparison.OrdinalIgnoreCase) Then s &= Field("ltype", e.Linetype)
            If e.LineWeight <> LineWeight.ByLayer Then s &= Field("lw", CInt(e.LineWeight).ToString(Invariant))
            If e.Transparency.IsByBlock Then
                s &= Field("transp", "byblock")
            ElseIf e.Transparency.IsByAlpha Then
                s &= Field("transp", e.Transparency.Alpha.ToString(Invariant))
            End If
            Dim xdata As ResultBuffer = e.XData
            If xdata IsNot Nothing Then
                Dim groups As New List(Of String)
                For Each v As TypedValue In xdata.AsArray()
                    If v.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        groups.Add(Escape(CStr(v.Value), True))
                    Else
                        Dim text As String = If(TypeOf v.Value Is Double, N(CDbl(v.Value)), Convert.ToString(v.Value, Invariant))
                        groups(groups.Count - 1) &= "|" & v.TypeCode.ToString(Invariant) & ":" & Escape(text, True)
                    End If
                Next
                s &= ControlChars.Tab & "xdata=" & String.Join("||", groups)
            End If
            Return s
        End Function

        Private Function Field(key As String, value As String) As String
            Return ControlChars.Tab & key & "=" & Escape(value, False)
        End Function

        Private Function Escape(value As String, escapeBar As Boolean) As String
            Dim s As String = value.Replace("\", "\\").Replace(ControlChars.Tab, "\t").Replace(ControlChars.Lf, "\n").Replace(ControlChars.Cr, "\r")
            If escapeBar Then s = s.Replace("|", "\p")
            Return s
        End Function

        Private Function N(value As Double) As String
            Return value.ToString("R", Invariant)
        End Function

        Private Function P(point As Point3d) As String
            Return N(point.X) & "," & N(point.Y) & "," & N(point.Z)
        End Function

#End Region

    End Module

End Namespace
