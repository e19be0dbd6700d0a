' Lets the user build query-and-replace definitions as a tree inside AutoCAD and keep them in XLSX
' files. Root QRYDefinition nodes hold a destination block, layer and scale. Their child
' QRYSourceFilterItem nodes describe source entities that are picked in the drawing. Choosing a
' file in the combo box clears the tree and reloads it from that file, and saving writes the tree
' back to a new workbook. Each node's values live in its private fields, and a nested
' PropGridContent object exposes them to the property grids; the names in pXLSXPropNames link
' those properties to the sheet columns by reflection. Messages queued during an action through
' TORTERIOMessaging are shown at its end.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Public Class UC_QueryAndReplace

    ''' <summary>
    ''' Stays True until Load has run its first list refresh. While True, a folder without XLSX
    ''' files is reported only as Information, and the tree load triggered by the first selection
    ''' gets ShowErrAsCritical = False.
    ''' </summary>
    Private pIsInitializing As Boolean = True

    ''' <summary>
    ''' Sheet name the loader looks for; saving names its sheet "CONFIG" instead.
    ''' </summary>
    Private Const XLSXSheetName As String = "QRY_CONFIG"

    ''' <summary>
    ''' Sheet layout shared by save and load, with 1-based cell indices. Row 1 is the definition
    ''' header and row 2 the filter header. Row 3 stays empty and values start at row 4. Column 1
    ''' holds the type name in header rows and the node's Name in value rows. Definition properties
    ''' start at column 2 and filter properties at column 3.
    ''' </summary>
    Private Const XLSXSheetHeaderIndexDef As Integer = 1
    Private Const XLSXSheetHeaderIndexFilter As Integer = 2
    Private Const XLSXSheetFirstValueRowIndex As Integer = 4
    Private Const XLSXSheetHeaderFirstColIndex As Integer = 1
    Private Const XLSXSheetDefFirstColIndex As Integer = 2
    Private Const XLSXSheetFilterFirstColIndex As Integer = 3


    ''' <summary>
    ''' The three node buttons stay disabled until a file is selected or a node is chosen. The list
    ''' refresh runs while pIsInitializing is still True, so the first automatic load reports its
    ''' problems quietly.
    ''' </summary>
    Private Sub UC_QueryAndReplace_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CMD_NewReplacementItem.Enabled = False
        Me.CMD_addGeomItem.Enabled = False
        Me.CMD_removeGeomItem.Enabled = False
        Me.CfgFiles_RefreshList("")
        Me.pIsInitializing = False
    End Sub
#Region "XLSX Config-Files (Save and Load)"
    Private Sub CMD_ConfigFiles_ListRefresh_Click(sender As Object, e As EventArgs) Handles CMD_ConfigFiles_ListRefresh.Click
        ' The last message ID is taken first so that only messages added by this action are shown
        ' afterwards. The same pattern is used by the other handlers.
        Dim OldMsgLastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Me.CfgFiles_RefreshList("")
        If OldMsgLastID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOMessaging.MessagesShow(OldMsgLastID, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Fills the combo box with the names of the top-level *.xlsx files in the config folder and
    ''' picks a selection. When the selected index changes, SelectedIndexChanged reloads the tree
    ''' from that file. The folder comes from getCfgFolderName(True), so a missing folder is created
    ''' under AppData before the listing.
    ''' </summary>
    Private Sub CfgFiles_RefreshList(ByVal FileName As String)
        Dim FolderName As String = Me.getCfgFolderName(True)
        If My.Computer.FileSystem.DirectoryExists(FolderName) Then
            Dim OldSelection As String = Me.COMB_ConfigFiles.Text
            Dim newSelection As String = FileName

            Dim fileList = My.Computer.FileSystem.GetFiles(FolderName, FileIO.SearchOption.SearchTopLevelOnly, {"*.xlsx"})
            If Not fileList Is Nothing AndAlso fileList.Count > 0 Then
                Me.COMB_ConfigFiles.Items.Clear()
                For Each File As String In fileList
                    Me.COMB_ConfigFiles.Items.Add(IO.Path.GetFileName(File))
                Next
                ' Selection priority: a non-blank FileName that is in the list, then the previous
                ' text, then the first entry. For example, after saving "b.xlsx" with "a.xlsx"
                ' shown, the call passes "b.xlsx" and that name becomes selected.
                If newSelection.Trim.Length > 0 AndAlso Me.COMB_ConfigFiles.Items.Contains(FileName) Then
                    Me.COMB_ConfigFiles.SelectedItem = FileName
                ElseIf Me.COMB_ConfigFiles.Items.Contains(OldSelection) Then
                    Me.COMB_ConfigFiles.SelectedItem = OldSelection
                Else
                    Me.COMB_ConfigFiles.SelectedIndex = 0
                End If
            Else
                ' An empty folder counts as a warning for every message type only after startup.
                ' During Load it is reported as Information.
                If Not Me.pIsInitializing Then
                    TORTERIOMessaging.MessageAdd("QRYConfigFolder '" & My.Settings.AppConfig_QRYCfgFolder & "' does not contain XLSX files.", "TORTERIO.EldeFen.UC_QueryAndReplace.CfgFiles_RefreshList", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd("QRYConfigFolder '" & My.Settings.AppConfig_QRYCfgFolder & "' does not contain XLSX files.", "TORTERIO.EldeFen.UC_QueryAndReplace.CfgFiles_RefreshList", Nothing, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End If
            End If
        Else
            TORTERIOMessaging.MessageAdd("QRYConfigFolder '" & My.Settings.AppConfig_QRYCfgFolder & "' not valid.", "TORTERIO.EldeFen.UC_Main.CfgFiles_RefreshList", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' The tree is cleared before loading because refreshTreeFromConfig only appends nodes. The
    ''' new-item button is enabled from here on, even if the load failed.
    ''' </summary>
    Private Sub COMB_ConfigFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles COMB_ConfigFiles.SelectedIndexChanged
        Me.TREE_GeomReplacements.Nodes.Clear()
        Me.refreshTreeFromConfig(Me.COMB_ConfigFiles.Text, Not Me.pIsInitializing)
        Me.CMD_NewReplacementItem.Enabled = True
    End Sub
    ''' <summary>
    ''' Adds an empty root definition labelled from the shared counter, such as "QaR_03". Selecting
    ''' it raises AfterSelect, which shows it in the destination grid and enables the add and remove
    ''' buttons.
    ''' </summary>
    Private Sub CMD_NewReplacementItem_Click(sender As Object, e As EventArgs) Handles CMD_NewReplacementItem.Click
        Dim newItem As New QRYDefinition
        Me.TREE_GeomReplacements.Nodes.Add(newItem)
        newItem.EnsureVisible()
        TREE_GeomReplacements.SelectedNode = newItem
    End Sub
    ''' <summary>
    ''' Lets the user pick a possibly nested entity and adds a filter node built from it. The node
    ''' becomes a child when a definition is selected, or a sibling right after the selected node
    ''' when a filter is selected. Messages are collected through the whole action, and the command
    ''' prompt is restored at the end whatever happened.
    ''' </summary>
    Private Sub CMD_addGeomItem_Click(sender As Object, e As EventArgs) Handles CMD_addGeomItem.Click
        Dim OldMsgLastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        ' Only definition or filter nodes can receive a new filter. With no selection the warning
        ' below is queued instead.
        If Not Me.TREE_GeomReplacements.SelectedNode Is Nothing AndAlso (TypeOf (Me.TREE_GeomReplacements.SelectedNode) Is QRYDefinition OrElse TypeOf (Me.TREE_GeomReplacements.SelectedNode) Is UC_QueryAndReplace.QRYSourceFilterItem) Then
            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                acDoc = TORTERIOAcConn.AcadDocument_Current
                acTrans = acDoc.TransactionManager.StartTransaction
                TORTERIOAcConn.AcSetFocus()

                Dim vEnt As New Autodesk.AutoCAD.EditorInput.PromptNestedEntityOptions("Select SourceObject for Filter: ")
                vEnt.AllowNone = False

                acTrans.Commit()
                acTrans.Dispose()
                acTrans = acDoc.TransactionManager.StartTransaction

                ' GetNestedEntity can reach inside block references. The pick is accepted only
                ' with status OK and a valid ObjectId.
                Dim Res As Autodesk.AutoCAD.EditorInput.PromptNestedEntityResult = acDoc.Editor.GetNestedEntity(vEnt)
                If Not Res Is Nothing AndAlso Res.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso Res.ObjectId.IsValid() Then
                    Dim ParentObjectIds As Autodesk.AutoCAD.DatabaseServices.ObjectId() = Res.GetContainers
                    Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(Res.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    ' The filter node reads every value it needs from the entity in its
                    ' constructor, so the entity must still be open in acTrans here.
                    Dim newFilterNode As TreeNode = New UC_QueryAndReplace.QRYSourceFilterItem(acTrans, Ent)
                    ' A nested pick has containers. The dialog is then filled with nodes for the
                    ' picked entity and for each enclosing block reference, so the user can choose
                    ' which level the filter describes.
                    If ParentObjectIds.Length > 0 Then
                        Dim SelectionForm As New F_SubEntSelect
                        SelectionForm.addEnt(CType(newFilterNode, UC_QueryAndReplace.QRYSourceFilterItem))
                        'neue Zweige ergänzen
                        For Each ParentObjectId As Autodesk.AutoCAD.DatabaseServices.ObjectId In ParentObjectIds
                            Dim ParentEnt As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(ParentObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                            SelectionForm.addEnt(New UC_QueryAndReplace.QRYSourceFilterItem(acTrans, ParentEnt))
                        Next

                        If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(SelectionForm) = DialogResult.OK Then

                            ' The node belonging to the dialog's chosen entry replaces the one
                            ' built above. Cancelling sets the node to Nothing, so nothing is
                            ' added.
                            newFilterNode = SelectionForm.selectedItem.pParent
                        Else
                            newFilterNode = Nothing
                        End If
                    End If
                    ' Both addSubNode and addParallelNode reject a filter that compare() finds
                    ' equal to an existing child of the definition, and they show a message box
                    ' instead.
                    If Not newFilterNode Is Nothing Then
                        If TypeOf (Me.TREE_GeomReplacements.SelectedNode) Is QRYDefinition Then
                            TryCast(Me.TREE_GeomReplacements.SelectedNode, QRYDefinition).addSubNode(CType(newFilterNode, UC_QueryAndReplace.QRYSourceFilterItem))

                        ElseIf TypeOf (Me.TREE_GeomReplacements.SelectedNode) Is UC_QueryAndReplace.QRYSourceFilterItem Then
                            TryCast(Me.TREE_GeomReplacements.SelectedNode, UC_QueryAndReplace.QRYSourceFilterItem).addParallelNode(CType(newFilterNode, UC_QueryAndReplace.QRYSourceFilterItem))
                        End If

                    End If

                    ' The commit runs only after a successful pick. A cancelled pick leaves the
                    ' transaction to the Finally block.
                    acTrans.Commit()
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Error selecting an object for filter definition.", "TORTERIO.EldeFen.UC_Main.CMD_selectGeomItem_Click", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                ' A cancelled pick or an error leaves the transaction uncommitted; it ends here.
                If Not acTrans Is Nothing Then acTrans.Dispose()
            End Try
        Else
            TORTERIOMessaging.MessageAdd("Selected Node is not a main-node.", "TORTERIO.EldeFen.UC_Main.CMD_selectGeomItem_Click", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        If OldMsgLastID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOMessaging.MessagesShow(OldMsgLastID, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
        End If
        ' Runs on every path, including the wrong-node and error cases.
        TORTERIOAcConn.AcSendCommandPrompt()
    End Sub
    ''' <summary>
    ''' Removing a definition also removes its filter children with it. Both node buttons are
    ''' disabled until AfterSelect enables them again.
    ''' </summary>
    Private Sub CMD_removeGeomItem_Click(sender As Object, e As EventArgs) Handles CMD_removeGeomItem.Click
        If Not Me.TREE_GeomReplacements.SelectedNode Is Nothing Then
            Me.CMD_removeGeomItem.Enabled = False
            Me.CMD_addGeomItem.Enabled = False
            Me.TREE_GeomReplacements.SelectedNode.Remove()
        Else
            TORTERIOMessaging.MessageAdd("No Node selected", "TORTERIO.EldeFen.UC_Main.CMD_selectGeomItem_Click", Nothing, TORTERIOMessaging.MsgTypes.All, True, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Selection is drawn by hand. Before the selection moves, the old node gets the tree's own
    ''' colours back, undoing the white-on-dark-blue set in AfterSelect.
    ''' </summary>
    Private Sub TREE_GeomReplacements_BeforeSelect(sender As Object, e As TreeViewCancelEventArgs) Handles TREE_GeomReplacements.BeforeSelect
        If Not Me.TREE_GeomReplacements.SelectedNode Is Nothing Then
            Me.TREE_GeomReplacements.SelectedNode.ForeColor = Me.TREE_GeomReplacements.ForeColor
            Me.TREE_GeomReplacements.SelectedNode.BackColor = Me.TREE_GeomReplacements.BackColor

        End If
    End Sub
    ''' <summary>
    ''' Binds the grids to the chosen node. A definition shows only its destination values. A filter
    ''' shows its own values and those of its parent definition, so both grids edit live objects
    ''' whose setters write straight into the node fields.
    ''' </summary>
    Private Sub TREE_GeomReplacements_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TREE_GeomReplacements.AfterSelect

        Dim nextNode As TreeNode = e.Node
        If Not nextNode Is Nothing Then
            nextNode.ForeColor = System.Drawing.Color.White
            nextNode.BackColor = System.Drawing.Color.DarkBlue

            If TypeOf (nextNode) Is QRYDefinition Then
                Me.PG_SourceObjectFilter.SelectedObject = Nothing
                Me.PG_DestObjectProperties.SelectedObject = TryCast(nextNode, QRYDefinition).pPropGridContent
                Me.CMD_removeGeomItem.Enabled = True
                Me.CMD_addGeomItem.Enabled = True
            ElseIf TypeOf (nextNode) Is QRYSourceFilterItem Then
                Me.PG_SourceObjectFilter.SelectedObject = TryCast(nextNode, QRYSourceFilterItem).pPropGridContent
                ' Filter nodes are only ever added under a QRYDefinition, by addSubNode,
                ' addParallelNode or the loader, so Parent is the owning definition.
                Me.PG_DestObjectProperties.SelectedObject = TryCast(nextNode.Parent, QRYDefinition).pPropGridContent
                Me.CMD_removeGeomItem.Enabled = True
                Me.CMD_addGeomItem.Enabled = True
            End If
        Else
            Me.PG_SourceObjectFilter.SelectedObject = Nothing
            Me.PG_DestObjectProperties.SelectedObject = Nothing
            Me.CMD_removeGeomItem.Enabled = False
            Me.CMD_addGeomItem.Enabled = False
        End If
    End Sub
    Private Sub TREE_GeomReplacements_BeforeLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles TREE_GeomReplacements.BeforeLabelEdit
    End Sub
    Private Sub TREE_GeomReplacements_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles TREE_GeomReplacements.AfterLabelEdit
        If TypeOf (e.Node) Is QRYDefinition Then
            CType(e.Node, QRYDefinition).QRYDefinitionName = e.Node.Text
        ElseIf TypeOf (e.Node) Is QRYSourceFilterItem Then
            CType(e.Node, QRYSourceFilterItem).QRYSourceFilterName = e.Node.Text
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole tree to a new workbook. The steps are: require at least one root node, ask
    ''' for a path, move an existing file at that path to a .bak copy, write headers and rows, and
    ''' save. Each step runs only while isok is still True, so the first failure queues its message
    ''' and skips the rest. Expected failures go through MessageAdd, and unexpected exceptions fall
    ''' to the outer Catch.
    ''' </summary>
    Private Sub CMD_ConfigFileSave_Click(sender As Object, e As EventArgs) Handles CMD_ConfigFileSave.Click
        Dim OldMsgLastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)

        Try
            Dim isok As Boolean = True
            If isok Then
                'check count of defs -> for initial: count>0.. as is: not more than one
                isok = Not Me.TREE_GeomReplacements.Nodes Is Nothing AndAlso Me.TREE_GeomReplacements.Nodes.Count > 0
                If Not isok Then
                    TORTERIOMessaging.MessageAdd("no valid FileName to save configuration, function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If

            Dim FileName As String = ""
            If isok Then
                ' An empty string means the dialog was cancelled.
                FileName = Me.getSaveFileName()
                If FileName.Trim.Length > 0 Then
                    If My.Computer.FileSystem.FileExists(FileName) Then
                        ' Drops the last five characters, which are the ".xlsx" that the dialog's
                        ' DefaultExt appends. For example, "C:\cfg\roads.xlsx" becomes
                        ' "C:\cfg\roads.bak". Only one backup per name is kept, because the old
                        ' .bak is deleted first.
                        Dim BakFileName As String = Mid(FileName, 1, FileName.Length - 5) & ".bak"
                        Dim bakFileErr As Exception = Nothing
                        If My.Computer.FileSystem.FileExists(BakFileName) Then
                            Try
                                'Delete BAK-File
                                My.Computer.FileSystem.DeleteFile(BakFileName)
                            Catch ex As Exception
                                bakFileErr = ex
                            End Try
                        End If
                        ' Success of the delete is judged by checking whether the file still
                        ' exists. The caught exception is used only as detail for the message.
                        If My.Computer.FileSystem.FileExists(BakFileName) Then
                            TORTERIOMessaging.MessageAdd("Existing BAK file could not be deleted, function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", bakFileErr, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            isok = False
                        Else
                            ' The existing workbook is moved to the .bak name, so SaveAs writes a
                            ' new file and the previous version survives a failed save. RenameFile
                            ' takes a bare name.
                            Try
                                'rename file to overwrite
                                My.Computer.FileSystem.RenameFile(FileName, IO.Path.GetFileName(BakFileName))
                            Catch ex As Exception
                                bakFileErr = ex
                            End Try
                            ' Success is judged by which files exist. bakFileErr is only passed on for
                            ' the message.
                            If My.Computer.FileSystem.FileExists(BakFileName) AndAlso Not My.Computer.FileSystem.FileExists(FileName) Then
                            Else
                                TORTERIOMessaging.MessageAdd("Renaming XLSX to BAK file failed, function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", bakFileErr, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                isok = False
                            End If
                        End If
                    End If
                Else
                    TORTERIOMessaging.MessageAdd("No valid XLSX filename selected, function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    isok = False
                End If
                ' After a successful rename the chosen path must be free. If the file is still
                ' there, nothing is written over it.
                If isok Then
                    'Do not Continue if FileName is empty
                    isok = FileName.Trim.Length > 0 AndAlso Not My.Computer.FileSystem.FileExists(FileName)
                    If Not isok Then
                        TORTERIOMessaging.MessageAdd("No valid XLSX filename, function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            End If

            Dim NewFileInfo As System.IO.FileInfo = Nothing
            Dim XlsxFile As OfficeOpenXml.ExcelPackage = Nothing
            Dim XlsxSheet As OfficeOpenXml.ExcelWorksheet = Nothing

            If isok Then
                ' A new in-memory package is built from scratch; an existing file is never opened
                ' or edited. If a later step fails, the previous version stays only under the .bak
                ' name.
                XlsxFile = New OfficeOpenXml.ExcelPackage

                Try
                    NewFileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
                    'Create new XLSX sheet
                    XlsxSheet = XlsxFile.Workbook.Worksheets.Add("CONFIG")
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Creating XLSX file failed ('" & FileName & "'), function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    isok = False
                End Try
            End If
            Dim RowIndex As Integer = 0
            If isok Then
                Dim AllHeadersWritten As Boolean = False
                Dim FilterHeaderWritten As Boolean = False
                'Schleife für <ROW> und <SUBROW> Daten
                'first value row is 4
                RowIndex = XLSXSheetFirstValueRowIndex - 1
                ' Row trace: RowIndex starts at 3. The first definition goes to row 4 and its two
                ' filters to rows 5 and 6. Row 7 is skipped and the next definition lands on row
                ' 8. A definition without filters takes row 4 with row 5 left empty. The empty row
                ' is what tells the loader where a definition's filters end.
                For Each NodeDef As QRYDefinition In Me.TREE_GeomReplacements.Nodes
                    'Write Header for Def-Table
                    If Not AllHeadersWritten Then
                        ' Headers are written once, because all instances share the same
                        ' pXLSXPropNames. The filter header comes from a new filter, so row 2 has it
                        ' even when no definition has a filter, and isValidSheet accepts the file.
                        NodeDef.writeToExcelHeader(XlsxSheet, XLSXSheetHeaderIndexDef, XLSXSheetDefFirstColIndex)
                        FilterHeaderWritten = New QRYSourceFilterItem().writeToExcelHeader(XlsxSheet, XLSXSheetHeaderIndexFilter, XLSXSheetFilterFirstColIndex)
                        AllHeadersWritten = True
                    End If
                    RowIndex += 1
                    'Write Values for Def-Table
                    If Not NodeDef.writeToExcel(XlsxSheet, RowIndex) Then
                        isok = False
                    End If
                    If isok Then
                        For Each NodeFilter As QRYSourceFilterItem In NodeDef.Nodes
                            'Write Header for Filter-Table
                            If Not FilterHeaderWritten Then
                                ' This only runs if the header write for the new filter above
                                ' returned False. The first real filter then writes the header
                                ' instead.
                                NodeFilter.writeToExcelHeader(XlsxSheet, XLSXSheetHeaderIndexFilter, XLSXSheetFilterFirstColIndex)
                                FilterHeaderWritten = True
                            End If
                            RowIndex += 1
                            'Write Values for Filter-Table
                            If Not NodeFilter.writeToExcel(XlsxSheet, RowIndex) Then
                                isok = False
                            End If
                            If Not isok Then
                                Exit For
                            End If
                        Next

                        'leere Zeile einfügen
                        RowIndex += 1
                    End If
                    If Not isok Then
                        Exit For

                    End If
                Next
            End If
            ' SaveAs writes the package to the path whose FileInfo was captured before the sheet
            ' was added.
            If isok Then

                'Datei speichern unter
                Try
                    'ExcelFile speichern
                    XlsxFile.SaveAs(NewFileInfo)
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Error savinging file '" & FileName & "'.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    isok = False
                End Try
            End If
            If Not XlsxSheet Is Nothing Then
                XlsxSheet.Dispose()
            End If
            If Not XlsxFile Is Nothing Then
                XlsxFile.Dispose()
            End If

            If isok Then
                ' The saved name is passed so that it becomes the selected entry, even if it is a
                ' new file that was not listed before.
                Me.CfgFiles_RefreshList(NewFileInfo.Name)
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unkown error saving configuration.", "TORTERIO.EldeFen.UC_QueryAndReplace.CMD_ConfigFileSave_Click", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        If OldMsgLastID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOMessaging.MessagesShow(OldMsgLastID, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Returns the chosen path or "" on cancel. The dialog proposes the current combo text, or the
    ''' default name from the settings when that text is blank, and it opens in the config folder.
    ''' OverwritePrompt asks before reusing a name; the save then keeps the old file as .bak.
    ''' </summary>
    Private Function getSaveFileName() As String
        Dim result As String = ""
        Dim FolderName As String = getCfgFolderName(True)
        Dim defaultFileName As String = Me.COMB_ConfigFiles.Text
        If defaultFileName.Trim.Length = 0 Then
            defaultFileName = My.Settings.AppConfig_QRYCfgFilenameDefault
        End If
        Dim saveDialog As New SaveFileDialog
        saveDialog.AddExtension = True
        saveDialog.CheckFileExists = False
        saveDialog.CheckPathExists = True
        saveDialog.DefaultExt = ".xlsx"
        saveDialog.FileName = defaultFileName
        saveDialog.InitialDirectory = New System.IO.DirectoryInfo(FolderName).FullName
        saveDialog.OverwritePrompt = True
        saveDialog.ShowHelp = False
        saveDialog.Title = "Save QRY-Config File"
        If saveDialog.ShowDialog = DialogResult.OK Then
            result = saveDialog.FileName

        End If
        Return result
    End Function
    ''' <summary>
    ''' A setting that starts with "." is resolved against the application folder; for example
    ''' ".\QRY" becomes "&lt;app folder&gt;\QRY". If the resulting folder does not exist and
    ''' createIfMissing is set, the method falls back to
    ''' CurrentUserApplicationData\CompanyName\&lt;default folder setting&gt; and creates both
    ''' levels as needed. Otherwise it returns "". Every caller shown passes True.
    ''' </summary>
    Private Function getCfgFolderName(ByVal createIfMissing As Boolean) As String
        Dim result As String = ""
        Dim FolderName As String = My.Settings.AppConfig_QRYCfgFolder
        If FolderName.StartsWith(".") Then
            FolderName = combinePathFolder(My.Application.Info.DirectoryPath, FolderName)
        End If
        If My.Computer.FileSystem.DirectoryExists(FolderName) Then
            result = FolderName
        ElseIf createIfMissing Then
            Dim appDataCurrentUser As String = combinePathFolder(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, My.Application.Info.CompanyName)
            If Not My.Computer.FileSystem.DirectoryExists(appDataCurrentUser) Then
                My.Computer.FileSystem.CreateDirectory(appDataCurrentUser)
            End If
            Dim AppFolder As String = combinePathFolder(appDataCurrentUser, My.Settings.AppConfig_QRYCfgFolderDefault)
            If Not My.Computer.FileSystem.DirectoryExists(AppFolder) Then
                My.Computer.FileSystem.CreateDirectory(AppFolder)
            End If
            result = AppFolder
        Else
            result = ""
        End If
        Return result
    End Function
#End Region
#Region "XLSX Config-Files (Load to Tree)"
    ''' <summary>
    ''' Opens the named file from the config folder, finds a sheet laid out as the save writes it,
    ''' and appends one root node per definition row, with its filter rows as children.
    ''' ShowErrAsCritical only selects the message type: All when True, Information when False. Any
    ''' exception ends the whole load in the Catch, and nodes added before it stay in the tree.
    ''' </summary>
    Private Sub refreshTreeFromConfig(ByVal FileName As String, ByVal ShowErrAsCritical As Boolean)
        Dim OldMsgLastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim isok As Boolean = True
        Dim XlsxFileName As String = ""
        Try
            If isok Then
                ' The file is taken from the folder the list was read from: the setting's
                ' folder, or the one getCfgFolderName falls back to when that is missing.
                XlsxFileName = combinePathFile(Me.getCfgFolderName(True), FileName)

                isok = My.Computer.FileSystem.FileExists(XlsxFileName)
                If Not isok Then
                    If ShowErrAsCritical Then
                        TORTERIOMessaging.MessageAdd("No valid name for XLSX-file.", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd("No valid name for XLSX-file.", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", Nothing, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                    End If

                End If
            End If
            Dim NewFileInfo As System.IO.FileInfo = Nothing
            If isok Then
                NewFileInfo = New System.IO.FileInfo(XlsxFileName)
                isok = Not NewFileInfo Is Nothing
            End If
            Dim XlsxFile As OfficeOpenXml.ExcelPackage = Nothing
            Dim XlsxSheet As OfficeOpenXml.ExcelWorksheet = Nothing
            If isok Then
                ' This constructor opens the existing file for reading; nothing is written back to
                ' it.
                XlsxFile = New OfficeOpenXml.ExcelPackage(NewFileInfo)
                Dim pSheet As OfficeOpenXml.ExcelWorksheet
                'pro sheet
                For Each pSheet In XlsxFile.Workbook.Worksheets
                    ' The first sheet that passes isValidSheet is used. The loop stops early once
                    ' that sheet's name is QRY_CONFIG, compared in upper case.
                    If Me.isValidSheet(pSheet) Then
                        If XlsxSheet Is Nothing Then
                            XlsxSheet = pSheet
                        End If

                        If XlsxSheet.Name.ToUpper = XLSXSheetName Then
                            Exit For
                        End If
                    End If
                Next
                isok = Not XlsxSheet Is Nothing
                If Not isok Then
                    If ShowErrAsCritical Then
                        TORTERIOMessaging.MessageAdd("No valid sheet (for QRY) in XLSX-file found", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd("No valid sheet (for QRY) in XLSX-file found", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", Nothing, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                    End If
                End If


            End If
            ' Row scan: each definition read resets cnt to 1, and each row without a definition
            ' raises cnt by one. Reading stops at cnt = 3. After a definition and its filters, the
            ' empty row gives cnt = 2 and the loop moves to the next row. A second empty row then
            ' gives cnt = 3 and ends the scan. A sheet whose row 4 onwards is empty stops after
            ' three rows.
            If isok Then
                'RowNo für Zeilenindex mit Daten
                Dim RowIndex As Integer = XLSXSheetFirstValueRowIndex
                'Schleifenzähler: nicht unendlich oft durchlaufen
                Dim cnt As Integer = 0
                'Schleife für <ROW> und <SUBROW> Daten
                Do
                    Dim newQueryDef As QRYDefinition = QRYDefinition.getDefFromExcel(XlsxSheet, XLSXSheetHeaderIndexDef, RowIndex)
                    'es kam eine Def zurück -> hinzufügen
                    If Not newQueryDef Is Nothing Then
                        Me.TREE_GeomReplacements.Nodes.Add(newQueryDef)

                        'dazugehörige Filter-Items hinzufügen
                        Do
                            RowIndex += 1
                            ' Each filter row is read against the row 2 header, from column 3. A
                            ' row with no filter values, such as the empty separator row, ends the
                            ' inner loop with RowIndex left on that row.
                            Dim newQueryFilter As QRYSourceFilterItem = QRYSourceFilterItem.getDefFromExcel(XlsxSheet, XLSXSheetHeaderIndexFilter, RowIndex)
                            'es kam ein Filter-Objekt zurück -> hinzufügen
                            If Not newQueryFilter Is Nothing Then
                                newQueryDef.Nodes.Add(newQueryFilter)
                            Else
                                Exit Do
                            End If
                        Loop
                        cnt = 1

                    Else
                        cnt += 1
                        RowIndex += 1
                    End If
                    If cnt = 3 Then
                        Exit Do
                    End If
                Loop

            End If
            ' The package is disposed whether or not a valid sheet was found.
            If Not XlsxFile Is Nothing Then
                XlsxFile.Dispose()
            End If
        Catch ex As Exception
            If ShowErrAsCritical Then
                TORTERIOMessaging.MessageAdd("Unkown error: file import failed ('" & XlsxFileName & "'), function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd("Unkown error: file import failed ('" & XlsxFileName & "'), function cancelled.", "TORTERIO.EldeFen.UC_QueryAndReplace.refreshTreeFromCongig", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
            End If
        End Try

        If OldMsgLastID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOMessaging.MessagesShow(OldMsgLastID, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
        End If
    End Sub
    ''' <summary>
    ''' Accepts a sheet only if A1 holds "QRYDefinition" and A2 holds "QRYSourceFilterItem". These
    ''' are the type names that writeToExcelHeader puts in column 1. A missing cell fails the test
    ''' without an exception.
    ''' </summary>
    Private Function isValidSheet(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet) As Boolean
        Dim result As Boolean = False
        'pro sheet: if row1col1 = QRYDefinition && row2col1 = QRYSourceFilterItem
        If Not XlsxSheet.Cells(XLSXSheetHeaderIndexDef, XLSXSheetHeaderFirstColIndex).Value Is Nothing _
                AndAlso XlsxSheet.Cells(XLSXSheetHeaderIndexDef, XLSXSheetHeaderFirstColIndex).Value.ToString = GetType(QRYDefinition).Name Then
            If Not XlsxSheet.Cells(XLSXSheetHeaderIndexFilter, XLSXSheetHeaderFirstColIndex).Value Is Nothing _
                AndAlso XlsxSheet.Cells(XLSXSheetHeaderIndexFilter, XLSXSheetHeaderFirstColIndex).Value.ToString = GetType(QRYSourceFilterItem).Name Then
                result = True
            End If
        End If
        Return result
    End Function
#End Region

#Region "Selection and conversion of Autocad-Entities"
    ''' <summary>
    ''' Returns the block name of a block reference, cut after any "|" by getBlockName, and "" for
    ''' every other entity or Nothing.
    ''' </summary>
    Private Shared Function getSubObjectName(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As String
        Dim result As String = ""
        If Not Ent Is Nothing AndAlso TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
            result = getBlockName(CType(Ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).Name)

        End If
        Return result
    End Function
    ''' <summary>
    ''' Chooses by exact runtime type name, so types derived from BlockReference take the extents
    ''' branch. A block reference gives its X scale and a circle its Diameter. Any other entity
    ''' gives the larger side of its extents; for example, extents from (0,0) to (4,3) give 4.
    ''' Entities whose extents throw return FalseValue.
    ''' </summary>
    Private Shared Function getSize(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal FalseValue As Double) As Double
        Dim result As Double = FalseValue
        If Not Ent Is Nothing Then
            Select Case Ent.GetType.Name


                Case GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).Name
                    result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).ScaleFactors.X

                Case GetType(Autodesk.AutoCAD.DatabaseServices.Circle).Name
                    result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.Circle).Diameter

                Case Else
                    Try
                        Dim extMax As Autodesk.AutoCAD.Geometry.Point3d = Ent.GeometricExtents.MaxPoint
                        Dim extMin As Autodesk.AutoCAD.Geometry.Point3d = Ent.GeometricExtents.MinPoint
                        Dim X As Double = extMax.X - extMin.X
                        Dim Y As Double = extMax.Y - extMin.Y
                        If X > Y Then
                            result = X
                        Else
                            result = Y
                        End If

                    Catch ex As Exception
                        result = FalseValue
                    End Try


            End Select
        End If
        Return result
    End Function
    ''' <summary>
    ''' Only a closed Curve gives an area. An open curve, a non-curve or an exception leaves
    ''' FalseValue; the filter constructor passes -1.
    ''' </summary>
    Private Shared Function getArea(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal FalseValue As Double) As Double
        Dim result As Double = FalseValue
        If Not Ent Is Nothing Then

            If TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Curve Then
                Try
                    Dim Curv As Autodesk.AutoCAD.DatabaseServices.Curve = Ent

                    If Curv.Closed Then
                        result = Curv.Area

                    End If
                Catch ex As Exception
                    result = FalseValue
                End Try
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' Rotation values come straight from the entity: Rotation for blocks and texts and Angle for
    ''' lines, both in radians as the AutoCAD API uses. Other types return FalseValue.
    ''' </summary>
    Private Shared Function getRotation(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal FalseValue As Double) As Double
        Dim result As Double = FalseValue
        If Not Ent Is Nothing Then

            If TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
                result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).Rotation
            ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.DBText Then
                result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.DBText).Rotation
            ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.MText Then
                result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.MText).Rotation
            ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.Line Then
                result = CType(Ent, Autodesk.AutoCAD.DatabaseServices.Line).Angle
            Else
                result = FalseValue
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' Keeps only the part after the last "|", which turns "XREF|Walls" into "Walls". LastIndexOf
    ''' is 0-based and Mid is 1-based, hence the +2. For example, in "A|B|Door" the bar is at index
    ''' 3, and Mid(…, 5) gives "Door". A trailing bar yields "".
    ''' </summary>
    Private Shared Function getLayerName(ByVal LayerName As String) As String
        Dim result As String = LayerName.Trim
        If result.Contains("|") Then
            result = Mid(result, result.LastIndexOf("|") + 2)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same trimming as getLayerName, applied to block names.
    ''' </summary>
    Private Shared Function getBlockName(ByVal BlockName As String) As String
        Dim result As String = BlockName.Trim
        If result.Contains("|") Then
            result = Mid(result, result.LastIndexOf("|") + 2)
        End If
        Return result
    End Function
#End Region
#Region "Query Nodes for Export to XLSX"
''' <summary>
''' Base tree node for both sheet row types. The column order comes from pXLSXPropNames, and the
''' values are read by reflection from the PropGridContent object passed in. Being nested in
''' UC_QueryAndReplace lets it use the outer layout constants.
''' </summary>
Public MustInherit Class QRYBase
        Inherits System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Set by each subclass constructor. Every entry must be a public property name of that
    ''' subclass's PropGridContent: writeToExcel looks each one up by name, and the loader maps
    ''' header text back to properties through the same names.
    ''' </summary>
    Friend pXLSXPropNames As String() = Nothing

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal NameStr As String)
        MyBase.New(NameStr)
    End Sub
    ''' <summary>
    ''' Writes the type name to column 1 and the property names from StartColIndex rightwards. With
    ''' the definition list, row 1 becomes "QRYDefinition", Name, BlockName, LayerName, Scale in
    ''' columns 1 to 5. Returns False after queueing a message if any cell write throws.
    ''' </summary>
    Public Function writeToExcelHeader(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal RowIndex As Integer, ByVal StartColIndex As Integer) As Boolean
        Dim result As Boolean = True
        Try
            Dim Col As Integer = StartColIndex
            XlsxSheet.Cells(RowIndex, XLSXSheetHeaderFirstColIndex).Value = Me.GetType.Name
            For Each PropName As String In Me.pXLSXPropNames
                XlsxSheet.Cells(RowIndex, Col).Value = PropName
                Col += 1
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error writing QRYDefinition to XLSX ('" & Me.Text & "')", "TORTERIO.EldeFen.UC_QueryAndReplace.QRYDefinition.writeToExcelHeader", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            result = False
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Writes the node's TreeNode.Name to column 1, which the constructors shown leave unset,
    ''' rather than its label. Each listed property value then goes to the next column. A list entry
    ''' with no matching property makes GetProperty return Nothing, so GetValue throws and the
    ''' method returns False.
    ''' </summary>
    Public Function writeToExcel(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal RowIndex As Integer, ByVal StartColIndex As Integer, ByRef PropGridContent As Object) As Boolean
        Dim result As Boolean = True
        Try
            Dim Col As Integer = StartColIndex
            XlsxSheet.Cells(RowIndex, XLSXSheetHeaderFirstColIndex).Value = Me.Name
            For Each PropName As String In Me.pXLSXPropNames
                Dim Prop As System.Reflection.PropertyInfo = PropGridContent.GetType.GetProperty(PropName)
                XlsxSheet.Cells(RowIndex, Col).Value = Prop.GetValue(PropGridContent)
                Col += 1
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error writing QRYDefinition to XLSX ('" & Me.Text & "')", "TORTERIO.EldeFen.UC_QueryAndReplace.QRYDefinition.writeToExcel", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            result = False
        End Try

        Return result

    End Function
End Class
''' <summary>
''' Root node for one replacement. Its destination block, layer and scale are held in private
''' fields, which the nested PropGridContent edits through the grid and through the sheet.
''' </summary>
Public Class QRYDefinition
        Inherits QRYBase
    
    Friend pPropGridContent As PropGridContent = Nothing
    ''' <summary>
    ''' Shared by all definitions and never reset, so the numbering continues across file loads.
    ''' Every call to getDefFromExcel also takes a number, even when it returns Nothing.
    ''' </summary>
    Friend Shared AutoID As Integer = 0
    Private pDestBlockName As String = ""
    Private pDestBlockScale As Double = 1.0
    Private pDestBlockScaleFormula As String = ""
    Private pDestLayerName As String = ""

    ''' <summary>
    ''' The label is the counter formatted with at least two digits: 1 gives "QaR_01", 12 gives
    ''' "QaR_12" and 123 gives "QaR_123".
    ''' </summary>
    Public Sub New()
        MyBase.New("QaR_" & Format(nextAutoID, "00"))
        Me.pXLSXPropNames = {"Name", "BlockName", "LayerName", "Scale"}
        Me.pPropGridContent = New PropGridContent(Me)


    End Sub
    ''' <summary>
    ''' Adds the filter as the last child unless an equal one exists. The definition must already be
    ''' in a TreeView, because the new node is then selected there, which raises AfterSelect.
    ''' </summary>
    Public Sub addSubNode(ByRef NewNode As QRYSourceFilterItem)
        If Not Me.SubNodeExists(NewNode) Then
            Me.Nodes.Add(NewNode)
            If Not Me.IsExpanded Then
                Me.Expand()
            End If
            NewNode.EnsureVisible()
            NewNode.TreeView.SelectedNode = NewNode
        Else
            MsgBox("Filter already exists...")
        End If
    End Sub
    ''' <summary>
    ''' A filter counts as a duplicate when compare() matches any current child.
    ''' </summary>
    Public Function SubNodeExists(ByRef newNode As QRYSourceFilterItem) As Boolean
        Dim result As Boolean = False
        If Not Me.Nodes Is Nothing AndAlso Me.Nodes.Count > 0 Then
            Dim CompareNode As QRYSourceFilterItem
            For Each CompareNode In Me.Nodes
                If CompareNode.compare(newNode) Then
                    result = True
                    Exit For
                End If
            Next
        End If
        Return result
    End Function
    Private Shared Function nextAutoID() As Integer
        AutoID += 1
        Return AutoID
    End Function
    Public Overloads Property QRYDefinitionName As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property
    Public Overloads Function writeToExcel(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal RowIndex As Integer) As Boolean
        Return MyBase.writeToExcel(XlsxSheet, RowIndex, XLSXSheetDefFirstColIndex, Me.pPropGridContent)
    End Function
    ''' <summary>
    ''' Builds a definition from one row by walking the header cells of HeaderRowIndex from column 2
    ''' until an empty header. Each non-empty value is assigned to the PropGridContent property
    ''' whose name matches the header, ignoring case. Returns Nothing when no value was assigned,
    ''' which is how empty rows are detected.
    ''' </summary>
    Public Shared Function getDefFromExcel(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal RowIndex As Integer) As QRYDefinition
        Dim result As QRYDefinition = Nothing
        Dim newItem As New QRYDefinition
        If Not XlsxSheet Is Nothing Then
            'col 1: sign for was not filled with data: end of columns
            Dim ValueFound As Boolean = False
            Dim Col As Integer = XLSXSheetDefFirstColIndex
            Do
                Dim objHead As Object = XlsxSheet.Cells(HeaderRowIndex, Col).Value
                If Not objHead Is Nothing AndAlso objHead.ToString.Trim.Length > 0 Then
                    Dim objCell As Object = XlsxSheet.Cells(RowIndex, Col).Value
                    If Not objCell Is Nothing AndAlso objCell.ToString.Trim.Length > 0 Then
                        Dim propName As String = objHead.ToString.Trim.ToUpper
                        For Each Prop As System.Reflection.PropertyInfo In newItem.pPropGridContent.GetType.GetProperties
                            If Prop.Name.ToUpper = propName Then
                                If Prop.CanWrite Then
                                    ' The raw cell object is passed to SetValue, so its type must
                                    ' fit the property. For example, text in the Scale column
                                    ' would throw, and the whole load would end in
                                    ' refreshTreeFromConfig's Catch.
                                    Prop.SetValue(newItem.pPropGridContent, objCell)
                                    ValueFound = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If


                    Col += 1
                Else
                    Exit Do
                End If
            Loop
            If ValueFound Then
                result = newItem
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Grid and sheet view of a definition. Name reads and writes the node label, and the string
    ''' setters trim their input.
    ''' </summary>
    Public Class PropGridContent
        Private pParent As QRYDefinition = Nothing
        Public Sub New(ByRef Parent As QRYDefinition)
            pParent = Parent
        End Sub
        Public Property Name As String
            Get
                Return Me.pParent.QRYDefinitionName
            End Get
            Set(value As String)
                Me.pParent.QRYDefinitionName = value
            End Set
        End Property
        Public Property BlockName As String
            Get
                Return Me.pParent.pDestBlockName
            End Get
            Set(value As String)
                Me.pParent.pDestBlockName = value.Trim
            End Set
        End Property
        Public Property LayerName As String
            Get
                Return Me.pParent.pDestLayerName
            End Get
            Set(value As String)
                Me.pParent.pDestLayerName = value.Trim
            End Set
        End Property
        Public Property Scale As Double
            Get
                Return Me.pParent.pDestBlockScale
            End Get
            Set(value As Double)
                Me.pParent.pDestBlockScale = value

            End Set
        End Property
    End Class
End Class
''' <summary>
''' Child node describing the source entities a definition looks for. It is filled either from a
''' picked entity or from a sheet row. Its private fields are reached through the nested
''' PropGridContent.
''' </summary>
Public Class QRYSourceFilterItem
        Inherits QRYBase

    Friend pPropGridContent As PropGridContent = Nothing
    Private pGeomTypeName As String = ""
    Private pGeomTypeSubName As String = ""
    Private pGeomTypeIsReference As Boolean = False
    Private pGeomTypeIsOverlay As Boolean = False
    Private pGeomTypeSubContent As String = ""
    Private pGeomLayerFilter As String = "*"
    ''' <summary>
    ''' The defaults are passed to the helpers as FalseValue, so they remain when the entity gives
    ''' no value. Rotation is gathered but is neither in pXLSXPropNames nor in the grid, so it is
    ''' not saved or shown.
    ''' </summary>
    Private pGeomRotation As Double = -999.0
    Private pGeomSize As Double = -1.0
    Private pGeomArea As Double = -1.0
    Private pGeomColor As Autodesk.AutoCAD.Colors.Color
    Private pGeomLineweight As F_LineweightSelection.LineWeightItem = Nothing
    Private pGeomLinetype As String = ""
    Private pGeomTransparency As String = "byLayer"

    ''' <summary>
    ''' Empty filter with layer "*", used by the loader and for writing the filter header. The
    ''' property list sets the filter columns from column 3 in this order.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.pXLSXPropNames = {"GeomTypeName",
                             "GeomTypeSubName",
                             "GeomTypeSubContent",
                             "LayerFilter",
                             "GeomSize",
                             "GeomArea",
                             "isXRef",
                             "isOverlay",
                             "GeomColor",
                             "GeomLineweight",
                             "GeomLinetype",
                             "GeomTransparency"}

        Me.pPropGridContent = New PropGridContent(Me)

    End Sub
    ''' <summary>
    ''' Copies type, block name, layer, size, area, colour, lineweight, linetype and transparency
    ''' from the entity. The label is built from the same entity, for example "BlockReference (Door
    ''' / Walls)". TrAct is needed only to open a block reference's definition for the XRef and
    ''' overlay flags.
    ''' </summary>
    Public Sub New(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity)
        MyBase.New(getNodeLabelStr(Ent))
        Me.pXLSXPropNames = {"GeomTypeName",
                             "GeomTypeSubName",
                             "GeomTypeSubContent",
                             "LayerFilter",
                             "GeomSize",
                             "GeomArea",
                             "isXRef",
                             "isOverlay",
                             "GeomColor",
                             "GeomLineweight",
                             "GeomLinetype",
                             "GeomTransparency"}

        Dim EntTransparency As Autodesk.AutoCAD.Colors.Transparency
        Me.pPropGridContent = New PropGridContent(Me)
        Me.pGeomTypeName = Ent.GetType.Name
        Me.pGeomTypeSubName = getSubObjectName(Ent)
        Me.pGeomLayerFilter = getLayerName(Ent.Layer)

        Me.pGeomRotation = getRotation(Ent, Me.pGeomRotation)
        Me.pGeomSize = getSize(Ent, Me.pGeomSize)
        Me.pGeomArea = getArea(Ent, Me.pGeomArea)
        Me.pGeomColor = Ent.Color
        Me.pGeomLineweight = New F_LineweightSelection.LineWeightItem(Ent.LineWeight)
        Me.pGeomLinetype = Ent.Linetype
        EntTransparency = Ent.Transparency
        Me.pGeomTransparency = convertTransparencyToString(EntTransparency)

        ' Text entities store their content, and block references record whether their definition
        ' comes from an external or overlay reference. Other types keep the defaults.
        If TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
            Dim BRefCont As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(CType(Ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).BlockTableRecord, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            If BRefCont.IsFromExternalReference Then
                Me.pGeomTypeIsReference = True
            End If
            If BRefCont.IsFromOverlayReference Then
                Me.pGeomTypeIsOverlay = True

            End If
            BRefCont = Nothing
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.DBText Then
            Me.pGeomTypeSubContent = CType(Ent, Autodesk.AutoCAD.DatabaseServices.DBText).TextString
        ElseIf TypeOf (Ent) Is Autodesk.AutoCAD.DatabaseServices.MText Then
            Me.pGeomTypeSubContent = CType(Ent, Autodesk.AutoCAD.DatabaseServices.MText).Text
        End If
    End Sub

    ''' <summary>
    ''' Inserts the new filter directly after this one under the same definition. Duplicates are
    ''' checked against all of that definition's children. This node must belong to a QRYDefinition
    ''' that is in a TreeView.
    ''' </summary>
    Public Sub addParallelNode(ByRef NewNode As QRYSourceFilterItem)
        If Not CType(Me.Parent, QRYDefinition).SubNodeExists(NewNode) Then
            Me.Parent.Nodes.Insert(Me.Index + 1, NewNode)
            If Not Me.IsExpanded Then
                Me.Expand()
            End If
            NewNode.EnsureVisible()
            NewNode.TreeView.SelectedNode = NewNode
        Else
            MsgBox("Filter already exists...")
        End If
    End Sub
    Public Overloads Property QRYSourceFilterName As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Equality covers type, block name, layer and size, compared as exact Double values. Two picks
    ''' that differ only in colour, area or text count as the same filter.
    ''' </summary>
    Public Function compare(ByRef CompareNode As QRYSourceFilterItem) As Boolean
        Dim result As Boolean = False
        If CompareNode.pGeomTypeName = Me.pGeomTypeName Then
            If CompareNode.pGeomTypeSubName = Me.pGeomTypeSubName Then
                If CompareNode.pGeomLayerFilter = Me.pGeomLayerFilter Then
                    If CompareNode.pGeomSize = Me.pGeomSize Then
                        result = True
                    End If
                End If
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Turns an AutoCAD transparency into the strings used by TransparencyConverter. An invalid
    ''' value or ByLayer gives "byLayer", and ByBlock gives "byBlock". An alpha value is converted
    ''' to a percentage: alpha 255 gives "0", alpha 128 gives "50" (100 − 50.2, rounded) and alpha 0
    ''' gives "100".
    ''' </summary>
    Private Function convertTransparencyToString(ByRef Transparency As Autodesk.AutoCAD.Colors.Transparency) As String
        Dim result As String = ""
        If Transparency.IsInvalid Then
            result = TransparencyConverter.VAL_byLayer

        ElseIf Transparency.IsByLayer Then
            result = TransparencyConverter.VAL_byLayer
        ElseIf Transparency.IsByBlock Then
            result = TransparencyConverter.VAL_byBlock
        ElseIf Transparency.IsByAlpha Then
            result = CInt(100.0 - (Transparency.Alpha / 255.0 * 100)).ToString
        End If
        Return result
    End Function
    ''' <summary>
    ''' Label for a picked entity: the type name, the block name for block references, and the layer
    ''' without its xref prefix, as in "Line (Walls)".
    ''' </summary>
    Private Shared Function getNodeLabelStr(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As String
        Dim result As String = Ent.GetType.Name & " ("
        If result.StartsWith(GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).Name) Then
            result &= getBlockName(CType(Ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).Name) & " / "
        End If
        result &= getLayerName(Ent.Layer)

        result &= ")"
        Return result
    End Function
    ''' <summary>
    ''' Label rebuilt from stored fields after loading. The block name is shown only when non-blank,
    ''' as in "BlockReference (Door / Walls)" or "Circle (Holes)".
    ''' </summary>
    Private Function getNodeLabelStr() As String
        Dim result As String = Me.pGeomTypeName & " ("
        If Me.pGeomTypeSubName.Trim.Length > 0 Then
            result &= Me.pGeomTypeSubName & " / "
        End If
        result &= Me.pGeomLayerFilter

        result &= ")"
        Return result
    End Function
    Public Overloads Function writeToExcel(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal RowIndex As Integer) As Boolean
        Return MyBase.writeToExcel(XlsxSheet, RowIndex, XLSXSheetFilterFirstColIndex, Me.pPropGridContent)
    End Function

    ''' <summary>
    ''' Reads one filter row against the header row from column 3 and matches headers to
    ''' PropGridContent properties as the definition loader does. Colour text and lineweight text
    ''' need conversion first; all other cells are assigned raw. Returns Nothing for a row with no
    ''' assigned value, which ends a definition's filter list.
    ''' </summary>
    Public Shared Function getDefFromExcel(ByRef XlsxSheet As OfficeOpenXml.ExcelWorksheet, ByVal HeaderRowIndex As Integer, ByVal RowIndex As Integer) As QRYSourceFilterItem
        Dim result As QRYSourceFilterItem = Nothing
        Dim newItem As New QRYSourceFilterItem
        If Not XlsxSheet Is Nothing Then
            'col 1: sign for was not filled with data: end of columns
            Dim ValueFound As Boolean = False
            Dim Col As Integer = XLSXSheetFilterFirstColIndex
            Do
                Dim objHead As Object = XlsxSheet.Cells(HeaderRowIndex, Col).Value
                If Not objHead Is Nothing AndAlso objHead.ToString.Trim.Length > 0 Then
                    Dim objCell As Object = XlsxSheet.Cells(RowIndex, Col).Value
                    If Not objCell Is Nothing AndAlso objCell.ToString.Trim.Length > 0 Then
                        Dim propName As String = objHead.ToString.Trim.ToUpper
                        ' Same matching as for definitions. isXRef and isOverlay are restored
                        ' through their private setters.
                        For Each Prop As System.Reflection.PropertyInfo In newItem.pPropGridContent.GetType.GetProperties
                            If Prop.Name.ToUpper = propName Then
                                If Prop.CanWrite Then
                                    Select Case Prop.PropertyType
                                        Case GetType(Autodesk.AutoCAD.Colors.Color)
                                            ' The colour text is compared in upper case, so
                                            ' "ByLayer" also becomes ACI 256 and "byblock" becomes
                                            ' ByBlock.
                                            Select Case objCell.ToString.ToUpper
                                                Case "BYLAYER"
                                                    Prop.SetValue(newItem.pPropGridContent, Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 256))
                                                Case "BYBLOCK"
                                                    Prop.SetValue(newItem.pPropGridContent, Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0))
                                                ' Case expressions are evaluated in order, so
                                                ' Short.TryParse runs only when the text is neither
                                                ' BYLAYER nor BYBLOCK. The case matches only when
                                                ' the text equals its parsed form: "7" sets ACI 7,
                                                ' while "07", non-numeric text such as a true
                                                ' colour's "255,0,0", or a number outside the Short
                                                ' range falls through and leaves the colour unset.
                                                Case If(Short.TryParse(objCell.ToString.ToUpper, 0), Short.Parse(objCell.ToString.ToUpper).ToString, "")
                                                    Prop.SetValue(newItem.pPropGridContent, Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, Short.Parse(objCell.ToString.ToUpper)))
                                                Case Else
                                                    Debug.Print("")
                                            End Select
                                        Case GetType(F_LineweightSelection.LineWeightItem)
                                            ' The lineweight item is built from the cell text as
                                            ' written, so it matches the lineweight list again.
                                            Prop.SetValue(newItem.pPropGridContent, New F_LineweightSelection.LineWeightItem(objCell.ToString))

                                        Case Else
                                            Prop.SetValue(newItem.pPropGridContent, objCell)

                                    End Select

                                    ValueFound = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If


                    Col += 1
                Else
                    Exit Do
                End If
            Loop
            If ValueFound Then
                ' The label is set only after all cells are read, because it depends on type,
                ' block name and layer.
                newItem.Text = newItem.getNodeLabelStr
                result = newItem
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Grid and sheet view of a filter. The string setters trim their input, and the DisplayName
    ''' attributes give the labels shown in the grid.
    ''' </summary>
    Public Class PropGridContent
        Friend pParent As QRYSourceFilterItem = Nothing
        Public Sub New(ByRef Parent As QRYSourceFilterItem)
            pParent = Parent
        End Sub

        <DisplayName("Type")>
        Public Property GeomTypeName As String
            Get
                Return Me.pParent.pGeomTypeName
            End Get
            Set(value As String)
                Me.pParent.pGeomTypeName = value.Trim
            End Set
        End Property
        <DisplayName("SubType")>
        Public Property GeomTypeSubName As String
            Get
                Return Me.pParent.pGeomTypeSubName
            End Get
            Set(value As String)
                Me.pParent.pGeomTypeSubName = value.Trim
            End Set
        End Property
        <DisplayName("Text")>
        Public Property GeomTypeSubContent As String
            Get
                Return Me.pParent.pGeomTypeSubContent
            End Get
            Set(value As String)
                Me.pParent.pGeomTypeSubContent = value.Trim
            End Set
        End Property
        <DisplayName("Layer")>
        Public Property LayerFilter As String
            Get
                Return Me.pParent.pGeomLayerFilter
            End Get
            Set(value As String)
                Me.pParent.pGeomLayerFilter = value.Trim
            End Set
        End Property
        <DisplayName("Size")>
        <Description("For Block-Insertions: the scale-factor(X)" & vbNewLine &
                     "For Circles: radius" & vbNewLine &
                     "For other objects: the extents X or extents Y ... the larger one")>
        Public Property GeomSize As Double
            Get
                Return Me.pParent.pGeomSize
            End Get
            Set(value As Double)
                Me.pParent.pGeomSize = value
            End Set
        End Property

        <DisplayName("Area")>
        <Description("For closed Curve-Entities: the area Of that curve Object")>
        Public Property GeomArea As Double
            Get
                Return Me.pParent.pGeomArea
            End Get
            Set(value As Double)
                Me.pParent.pGeomArea = value
            End Set
        End Property
        ''' <summary>
        ''' Read-only in the grid: set from a picked block reference, and restored from Excel
        ''' through the private setter.
        ''' </summary>
        <DisplayName(" Is XRef")>
        Public Property isXRef As Boolean
            Get
                Return Me.pParent.pGeomTypeIsReference
            End Get
            Private Set(value As Boolean)
                Me.pParent.pGeomTypeIsReference = value
            End Set
        End Property
        <DisplayName("Is Overlay")>
        Public Property isOverlay As Boolean
            Get
                Return Me.pParent.pGeomTypeIsOverlay
            End Get
            Private Set(value As Boolean)
                Me.pParent.pGeomTypeIsOverlay = value
            End Set
        End Property


        <DisplayName("Color")>
        <Editor(GetType(ColorEditor), GetType(UITypeEditor))>
        Public Property GeomColor As Autodesk.AutoCAD.Colors.Color
            Get
                Return Me.pParent.pGeomColor
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                Me.pParent.pGeomColor = value
            End Set
        End Property
        <DisplayName("Lineweight")>
        <Editor(GetType(LineweightEditor), GetType(UITypeEditor))>
        Public Property GeomLineweight As F_LineweightSelection.LineWeightItem
            Get
                Return Me.pParent.pGeomLineweight
            End Get
            Set(value As F_LineweightSelection.LineWeightItem)
                Me.pParent.pGeomLineweight = value
            End Set
        End Property
        <DisplayName("Linetype")>
        <TypeConverterAttribute(GetType(LinetypeNameConverter))>
        Public Property GeomLinetype As String
            Get
                Return Me.pParent.pGeomLinetype
            End Get
            Set(value As String)
                Me.pParent.pGeomLinetype = value
            End Set
        End Property
        <DisplayName("Transparency")>
        <TypeConverterAttribute(GetType(TransparencyConverter))>
        Public Property GeomTransparency As String
            Get
                Return Me.pParent.pGeomTransparency
            End Get
            Set(value As String)
                Me.pParent.pGeomTransparency = value
            End Set
        End Property

    End Class
End Class
''' <summary>
''' Opens AutoCAD's modal colour dialog, starting from the current value. The original value is
''' returned when the dialog is cancelled.
''' </summary>
Public Class ColorEditor
        Inherits System.Drawing.Design.UITypeEditor


    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        Dim newValue As Object = value
        Dim colorDialog As Autodesk.AutoCAD.Windows.ColorDialog = New Autodesk.AutoCAD.Windows.ColorDialog()
        colorDialog.Color = CType(value, Autodesk.AutoCAD.Colors.Color)

        If colorDialog.ShowModal Then
            newValue = colorDialog.Color
        End If
        Return newValue
    End Function

End Class
''' <summary>
''' Modal lineweight chooser using F_LineweightSelection. A cancelled dialog keeps the value passed
''' in.
''' </summary>
Public Class LineweightEditor
        Inherits System.Drawing.Design.UITypeEditor


    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        Dim newValue As Object = value
        Dim LineWeightForm As New F_LineweightSelection
        LineWeightForm.Value = CType(value, F_LineweightSelection.LineWeightItem)

        If LineWeightForm.ShowDialog = DialogResult.OK Then
            newValue = LineWeightForm.Value
        End If
        Return newValue
    End Function

End Class

    ''' <summary>
    ''' Offers the linetype names of the current drawing's database as a closed drop-down list. The
    ''' list is fetched again each time the grid asks for it.
    ''' </summary>
    Friend Class LinetypeNameConverter
        Inherits System.ComponentModel.StringConverter

    Private Const ExcludeXRef As Boolean = True

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ' Only the std list values should be allowed.
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection

        ' Because the list is exclusive, the grid offers only these names, and it reflects
        ' whichever drawing is current when the list opens.
        Dim varNames = TORTERIOAcTools.getLinetypesNameList(Nothing, TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, True)

        Return New TypeConverter.StandardValuesCollection(varNames)

    End Function


End Class

''' <summary>
''' Drop-down for transparency with "byLayer", "byBlock" and "0" to "99". The list is not exclusive,
''' so the user can type a value, and ConvertFrom decides what is kept.
''' </summary>
Public Class TransparencyConverter
        Inherits System.ComponentModel.StringConverter

    Private Shared pAllowedValues As Collection = Nothing
    Friend Shared VAL_byLayer As String = "byLayer"
    Friend Shared VAL_byBlock As String = "byBlock"

    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return False
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Return New TypeConverter.StandardValuesCollection(Me.AllowedValues)
    End Function
    ''' <summary>
    ''' Blank or Nothing input gives "byLayer". Trimmed text found in the allowed set is kept, and
    ''' anything else, such as "150" or "abc", also falls back to "byLayer".
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Dim result As String = ""
        If value Is Nothing OrElse CType(value, String).Trim.Length = 0 Then
            result = VAL_byLayer
        ElseIf Me.AllowedValues.Contains(CType(value, String).Trim) Then
            result = CType(value, String).Trim
        Else
            Debug.Print("")
            result = VAL_byLayer
        End If
        Return result
    End Function

    ''' <summary>
    ''' Built once on first use and shared by all converter instances. The Collection keys equal the
    ''' values, so Contains checks the typed text against the keys.
    ''' </summary>
    Private ReadOnly Property AllowedValues As Collection
        Get
            If pAllowedValues Is Nothing Then
                pAllowedValues = New Collection
                pAllowedValues.Add(VAL_byLayer, VAL_byLayer)
                pAllowedValues.Add(VAL_byBlock, VAL_byBlock)

                Dim count As Integer = 0
                Do
                    pAllowedValues.Add(count.ToString, count.ToString)
                    count += 1
                Loop While count < 100
            End If
            Return pAllowedValues
        End Get
    End Property
End Class
#End Region
End Class
