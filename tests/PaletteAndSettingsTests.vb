Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Windows
Imports TORTERIO.EldeFen
Imports TORTERIO.TORTERIOAcadConn
Imports Settings = TORTERIO.EldeFen.My.MySettings

''' <summary>
''' The palette, the settings grid, the layer names, freezing hatch layers and unloading,
''' through EldeFen_LOAD's palette as the user works it.
''' </summary>
Public Class PaletteAndSettingsTests

    ''' <summary>The palette set EldeFen_LOAD built (AppLoad keeps it in a private field).</summary>
    Private Shared Function Palette() As PaletteSet
        ' AppLoad keeps the palette set in a non-public static property, read here by reflection.
        ' After the host quits it returns Nothing, as asserted below.
        Return GetType(AppLoad).GetProperty("pPaletteSet", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    ''' <summary>Runs EldeFen_LOAD and returns the Main tab of its palette.</summary>
    Private Shared Function LoadMain() As UC_Main
        Run("", AddressOf AppLoad.Commands.AppLoad)
        ' The Main tab is the first page, and its first control is the UC_Main returned.
        Return Palette().Tabs.TabPages(0).Controls(0)
    End Function

    ''' <summary>Keeps every setting; the action returned puts them back, saves them and shows them in the Main tab's layer boxes.</summary>
    Private Shared Function KeepSettings(Optional main As UC_Main = Nothing) As Action
        ' Every settings property's value is captured by name before the test changes any.
        Dim kept = Settings.Default.Properties.Cast(Of Configuration.SettingsProperty).ToDictionary(Function(p) p.Name, Function(p) Settings.Default(p.Name))
        Return Sub()
                   For Each kv In kept
                       Settings.Default(kv.Key) = kv.Value
                   Next
                   ' Saving after the restore also undoes any value a test persisted, for later
                   ' tests that Reload.
                   Settings.Default.Save()
                   ' The layer boxes are reset as well, because typing in a box changes the stored
                   ' setting, as the layer test shows.
                   If main IsNot Nothing Then
                       With Settings.Default
                           main.TXT_BorderLayerSource.Text = .AppConfig_WallLayerNames_SOURCE
                           main.TXT_BorderLayer_Work.Text = .AppConfig_WallLayerName_WORK
                           main.TXT_BorderLayer_WorkIgnore.Text = .AppConfig_WallLayerName_WORKIGNORE
                           main.TXT_CoverageHatchLayer_STD.Text = .AppConfig_DetectorSTD_HatchLayer
                           main.TXT_CoverageHatchLayer_ZWB.Text = .AppConfig_DetectorZWB_HatchLayer
                           main.TXT_CoverageHatchLayer_ZWD.Text = .AppConfig_DetectorZWD_HatchLayer
                       End With
                   End If
               End Sub
    End Function

    ''' <summary>Runs the action; a message box it shows is answered with its first button. Returns the box's texts, Nothing when none showed.</summary>
    Private Shared Function Answered(action As Action) As String
        Dim seen As String = Nothing
        ' Forms open before the action are remembered, so only a box the action opens is answered.
        Dim before = System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
        ' The WinForms timer ticks every 50 ms on the UI thread, also inside the message box's
        ' modal loop. Each tick answers any new, visible, modal form, and seen keeps the texts of
        ' the last one answered.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
                                           If Not before.Contains(f) AndAlso f.Visible AndAlso f.Modal Then
                                               seen = String.Join(vbLf, AllTexts(f))
                                               PressFirstButton(f)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    ''' <summary>The grid's rows by property name.</summary>
    Private Shared Function GridRows(grid As PropertyGrid) As Dictionary(Of String, GridItem)
        ' The grid is walked from the selected item up to its root, then down through the
        ' categories to the property rows. Dictionary.Add throws if two rows share a property
        ' name.
        Dim root As GridItem = grid.SelectedGridItem
        While root.Parent IsNot Nothing
            root = root.Parent
        End While
        Dim rows As New Dictionary(Of String, GridItem)
        For Each category As GridItem In root.GridItems
            For Each row As GridItem In category.GridItems
                rows.Add(row.PropertyDescriptor.Name, row)
            Next
        Next
        Return rows
    End Function

    ''' <summary>Enters text in a grid row as its text editor does (Mono's grid entry converts and sets it); returns a message box's text.</summary>
    Private Shared Function Edit(row As GridItem, text As String) As String
        ' The grid entry's SetValue is invoked by reflection with the raw text and converts it to
        ' the property's type. A refused value shows a message box, whose text Answered returns.
        Return Answered(Sub() row.GetType.GetMethod("SetValue").Invoke(row, New Object() {text, Nothing}))
    End Function

    Private Shared Function ValueText(row As GridItem) As String
        ' The value is read from AppConfig.sharedInstance through the row's descriptor in
        ' invariant form, so 0.7 reads as "0.7".
        Return Convert.ToString(row.PropertyDescriptor.GetValue(AppConfig.sharedInstance), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Creates the layer in the drawing (or sets it) frozen or thawed, with a circle on it when asked.</summary>
    Private Shared Sub SetLayer(doc As Document, name As String, frozen As Boolean, Optional withCircle As Boolean = False)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' The frozen flag is passed as 1 or 0. The same call also sets an existing layer, so
            ' the tests use it to refreeze a layer made earlier.
            Dim id As ObjectId = TORTERIOAcTools.createLayer(tr, doc.Database, name, 7, If(frozen, 1, 0), 0, "", False, True, 0)
            If withCircle Then
                Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                ' A circle at 1,1 with radius 1 gives the layer an entity, so the hatch test can
                ' see whether a command erased it.
                Dim c As New Circle(New Point3d(1, 1, 0), Vector3d.ZAxis, 1)
                ms.AppendEntity(c)
                c.LayerId = id
                tr.AddNewlyCreatedDBObject(c, True)
            End If
            tr.Commit()
        End Using
    End Sub

    Private Shared Function IsFrozen(doc As Document, name As String) As Boolean
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)
            ' The indexer throws when the layer is missing, so callers only ask for layers they
            ' created.
            Return CType(tr.GetObject(lt(name), OpenMode.ForRead), LayerTableRecord).IsFrozen
        End Using
    End Function

    <Fact>
    Public Sub Load_ShowsThePaletteOnce_UndockBringsItBackIntoView()
        OpenSample()
        LoadMain()
        Dim ps = Palette()
        ' The third tab is selected so the second load can be shown to reset the palette to the
        ' first tab.
        ps.Tabs.SelectedIndex = 2
        ' A second load reuses the same palette set instead of building another.
        LoadMain()
        Assert.Same(ps, Palette())
        Assert.Equal("EldeFen", ps.Form.Text)
        Assert.True(ps.Visible)
        Assert.Equal({"Main", "Auswertungen", "AnfrageUndErsetung"}, ps.Tabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text).ToArray)
        Assert.Equal(0, ps.Tabs.SelectedIndex)

        Dim mainWindow = Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow
        Dim oldPlace = mainWindow.Location
        Try
            ' The main window is moved to 40,30, so the undock can be checked to place the palette
            ' at that point.
            mainWindow.Location = New System.Drawing.Point(40, 30)
            ' Docked, minimised and narrower than half the palette size: all undone.
            ps.Size = New System.Drawing.Size(ps.PaletteSize.Width \ 2 - 1, 600)
            ps.Dock = DockSides.Left
            ps.WindowState = Window.State.Minimized
            ps.Tabs.SelectedIndex = 1
            Run("", AddressOf AppLoad.Commands.EldeFen_PaletteUndock)
            Assert.Equal(DockSides.None, ps.Dock)
            Assert.Equal(New System.Windows.Point(40, 30), ps.DeviceIndependentLocation)
            Assert.Equal(Window.State.Normal, ps.WindowState)
            Assert.Equal(ps.PaletteSize, ps.Size)
            Assert.Equal(0, ps.Tabs.SelectedIndex)
            ' Half the palette width is wide enough and stays.
            ps.Size = New System.Drawing.Size(ps.PaletteSize.Width \ 2, 600)
            Run("", AddressOf AppLoad.Commands.EldeFen_PaletteUndock)
            Assert.Equal(New System.Drawing.Size(ps.PaletteSize.Width \ 2, 600), ps.Size)
        Finally
            mainWindow.Location = oldPlace
        End Try
    End Sub

    <Fact>
    Public Sub Grid_ShowsTheBrowsableSettingsByCategory_SavesAValidEdit_RefusesAnInvalidOne()
        OpenSample()
        Dim grid = LoadMain().PGMain
        Assert.Same(AppConfig.sharedInstance, grid.SelectedObject)
        Dim rows = GridRows(grid)
        ' The six categories are compared in ordinal order. The leading digits keep them in the
        ' order the grid shows.
        Assert.Equal({"03_Arbeitsdaten-MelderAbstand", "03_Arbeitsdaten-Meldererstellung", "04_Melder-STD Deckung", "05_Melder-ZWB Deckung", "06_Melder-ZWD Deckung", "07_Melderexport"},
                     rows.Values.Select(Function(r) r.Parent.Label).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal).ToArray)
        Assert.Equal("03_Arbeitsdaten-Meldererstellung", rows("InsertScalefactor").Parent.Label)
        Assert.Equal("Skalierfaktor", rows("InsertScalefactor").Label)
        ' The layer names are set in the text boxes, not in the grid.
        Assert.Equal(20, rows.Count)
        Assert.DoesNotContain(rows.Keys, Function(k) k.Contains("LayerName") OrElse k.StartsWith("WallLayername"))

        Dim restore = KeepSettings()
        Try
            ' The value starts at 1, so the refused edit can be shown to keep exactly that value.
            Settings.Default.AppConfig_InsertScalefactor = 1
            Dim box = Edit(rows("InsertScalefactor"), "0")
            Assert.Contains("Skalierfaktor ungültig (muss > 0.0 sein)", box)
            Assert.Contains("EldeFen", box)
            Assert.Equal(1.0, Settings.Default.AppConfig_InsertScalefactor)
            Assert.Equal("1", ValueText(rows("InsertScalefactor")))

            ' Each valid edit is saved at once: a reload reads it back.
            For Each valid In {("InsertScalefactor", "2"), ("WallDistLines_LayerColor", "5"), ("WallDistLines_LayerLineweight", "0.7")}
                Assert.Null(Edit(rows(valid.Item1), valid.Item2))
                Settings.Default.Reload()
                Assert.Equal(valid.Item2, ValueText(rows(valid.Item1)))
            Next
        Finally
            restore()
        End Try
    End Sub

    <Fact>
    Public Sub GridSetters_RefuseValuesPastTheirBounds_KeepTheOldValue_AcceptTheBounds()
        OpenSample()
        Dim rows = GridRows(LoadMain().PGMain)
        ' property, a valid start, the refused entry, the entry at the bound (accepted; stored trimmed)
        Dim cases As String(,) = {
            {"InsertScalefactor", "5", "0", "0.001"}, {"HatchSegAngle", "5", "0", "0.01"},
            {"WallDistLines_LayerColor", "7", "0", "1"}, {"WallDistLines_LayerColor", "7", "256", "255"},
            {"WallDistLines_LayerLineweight", "1", "-0.01", "0"}, {"WallDistLines_LayerLineweight", "1", "2.5", "2"},
            {"WallDistLines_Layer", "X", "  ", " Abstand "},
            {"DetectorSTD_HatchLayerColor", "7", "0", "1"}, {"DetectorSTD_HatchLayerColor", "7", "256", "255"},
            {"DetectorZWB_HatchLayerColor", "7", "0", "1"}, {"DetectorZWB_HatchLayerColor", "7", "256", "255"},
            {"DetectorZWD_HatchLayerColor", "7", "0", "1"}, {"DetectorZWD_HatchLayerColor", "7", "256", "255"},
            {"DetectorSTD_HatchLayerTransparency", "50", "-1", "0"}, {"DetectorSTD_HatchLayerTransparency", "50", "91", "90"},
            {"DetectorZWB_HatchLayerTransparency", "50", "-1", "0"}, {"DetectorZWB_HatchLayerTransparency", "50", "91", "90"},
            {"DetectorZWD_HatchLayerTransparency", "50", "-1", "0"}, {"DetectorZWD_HatchLayerTransparency", "50", "91", "90"},
            {"DetectorSTD_HatchPattern", "SOLID", " ", "ANSI31"}, {"DetectorZWB_HatchPattern", "SOLID", " ", "ANSI31"},
            {"DetectorZWD_HatchPattern", "SOLID", " ", "ANSI31"}}
        Dim restore = KeepSettings()
        Try
            For i As Integer = 0 To cases.GetLength(0) - 1
                Dim row = rows(cases(i, 0)), what = cases(i, 0) & " = '" & cases(i, 2) & "'"
                ' A valid start is entered first, so the value the refused edit must keep is
                ' known.
                Assert.Null(Edit(row, cases(i, 1)))
                Dim box = Edit(row, cases(i, 2))
                ' The box must name the bound with "muss" and carry the palette title "EldeFen".
                Assert.True(box IsNot Nothing AndAlso box.Contains("muss") AndAlso box.Contains("EldeFen"), what & ": " & box)
                Assert.True(cases(i, 1) = ValueText(row), what)
                Assert.Null(Edit(row, cases(i, 3)))
                ' The bound itself is accepted. It reads back trimmed, which changes nothing for
                ' the numeric entries.
                Assert.True(cases(i, 3).Trim = ValueText(row), what)
            Next
        Finally
            restore()
        End Try
    End Sub

    <Fact>
    Public Sub LayerTextBoxes_StoreTheTrimmedNames_CommandsUseThem()
        Dim doc = OpenSample()
        Dim main = LoadMain()
        Dim restore = KeepSettings(main)
        Try
            ' Each name is typed with spaces around it. After Reload the stored values are
            ' trimmed, so every box's change is saved as soon as it is made.
            main.TXT_BorderLayerSource.Text = " WAND "
            main.TXT_BorderLayer_Work.Text = "  T11_Work "
            main.TXT_BorderLayer_WorkIgnore.Text = " T11_Ignore"
            main.TXT_CoverageHatchLayer_STD.Text = "T11_STD "
            main.TXT_CoverageHatchLayer_ZWB.Text = " T11_ZWB "
            main.TXT_CoverageHatchLayer_ZWD.Text = " T11_ZWD "
            Settings.Default.Reload()
            With Settings.Default
                Assert.Equal({"WAND", "T11_Work", "T11_Ignore", "T11_STD", "T11_ZWB", "T11_ZWD"},
                             { .AppConfig_WallLayerNames_SOURCE, .AppConfig_WallLayerName_WORK, .AppConfig_WallLayerName_WORKIGNORE,
                               .AppConfig_DetectorSTD_HatchLayer, .AppConfig_DetectorZWB_HatchLayer, .AppConfig_DetectorZWD_HatchLayer})
            End With

            ' With T11_Work as the work layer, prepareBorders copies the five sample curves onto
            ' it.
            Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
            Assert.Equal(5, OnLayer(doc, "T11_Work").Count)
            SetLayer(doc, "T11_ZWB", False, True)
            SetLayer(doc, "EldeFen_Deckung_ZWB", False, True)
            ' Both layers carry a circle, but only the configured ZWB hatch layer T11_ZWB is
            ' cleared. The circle on EldeFen_Deckung_ZWB stays.
            Run("", AddressOf AppLoad.Commands.EldeFen_delDetectorHatches)
            Assert.Empty(OnLayer(doc, "T11_ZWB"))
            Assert.Single(OnLayer(doc, "EldeFen_Deckung_ZWB"))
        Finally
            restore()
        End Try
    End Sub

    <Fact>
    Public Sub FreezeCheckboxes_FreezeAndThawTheirLayer_CommitOnlyOnAChange_MissingLayerSaysSo()
        Dim doc = OpenSample()
        Dim main = LoadMain()
        Dim restore = KeepSettings(main)
        Dim checks = {main.CHK_CoverageHatchLayerFreeze_STD, main.CHK_CoverageHatchLayerFreeze_ZWB, main.CHK_CoverageHatchLayerFreeze_ZWD}
        Try
            For Each pair In {(main.TXT_CoverageHatchLayer_STD, main.CHK_CoverageHatchLayerFreeze_STD),
                              (main.TXT_CoverageHatchLayer_ZWB, main.CHK_CoverageHatchLayerFreeze_ZWB),
                              (main.TXT_CoverageHatchLayer_ZWD, main.CHK_CoverageHatchLayerFreeze_ZWD)}
                Dim box = pair.Item1, check = pair.Item2
                ' Each layer is named after its box, for example "T10_TXT_CoverageHatchLayer_STD".
                ' This keeps the three names apart and lets the saved-drawing check find the STD
                ' layer.
                Dim layer = "T10_" & box.Name
                SetLayer(doc, layer, False)
                box.Text = layer
                ' Every case starts unchecked on a thawed layer, and the regen and update counts
                ' taken next are the baseline.
                Run("", Sub() check.Checked = False)
                Dim regens = doc.RegenCount, updates = doc.UpdateScreenCount

                ' Checked thaws: the layer is thawed already, so nothing is committed.
                Run("", Sub() check.Checked = True)
                Assert.False(IsFrozen(doc, layer))
                Assert.Equal((regens, updates), (doc.RegenCount, doc.UpdateScreenCount))
                ' Unchecked freezes.
                Run("", Sub() check.Checked = False)
                Assert.True(IsFrozen(doc, layer))
                ' Freezing adds one screen update and no regen.
                Assert.Equal((regens, updates + 1), (doc.RegenCount, doc.UpdateScreenCount))
                Run("", Sub() check.Checked = True)
                Assert.False(IsFrozen(doc, layer))
                ' Thawing then adds one regen and no screen update.
                Assert.Equal((regens + 1, updates + 1), (doc.RegenCount, doc.UpdateScreenCount))
                ' Freezing a layer frozen already commits nothing.
                SetLayer(doc, layer, True)
                Run("", Sub() check.Checked = False)
                Assert.True(IsFrozen(doc, layer))
                Assert.Equal((regens + 1, updates + 1), (doc.RegenCount, doc.UpdateScreenCount))

                ' With a layer name that does not exist, the check box reports it on the command
                ' line, which Run returns.
                box.Text = "T10_NoSuchLayer"
                Dim said = Run("", Sub() check.Checked = True)
                Assert.Contains("Layer 'T10_NoSuchLayer' does not exist in current drawing.", said)
            Next

            ' The frozen layer is frozen in the saved drawing.
            Dim saved = Path.Combine(Path.GetDirectoryName(doc.Name), "frozen.dwg")
            ' The saved drawing's LAYER line for the STD layer must carry frozen=1, since the loop
            ' ended with that layer frozen.
            doc.Database.Save(saved)
            Assert.Contains(File.ReadAllLines(saved), Function(l) l.StartsWith("LAYER" & vbTab & "name=T10_TXT_CoverageHatchLayer_STD" & vbTab) AndAlso l.Contains(vbTab & "frozen=1"))
        Finally
            ' The boxes name no layer of a drawing now.
            For Each check In checks
                Run("", Sub() check.Checked = False)
            Next
            restore()
        End Try
    End Sub

    <Fact>
    Public Sub HostQuit_SavesSettings_ClosesAndDisposesThePalette_Disconnects()
        OpenSample()
        LoadMain()
        Dim ps = Palette()
        ' The connection state is remembered so the Finally can reconnect only if the test found
        ' it connected.
        Dim wasConnected = TORTERIOAcConn.IsConnected
        Dim restore = KeepSettings()
        Try
            Assert.True(AcConnect())
            ' This value is set without saving. After the quit, Reload must read 0.0042 back,
            ' which shows the quit saved the settings.
            Settings.Default.AppConfig_Tolerance = 0.0042
            ' This raises the host's BeginQuit event as a quit from the user would.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.RaiseBeginQuit()
            Assert.True(ps.IsDisposed)
            Assert.Null(Palette())
            Assert.False(TORTERIOAcConn.IsConnected)
            Settings.Default.Reload()
            Assert.Equal(0.0042, Settings.Default.AppConfig_Tolerance)
        Finally
            restore()
            If wasConnected Then AcConnect()
            ' The palette is rebuilt so later tests find it loaded again.
            LoadMain()
        End Try
    End Sub

    <Fact>
    Public Sub Terminate_ThenLoad_BuildsAFreshPalette_WhoseControlsAndCommandsWork()
        Dim doc = OpenSample()
        Dim oldMain = LoadMain()
        Dim old = Palette()
        Dim wasConnected = TORTERIOAcConn.IsConnected
        Dim restore = KeepSettings()
        Try
            ' Terminate disposes the palette and disconnects, as the asserts below check.
            Call New AppLoad.Initialize().Terminate()
            Assert.True(old.IsDisposed)
            Assert.False(TORTERIOAcConn.IsConnected)

            ' The first load after Terminate prints "EldeFen loaded", which Run returns from the
            ' command line.
            Assert.Equal("EldeFen loaded", Run("", AddressOf AppLoad.Commands.AppLoad).Trim)
            Dim main = LoadMain()
            Dim ps = Palette()
            Assert.NotSame(old, ps)
            Assert.NotSame(oldMain, main)
            Assert.True(ps.Visible)
            Assert.Equal(0, ps.Tabs.SelectedIndex)
            ' Each tab holds exactly one control, so the rebuild added no second copy.
            Assert.All(ps.Tabs.TabPages.Cast(Of TabPage), Sub(t) Assert.Equal(1, t.Controls.Count))
            Assert.Same(AppConfig.sharedInstance, main.PGMain.SelectedObject)
            Assert.Equal(20, GridRows(main.PGMain).Count)

            main.TXT_BorderLayerSource.Text = "WAND"
            main.TXT_BorderLayer_Work.Text = "T15_Work"
            ' The fresh palette's button runs the border copy with the names just typed, giving
            ' five curves on T15_Work.
            main.CMD_getRoomBorder.PerformClick()
            Assert.Equal(5, OnLayer(doc, "T15_Work").Count)
            ps.Dock = DockSides.Right
            Run("", AddressOf AppLoad.Commands.EldeFen_PaletteUndock)
            Assert.Equal(DockSides.None, ps.Dock)
        Finally
            restore()
            If wasConnected Then AcConnect()
            ' The settings are already restored here. A snapshot taken now and applied at once
            ' writes the restored names into the new palette's layer boxes.
            KeepSettings(LoadMain())()
        End Try
    End Sub

End Class
