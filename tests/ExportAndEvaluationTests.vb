Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.EldeFen
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>The export to MelderDB.sqlite on save, and the Auswertungen tab.</summary>
Public Class ExportAndEvaluationTests

    ''' <summary>Writes a drawing whose MELDER_STD blocks carry FLAECHE first, then MELDERNR; detectors as (number, x, y).</summary>
    Private Shared Function WriteDrawing(folder As String, name As String, ParamArray detectors As (Nr As String, X As Double, Y As Double)()) As String
        ' The block definition carries FLAECHE before MELDERNR, and each INSERT is followed by its
        ' two ATTRIBs in that same order. Because the number sits in the second attribute, the
        ' exported Meldernummer only matches when the attribute is found by its tag.
        Dim lines As New List(Of String) From {
            "BLOCK" & vbTab & "name=MELDER_STD", "CIRCLE" & vbTab & "center=0,0,0" & vbTab & "radius=0.25",
            "ATTDEF" & vbTab & "tag=FLAECHE" & vbTab & "text=", "ATTDEF" & vbTab & "tag=MELDERNR" & vbTab & "text=", "ENDBLOCK"}
        ' Handles start at hex 200 and step by 16, formatted with {1:X}. The first detector
        ' therefore gets handle "200" and the second "210", which is why b.dwg's row is expected
        ' under handle 200.
        Dim h As Integer = &H200
        For Each d In detectors
            ' Invariant culture keeps the coordinates written with a dot even while a test runs
            ' under de-DE, so 1.5 never reaches the drawing text as "1,5".
            lines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "INSERT{0}handle={1:X}{0}block=MELDER_STD{0}pos={2},{3},0", vbTab, h, d.X, d.Y))
            lines.Add("ATTRIB" & vbTab & "tag=FLAECHE" & vbTab & "text=12.5")
            lines.Add("ATTRIB" & vbTab & "tag=MELDERNR" & vbTab & "text=" & d.Nr)
            h += 16
        Next
        Dim file As String = Path.Combine(folder, name)
        ' The drawing is written as plain tab-separated text lines, the same form the other tests
        ' read back with File.ReadAllLines.
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>Opens the drawing, attaches the save handler as the add-in's DocumentActivated handler does, and saves it to saveAs.</summary>
    Private Shared Function OpenAndSave(file As String, Optional saveAs As String = Nothing) As Document
        Dim doc As Document = AcApp.DocumentManager.Open(file)
        ' DocChanged is called with no sender or arguments right after Open, while the new
        ' document is the active one. It hooks that document, so the save on the next line runs
        ' the export as it would after a user switched to the drawing.
        Call New AppLoad.Initialize().DocChanged(Nothing, Nothing)
        ' With saveAs, a drawing written as b0.dwg is saved and exported as b.dwg. Its rows then
        ' name b.dwg, as the evaluation test relies on.
        doc.Database.Save(If(saveAs, file))
        Return doc
    End Function

    Private Shared Function NewFolder() As String
        ' Each call makes a fresh temp folder named with a GUID in "N" form, so no MelderDB.sqlite
        ' from another test lies beside the new drawings.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "eldefen-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The rows of T_Melder in MelderDB.sqlite of that folder as "Handle|DWGName|Blockname|Meldernummer|PosX|PosY", sorted.</summary>
    Private Shared Function DbRows(folder As String) As String()
        Dim result As New List(Of String)
        Using con As New SQLiteConnection("Data Source=" & Path.Combine(folder, "MelderDB.sqlite"))
            con.Open()
            Using cmd As New SQLiteCommand("select Handle, DWGName, Blockname, Meldernummer, PosX, PosY from T_Melder", con)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' All six columns are converted with the invariant culture, so a PosX of
                        ' 1.5 reads as "1.5" whatever the thread culture is.
                        result.Add(String.Join("|", Enumerable.Range(0, 6).Select(Function(i) Convert.ToString(r(i), Globalization.CultureInfo.InvariantCulture))))
                    End While
                End Using
            End Using
        End Using
        ' The ordinal sort makes the comparison independent of the export's insert order. For
        ' example, "120|plan.dwg|…" sorts before "200|b.dwg|…" on its leading handle digits.
        result.Sort(StringComparer.Ordinal)
        Return result.ToArray
    End Function

    ''' <summary>The Auswertungen tab of the palette (EldeFen_LOAD), selected as the user does.</summary>
    Private Shared Function EvaluationsTab() As ucAuswertung
        ' This runs the EldeFen_LOAD command. The palette is then found among the open WinForms
        ' forms by its title, skipping a disposed form left over from an earlier load; Single
        ' fails unless exactly one matches.
        AppLoad.Commands.AppLoad()
        Dim palette As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "EldeFen" AndAlso Not f.IsDisposed)
        Dim ui As ucAuswertung = AllControls(Of ucAuswertung)(palette).Single
        Dim page As TabPage = ui.Parent
        ' Selecting the page mimics the user's click on the tab. DoEvents then processes the
        ' pending window messages, so whatever the selection triggers has run before the combo box
        ' is read.
        DirectCast(page.Parent, TabControl).SelectedTab = page
        System.Windows.Forms.Application.DoEvents()
        Return ui
    End Function

    ''' <summary>Chooses the check by its shown name, presses Start and returns the grid's rows as the given columns joined by "|".</summary>
    Private Shared Function RunCheck(ui As ucAuswertung, check As String, ParamArray columns As String()) As String()
        ' The item is searched by its display text through GetItemText, so the names compared are
        ' the ones the user sees. First throws when no item carries that text.
        ui.cmbQuery.SelectedIndex = Enumerable.Range(0, ui.cmbQuery.Items.Count).First(Function(i) ui.cmbQuery.GetItemText(ui.cmbQuery.Items(i)) = check)
        ' PerformClick raises Click synchronously, so the grid is already filled when the next
        ' line reads it.
        ui.cmdStartQuery.PerformClick()
        ' The new-row placeholder has no bound item and is skipped. Every other row is read
        ' through its DataRowView, so columns are named as in the query result, such as
        ' "count(meldernummer)".
        Return ui.dg_Erg.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) DirectCast(r.DataBoundItem, DataRowView).Row).
            Select(Function(r) String.Join("|", columns.Select(Function(c) Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture)))).ToArray
    End Function

    ''' <summary>A double-click on a cell of the grid row, raised by the grid as a mouse double-click does.</summary>
    Private Shared Sub DoubleClickRow(ui As ucAuswertung, row As Integer)
        ' OnCellDoubleClick is protected, so it is invoked by reflection on the grid. This raises
        ' CellDoubleClick for column 0 of the given row without a real mouse event.
        GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ui.dg_Erg, {New DataGridViewCellEventArgs(0, row)})
    End Sub

    Private Shared Function View(doc As Document) As String
        Dim v = doc.Editor.GetCurrentView()
        ' The view is reduced to "centerX,centerY widthxheight", rounded to 6 decimals in
        ' invariant form. A zoom centred on 30,40 with a 2 by 2 window gives "30,40 2x2".
        Return FormattableString.Invariant($"{Math.Round(v.CenterPoint.X, 6)},{Math.Round(v.CenterPoint.Y, 6)} {Math.Round(v.Width, 6)}x{Math.Round(v.Height, 6)}")
    End Function

    <Fact>
    Public Sub Save_WritesOneRowPerDetectorBlockBesideTheDrawing()
        Dim doc = OpenSample()
        Call New AppLoad.Initialize().DocChanged(Nothing, Nothing)
        ' Saving under the drawing's own name triggers the export into MelderDB.sqlite in the same
        ' folder. The expected rows are listed in DbRows' ordinal order.
        doc.Database.Save(doc.Name)
        ' WANDBLK and the xref are no detectors; the number is MELDERNR's text (MELD*), FLAECHE and STRAHL are not read.
        Assert.Equal({"120|plan.dwg|MELDER_STD|1.1|5|4", "130|plan.dwg|MELDER_STD|1.2|50|50",
                      "140|plan.dwg|MELDER_ZWB|2.1|2|2", "150|plan.dwg|MELDER_ZWD|3.1E|70|0"}, DbRows(Path.GetDirectoryName(doc.Name)))
    End Sub

    <Fact>
    Public Sub Resave_ReplacesThatDrawingsRows_KeepsOtherDrawingsRows()
        Dim plan = OpenSample()
        Dim folder As String = Path.GetDirectoryName(plan.Name)
        Call New AppLoad.Initialize().DocChanged(Nothing, Nothing)
        plan.Database.Save(plan.Name)
        ' The thread culture is kept and put back in Finally, so a failure inside the de-DE block
        ' cannot leave later tests under a comma culture.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim b As Document
        Try
            ' Under a comma culture the coordinates still go into the SQL with a dot.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' b.dwg gets one detector, "5/1E" at 1.5,2.25, with handle 200. Its row must show 1.5
            ' and 2.25 with dots.
            b = OpenAndSave(WriteDrawing(folder, "b.dwg", ("5/1E", 1.5, 2.25)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Plan is made active again before its database is edited and saved, the way a user would
        ' return to it.
        AcApp.DocumentManager.MdiActiveDocument = plan
        Using tr = plan.Database.TransactionManager.StartTransaction()
            ' Erasing handle 130 removes detector 1.2. Attribute 121 is the MELDERNR of block 120,
            ' so setting it renames 1.1 to 1.9.
            tr.GetObject(Handle(plan, "130"), OpenMode.ForWrite).Erase()
            DirectCast(tr.GetObject(Handle(plan, "121"), OpenMode.ForWrite), AttributeReference).TextString = "1.9"
            tr.Commit()
        End Using
        ' This resave replaces only plan.dwg's rows: 130 is gone, 120 shows 1.9, and b.dwg's row
        ' written earlier stays.
        plan.Database.Save(plan.Name)
        Assert.Equal({"120|plan.dwg|MELDER_STD|1.9|5|4", "140|plan.dwg|MELDER_ZWB|2.1|2|2", "150|plan.dwg|MELDER_ZWD|3.1E|70|0",
                      "200|b.dwg|MELDER_STD|5/1E|1.5|2.25"}, DbRows(folder))

        ' b.dwg saved with no detector left: its row goes too.
        AcApp.DocumentManager.MdiActiveDocument = b
        Using tr = b.Database.TransactionManager.StartTransaction()
            ' This erases b.dwg's only detector, so its next save exports no block at all.
            tr.GetObject(Handle(b, "200"), OpenMode.ForWrite).Erase()
            tr.Commit()
        End Using
        ' The assertion after this save shows that saving a drawing with no detectors removes its
        ' earlier rows rather than leaving them.
        b.Database.Save(b.Name)
        Assert.Equal({"120|plan.dwg|MELDER_STD|1.9|5|4", "140|plan.dwg|MELDER_ZWB|2.1|2|2", "150|plan.dwg|MELDER_ZWD|3.1E|70|0"}, DbRows(folder))
        ' Saved while plan.dwg is the active drawing, b.dwg still exports its own blocks (none).
        AcApp.DocumentManager.MdiActiveDocument = plan
        ' b is saved while plan is the active document. Plan's rows must be unchanged and b still
        ' contributes none.
        b.Database.Save(b.Name)
        Assert.Equal({"120|plan.dwg|MELDER_STD|1.9|5|4", "140|plan.dwg|MELDER_ZWB|2.1|2|2", "150|plan.dwg|MELDER_ZWD|3.1E|70|0"}, DbRows(folder))
    End Sub

    <Fact>
    Public Sub Save_BesideAnEmptyDatabaseFile_ReportsTheErrorAndUnlocksTheDrawing()
        Dim folder As String = NewFolder()
        ' A zero-byte MelderDB.sqlite is placed beside the drawing before its first save. The test
        ' expects the export to fail on it and to report the German error text through the
        ' messaging list.
        File.WriteAllBytes(Path.Combine(folder, "MelderDB.sqlite"), {})
        Dim doc = OpenAndSave(WriteDrawing(folder, "a.dwg", ("1", 1, 1)))
        Assert.Equal("Fehler beim Exportieren von Blöcken/Meldern", Global.TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Last().Text)
        ' A LockCount of 0 after the failed save means no document lock is left behind.
        Assert.Equal(0, doc.LockCount)
    End Sub

    <Fact>
    Public Sub Auswertungen_ListsTheChecks_StartShowsFindings_DoubleClickOpensThatDrawingAndZooms()
        Dim folder As String = NewFolder()
        ' a.dwg's two detectors are 5 units apart, too far for the positions check, so only b.dwg
        ' appears in its findings.
        Dim a = OpenAndSave(WriteDrawing(folder, "a.dwg", ("1/1", 0, 0), ("1/2E", 5, 0)))
        ' Saved as b.dwg: the rows name b.dwg, which is not open yet.
        OpenAndSave(WriteDrawing(folder, "b0.dwg", ("2/1", 30, 40), ("2/2E", 30.05, 40)), Path.Combine(folder, "b.dwg"))
        ' a is active again, so the double-click below has to open b.dwg from disk.
        AcApp.DocumentManager.MdiActiveDocument = a
        Dim ui = EvaluationsTab()
        Assert.Equal({"Doppelte Melder", "Adress Struktur", "Doppelte Melder(Positionen)"}, ui.cmbQuery.Items.Cast(Of Object).Select(Function(i) ui.cmbQuery.GetItemText(i)).ToArray)
        ' Detectors 2/1 and 2/2E lie 0.05 apart. The pair is found from both sides, so two
        ' detectors give four rows.
        Assert.Equal({"b.dwg|2/1", "b.dwg|2/2E", "b.dwg|2/2E", "b.dwg|2/1"}, RunCheck(ui, "Doppelte Melder(Positionen)", "DWGName", "Meldernummer"))
        ' Row 0 is b.dwg's 2/1 at 30,40. The double-click opens b.dwg, makes it the active
        ' document and zooms to a 2 by 2 window centred on the detector.
        DoubleClickRow(ui, 0)
        Dim current = AcApp.DocumentManager.MdiActiveDocument
        Assert.Equal(Path.Combine(folder, "b.dwg"), current.Name)
        Assert.Equal("30,40 2x2", View(current))
    End Sub

    <Fact>
    Public Sub Checks_ListExactlyTheRowsMadeForThem()
        ' Every detector is at least 10 units from any other except 8 and 9 (0.05 apart) and 97
        ' and 98 (0.1 apart). "7" is the only number given twice.
        OpenAndSave(WriteDrawing(NewFolder(), "checks.dwg",
                                 ("1/1", 0, 0), ("1/2", 10, 0), ("1/4E", 20, 0),
                                 ("2/2", 0, 10), ("2/3E", 10, 10),
                                 ("3/1", 0, 20), ("3/2", 10, 20), ("35", 60, 20), ("4/1E", 0, 30),
                                 ("5/1", 0, 50), ("5/2", 10, 50), ("5/3", 20, 50), ("5/4", 30, 50), ("5/5", 40, 50),
                                 ("5/6", 50, 50), ("5/7", 60, 50), ("5/8", 70, 50), ("5/9", 80, 50), ("5/10E", 90, 50),
                                 ("7", 40, 0), ("7", 60, 0),
                                 ("8", 40, 10), ("9", 40.05, 10),
                                 ("97", 0, 40), ("98", 0.1, 40)))
        Dim ui = EvaluationsTab()
        ' Index -1 clears the choice, so Start meets no selected check.
        ui.cmbQuery.SelectedIndex = -1
        ' The dialog Start shows is answered with its first button, and seen() returns its text
        ' afterwards.
        Dim seen = AnswerNextDialog(AddressOf PressFirstButton)
        ui.cmdStartQuery.PerformClick()
        Assert.Contains("Keine Abfrage ausgewählt.", seen())
        ' Only "7" occurs twice, so the duplicate check returns one row with count 2.
        Assert.Equal({"7|2"}, RunCheck(ui, "Doppelte Melder", "Meldernummer", "count(meldernummer)"))
        ' A gap flags both sides; group 2 starts with 2; group 3 ends without E (35 between it and group 4 is no
        ' member); the one-detector group 4 passes, and so does group 5 counting to 10.
        Assert.Equal({"1/2|Nicht fortlaufende Nummerierung(1/4E)", "1/4E|Nicht fortlaufende Nummerierung(1/2)",
                      "2/2|Gruppe beginnt nicht mit 1", "3/2|E fehlt"}, RunCheck(ui, "Adress Struktur", "Meldernummer", "Kommentar"))
        ' Each close pair is found from both sides; exactly 0.1 apart is not close.
        Assert.Equal({"8", "9", "9", "8"}, RunCheck(ui, "Doppelte Melder(Positionen)", "Meldernummer"))
    End Sub

    <Fact>
    Public Sub DoubleClick_RowOfTheCurrentDrawingZoomsThere_MissingDrawingAsksFirst()
        Dim folder As String = NewFolder()
        ' 1/1 and 1/3E leave a gap at 1/2, so the address check flags both of a.dwg's detectors.
        Dim a = OpenAndSave(WriteDrawing(folder, "a.dwg", ("1/1", 7, 3), ("1/3E", 9, 3)))
        OpenAndSave(WriteDrawing(folder, "b0.dwg", ("2/1", 10, 10), ("2/3E", 20, 10)), Path.Combine(folder, "b.dwg"))
        ' b.dwg is deleted after its export, so its rows stay in the database while the drawing no
        ' longer exists.
        File.Delete(Path.Combine(folder, "b.dwg"))
        AcApp.DocumentManager.MdiActiveDocument = a
        Dim ui = EvaluationsTab()
        Assert.Equal({"a.dwg|1/1", "a.dwg|1/3E", "b.dwg|2/1", "b.dwg|2/3E"}, RunCheck(ui, "Adress Struktur", "DWGName", "Meldernummer"))
        Dim openCount = AcApp.DocumentManager.Documents.Count
        ' Row 0 names a.dwg, the active drawing. No document is opened, and the view is centred on
        ' 7,3.
        DoubleClickRow(ui, 0)
        Assert.Same(a, AcApp.DocumentManager.MdiActiveDocument)
        Assert.Equal(openCount, AcApp.DocumentManager.Documents.Count)
        Assert.Equal("7,3 2x2", View(a))
        ' b.dwg is gone: "No" leaves the view, "Yes" zooms in the current drawing.
        Dim seen = AnswerNextDialog(Sub(f) AllControls(Of Button)(f).Single(Function(b) b.Text.Replace("&", "") = "No").PerformClick())
        ' Row 2 is b.dwg's 2/1 at 10,10. Since the file is missing, a question is shown first, and
        ' "No" leaves the view unchanged.
        DoubleClickRow(ui, 2)
        Assert.Contains("Die Zeichnung kann nicht gefunden werden.", seen())
        Assert.Equal("7,3 2x2", View(a))
        seen = AnswerNextDialog(Sub(f) AllControls(Of Button)(f).Single(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
        ' "Yes" zooms in the current drawing to the row's coordinates 10,10, even though the row
        ' names b.dwg.
        DoubleClickRow(ui, 2)
        Assert.Same(a, AcApp.DocumentManager.MdiActiveDocument)
        Assert.Equal("10,10 2x2", View(a))
    End Sub

    <Fact>
    Public Sub Start_WithoutDatabaseBesideTheDrawing_SaysSo()
        ' The sample is opened but not saved here, so Start with the first check finds no
        ' MelderDB.sqlite beside it.
        OpenSample()
        Dim ui = EvaluationsTab()
        ui.cmbQuery.SelectedIndex = 0
        Dim seen = AnswerNextDialog(AddressOf PressFirstButton)
        ui.cmdStartQuery.PerformClick()
        Assert.Contains("Keine Datenbank zur Zeichnung vorhanden.", seen())
    End Sub

End Class
