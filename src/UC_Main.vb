''' <summary>
''' A WinForms control that runs the drawing commands and keeps user settings in step with its
''' inputs. On load it fills the text boxes from My.Settings and then lists the .xlsx workbooks in
''' the config folder. Selecting a workbook saves its name and imports it, which fills the detector
''' type list; selecting a type shows the radius and mount type read through
''' AppConfigFile.sharedInstance. Text box edits are written back to My.Settings and saved at once.
''' The imported workbook is held in pAppConfigFile and is released through myFinalize before it is
''' replaced.
''' </summary>
Public Class UC_Main
    Private pIsInitializing As Boolean = True
    ''' <summary>
    ''' Holds the workbook last imported by DetectorTypes_ListRefresh, and only if it was valid. It
    ''' is Nothing before the first import and after a failed one.
    ''' </summary>
    Private pAppConfigFile As AppConfigFile = Nothing

    Private Sub UC_Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        '' 1. Set the SelectedObject Property to the shared AppConfig instance.
        PGMain.SelectedObject = AppConfig.sharedInstance

        '' 2. Specify the display name for each property
        Try
            '=> alles in APP-Initialize

        Catch ex As Exception
        End Try

        ''' PropertyGrid Items ...
        TXT_DetectorElev.Text = My.Settings.AppConfig_MldElev.ToString.Replace(",", ".")
        ' Each assignment raises the matching TextChanged handler. It saves nothing, because the
        ' text already equals the stored value unless that value has surrounding spaces.
        TXT_BorderLayerSource.Text = My.Settings.AppConfig_WallLayerNames_SOURCE
        TXT_BorderLayer_Work.Text = My.Settings.AppConfig_WallLayerName_WORK
        TXT_BorderLayer_WorkIgnore.Text = My.Settings.AppConfig_WallLayerName_WORKIGNORE

        TXT_CoverageHatchLayer_STD.Text = My.Settings.AppConfig_DetectorSTD_HatchLayer
        TXT_CoverageHatchLayer_ZWB.Text = My.Settings.AppConfig_DetectorZWB_HatchLayer
        TXT_CoverageHatchLayer_ZWD.Text = My.Settings.AppConfig_DetectorZWD_HatchLayer

        ' Runs after the elevation box is filled, because the workbook and type selection it
        ' triggers ends in refreshDetectorDataResult, which reads that box.
        Me.CfgFiles_RefreshList()

        '' init finished...
        pIsInitializing = False
    End Sub
    ''' <summary>
    ''' Releases the imported workbook. The field is reset to Nothing, so a second call does
    ''' nothing.
    ''' </summary>
    Public Sub myFinalize()
        If (pAppConfigFile IsNot Nothing) Then
            Call pAppConfigFile.myFinalize()
            pAppConfigFile = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Border functions ....
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CMD_getRoomBorder_Click(sender As Object, e As EventArgs) Handles CMD_getRoomBorder.Click
        ' The wait cursor covers only the border preparation; the two erase buttons below call
        ' their commands without it.
        Me.Cursor = Cursors.WaitCursor
        AppLoad.Commands.EldeFen_prepareBorders()
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub CMD_delRoomBorderWorkLayer_Click(sender As Object, e As EventArgs) Handles CMD_delRoomBorderWorkLayer.Click
        AppLoad.Commands.EldeFen_delBorders()
    End Sub
    Private Sub CMD_OffsetsErase_Click(sender As Object, e As EventArgs) Handles CMD_OffsetsErase.Click
        AppLoad.Commands.EldeFen_delOffsetBorders()
    End Sub

    ''' <summary>
    ''' detector hatches functions ....
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CMD_drawDetectorHatches_Click(sender As Object, e As EventArgs) Handles CMD_drawDetectorHatches.Click
        Me.Cursor = Cursors.WaitCursor
        AppLoad.Commands.EldeFen_drawDetectorHatches()
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub CMD_delDetectorHatches_Click(sender As Object, e As EventArgs) Handles CMD_delDetectorHatches.Click
        Me.Cursor = Cursors.WaitCursor
        AppLoad.Commands.EldeFen_delDetectorHatches()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' detector-block import functions ...
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CMD_CreateNewDetector_Click(sender As Object, e As EventArgs) Handles CMD_CreateNewDetector.Click
        AppLoad.Commands.EldeFen_createNewDetector()
    End Sub
    Private Sub CMD_MoveExistingDetector_Click(sender As Object, e As EventArgs) Handles CMD_MoveExistingDetector.Click
        AppLoad.Commands.EldeFen_moveExistingDetector()
    End Sub
    Private Sub CMD_EraseExistingDetector_Click(sender As Object, e As EventArgs) Handles CMD_EraseExistingDetector.Click
        AppLoad.Commands.EldeFen_eraseExistingDetector()
    End Sub

    Private Sub COMB_DetectorTypes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles COMB_DetectorTypes.SelectedIndexChanged
        ' Saves only on a real change, so reselecting the same type in code does not write the
        ' settings again.
        If My.Settings.AppConfig_DetectorTypeToCreate <> COMB_DetectorTypes.Text Then
            My.Settings.AppConfig_DetectorTypeToCreate = COMB_DetectorTypes.Text
            My.Settings.Save()
        End If

        Me.refreshDetectorDataResult()
    End Sub
    ''' <summary>
    ''' Reads AppConfigFile.sharedInstance, not pAppConfigFile. While that is Nothing, the result
    ''' boxes keep their old text.
    ''' </summary>
    Private Sub refreshDetectorDataResult()
        If (AppConfigFile.sharedInstance IsNot Nothing) Then

            ' Val returns 0 for empty or non-numeric text, so an empty box asks for the radius at
            ' elevation 0.
            Dim mDetectorElev As Double = Val(TXT_DetectorElev.Text.Replace(",", "."))
            ' The radius is shown with a dot as the decimal separator, matching how the elevation
            ' is entered.
            Dim mstrRadius As String = AppConfigFile.sharedInstance.getRadiusByDetectorType(COMB_DetectorTypes.Text, mDetectorElev).ToString.Replace(",", ".")
            Dim mstrMounttype As String = AppConfigFile.sharedInstance.getMounttypeByDetectorType(COMB_DetectorTypes.Text)

            TXT_DetectorDataResult_Radius.Text = mstrRadius
            TXT_DetectorDataResult_Monttype.Text = mstrMounttype
        End If
    End Sub
    Private Sub CMD_ConfigFiles_ListRefresh_Click(sender As Object, e As EventArgs) Handles CMD_ConfigFiles_ListRefresh.Click
        ' The last message ID is taken before the refresh. The popup then appears only if the
        ' refresh logged something new; for example, an ID of 10 before and 12 after shows the
        ' messages.
        Dim mLastMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        Me.CfgFiles_RefreshList()
        If (mLastMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID()) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(mLastMsgID)
        End If
    End Sub
    Private Sub CfgFiles_RefreshList()
        '' ConfigFolder-Path: check if absolut or relative
        Dim mstrCFGFolder As String = My.Settings.AppConfig_MldCfgFolder
        ' A path starting with "." counts as relative; for example, ".\Config" is combined with
        ' the application directory. Any other value is used as it is.
        If (mstrCFGFolder.StartsWith(".")) Then
            mstrCFGFolder = AppToolsInternal.combinePathFolder(My.Application.Info.DirectoryPath, mstrCFGFolder)
        End If
        '' check if folder from settings exists...
        If (My.Computer.FileSystem.DirectoryExists(mstrCFGFolder)) Then
            ' Only top-level .xlsx files are listed; subfolders are not searched.
            Dim mdirFiles As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(mstrCFGFolder, FileIO.SearchOption.SearchTopLevelOnly, "*.xlsx")

            ' With no workbooks found, the combo box keeps its previous entries and only a message
            ' is logged.
            If mdirFiles IsNot Nothing AndAlso mdirFiles.Count > 0 Then
                COMB_ConfigFiles.Items.Clear()
                For Each mCFGfile As String In mdirFiles
                    COMB_ConfigFiles.Items.Add(IO.Path.GetFileName(mCFGfile))
                Next
                If COMB_ConfigFiles.Items.Contains(My.Settings.AppConfig_MldCfgFilename) Then
                    COMB_ConfigFiles.SelectedItem = My.Settings.AppConfig_MldCfgFilename
                Else
                    ' Falls back to the first file when the workbook in the settings is not among
                    ' the listed names. A changed index raises COMB_ConfigFiles_SelectedIndexChanged,
                    ' which saves the file name and reloads the detector types.
                    COMB_ConfigFiles.SelectedIndex = 0
                End If
                ' Refreshes the results even when the selection above raised no change event.
                Call refreshDetectorDataResult()
            Else
                ' The message quotes the raw folder setting, not the resolved path. It is only
                ' logged here; the caller decides whether to show it.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("ConfigFolder '" & My.Settings.AppConfig_MldCfgFolder & "' does not contain XLSX files.", "TORTERIO.EldeFen.UC_Main.CfgFiles_RefreshList")
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("ConfigFolder '" & My.Settings.AppConfig_MldCfgFolder & "' not valid.", "TORTERIO.EldeFen.UC_Main.CfgFiles_RefreshList")
        End If
    End Sub
    ''' <summary>
    ''' The previous workbook is released before the new import, so at most one is held. When
    ''' ShowErrors is True, messages logged during the call are shown at the end.
    ''' </summary>
    Private Sub DetectorTypes_ListRefresh(ShowErrors As Boolean)
        Dim mLastMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        COMB_DetectorTypes.Items.Clear()
        If (pAppConfigFile IsNot Nothing) Then
            Call pAppConfigFile.myFinalize()
            pAppConfigFile = Nothing
        End If
        ' Gets the raw folder setting, not the path resolved in CfgFiles_RefreshList. The file
        ' name comes from My.Settings, so it must be saved before this call.
        Dim mAppConfigfile As AppConfigFile = AppConfigFile.importCfgFile(My.Settings.AppConfig_MldCfgFolder, My.Settings.AppConfig_MldCfgFilename)
        If (mAppConfigfile IsNot Nothing AndAlso mAppConfigfile.isValid) Then
            pAppConfigFile = mAppConfigfile
            ' Type names are added in the order the workbook returns them.
            COMB_DetectorTypes.Items.AddRange(pAppConfigFile.DetectorTypeNames.ToArray)
            If (COMB_DetectorTypes.Items.Contains(My.Settings.AppConfig_DetectorTypeToCreate)) Then
                COMB_DetectorTypes.SelectedItem = My.Settings.AppConfig_DetectorTypeToCreate
            Else
                ' Selecting an entry raises COMB_DetectorTypes_SelectedIndexChanged, which stores the
                ' type and refreshes the radius and mount type fields.
                COMB_DetectorTypes.SelectedIndex = 0
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting ConfigFile info.", " TORTERIO.EldeFen.UC_Main.DetectorTypes_ListRefresh")
        End If
        If (ShowErrors AndAlso mLastMsgID < TORTERIOTools.TORTERIOMessaging.MessagesLastID) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(mLastMsgID)
        End If
    End Sub

    Private Sub COMB_ConfigFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles COMB_ConfigFiles.SelectedIndexChanged
        ' Saved before the reimport, because DetectorTypes_ListRefresh reads the file name from
        ' My.Settings rather than from the combo box.
        My.Settings.AppConfig_MldCfgFilename = COMB_ConfigFiles.Text
        My.Settings.Save()
        Call DetectorTypes_ListRefresh(True)    '' ... true => wenn fehler dann eine fehlermeldung anzeigen
    End Sub

    ''' <summary>
    ''' All things to do with settings ...
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TXT_DetectorElev_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TXT_DetectorElev.KeyPress
        ' Digits and backspace (Chr(8)) are accepted. Every other key, including comma and minus,
        ' is suppressed, except a single dot.
        If "0123456789".IndexOf(e.KeyChar) >= 0 OrElse e.KeyChar = Chr(8) Then
            ''Accept the key.
        ElseIf e.KeyChar = "." AndAlso CType(sender, TextBox).Text.IndexOf(".") < 0 Then
            ' Leaving e.Handled False lets the dot through.
            Exit Sub
        Else
            ''Suppress the keystroke
            e.Handled = True
        End If
    End Sub
    Private Sub TXT_DetectorElev_TextChanged(sender As Object, e As EventArgs) Handles TXT_DetectorElev.TextChanged
        ' Runs on every keystroke, so each partial value is saved and used for the radius; for
        ' example, typing "2." stores 2.
        My.Settings.AppConfig_MldElev = Val(TXT_DetectorElev.Text.Replace(",", "."))
        My.Settings.Save()
        Call refreshDetectorDataResult()
    End Sub

    Private Sub TXT_BorderLayerSource_TextChanged(sender As Object, e As EventArgs) Handles TXT_BorderLayerSource.TextChanged
        ' Compares the trimmed text, so typing only a trailing space neither changes nor saves the
        ' setting.
        If (TXT_BorderLayerSource.Text.Trim <> My.Settings.AppConfig_WallLayerNames_SOURCE) Then
            My.Settings.AppConfig_WallLayerNames_SOURCE = TXT_BorderLayerSource.Text.Trim
            My.Settings.Save()
        End If
    End Sub
    Private Sub TXT_BorderLayer_Work_TextChanged(sender As Object, e As EventArgs) Handles TXT_BorderLayer_Work.TextChanged
        If (TXT_BorderLayer_Work.Text.Trim <> My.Settings.AppConfig_WallLayerName_WORK) Then
            My.Settings.AppConfig_WallLayerName_WORK = TXT_BorderLayer_Work.Text.Trim
            My.Settings.Save()
        End If
    End Sub
    Private Sub TXT_BorderLayer_WorkIgnore_TextChanged(sender As Object, e As EventArgs) Handles TXT_BorderLayer_WorkIgnore.TextChanged
        If (TXT_BorderLayer_WorkIgnore.Text.Trim <> My.Settings.AppConfig_WallLayerName_WORKIGNORE) Then
            My.Settings.AppConfig_WallLayerName_WORKIGNORE = TXT_BorderLayer_WorkIgnore.Text.Trim
            My.Settings.Save()
        End If
    End Sub

    Private Sub TXT_CoverageHatchLayer_STD_TextChanged(sender As Object, e As EventArgs) Handles TXT_CoverageHatchLayer_STD.TextChanged
        ' Same trimmed comparison as the wall layer boxes; each hatch layer has its own setting.
        If TXT_CoverageHatchLayer_STD.Text.Trim <> My.Settings.AppConfig_DetectorSTD_HatchLayer Then
            My.Settings.AppConfig_DetectorSTD_HatchLayer = TXT_CoverageHatchLayer_STD.Text.Trim
            My.Settings.Save()
        End If
    End Sub
    Private Sub TXT_CoverageHatchLayer_ZWD_TextChanged(sender As Object, e As EventArgs) Handles TXT_CoverageHatchLayer_ZWD.TextChanged
        If TXT_CoverageHatchLayer_ZWD.Text.Trim <> My.Settings.AppConfig_DetectorZWD_HatchLayer Then
            My.Settings.AppConfig_DetectorZWD_HatchLayer = TXT_CoverageHatchLayer_ZWD.Text.Trim
            My.Settings.Save()
        End If
    End Sub
    Private Sub TXT_CoverageHatchLayer_ZWB_TextChanged(sender As Object, e As EventArgs) Handles TXT_CoverageHatchLayer_ZWB.TextChanged
        If TXT_CoverageHatchLayer_ZWB.Text.Trim <> My.Settings.AppConfig_DetectorZWB_HatchLayer Then
            My.Settings.AppConfig_DetectorZWB_HatchLayer = TXT_CoverageHatchLayer_ZWB.Text.Trim
            My.Settings.Save()
        End If
    End Sub

    Private Sub CHK_CoverageHatchLayerFreeze_STD_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_CoverageHatchLayerFreeze_STD.CheckedChanged
        Me.Cursor = Cursors.WaitCursor
        ' Uses the layer name currently in the text box and passes the inverted check state. It
        ' also runs whenever Checked is changed from code.
        AppToolsInternal.changeLayerFrozenState(TXT_CoverageHatchLayer_STD.Text, Not CHK_CoverageHatchLayerFreeze_STD.Checked)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub CHK_CoverageHatchLayerFreeze_ZWD_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_CoverageHatchLayerFreeze_ZWD.CheckedChanged
        Me.Cursor = Cursors.WaitCursor
        ' Same as the STD hatch layer, but for the ZWD hatch layer box.
        AppToolsInternal.changeLayerFrozenState(TXT_CoverageHatchLayer_ZWD.Text, Not CHK_CoverageHatchLayerFreeze_ZWD.Checked)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub CHK_CoverageHatchLayerFreeze_ZWB_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_CoverageHatchLayerFreeze_ZWB.CheckedChanged
        Me.Cursor = Cursors.WaitCursor
        ' Same as the STD hatch layer, but for the ZWB hatch layer box.
        AppToolsInternal.changeLayerFrozenState(TXT_CoverageHatchLayer_ZWB.Text, Not CHK_CoverageHatchLayerFreeze_ZWB.Checked)
        Me.Cursor = Cursors.Default
    End Sub
End Class
