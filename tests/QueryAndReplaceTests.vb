Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports OfficeOpenXml
Imports TORTERIO.EldeFen
Imports Settings = TORTERIO.EldeFen.My.MySettings
Imports QRYDefinition = TORTERIO.EldeFen.UC_QueryAndReplace.QRYDefinition
Imports QRYSourceFilterItem = TORTERIO.EldeFen.UC_QueryAndReplace.QRYSourceFilterItem

''' <summary>The AnfrageUndErsetung tab (rule files, filters picked from the drawing, the two property grids).</summary>
Public Class QueryAndReplaceTests

    ''' <summary>A TEXT inside INNER inside XR|OUTER, a circle, a line, a text and an xref insert.</summary>
    Private Const RulesDrawing As String =
        "LAYER	name=WAND	color=7" & vbLf & "LTYPE	name=DASHED" & vbLf &
        "BLOCK	name=INNER" & vbLf &
        "TEXT	handle=201	layer=WAND	pos=0,0,0	height=0.5	text=Raum 1	color=3	lw=25	transp=204" & vbLf &
        "ENDBLOCK" & vbLf & "BLOCK	name=XR|OUTER" & vbLf &
        "INSERT	handle=211	layer=0	block=INNER	pos=1,1,0	scale=2,2,1" & vbLf &
        "ENDBLOCK" & vbLf & "BLOCK	name=PLAN_XREF	xref=plan_xref.dwg" & vbLf & "ENDBLOCK" & vbLf &
        "INSERT	handle=300	layer=XR|WAND	block=XR|OUTER	pos=10,10,0	scale=3,3,1" & vbLf &
        "CIRCLE	handle=301	layer=WAND	center=0,0,0	radius=5	color=1	lw=50	ltype=DASHED	transp=byblock" & vbLf &
        "LINE	handle=302	layer=0	start=0,0,0	end=3,4,0" & vbLf &
        "TEXT	handle=303	layer=0	pos=0,0,0	height=1	text=ABC" & vbLf &
        "INSERT	handle=304	layer=0	block=PLAN_XREF	pos=0,20,0" & vbLf

    ''' <summary>
    ''' Opening the sample first makes a new temp folder of copied sample drawings, so every call
    ''' writes its rules drawing into a folder of its own, and plan.dwg stays open alongside.
    ''' </summary>
    Private Shared Function OpenRulesDrawing() As Autodesk.AutoCAD.ApplicationServices.Document
        Dim dwg As String = Path.Combine(Path.GetDirectoryName(OpenSample().Name), "rules.dwg")
        ' The drawing file holds the plain tab-separated records of RulesDrawing, which the host
        ' opens directly as a drawing.
        File.WriteAllText(dwg, RulesDrawing)
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(dwg)
    End Function

    ''' <summary>A workbook as the tab reads it: both header cells and one definition "Start".</summary>
    Private Shared Sub StartBook(ws As ExcelWorksheet)
        ' Row 1, column 1 marks the definition header row and row 2, column 1 the filter header
        ' row; the loader needs both, as SheetWithoutTheHeaderCells shows. Column 2 of row 1 heads
        ' the definition name and column 3 of row 2 the filter's geometry type.
        ws.Cells(1, 1).Value = "QRYDefinition"
        ws.Cells(1, 2).Value = "Name"
        ws.Cells(2, 1).Value = "QRYSourceFilterItem"
        ws.Cells(2, 3).Value = "GeomTypeName"
        ' Row 4 is the definition "Start" with only its Name column filled; rows beneath it that
        ' fill filter columns become its filters, as the true-colour test does in row 5.
        ws.Cells(4, 2).Value = "Start"
    End Sub

    ''' <summary>
    ''' Every book gets a single sheet named OLD, so after a save the .bak still shows OLD while the
    ''' rewritten file has a CONFIG sheet, which shows the file was replaced rather than edited.
    ''' </summary>
    Private Shared Sub WriteBook(file As String, fill As Action(Of ExcelWorksheet))
        Using pkg As New ExcelPackage
            fill(pkg.Workbook.Worksheets.Add("OLD"))
            pkg.SaveAs(New FileInfo(file))
        End Using
    End Sub

    ''' <summary>The palette's AnfrageUndErsetung tab, shown.</summary>
    Private Shared Function RulesTab() As UC_QueryAndReplace
        ' Assigned inside the lambda because Run takes an Action; Run also gives any prompt during
        ' loading an empty answer.
        Dim uc As UC_QueryAndReplace = Nothing
        Run("", Sub()
                    AppLoad.Commands.AppLoad()
                    ' The control is read from AppLoad's private shared field pQueryAndReplaceUI
                    ' by reflection; if that field is renamed, GetField returns Nothing and this
                    ' line throws.
                    uc = GetType(AppLoad).GetField("pQueryAndReplaceUI", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
                    ' The control sits on a TabPage inside a TabControl, hence the grandparent
                    ' cast; selecting the page and pumping messages with DoEvents lets the tab's
                    ' show handlers run before the test clicks anything.
                    CType(uc.Parent.Parent, TabControl).SelectedTab = uc.Parent
                    System.Windows.Forms.Application.DoEvents()
                End Sub)
        Return uc
    End Function

    ''' <summary>The palette's tab, shown, with the rule folder set to a new folder holding start.xlsx; the setting is put back afterwards.</summary>
    Private Shared Sub WithRules(fill As Action(Of ExcelWorksheet), test As Action(Of UC_QueryAndReplace, String))
        ' A GUID in "N" format (32 hex digits, no hyphens) keeps the folder unique for each test.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "eldefen-qry-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        ' With Nothing the folder stays empty, which the missing-folder test relies on.
        If fill IsNot Nothing Then WriteBook(Path.Combine(folder, "start.xlsx"), fill)
        ' The previous setting is kept so the Finally block can put it back even when the test
        ' fails.
        Dim old As String = Settings.Default.AppConfig_QRYCfgFolder
        Try
            Settings.Default.AppConfig_QRYCfgFolder = folder
            test(RulesTab(), folder)
        Finally
            Settings.Default.AppConfig_QRYCfgFolder = old
            ' Saving after the restore persists the old folder rather than the temporary one,
            ' which is then deleted with all its contents.
            Settings.Default.Save()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>Selects the node, clicks Add and answers the pick; returns the command-line text.</summary>
    Private Shared Function Pick(uc As UC_QueryAndReplace, node As TreeNode, answer As String, Optional dialog As Action(Of Form) = Nothing) As String
        ' The selected node decides where Add puts the new filter: with a definition selected it
        ' is appended, with a filter selected it goes right after that filter.
        uc.TREE_GeomReplacements.SelectedNode = node
        ' The answer must be armed before the click, because the click runs the modal dialog and
        ' does not return until it closes; the timer answers it from within that dialog's message
        ' loop.
        If dialog IsNot Nothing Then AnswerNextDialog(dialog)
        ' The answer is one input line: a handle, or handles joined by "/" from the outermost
        ' insert down to the entity, e.g. "300/211/201"; an empty line cancels the pick.
        Return Run(answer & vbLf, Sub() uc.CMD_addGeomItem.PerformClick())
    End Function

    ''' <summary>Answers F_SubEntSelect with that row (0 = the picked entity, then its containers from the inside out), or Cancel (-1).</summary>
    Private Shared Function Level(row As Integer) As Action(Of Form)
        Return Sub(f)
                   ' The sub-entity dialog holds exactly one grid; Single throws if that changes.
                   Dim grid = AllControls(Of DataGridView)(f).Single()
                   ' For a negative row Cancel is pressed and the lambda returns before touching
                   ' the grid.
                   If row < 0 Then AllControls(Of Button)(f).First(Function(b) b.Text = "Cancel").PerformClick() : Return
                   ' Clearing first leaves only the wanted row selected, whatever the dialog
                   ' preselected; for "300/211/201", rows 0, 1 and 2 give the text, the INNER
                   ' insert and the OUTER insert.
                   grid.ClearSelection()
                   grid.Rows(row).Selected = True
                   AllControls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
               End Sub
    End Function

    ''' <summary>Runs the property's grid editor (UITypeEditor.EditValue) as the grid does, the dialog answered by answer.</summary>
    Private Shared Function EditInDialog(grid As PropertyGrid, prop As String, answer As Action(Of Form)) As String
        ' The descriptor comes from TypeDescriptor, so the editor and converters found are those
        ' the PropertyGrid itself would use for the selected object.
        Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(grid.SelectedObject)(prop)
        AnswerNextDialog(answer)
        ' EditValue gets no context and no service provider, so the editor must open its dialog
        ' without them; whatever it returns is written back through the descriptor, as the grid
        ' does after an edit.
        pd.SetValue(grid.SelectedObject, CType(pd.GetEditor(GetType(UITypeEditor)), UITypeEditor).EditValue(Nothing, Nothing, pd.GetValue(grid.SelectedObject)))
        ' The result is re-read from the object, so it shows what the property holds after
        ' SetValue, e.g. "0.35".
        Return pd.GetValue(grid.SelectedObject).ToString
    End Function

    ''' <summary>Answers the save dialog with that path (Nothing: the name it proposes) and the overwrite question with OK.</summary>
    Private Shared Function SaveAs(uc As UC_QueryAndReplace, file As String) As String
        ' The lambda runs once the save dialog shows; the file-name combo is found as the one
        ' whose text ends in .xlsx, i.e. the name the dialog proposes.
        AnswerNextDialog(Sub(f)
                             If file IsNot Nothing Then AllControls(Of ComboBox)(f).First(Function(c) c.Text.EndsWith(".xlsx")).Text = file
                             ' An existing target brings an overwrite question; this second answer
                             ' is armed only while the save dialog is already open, so it waits
                             ' for the next new modal window rather than the save dialog itself.
                             If file Is Nothing OrElse System.IO.File.Exists(file) Then AnswerNextDialog(AddressOf PressFirstButton)
                             AllControls(Of Button)(f).First(Function(b) b.Text = "Save").PerformClick()
                         End Sub)
        ' The returned command-line text is empty when saving writes no message.
        Return Run("", Sub() uc.CMD_ConfigFileSave.PerformClick())
    End Function

    Private Shared Function Props(node As TreeNode) As String
        ' Tree nodes here are either QRYDefinition or QRYSourceFilterItem; any other node type
        ' makes the second CType throw.
        Dim content As Object = If(TypeOf node Is QRYDefinition, CType(node, QRYDefinition).pPropGridContent, CType(node, QRYSourceFilterItem).pPropGridContent)
        ' Each property the grid would show is listed as Name=value in TypeDescriptor order, with
        ' Convert.ToString turning Nothing into an empty text, e.g. "Line (0): GeomTypeName=Line;
        ' GeomTypeSubName=; …".
        Return node.Text & ": " & String.Join("; ", TypeDescriptor.GetProperties(content).Cast(Of PropertyDescriptor).Select(Function(p) p.Name & "=" & Convert.ToString(p.GetValue(content))))
    End Function

    Private Shared Function Dump(tree As TreeView) As String
        Dim lines As New List(Of String)
        ' Two levels are walked: each definition, then its filters indented by two spaces, all
        ' joined with LF so two dumps compare as one string.
        For Each d As TreeNode In tree.Nodes
            lines.Add(Props(d))
            lines.AddRange(d.Nodes.Cast(Of TreeNode).Select(Function(n) "  " & Props(n)))
        Next
        Return String.Join(vbLf, lines)
    End Function

    <Fact>
    Public Sub Job_NewDefinitionWithPickedFiltersAndDialogEdits_SavedWithBak_ReloadsTheSame()
        ' The sample with its xref attached as an overlay.
        Dim sample = OpenSample().Name
        ' Adding overlay=1 to the xref's block record makes its insert an overlay, which later
        ' shows as isOverlay=True.
        File.WriteAllText(sample, File.ReadAllText(sample).Replace("xref=plan_xref.dwg", "xref=plan_xref.dwg" & vbTab & "overlay=1"))
        Dim doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(sample)
        Dim lineInBlock As String
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord = tr.GetObject(bt("WANDBLK"), OpenMode.ForRead)
            ' The handle of the first entity in WANDBLK is formatted as hex, the form the pick
            ' answer takes.
            lineInBlock = Hex(tr.GetObject(btr.Cast(Of ObjectId).First(), OpenMode.ForRead).Handle.Value)
        End Using
        WithRules(AddressOf StartBook,
            Sub(uc, folder)
                Dim tree = uc.TREE_GeomReplacements
                ' Refreshing lists the folder's workbooks, selects start.xlsx and loads its one
                ' definition.
                Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                Assert.Equal("start.xlsx", uc.COMB_ConfigFiles.Text)
                Assert.Equal("Start", tree.Nodes.Cast(Of TreeNode).Single().Text)

                ' The new definition is appended and selected, giving two top-level nodes.
                Run("", Sub() uc.CMD_NewReplacementItem.PerformClick())
                Dim def As TreeNode = tree.SelectedNode
                Assert.Equal(2, tree.Nodes.Count)
                ' The line inside the second insertion of WANDBLK, taken at the block's level (scale 2).
                Pick(uc, def, "111/" & lineInBlock, Level(1))
                Pick(uc, def, "101")
                Pick(uc, def, "102")
                Pick(uc, def, "112")
                ' Filter texts read "Type (layer)", with the block name before the layer for
                ' inserts.
                Assert.Equal({"BlockReference (WANDBLK / 0)", "Line (WAND)", "Line (0)", "BlockReference (PLAN_XREF / 0)"}, def.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
                Assert.Contains("isXRef=True; isOverlay=True", Dump(tree))
                tree.SelectedNode = def.Nodes(2)
                ' Removing the selected Line (0) filter leaves the WANDBLK insert, Line (WAND) and
                ' the xref insert.
                Run("", Sub() uc.CMD_removeGeomItem.PerformClick())
                Assert.Equal(3, def.Nodes.Count)

                tree.SelectedNode = def.Nodes(1)
                Dim grid = uc.PG_SourceObjectFilter
                ' Selecting a filter fills the source grid; the destination grid keeps showing its
                ' definition's content.
                Assert.Same(CType(def, QRYDefinition).pPropGridContent, uc.PG_DestObjectProperties.SelectedObject)
                ' The colour dialog holds one NumericUpDown; setting 5 and pressing OK stores
                ' colour 5.
                Assert.Equal("5", EditInDialog(grid, "GeomColor", Sub(f)
                                                                      AllControls(Of NumericUpDown)(f).Single().Value = 5
                                                                      AllControls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
                                                                  End Sub))
                Dim preselected As String = Nothing
                Assert.Equal("0.35", EditInDialog(grid, "GeomLineweight", Sub(f)
                                                                              Dim g = AllControls(Of DataGridView)(f).Single()
                                                                              ' The row preselected on opening is the filter's
                                                                              ' current lineweight, read here before the change.
                                                                              preselected = g.SelectedRows(0).DataBoundItem.ToString
                                                                              ' The grid is focused before its current cell moves
                                                                              ' to the 0.35 row, and OK takes that row.
                                                                              g.Focus()
                                                                              g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.DataBoundItem.ToString = "0.35").Cells(0)
                                                                              AllControls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
                                                                          End Sub))
                Assert.Equal("byLayer", preselected)
                Dim props = TypeDescriptor.GetProperties(grid.SelectedObject)
                ' The linetype list is offered through the property's converter and includes
                ' Continuous.
                Assert.Contains("Continuous", props("GeomLinetype").Converter.GetStandardValues().Cast(Of String))
                props("GeomLinetype").SetValue(grid.SelectedObject, "Continuous")
                Assert.Equal(102, props("GeomTransparency").Converter.GetStandardValues().Count)
                ' The transparency value goes through the property's converter, as text typed into
                ' the grid would.
                props("GeomTransparency").SetValue(grid.SelectedObject, props("GeomTransparency").Converter.ConvertFrom("40"))
                Dim before As String = Dump(tree)

                ' Saved over the chosen file with the dialog's own answer.
                Assert.Equal("", SaveAs(uc, Nothing))
                Using bak As New ExcelPackage(New FileInfo(Path.Combine(folder, "start.bak")))
                    ' The previous file survives as start.bak with its OLD sheet and the Start
                    ' definition in row 4.
                    Assert.Equal("Start", bak.Workbook.Worksheets("OLD").Cells(4, 2).Value)
                End Using
                Using saved As New ExcelPackage(New FileInfo(Path.Combine(folder, "start.xlsx")))
                    Dim ws = saved.Workbook.Worksheets.Single()
                    ' The new file is written from scratch with one sheet named CONFIG and both
                    ' header markers.
                    Assert.Equal({"CONFIG", "QRYDefinition", "QRYSourceFilterItem"}, {ws.Name, ws.Cells(1, 1).Text, ws.Cells(2, 1).Text})
                    ' Rows: 4 Start, 5 empty, 6 the new definition, 7-8 its filters; colour and lineweight columns 11 and 12.
                    Assert.Equal({"Line", "5", "0.35", "Continuous", "40"}, {ws.Cells(8, 3).Text, ws.Cells(8, 11).Text, ws.Cells(8, 12).Text, ws.Cells(8, 13).Text, ws.Cells(8, 14).Text})
                End Using
                ' After saving, the tree is rebuilt from the file: the same properties, but new
                ' node objects.
                Assert.Equal(before, Dump(tree))
                Assert.NotSame(def, tree.Nodes(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub FreshInstall_ListsTheShippedRuleFile_NewDefinitionSavedUnderANewNameIsSelected()
        OpenSample()
        Dim s = Settings.Default, old As String = s.AppConfig_QRYCfgFolder
        Dim shipped As String = Path.Combine(BinFolder, "QryConfig")
        Try
            ' The setting's declared default is applied, as on a fresh install; the list then
            ' holds only the workbook of the QryConfig folder, where erste.xlsx is saved below.
            s.AppConfig_QRYCfgFolder = CStr(s.Properties("AppConfig_QRYCfgFolder").DefaultValue)
            Dim uc = RulesTab()
            Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
            Assert.Equal({"Abfragen.xlsx"}, uc.COMB_ConfigFiles.Items.Cast(Of String).ToArray)
            Assert.Empty(uc.TREE_GeomReplacements.Nodes)
            Run("", Sub() uc.CMD_NewReplacementItem.PerformClick())
            Pick(uc, uc.TREE_GeomReplacements.SelectedNode, "101")
            ' The new name does not exist yet, so no overwrite question is armed.
            Assert.Equal("", SaveAs(uc, Path.Combine(shipped, "erste.xlsx")))
            ' After saving under a new name the list is refreshed, and the new file is selected
            ' and loaded.
            Assert.Equal("erste.xlsx", uc.COMB_ConfigFiles.Text)
            Assert.Equal("Line (WAND)", uc.TREE_GeomReplacements.Nodes.Cast(Of TreeNode).Single().Nodes(0).Text)
        Finally
            s.AppConfig_QRYCfgFolder = old
            ' Deleting erste.xlsx keeps the shipped folder at its single workbook, which the list
            ' assertion above needs on the next run.
            File.Delete(Path.Combine(shipped, "erste.xlsx"))
        End Try
    End Sub

    <Fact>
    Public Sub Filters_TakeEachKindOfEntity_AndThePickedNestingLevel()
        Dim doc = OpenRulesDrawing()
        WithRules(AddressOf StartBook,
            Sub(uc, folder)
                Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                Dim def As TreeNode = uc.TREE_GeomReplacements.Nodes(0)
                ' Cancelling the level dialog and then cancelling the pick prompt both add no
                ' filter.
                Pick(uc, def, "300/211/201", Level(-1))
                Pick(uc, def, "")
                Assert.Equal(0, def.Nodes.Count)
                ' Neither the cancelled dialog nor the cancelled pick leaves a transaction open.
                Assert.Empty(doc.Database.Transactions)
                ' Rows 0, 1 and 2 of the same path give three filters: the text, the INNER insert
                ' 211 and the OUTER insert 300.
                For Each row In {0, 1, 2}
                    Pick(uc, def, "300/211/201", Level(row))
                Next
                For Each h In {"301", "302", "303", "304"}
                    Pick(uc, def, h)
                Next
                ' Traced from RulesDrawing: color=3 and lw=25 give GeomColor=3 and 0.25, lw=50
                ' gives 0.50, transp=byblock gives byBlock, and unset values give BYLAYER, byLayer
                ' and ByLayer. Insert sizes equal their x scales 2 and 3, or 1 when unscaled;
                ' XR|WAND and XR|OUTER lose their XR| part. The circle of radius 5 has GeomArea
                ' π·5² ≈ 78.54; the PLAN_XREF insert has isXRef=True but isOverlay=False.
                Assert.Equal({
                    "DBText (WAND): GeomTypeName=DBText; GeomTypeSubName=; GeomTypeSubContent=Raum 1; LayerFilter=WAND; GeomSize=1.8; GeomArea=-1; isXRef=False; isOverlay=False; GeomColor=3; GeomLineweight=0.25; GeomLinetype=ByLayer; GeomTransparency=20",
                    "BlockReference (INNER / 0): GeomTypeName=BlockReference; GeomTypeSubName=INNER; GeomTypeSubContent=; LayerFilter=0; GeomSize=2; GeomArea=-1; isXRef=False; isOverlay=False; GeomColor=BYLAYER; GeomLineweight=byLayer; GeomLinetype=ByLayer; GeomTransparency=byLayer",
                    "BlockReference (OUTER / WAND): GeomTypeName=BlockReference; GeomTypeSubName=OUTER; GeomTypeSubContent=; LayerFilter=WAND; GeomSize=3; GeomArea=-1; isXRef=False; isOverlay=False; GeomColor=BYLAYER; GeomLineweight=byLayer; GeomLinetype=ByLayer; GeomTransparency=byLayer",
                    "Circle (WAND): GeomTypeName=Circle; GeomTypeSubName=; GeomTypeSubContent=; LayerFilter=WAND; GeomSize=10; GeomArea=78.5398163397448; isXRef=False; isOverlay=False; GeomColor=1; GeomLineweight=0.50; GeomLinetype=DASHED; GeomTransparency=byBlock",
                    "Line (0): GeomTypeName=Line; GeomTypeSubName=; GeomTypeSubContent=; LayerFilter=0; GeomSize=4; GeomArea=-1; isXRef=False; isOverlay=False; GeomColor=BYLAYER; GeomLineweight=byLayer; GeomLinetype=ByLayer; GeomTransparency=byLayer",
                    "DBText (0): GeomTypeName=DBText; GeomTypeSubName=; GeomTypeSubContent=ABC; LayerFilter=0; GeomSize=1.8; GeomArea=-1; isXRef=False; isOverlay=False; GeomColor=BYLAYER; GeomLineweight=byLayer; GeomLinetype=ByLayer; GeomTransparency=byLayer",
                    "BlockReference (PLAN_XREF / 0): GeomTypeName=BlockReference; GeomTypeSubName=PLAN_XREF; GeomTypeSubContent=; LayerFilter=0; GeomSize=1; GeomArea=-1; isXRef=True; isOverlay=False; GeomColor=BYLAYER; GeomLineweight=byLayer; GeomLinetype=ByLayer; GeomTransparency=byLayer"},
                    def.Nodes.Cast(Of TreeNode).Select(AddressOf Props).ToArray)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnderACommaCulture_APickedLineweightIsPreselectedInTheDialog()
        OpenRulesDrawing()
        ' The culture is saved and restored in Finally so later tests run with the original one.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE uses a comma as decimal separator while the rows read "0.50"; the circle's
            ' lw=50 row must still be preselected.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            WithRules(AddressOf StartBook,
                Sub(uc, folder)
                    Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                    Pick(uc, uc.TREE_GeomReplacements.Nodes(0), "301")
                    Dim preselected As String = Nothing
                    EditInDialog(uc.PG_SourceObjectFilter, "GeomLineweight", Sub(f)
                                                                                 preselected = String.Join(",", AllControls(Of DataGridView)(f).Single().SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.DataBoundItem.ToString))
                                                                                 AllControls(Of Button)(f).First(Function(b) b.Text = "Cancel").PerformClick()
                                                                             End Sub)
                    Assert.Equal("0.50", preselected)
                End Sub)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub EqualFilter_IsRefusedUnderADefinitionAndBesideAFilter_NewOnesGoRightAfterTheSelectedFilter()
        OpenRulesDrawing()
        WithRules(AddressOf StartBook,
            Sub(uc, folder)
                Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                Dim def As TreeNode = uc.TREE_GeomReplacements.Nodes(0)
                ' With the definition selected, the circle is appended as the first filter.
                Pick(uc, def, "301")
                ' With the first filter selected, each new filter goes right after it, so 303
                ' lands before 302.
                Pick(uc, def.Nodes(0), "302")
                Pick(uc, def.Nodes(0), "303")
                Assert.Equal({"Circle (WAND)", "DBText (0)", "Line (0)"}, def.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
                ' A repeat of the circle is refused both with the definition selected and with
                ' another filter selected.
                For Each selected In {def, def.Nodes(2)}
                    ' The message box answer is armed before the pick; its texts are read once
                    ' Pick returns.
                    Dim seen As Func(Of String) = AnswerNextDialog(AddressOf PressFirstButton)
                    Pick(uc, selected, "301")
                    Assert.Contains("Filter already exists...", seen())
                Next
                Assert.Equal(3, def.Nodes.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub SheetWithoutTheHeaderCells_IsNotLoaded()
        WithRules(Sub(ws)
                      StartBook(ws)
                      ' Clearing the filter header marker leaves the sheet with only one of the
                      ' two required markers.
                      ws.Cells(2, 1).Value = Nothing
                  End Sub,
            Sub(uc, folder)
                Dim out As String = Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                Assert.Contains("No valid sheet (for QRY) in XLSX-file found", out)
                ' Nothing is loaded and the tree stays empty.
                Assert.Equal(0, uc.TREE_GeomReplacements.Nodes.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub FilterWithATrueColourAndNoLineweight_LoadsAndTakesALineweight()
        WithRules(Sub(ws)
                      StartBook(ws)
                      ws.Cells(2, 4).Value = "GeomColor"
                      ' Row 5, under Start, becomes a Line filter whose colour is an RGB triple;
                      ' with no layer column its text shows "(*)".
                      ws.Cells(5, 3).Value = "Line"
                      ws.Cells(5, 4).Value = "255,0,0"
                  End Sub,
            Sub(uc, folder)
                ' Loading this sheet writes no command-line message.
                Assert.Equal("", Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick()))
                Assert.Equal("Line (*)", uc.TREE_GeomReplacements.Nodes(0).Nodes(0).Text)
                ' The filter has no lineweight; the dialog still opens and takes one.
                uc.TREE_GeomReplacements.SelectedNode = uc.TREE_GeomReplacements.Nodes(0).Nodes(0)
                ' Although the filter has no lineweight, the dialog opens and sets 0.35.
                Assert.Equal("0.35", EditInDialog(uc.PG_SourceObjectFilter, "GeomLineweight", Sub(f)
                                                                              Dim g = AllControls(Of DataGridView)(f).Single()
                                                                              g.Focus()
                                                                              g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.DataBoundItem.ToString = "0.35").Cells(0)
                                                                              AllControls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
                                                                          End Sub))
            End Sub)
    End Sub

    <Fact>
    Public Sub DefinitionWithoutFilters_SavedFileLoadsAgain()
        WithRules(AddressOf StartBook,
            Sub(uc, folder)
                Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick())
                ' Saving a definition without filters over its own file and reloading it must
                ' still give Start alone.
                Assert.Equal("", SaveAs(uc, Nothing))
                Assert.Equal("Start", uc.TREE_GeomReplacements.Nodes.Cast(Of TreeNode).Single().Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingRuleFolder_ListsAndLoadsFromTheFolderCreatedUnderApplicationData()
        ' A fresh temp folder serves as the config home for this test only.
        Dim appData As String = Path.Combine(Path.GetTempPath(), "eldefen-appdata-" & Guid.NewGuid.ToString("N"))
        Dim oldHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            ' On Mono the application-data folder follows XDG_CONFIG_HOME, so the add-in's
            ' fallback folder is created under appData.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", appData)
            WithRules(Nothing,
                Sub(uc, folder)
                    ' Set after WithRules set it, whose Finally still restores the original
                    ' setting.
                    Settings.Default.AppConfig_QRYCfgFolder = Path.Combine(folder, "missing")
                    ' A missing folder gives this message, and the default folder is created under
                    ' application data.
                    Assert.Contains("does not contain XLSX files", Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick()))
                    ' The search must find exactly one folder with the default's name anywhere
                    ' under appData.
                    Dim created As String = Directory.GetDirectories(appData, Settings.Default.AppConfig_QRYCfgFolderDefault, SearchOption.AllDirectories).Single()
                    WriteBook(Path.Combine(created, "rules.xlsx"), AddressOf StartBook)
                    ' The next refresh reads from that folder: no message, and Start is loaded.
                    Assert.Equal("", Run("", Sub() uc.CMD_ConfigFiles_ListRefresh.PerformClick()))
                    Assert.Equal("Start", uc.TREE_GeomReplacements.Nodes(0).Text)
                End Sub)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", oldHome)
            If Directory.Exists(appData) Then Directory.Delete(appData, True)
        End Try
    End Sub

End Class
