Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.EldeFen
Imports Settings = TORTERIO.EldeFen.My.MySettings

''' <summary>Detector configuration on the Main tab, coverage hatches, and placing, moving and erasing a detector.</summary>
Public Class DetectorTests

    ''' <summary>
    ''' The registered application name under which the tests read extended entity data from
    ''' detector blocks and their hatches; EEDId takes its ID from this data, and several tests read
    ''' further values at fixed positions in the same array.
    ''' </summary>
    Private Const EEDApp As String = "TORTERIO_ELDEFEN"

    ''' <summary>Loads the palette (behind the licence check) and returns its Main tab.</summary>
    Private Shared Function MainTab() As UC_Main
        ' Called on every use, so any test can run first and still find the tab; the loop then
        ' returns the first UC_Main found among the controls of all open forms.
        AppLoad.Commands.AppLoad()
        For Each f As Form In System.Windows.Forms.Application.OpenForms
            Dim m = AllControls(Of UC_Main)(f).FirstOrDefault()
            If m IsNot Nothing Then Return m
        Next
        ' Reached only when no open form holds a UC_Main, so a test fails here at once instead of
        ' working on Nothing.
        Throw New InvalidOperationException("no Main tab")
    End Function

    ''' <summary>Runs body with the detector type and elevation chosen on the Main tab; puts the tab and the settings back.</summary>
    Private Shared Sub OnMainTab(type As String, elev As String, body As Action(Of UC_Main))
        ' The five settings that tests or the tab may change are captured before body runs, so the
        ' Finally can write them back whatever body does or throws.
        Dim s = Settings.Default
        Dim oldFile = s.AppConfig_MldCfgFilename, oldFolder = s.AppConfig_MldCfgFolder, oldType = s.AppConfig_DetectorTypeToCreate
        Dim oldElev = s.AppConfig_MldElev, oldScale = s.AppConfig_InsertScalefactor
        Dim m = MainTab()
        ' The elevation box is UI state, not a setting, so it is captured and restored separately.
        Dim oldText = m.TXT_DetectorElev.Text
        Try
            ' Nothing leaves the current choice; choosing a type also writes
            ' AppConfig_DetectorTypeToCreate, as the first test asserts after choosing MELDER_STD.
            If type IsNot Nothing Then m.COMB_DetectorTypes.SelectedItem = type
            If elev IsNot Nothing Then m.TXT_DetectorElev.Text = elev
            body(m)
        Finally
            m.TXT_DetectorElev.Text = oldText
            ' Compared before the folder is written back, so the refresh runs only when body
            ' switched folders, and it then reloads the types and sharedInstance from the original
            ' folder.
            Dim folderChanged = s.AppConfig_MldCfgFolder <> oldFolder
            s.AppConfig_MldCfgFolder = oldFolder
            If folderChanged Then m.CMD_ConfigFiles_ListRefresh.PerformClick()
            ' The file name, type, elevation and scale are written after the refresh, so they end
            ' as they were before body, even if the refresh changed them.
            s.AppConfig_MldCfgFilename = oldFile
            s.AppConfig_DetectorTypeToCreate = oldType
            s.AppConfig_MldElev = oldElev
            s.AppConfig_InsertScalefactor = oldScale
            ' Saving the restored values keeps a test's changes from reaching later tests that
            ' read the saved settings.
            s.Save()
        End Try
    End Sub

    ''' <summary>Opens a copy of the sample drawing with more records appended (the stand-in's text format).</summary>
    Private Shared Function OpenSampleWith(records As String) As Document
        ' The copy sits next to the opened sample under the fixed name plan2.dwg, so each call
        ' overwrites the copy from an earlier call.
        Dim first = OpenSample()
        Dim copy = Path.Combine(Path.GetDirectoryName(first.Name), "plan2.dwg")
        ' The drawing is treated as text: each | in records becomes a tab, so "LAYER|name=X" is
        ' written as "LAYER", tab, "name=X". Callers join several records with vbLf, and the
        ' trailing vbLf ends the last one.
        File.WriteAllText(copy, File.ReadAllText(first.Name) & records.Replace("|", vbTab) & vbLf)
        ' The copy opens as a new document, and the test inspects that document, not the one
        ' OpenSample returned.
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(copy)
    End Function

    Private Shared Function Inserts(doc As Document, block As String) As List(Of BlockReference)
        ' Like makes block a pattern, so "MELDER_*" counts every detector block; only block
        ' references on the layer EldeFen_Melder are included.
        Return OnLayer(doc, "EldeFen_Melder").OfType(Of BlockReference).Where(Function(b) b.Name Like block).ToList()
    End Function

    Private Shared Function Hatches(doc As Document, layer As String) As List(Of Hatch)
        ' Returns every hatch on the layer, whatever data it carries.
        Return OnLayer(doc, layer).OfType(Of Hatch).ToList()
    End Function

    ''' <summary>
    ''' Returns the text of the first attribute with that tag, or Nothing when the block has none;
    ''' returning inside the Using still disposes the transaction.
    ''' </summary>
    Private Shared Function Att(doc As Document, br As BlockReference, tag As String) As String
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In br.AttributeCollection
                Dim a As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If a.Tag = tag Then Return a.TextString
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>The detector ID in the entity's EED, Nothing when it has none.</summary>
    Private Shared Function EEDId(ent As Entity) As String
        Dim rb = ent.GetXDataForApplication(EEDApp)
        ' In the buffer AutoCAD returns, the first value is the application name, so the value at
        ' index 1 is the first one stored after it.
        Return If(rb Is Nothing, Nothing, CStr(rb.AsArray()(1).Value))
    End Function

    ''' <summary>
    ''' Lists the type, layer and handle of each model-space entity, then every layer name; two
    ''' equal snapshots show that no entity or layer was added or removed, though not that an entity
    ''' kept its geometry.
    ''' </summary>
    Private Shared Function Snapshot(doc As Document) As String
        Dim lines As New List(Of String)
        For Each e As Entity In AllModelSpace(doc)
            lines.Add(e.GetType.Name & " " & e.Layer & " " & e.Handle.ToString)
        Next
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                lines.Add("LAYER " & CType(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord).Name)
            Next
        End Using
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>
    ''' The entities are opened for read inside a transaction and handed out after it ends; the
    ''' tests only read their properties.
    ''' </summary>
    Private Shared Function AllModelSpace(doc As Document) As List(Of Entity)
        Dim result As New List(Of Entity)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                result.Add(tr.GetObject(id, OpenMode.ForRead))
            Next
        End Using
        Return result
    End Function

    ' ---- Detector configuration ----

    <Fact>
    Public Sub MainTab_ListsWorkbooks_ImportsTypes_ShowsRadiusByTheSheetsFormulaAndMountType()
        ' The host's working folder is not the add-in's: the default folder setting still finds the shipped workbook.
        Dim oldDir = Directory.GetCurrentDirectory()
        ' A new empty temporary folder becomes the working directory, so a folder resolved against
        ' it would not hold the workbook.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName)
        Try
            OnMainTab(Nothing, Nothing,
            Sub(m)
                ' An empty result means the refresh reported no message.
                Assert.Equal("", Run("", Sub() m.CMD_ConfigFiles_ListRefresh.PerformClick()))
                Assert.Equal("Melder.xlsx", CStr(m.COMB_ConfigFiles.Items(0)))
                ' The shipped workbook's three types in the order it lists them.
                Assert.Equal({"MELDER_STD", "MELDER_ZWB", "MELDER_ZWD"}, m.COMB_DetectorTypes.Items.Cast(Of String).ToArray)
                m.COMB_DetectorTypes.SelectedItem = "MELDER_ZWB"
                m.TXT_DetectorElev.Text = "5"
                ' ROUND(5-0.2*H,2) with H = 5
                Assert.Equal("4", m.TXT_DetectorDataResult_Radius.Text)
                Assert.Equal("ZWB", m.TXT_DetectorDataResult_Monttype.Text)
                m.COMB_DetectorTypes.SelectedItem = "MELDER_STD"
                m.TXT_DetectorElev.Text = "2.5"
                ' ROUND(7.5-0.25*H,2) with H = 2.5
                Assert.Equal("6.88", m.TXT_DetectorDataResult_Radius.Text)
                Assert.Equal("STD", m.TXT_DetectorDataResult_Monttype.Text)
                ' Choosing the type on the tab stored it in the settings; OnMainTab puts the old
                ' value back afterwards.
                Assert.Equal("MELDER_STD", Settings.Default.AppConfig_DetectorTypeToCreate)
            End Sub)
        Finally
            ' Restored in a Finally outside OnMainTab, after the settings have been put back.
            Directory.SetCurrentDirectory(oldDir)
        End Try
    End Sub

    <Fact>
    Public Sub MainTab_MissingFolderAndBadWorkbook_GiveTheirMessages()
        ' A unique name that does not exist yet, so the first refresh meets a missing folder.
        Dim folder = Path.Combine(Path.GetTempPath(), "eldefen-cfg-" & Guid.NewGuid.ToString("N"))
        OnMainTab(Nothing, Nothing,
            Sub(m)
                Settings.Default.AppConfig_MldCfgFolder = folder
                Dim out = Run("", Sub() m.CMD_ConfigFiles_ListRefresh.PerformClick())
                Assert.Contains("ConfigFolder '" & folder & "' not valid.", out)
                ' A missing folder leaves the types loaded before.
                Assert.Equal(3, m.COMB_DetectorTypes.Items.Count)

                ' The folder now exists but holds a file named .xlsx whose content is plain text,
                ' so opening it as a workbook fails.
                Directory.CreateDirectory(folder)
                File.WriteAllText(Path.Combine(folder, "bad.xlsx"), "no workbook")
                out = Run("", Sub() m.CMD_ConfigFiles_ListRefresh.PerformClick())
                Assert.Contains("Unknown error opening file", out)
                Assert.Contains("Error getting ConfigFile info.", out)
                ' Unlike a missing folder, an unreadable workbook clears both the type list and
                ' sharedInstance.
                Assert.Empty(m.COMB_DetectorTypes.Items)
                Assert.Null(AppConfigFile.sharedInstance)
            End Sub)
        ' Putting the folder back reloads the shipped workbook.
        Assert.NotNull(AppConfigFile.sharedInstance)
        ' MainTab finds the same tab again and sees the types reloaded by OnMainTab's refresh.
        Assert.Equal(3, MainTab().COMB_DetectorTypes.Items.Count)
    End Sub

    ''' <summary>
    ''' A workbook of the user's own in a new folder, made from the shipped one: type names that differ
    ''' from the block names (MELDER_STD, MELDER_ZWB) and no ZWD type.
    ''' </summary>
    Private Shared Function OwnWorkbookFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "eldefen-cfg-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim shipped = Path.Combine(BinFolder, "MldConfig", "Melder.xlsx")
        File.Copy(shipped, Path.Combine(folder, "Melder.xlsx"))
        ' The shipped workbook is opened but saved under a new path, so the shipped file stays as
        ' it was; the two renamed cells are the first column of rows 2 and 3, and row 4 is the
        ' third type's row.
        Using p As New OfficeOpenXml.ExcelPackage(New FileInfo(shipped))
            Dim ws = p.Workbook.Worksheets.First()
            ws.Cells(2, 1).Value = "Rauchmelder Decke"
            ws.Cells(3, 1).Value = "Rauchmelder Zwischenboden"
            ws.DeleteRow(4)
            p.SaveAs(New FileInfo(Path.Combine(folder, "Anlage.xlsx")))
        End Using
        Return folder
    End Function

    <Fact>
    Public Sub OwnWorkbook_RefreshKeepsIt_HatchesItsTypesByBlockName_MovedDetectorsKeepTheirRadius()
        Dim doc = OpenSample()
        OnMainTab(Nothing, Nothing,
            Sub(m)
                ' The folder is set directly; the refresh that follows lists its two workbooks,
                ' the plain copy and Anlage.xlsx.
                Settings.Default.AppConfig_MldCfgFolder = OwnWorkbookFolder()
                m.CMD_ConfigFiles_ListRefresh.PerformClick()
                ' The refresh keeps the chosen workbook (not the first listed) and its types.
                m.COMB_ConfigFiles.SelectedIndex = 1
                ' Captured after choosing the second listed workbook, to compare with what the
                ' refresh leaves.
                Dim chosen = m.COMB_ConfigFiles.Text, types = m.COMB_DetectorTypes.Items.Cast(Of String).ToArray
                m.CMD_ConfigFiles_ListRefresh.PerformClick()
                Assert.Equal(chosen, m.COMB_ConfigFiles.Text)
                Assert.Equal(types, m.COMB_DetectorTypes.Items.Cast(Of String).ToArray)

                ' Choosing the renamed workbook loads its types.
                m.COMB_ConfigFiles.SelectedItem = "Anlage.xlsx"
                Assert.Equal({"Rauchmelder Decke", "Rauchmelder Zwischenboden"}, m.COMB_DetectorTypes.Items.Cast(Of String).ToArray)
                ' Borders are prepared before any hatch is drawn, in every hatch test; the output
                ' of this run is not checked.
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                Assert.Equal("", Run("", AddressOf AppLoad.Commands.EldeFen_drawDetectorHatches))
                ' The hatch layers follow the block names STD and ZWB, not the renamed types; the
                ' ZWD layer stays empty because Anlage.xlsx has no ZWD type.
                Assert.Equal(2, Hatches(doc, "EldeFen_Deckung_STD").Count)
                Assert.Single(Hatches(doc, "EldeFen_Deckung_ZWB"))
                Assert.Empty(Hatches(doc, "EldeFen_Deckung_ZWD"))

                ' The detector at 50,50 was hatched with the default radius 6.5; moved, it keeps it.
                Dim far = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 50)
                ' The answers, one per line, are the detector's handle, then its new point.
                Run(far.Handle.ToString & vbLf & "40,40" & vbLf, AddressOf AppLoad.Commands.EldeFen_moveExistingDetector)
                Assert.Equal(40.0, far.Position.X)
                ' The hatch is matched by its EED ID, which the move keeps equal to the block's;
                ' FLAECHE is π × 6.5 × 6.5 ≈ 132.73.
                Assert.Equal(6.5, Hatches(doc, "EldeFen_Deckung_STD").Single(Function(h) EEDId(h) = EEDId(far)).Loops(0).Radius)
                Assert.Equal((Math.PI * 6.5 * 6.5).ToString("0.00"), Att(doc, far, "FLAECHE"))

                ' Placed at 0,0 (the jig's start point) at elevation 0, then moved: the default radius too.
                m.COMB_DetectorTypes.SelectedItem = "Rauchmelder Decke"
                m.TXT_DetectorElev.Text = "0"
                Run("0,0" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                ' Found by its exact position 0,0 among the STD blocks.
                Dim placed = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 0 AndAlso b.Position.Y = 0)
                Assert.NotNull(Hatches(doc, "EldeFen_Deckung_STD").SingleOrDefault(Function(h) EEDId(h) = EEDId(placed)))
                Run(placed.Handle.ToString & vbLf & "60,40" & vbLf, AddressOf AppLoad.Commands.EldeFen_moveExistingDetector)
                ' After the move, the hatch again has radius 6.5.
                Assert.Equal(6.5, Hatches(doc, "EldeFen_Deckung_STD").Single(Function(h) EEDId(h) = EEDId(placed)).Loops(0).Radius)
            End Sub)
    End Sub

    ' ---- Coverage hatches ----

    <Fact>
    Public Sub DrawDetectorHatches_CircleOrClippedPolygon_AttributesAndEED_RedrawReplaces_DeleteRemoves()
        ' Adds a radius-1 circle, not a hatch, on the ZWD hatch layer at 90,0, to show that a
        ' redraw keeps it and the delete removes it.
        Dim doc = OpenSampleWith("LAYER|name=EldeFen_Deckung_ZWD" & vbLf & "CIRCLE|layer=EldeFen_Deckung_ZWD|center=90,0,0|radius=1")
        OnMainTab(Nothing, Nothing,
            Sub(m)
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                Dim out = Run("", AddressOf AppLoad.Commands.EldeFen_drawDetectorHatches)
                Assert.Equal("", out)
                Dim std = Hatches(doc, "EldeFen_Deckung_STD")
                Assert.Equal(2, std.Count)
                Assert.Single(Hatches(doc, "EldeFen_Deckung_ZWB"))
                Assert.Single(Hatches(doc, "EldeFen_Deckung_ZWD"))

                ' 50,50: no border in reach, a full circle of the default radius 6.5.
                Dim far = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 50)
                ' Each detector's hatch is found through the EED ID that the two share.
                Dim farHatch = std.Single(Function(h) EEDId(h) = EEDId(far))
                Assert.True(farHatch.Loops(0).IsCircle)
                Assert.Equal(6.5, farHatch.Loops(0).Radius)
                Assert.Equal((Math.PI * 6.5 * 6.5).ToString("0.00"), Att(doc, far, "FLAECHE"))
                ' STRAHL is the shortest ray, written with two decimals: 6.5 gives "6.50".
                Assert.Equal("6.50", Att(doc, far, "STRAHL"))

                ' 5,4 in the 10 x 8 room: the rays end at the walls, the shortest is 4 long.
                Dim room = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 5)
                Dim roomHatch = std.Single(Function(h) EEDId(h) = EEDId(room))
                Assert.False(roomHatch.Loops(0).IsCircle)
                ' Each corner of the room is √(5² + 4²) ≈ 6.40 from 5,4, inside the 6.5 reach, so
                ' the clipped polygon almost fills the 10 × 8 = 80 room; the range allows for what
                ' the polygon misses.
                Dim area = roomHatch.Loops(0).Area()
                Assert.InRange(area, 79, 80)
                Assert.Equal(area.ToString("0.00"), Att(doc, room, "FLAECHE"))
                ' The walls at y = 0 and y = 8 are each 4 from y = 4; the side walls are 5 away.
                Assert.Equal("4.00", Att(doc, room, "STRAHL"))
                ' The two values after the ID both hold the block name here.
                Assert.Equal({"MELDER_STD", "MELDER_STD"}, room.GetXDataForApplication(EEDApp).AsArray().Skip(2).Take(2).Select(Function(v) CStr(v.Value)))

                ' The redraw runs over the hatches of the first run; the counts that follow show
                ' they are replaced, not added to.
                Run("", AddressOf AppLoad.Commands.EldeFen_drawDetectorHatches)
                Assert.Equal(2, Hatches(doc, "EldeFen_Deckung_STD").Count)
                ' The new hatches replace the old; the circle on a hatch layer stays until the delete.
                Assert.Equal({"Circle", "Hatch", "Hatch", "Hatch", "Hatch"}, AllModelSpace(doc).Where(Function(e) e.Layer Like "EldeFen_Deckung_*").Select(Function(e) e.GetType.Name).OrderBy(Function(n) n))

                ' The delete clears every entity on the hatch layers, the circle too, but leaves
                ' all four detector blocks.
                Run("", AddressOf AppLoad.Commands.EldeFen_delDetectorHatches)
                Assert.Empty(AllModelSpace(doc).Where(Function(e) e.Layer Like "EldeFen_Deckung_*"))
                Assert.Equal(4, Inserts(doc, "MELDER_*").Count)
            End Sub)
    End Sub

    ' ---- New detector ----

    <Fact>
    Public Sub CreateNewDetector_InsertsScaledBlockWithHatchAttributesAndEED()
        Dim doc = OpenSample()
        OnMainTab("MELDER_STD", "3",
            Sub(m)
                ' A scale factor of 2 shows up as the inserted block's X scale.
                Settings.Default.AppConfig_InsertScalefactor = 2
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                ' The one answer is the insertion point 3,5.
                Dim out = Run("3,5" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                Assert.Contains("Punkt zeigen: ", out)
                Dim br = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 3 AndAlso b.Position.Y = 5)
                ' The preview: the circle at the picked point, the hatch, and area / shortest ray as text.
                Dim drawn = Autodesk.AutoCAD.EditorInput.Editor.LastPreview.Drawn
                Assert.Equal({"Circle", "Hatch", "DBText"}, drawn.Select(Function(d) d.GetType.Name))
                ' The preview circle has the radius from the sheet's formula: 7.5 − 0.25 × 3 =
                ' 6.75.
                Assert.Equal(6.75, CType(drawn(0), Circle).Radius)
                ' The preview text is FLAECHE, " / ", then STRAHL, as written to the block.
                Assert.Equal(Att(doc, br, "FLAECHE") & " / " & Att(doc, br, "STRAHL"), CType(drawn(2), DBText).TextString)
                Assert.Equal(2, br.ScaleFactors.X)
                Dim hatch = Hatches(doc, "EldeFen_Deckung_STD").Single()
                Assert.NotNull(EEDId(br))
                ' The new block and its hatch share one EED ID.
                Assert.Equal(EEDId(br), EEDId(hatch))
                ' The elevation 3 from the Main tab is kept in the EED.
                Assert.Equal(3.0, CDbl(br.GetXDataForApplication(EEDApp).AsArray()(7).Value))
                ' FLAECHE is the hatch loop's area, formatted with two decimals.
                Assert.Equal(hatch.Loops(0).Area().ToString("0.00"), Att(doc, br, "FLAECHE"))
                ' Left and top wall are 3 away; the radius by the formula is 6.75.
                Assert.Equal("3.00", Att(doc, br, "STRAHL"))
                ' No distance line, since the shortest ray of 3 is not below the sheet's minimum.
                Assert.Empty(OnLayer(doc, "EldeFen_Wandabstand"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CreateNewDetector_IgnoreLayerDoesNotClip_ShortRayGivesDistanceLine()
        ' The right wall of the room is also drawn on the ignore layer.
        Dim doc = OpenSampleWith("LAYER|name=EldeFen_WandIgnorieren" & vbLf & "LINE|layer=EldeFen_WandIgnorieren|start=10,0,0|end=10,8,0")
        OnMainTab("MELDER_STD", "3",
            Sub(m)
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                ' At 9,6 the right wall is 1 away but is also drawn on the ignore layer, so it
                ' does not clip the rays.
                Run("9,6" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                Dim br = Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 9)
                ' The right wall 1 away is ignored; the top wall and the line at y=4 are 2 away.
                Assert.Equal("2.00", Att(doc, br, "STRAHL"))
                Assert.Empty(OnLayer(doc, "EldeFen_Wandabstand"))

                ' 0.3 from the left wall, below the minimum distance 0.5 of the sheet.
                Run("0.3,4" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                ' 0.3 is the distance from x = 0.3 to the left wall at x = 0.
                Assert.Equal("0.30", Att(doc, Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 0.3), "STRAHL"))
                ' Exactly one distance line is drawn for the wall closer than the minimum.
                Dim distLine As Line = OnLayer(doc, "EldeFen_Wandabstand").Cast(Of Line).Single()
                ' The parallel on the detector's side of the wall segment 0,8-0,0.
                Assert.Equal({0.5, 8, 0.5, 0}, {distLine.StartPoint.X, distLine.StartPoint.Y, distLine.EndPoint.X, distLine.EndPoint.Y}.Select(Function(v) Math.Round(v, 9)))

                ' EldeFen_delOffsetBorders removes the distance lines and nothing else.
                Dim walls As Integer = OnLayer(doc, Settings.Default.AppConfig_WallLayerName_WORK).Count
                ' The wall count taken before is compared after, to show that only the distance
                ' lines go.
                Run("", AddressOf AppLoad.Commands.EldeFen_delOffsetBorders)
                Assert.Empty(OnLayer(doc, "EldeFen_Wandabstand"))
                Assert.Equal(walls, OnLayer(doc, Settings.Default.AppConfig_WallLayerName_WORK).Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub CreateNewDetector_RadiusZeroUnknownBlockOrCancel_LeaveTheDrawingAsItWas()
        Dim doc = OpenSample()
        ' Elevation 40 makes the STD formula negative, so the first placement must be refused.
        OnMainTab("MELDER_STD", "40",
            Sub(m)
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                Dim before = Snapshot(doc)
                ' ROUND(7.5-0.25*40,2) = -2.5
                Dim out = Run("3,5" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                ' The refusal comes before the point prompt, and the snapshot shows nothing was
                ' added.
                Assert.Contains("Radius has To be > 0.0", out)
                Assert.DoesNotContain("Punkt zeigen", out)
                Assert.Equal(before, Snapshot(doc))

                m.TXT_DetectorElev.Text = "3"
                ' An empty answer at the point prompt cancels: the prompt was shown, yet the
                ' snapshot is unchanged.
                out = Run("" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                Assert.Contains("Punkt zeigen", out)
                Assert.Equal(before, Snapshot(doc))

                ' The xref drawing has no detector blocks.
                Dim other = OpenSample("plan_xref.dwg")
                ' The snapshot is taken from the newly opened xref drawing, which the command then
                ' works on.
                before = Snapshot(other)
                out = Run("3,5" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                ' The missing block definition is reported, and that drawing gains no entity or
                ' layer.
                Assert.Contains("Blockdefinition For name 'MELDER_STD' not found.", out)
                Assert.Equal(before, Snapshot(other))
            End Sub)
    End Sub

    ' ---- Move and erase ----

    ''' <summary>A drawing with borders and one detector placed at 3,5 through the Main tab; body gets the block and its hatch.</summary>
    Private Shared Sub WithPlacedDetector(body As Action(Of Document, BlockReference, Hatch))
        Dim doc = OpenSample()
        OnMainTab("MELDER_STD", "3",
            Sub(m)
                Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
                Run("3,5" & vbLf, AddressOf AppLoad.Commands.EldeFen_createNewDetector)
                ' Single checks that the sample holds exactly one block at X = 3 and, after the
                ' placement, exactly one STD hatch.
                body(doc, Inserts(doc, "MELDER_STD").Single(Function(b) b.Position.X = 3), Hatches(doc, "EldeFen_Deckung_STD").Single())
            End Sub)
    End Sub

    <Fact>
    Public Sub MoveExistingDetector_ByItsHatch_MovesBlockRedrawsHatchRewritesAttributesAndEED()
        WithPlacedDetector(
            Sub(doc, br, oldHatch)
                Dim oldId = EEDId(br)
                ' The detector is picked through its hatch's handle, then given the new point
                ' 50,50.
                Dim out = Run(oldHatch.Handle.ToString & vbLf & "50,50" & vbLf, AddressOf AppLoad.Commands.EldeFen_moveExistingDetector)
                Assert.Contains("Punkt zeigen: ", out)
                ' The old hatch is erased and a new one is drawn, not edited in place.
                Assert.True(oldHatch.ObjectId.IsErased)
                Assert.Equal({50.0, 50.0}, {br.Position.X, br.Position.Y})
                Dim newHatch = Hatches(doc, "EldeFen_Deckung_STD").Single()
                ' Far from the walls: the full circle of the radius for the stored elevation 3.
                Assert.True(newHatch.Loops(0).IsCircle)
                Assert.Equal(6.75, newHatch.Loops(0).Radius)
                ' π × 6.75 × 6.75 ≈ 143.14.
                Assert.Equal((Math.PI * 6.75 * 6.75).ToString("0.00"), Att(doc, br, "FLAECHE"))
                ' No wall in reach any more: the shortest ray is the radius (it was 3 at 3,5).
                Assert.Equal("6.75", Att(doc, br, "STRAHL"))
                Assert.Equal(EEDId(br), EEDId(newHatch))
                ' The move gives the detector a new EED ID, which its new hatch also carries.
                Assert.NotEqual(oldId, EEDId(br))
                ' The value at this EED position reads 50 after the move to 50,50.
                Assert.Equal(50.0, CDbl(br.GetXDataForApplication(EEDApp).AsArray()(4).Value))
            End Sub)
    End Sub

    <Fact>
    Public Sub MoveExistingDetector_Cancelled_PutsTheOldHatchBack()
        WithPlacedDetector(
            Sub(doc, br, oldHatch)
                Dim area = oldHatch.Loops(0).Area()
                ' The handle, then an empty answer that cancels the point prompt.
                Run(br.Handle.ToString & vbLf & vbLf, AddressOf AppLoad.Commands.EldeFen_moveExistingDetector)
                Assert.Equal({3.0, 5.0}, {br.Position.X, br.Position.Y})
                Dim back = Hatches(doc, "EldeFen_Deckung_STD").Single()
                ' The hatch put back has the area of the one drawn at 3,5.
                Assert.Equal(area, back.Loops(0).Area())
                Assert.Equal(EEDId(br), EEDId(back))
                ' The hatch put back is the detector's partner again: erase finds and removes both.
                Run(back.Handle.ToString & vbLf, AddressOf AppLoad.Commands.EldeFen_eraseExistingDetector)
                Assert.True(br.ObjectId.IsErased)
                Assert.Empty(Hatches(doc, "EldeFen_Deckung_STD"))
            End Sub)
    End Sub

    <Fact>
    Public Sub EraseExistingDetector_RefusesOtherObjects_ThenErasesBlockAndHatch()
        WithPlacedDetector(
            Sub(doc, br, hatch)
                ' 110 is a wall block without EED, 100 the room polyline.
                Dim out = Run("110" & vbLf & "100" & vbLf & br.Handle.ToString & vbLf, AddressOf AppLoad.Commands.EldeFen_eraseExistingDetector)
                ' Each rejected pick gets its message and the prompt repeats, so the block's
                ' handle, the third answer, is still taken.
                Assert.Contains("Gewähltes Objekt kein Melder bzw. keine Melder-Deckungsschraffur...", out)
                Assert.Contains("Ungültiger Objekttyp", out)
                Assert.True(br.ObjectId.IsErased)
                Assert.True(hatch.ObjectId.IsErased)
                ' The sample's four detectors, plus the one placed and minus the one erased, leave
                ' four.
                Assert.Equal(4, Inserts(doc, "MELDER_*").Count)
            End Sub)
    End Sub

End Class
