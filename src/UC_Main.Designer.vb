<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_Main
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_Main))
        Me.PGMain = New System.Windows.Forms.PropertyGrid()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.CMD_getRoomBorder = New System.Windows.Forms.Button()
        Me.CMD_CreateNewDetector = New System.Windows.Forms.Button()
        Me.CMD_MoveExistingDetector = New System.Windows.Forms.Button()
        Me.CMD_EraseExistingDetector = New System.Windows.Forms.Button()
        Me.CMD_delRoomBorderWorkLayer = New System.Windows.Forms.Button()
        Me.COMB_ConfigFiles = New System.Windows.Forms.ComboBox()
        Me.CMD_ConfigFiles_ListRefresh = New System.Windows.Forms.Button()
        Me.TXT_DetectorElev = New System.Windows.Forms.TextBox()
        Me.COMB_DetectorTypes = New System.Windows.Forms.ComboBox()
        Me.TXT_BorderLayerSource = New System.Windows.Forms.TextBox()
        Me.TXT_BorderLayer_Work = New System.Windows.Forms.TextBox()
        Me.TXT_DetectorDataResult_Radius = New System.Windows.Forms.TextBox()
        Me.CMD_drawDetectorHatches = New System.Windows.Forms.Button()
        Me.CMD_delDetectorHatches = New System.Windows.Forms.Button()
        Me.TXT_CoverageHatchLayer_STD = New System.Windows.Forms.TextBox()
        Me.TXT_CoverageHatchLayer_ZWD = New System.Windows.Forms.TextBox()
        Me.TXT_CoverageHatchLayer_ZWB = New System.Windows.Forms.TextBox()
        Me.TXT_BorderLayer_WorkIgnore = New System.Windows.Forms.TextBox()
        Me.TXT_DetectorDataResult_Monttype = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.L_HMapMain_DrawEdit = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.CHK_CoverageHatchLayerFreeze_ZWB = New System.Windows.Forms.CheckBox()
        Me.CHK_CoverageHatchLayerFreeze_ZWD = New System.Windows.Forms.CheckBox()
        Me.CHK_CoverageHatchLayerFreeze_STD = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.CMD_OffsetsErase = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.SuspendLayout()
        '
        'PGMain
        '
        Me.PGMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PGMain.Location = New System.Drawing.Point(0, 318)
        Me.PGMain.Name = "PGMain"
        Me.PGMain.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PGMain.Size = New System.Drawing.Size(430, 287)
        Me.PGMain.TabIndex = 0
        Me.PGMain.ToolbarVisible = False
        '
        'CMD_getRoomBorder
        '
        Me.CMD_getRoomBorder.FlatAppearance.BorderSize = 0
        Me.CMD_getRoomBorder.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_getRoomBorder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_getRoomBorder.Image = CType(resources.GetObject("CMD_getRoomBorder.Image"), System.Drawing.Image)
        Me.CMD_getRoomBorder.Location = New System.Drawing.Point(-2, 16)
        Me.CMD_getRoomBorder.Name = "CMD_getRoomBorder"
        Me.CMD_getRoomBorder.Size = New System.Drawing.Size(34, 34)
        Me.CMD_getRoomBorder.TabIndex = 0
        Me.TTMain.SetToolTip(Me.CMD_getRoomBorder, "Import RoomBorders")
        Me.CMD_getRoomBorder.UseVisualStyleBackColor = True
        '
        'CMD_CreateNewDetector
        '
        Me.CMD_CreateNewDetector.FlatAppearance.BorderSize = 0
        Me.CMD_CreateNewDetector.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_CreateNewDetector.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_CreateNewDetector.Image = CType(resources.GetObject("CMD_CreateNewDetector.Image"), System.Drawing.Image)
        Me.CMD_CreateNewDetector.Location = New System.Drawing.Point(-2, 16)
        Me.CMD_CreateNewDetector.Name = "CMD_CreateNewDetector"
        Me.CMD_CreateNewDetector.Size = New System.Drawing.Size(34, 34)
        Me.CMD_CreateNewDetector.TabIndex = 1
        Me.TTMain.SetToolTip(Me.CMD_CreateNewDetector, "Create new detector")
        Me.CMD_CreateNewDetector.UseVisualStyleBackColor = True
        '
        'CMD_MoveExistingDetector
        '
        Me.CMD_MoveExistingDetector.FlatAppearance.BorderSize = 0
        Me.CMD_MoveExistingDetector.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_MoveExistingDetector.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_MoveExistingDetector.Image = CType(resources.GetObject("CMD_MoveExistingDetector.Image"), System.Drawing.Image)
        Me.CMD_MoveExistingDetector.Location = New System.Drawing.Point(34, 16)
        Me.CMD_MoveExistingDetector.Name = "CMD_MoveExistingDetector"
        Me.CMD_MoveExistingDetector.Size = New System.Drawing.Size(34, 34)
        Me.CMD_MoveExistingDetector.TabIndex = 2
        Me.TTMain.SetToolTip(Me.CMD_MoveExistingDetector, "Move detector")
        Me.CMD_MoveExistingDetector.UseVisualStyleBackColor = True
        '
        'CMD_EraseExistingDetector
        '
        Me.CMD_EraseExistingDetector.FlatAppearance.BorderSize = 0
        Me.CMD_EraseExistingDetector.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_EraseExistingDetector.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_EraseExistingDetector.Image = CType(resources.GetObject("CMD_EraseExistingDetector.Image"), System.Drawing.Image)
        Me.CMD_EraseExistingDetector.Location = New System.Drawing.Point(70, 16)
        Me.CMD_EraseExistingDetector.Name = "CMD_EraseExistingDetector"
        Me.CMD_EraseExistingDetector.Size = New System.Drawing.Size(34, 34)
        Me.CMD_EraseExistingDetector.TabIndex = 3
        Me.TTMain.SetToolTip(Me.CMD_EraseExistingDetector, "Erase existing detector")
        Me.CMD_EraseExistingDetector.UseVisualStyleBackColor = True
        '
        'CMD_delRoomBorderWorkLayer
        '
        Me.CMD_delRoomBorderWorkLayer.FlatAppearance.BorderSize = 0
        Me.CMD_delRoomBorderWorkLayer.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_delRoomBorderWorkLayer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_delRoomBorderWorkLayer.Image = CType(resources.GetObject("CMD_delRoomBorderWorkLayer.Image"), System.Drawing.Image)
        Me.CMD_delRoomBorderWorkLayer.Location = New System.Drawing.Point(34, 16)
        Me.CMD_delRoomBorderWorkLayer.Name = "CMD_delRoomBorderWorkLayer"
        Me.CMD_delRoomBorderWorkLayer.Size = New System.Drawing.Size(34, 34)
        Me.CMD_delRoomBorderWorkLayer.TabIndex = 5
        Me.TTMain.SetToolTip(Me.CMD_delRoomBorderWorkLayer, "Import RoomBorders")
        Me.CMD_delRoomBorderWorkLayer.UseVisualStyleBackColor = True
        '
        'COMB_ConfigFiles
        '
        Me.COMB_ConfigFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.COMB_ConfigFiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_ConfigFiles.FormattingEnabled = True
        Me.COMB_ConfigFiles.IntegralHeight = False
        Me.COMB_ConfigFiles.Location = New System.Drawing.Point(-1, -1)
        Me.COMB_ConfigFiles.Name = "COMB_ConfigFiles"
        Me.COMB_ConfigFiles.Size = New System.Drawing.Size(404, 21)
        Me.COMB_ConfigFiles.TabIndex = 6
        Me.TTMain.SetToolTip(Me.COMB_ConfigFiles, "Konfig-Datei wählen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Die Liste der verfügbaren Dateie" &
        "n wird aus folgendem Ordner ausgelesen:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "TORTERIOAcadAppsBaseNET\TORTERIO_BrspTool" &
        "sMelder\MldConfig" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "E" &
        "s werden nur XLSX-Dateien berücksichtigt.")
        '
        'CMD_ConfigFiles_ListRefresh
        '
        Me.CMD_ConfigFiles_ListRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ConfigFiles_ListRefresh.FlatAppearance.BorderSize = 0
        Me.CMD_ConfigFiles_ListRefresh.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_ConfigFiles_ListRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigFiles_ListRefresh.Image = CType(resources.GetObject("CMD_ConfigFiles_ListRefresh.Image"), System.Drawing.Image)
        Me.CMD_ConfigFiles_ListRefresh.Location = New System.Drawing.Point(406, 17)
        Me.CMD_ConfigFiles_ListRefresh.Name = "CMD_ConfigFiles_ListRefresh"
        Me.CMD_ConfigFiles_ListRefresh.Size = New System.Drawing.Size(21, 24)
        Me.CMD_ConfigFiles_ListRefresh.TabIndex = 7
        Me.TTMain.SetToolTip(Me.CMD_ConfigFiles_ListRefresh, "Aktualisieren der Liste der Konfig-Dateien")
        Me.CMD_ConfigFiles_ListRefresh.UseVisualStyleBackColor = True
        '
        'TXT_DetectorElev
        '
        Me.TXT_DetectorElev.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DetectorElev.Location = New System.Drawing.Point(194, 42)
        Me.TXT_DetectorElev.Name = "TXT_DetectorElev"
        Me.TXT_DetectorElev.Size = New System.Drawing.Size(35, 20)
        Me.TXT_DetectorElev.TabIndex = 8
        Me.TXT_DetectorElev.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TTMain.SetToolTip(Me.TXT_DetectorElev, resources.GetString("TXT_DetectorElev.ToolTip"))
        '
        'COMB_DetectorTypes
        '
        Me.COMB_DetectorTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.COMB_DetectorTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_DetectorTypes.FormattingEnabled = True
        Me.COMB_DetectorTypes.IntegralHeight = False
        Me.COMB_DetectorTypes.Location = New System.Drawing.Point(-1, -1)
        Me.COMB_DetectorTypes.Name = "COMB_DetectorTypes"
        Me.COMB_DetectorTypes.Size = New System.Drawing.Size(281, 21)
        Me.COMB_DetectorTypes.TabIndex = 2
        Me.TTMain.SetToolTip(Me.COMB_DetectorTypes, "Liste der Melder/Melderblöcke lt. Konfig-Datei." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Mit dieser" &
        " Auswähl wird der Melderblock gewählt und gleichzeitig auch" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "die Berechnung des Deckungsradiu" &
        "s in Abhängigkeit der Montagehöhe.")
        '
        'TXT_BorderLayerSource
        '
        Me.TXT_BorderLayerSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_BorderLayerSource.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_BorderLayerSource.Location = New System.Drawing.Point(147, 20)
        Me.TXT_BorderLayerSource.Name = "TXT_BorderLayerSource"
        Me.TXT_BorderLayerSource.Size = New System.Drawing.Size(280, 20)
        Me.TXT_BorderLayerSource.TabIndex = 10
        Me.TTMain.SetToolTip(Me.TXT_BorderLayerSource, "Layernamen der bestehenden Raum-/Wandgrenzen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Wildc" &
        "har zulässig (Stern und Fragezeichen)," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Mehrfachangaben sind durch Strichpunkt" &
        " zu trennen.")
        '
        'TXT_BorderLayer_Work
        '
        Me.TXT_BorderLayer_Work.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_BorderLayer_Work.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_BorderLayer_Work.Location = New System.Drawing.Point(147, 44)
        Me.TXT_BorderLayer_Work.Name = "TXT_BorderLayer_Work"
        Me.TXT_BorderLayer_Work.Size = New System.Drawing.Size(280, 20)
        Me.TXT_BorderLayer_Work.TabIndex = 12
        Me.TTMain.SetToolTip(Me.TXT_BorderLayer_Work, "Layername to be used for the wall-/room-borders in the current drawing.")
        '
        'TXT_DetectorDataResult_Radius
        '
        Me.TXT_DetectorDataResult_Radius.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DetectorDataResult_Radius.Enabled = False
        Me.TXT_DetectorDataResult_Radius.Location = New System.Drawing.Point(231, 42)
        Me.TXT_DetectorDataResult_Radius.Name = "TXT_DetectorDataResult_Radius"
        Me.TXT_DetectorDataResult_Radius.Size = New System.Drawing.Size(35, 20)
        Me.TXT_DetectorDataResult_Radius.TabIndex = 9
        Me.TXT_DetectorDataResult_Radius.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TTMain.SetToolTip(Me.TXT_DetectorDataResult_Radius, "Hier wird angezeit, welche Daten aus der Konfig-Datei für" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "diesen" &
        " Meldertyp und diese Montagehöhe ermittelt werden konnte." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "I" &
        "n diesem Feld wird der Radius angezeigt.")
        '
        'CMD_drawDetectorHatches
        '
        Me.CMD_drawDetectorHatches.FlatAppearance.BorderSize = 0
        Me.CMD_drawDetectorHatches.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_drawDetectorHatches.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_drawDetectorHatches.Image = CType(resources.GetObject("CMD_drawDetectorHatches.Image"), System.Drawing.Image)
        Me.CMD_drawDetectorHatches.Location = New System.Drawing.Point(-2, 16)
        Me.CMD_drawDetectorHatches.Name = "CMD_drawDetectorHatches"
        Me.CMD_drawDetectorHatches.Size = New System.Drawing.Size(34, 34)
        Me.CMD_drawDetectorHatches.TabIndex = 7
        Me.TTMain.SetToolTip(Me.CMD_drawDetectorHatches, "Neu-Erstellen der Deckungsschraffuren")
        Me.CMD_drawDetectorHatches.UseVisualStyleBackColor = True
        '
        'CMD_delDetectorHatches
        '
        Me.CMD_delDetectorHatches.FlatAppearance.BorderSize = 0
        Me.CMD_delDetectorHatches.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_delDetectorHatches.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_delDetectorHatches.Image = CType(resources.GetObject("CMD_delDetectorHatches.Image"), System.Drawing.Image)
        Me.CMD_delDetectorHatches.Location = New System.Drawing.Point(34, 16)
        Me.CMD_delDetectorHatches.Name = "CMD_delDetectorHatches"
        Me.CMD_delDetectorHatches.Size = New System.Drawing.Size(34, 34)
        Me.CMD_delDetectorHatches.TabIndex = 8
        Me.TTMain.SetToolTip(Me.CMD_delDetectorHatches, "Löschen der Deckungsschraffuren.")
        Me.CMD_delDetectorHatches.UseVisualStyleBackColor = True
        '
        'TXT_CoverageHatchLayer_STD
        '
        Me.TXT_CoverageHatchLayer_STD.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_CoverageHatchLayer_STD.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_CoverageHatchLayer_STD.Location = New System.Drawing.Point(147, 20)
        Me.TXT_CoverageHatchLayer_STD.Name = "TXT_CoverageHatchLayer_STD"
        Me.TXT_CoverageHatchLayer_STD.Size = New System.Drawing.Size(259, 20)
        Me.TXT_CoverageHatchLayer_STD.TabIndex = 12
        Me.TTMain.SetToolTip(Me.TXT_CoverageHatchLayer_STD, "Layername für Schraffur Standard-Melder")
        '
        'TXT_CoverageHatchLayer_ZWD
        '
        Me.TXT_CoverageHatchLayer_ZWD.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_CoverageHatchLayer_ZWD.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_CoverageHatchLayer_ZWD.Location = New System.Drawing.Point(147, 44)
        Me.TXT_CoverageHatchLayer_ZWD.Name = "TXT_CoverageHatchLayer_ZWD"
        Me.TXT_CoverageHatchLayer_ZWD.Size = New System.Drawing.Size(259, 20)
        Me.TXT_CoverageHatchLayer_ZWD.TabIndex = 14
        Me.TTMain.SetToolTip(Me.TXT_CoverageHatchLayer_ZWD, "Layername für Schraffur Standard-Melder")
        '
        'TXT_CoverageHatchLayer_ZWB
        '
        Me.TXT_CoverageHatchLayer_ZWB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_CoverageHatchLayer_ZWB.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_CoverageHatchLayer_ZWB.Location = New System.Drawing.Point(147, 68)
        Me.TXT_CoverageHatchLayer_ZWB.Name = "TXT_CoverageHatchLayer_ZWB"
        Me.TXT_CoverageHatchLayer_ZWB.Size = New System.Drawing.Size(259, 20)
        Me.TXT_CoverageHatchLayer_ZWB.TabIndex = 16
        Me.TTMain.SetToolTip(Me.TXT_CoverageHatchLayer_ZWB, "Layername für Schraffur Standard-Melder")
        '
        'TXT_BorderLayer_WorkIgnore
        '
        Me.TXT_BorderLayer_WorkIgnore.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_BorderLayer_WorkIgnore.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_BorderLayer_WorkIgnore.Location = New System.Drawing.Point(147, 68)
        Me.TXT_BorderLayer_WorkIgnore.Name = "TXT_BorderLayer_WorkIgnore"
        Me.TXT_BorderLayer_WorkIgnore.Size = New System.Drawing.Size(280, 20)
        Me.TXT_BorderLayer_WorkIgnore.TabIndex = 14
        Me.TTMain.SetToolTip(Me.TXT_BorderLayer_WorkIgnore, "Layername to be used for the wall-/room-borders in the current drawing.")
        '
        'TXT_DetectorDataResult_Monttype
        '
        Me.TXT_DetectorDataResult_Monttype.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DetectorDataResult_Monttype.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DetectorDataResult_Monttype.Enabled = False
        Me.TXT_DetectorDataResult_Monttype.Location = New System.Drawing.Point(268, 42)
        Me.TXT_DetectorDataResult_Monttype.Name = "TXT_DetectorDataResult_Monttype"
        Me.TXT_DetectorDataResult_Monttype.Size = New System.Drawing.Size(159, 20)
        Me.TXT_DetectorDataResult_Monttype.TabIndex = 10
        Me.TTMain.SetToolTip(Me.TXT_DetectorDataResult_Monttype, "Hier wird angezeit, welche Daten aus der Konfig-Datei für" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "diesen" &
        " Meldertyp und diese Montagehöhe ermittelt werden konnte." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "I" &
        "n diesem Feld wird der Meldertyp angezeigt.")
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.CMD_OffsetsErase)
        Me.Panel1.Controls.Add(Me.TXT_BorderLayer_WorkIgnore)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.TXT_BorderLayer_Work)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.TXT_BorderLayerSource)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.L_HMapMain_DrawEdit)
        Me.Panel1.Controls.Add(Me.CMD_delRoomBorderWorkLayer)
        Me.Panel1.Controls.Add(Me.CMD_getRoomBorder)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 50)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(430, 94)
        Me.Panel1.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(82, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Ignorieren:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(82, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 16)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Ziel-Layer:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(82, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 16)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Quell-Layer:"
        '
        'L_HMapMain_DrawEdit
        '
        Me.L_HMapMain_DrawEdit.BackColor = System.Drawing.SystemColors.ControlDark
        Me.L_HMapMain_DrawEdit.Dock = System.Windows.Forms.DockStyle.Top
        Me.L_HMapMain_DrawEdit.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_HMapMain_DrawEdit.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.L_HMapMain_DrawEdit.Location = New System.Drawing.Point(0, 0)
        Me.L_HMapMain_DrawEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.L_HMapMain_DrawEdit.Name = "L_HMapMain_DrawEdit"
        Me.L_HMapMain_DrawEdit.Size = New System.Drawing.Size(428, 18)
        Me.L_HMapMain_DrawEdit.TabIndex = 4
        Me.L_HMapMain_DrawEdit.Text = "Wand/Raum/Grenzen"
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 144)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(430, 4)
        Me.Panel2.TabIndex = 3
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.TXT_DetectorDataResult_Monttype)
        Me.Panel3.Controls.Add(Me.TXT_DetectorDataResult_Radius)
        Me.Panel3.Controls.Add(Me.TXT_DetectorElev)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.Panel7)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Controls.Add(Me.CMD_EraseExistingDetector)
        Me.Panel3.Controls.Add(Me.CMD_CreateNewDetector)
        Me.Panel3.Controls.Add(Me.CMD_MoveExistingDetector)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 148)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(430, 68)
        Me.Panel3.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(144, 46)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(69, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Höhe:"
        '
        'Panel7
        '
        Me.Panel7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel7.Controls.Add(Me.COMB_DetectorTypes)
        Me.Panel7.Location = New System.Drawing.Point(147, 20)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(280, 21)
        Me.Panel7.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(428, 18)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Melder"
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel4.Controls.Add(Me.Panel6)
        Me.Panel4.Controls.Add(Me.Label3)
        Me.Panel4.Controls.Add(Me.CMD_ConfigFiles_ListRefresh)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(430, 46)
        Me.Panel4.TabIndex = 5
        '
        'Panel6
        '
        Me.Panel6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel6.Controls.Add(Me.COMB_ConfigFiles)
        Me.Panel6.Location = New System.Drawing.Point(2, 20)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(403, 21)
        Me.Panel6.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(428, 18)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Einstellungen/Konfig"
        '
        'Panel5
        '
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 46)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(430, 4)
        Me.Panel5.TabIndex = 6
        '
        'Panel8
        '
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel8.Location = New System.Drawing.Point(0, 216)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(430, 4)
        Me.Panel8.TabIndex = 7
        '
        'Panel9
        '
        Me.Panel9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel9.Controls.Add(Me.CHK_CoverageHatchLayerFreeze_ZWB)
        Me.Panel9.Controls.Add(Me.CHK_CoverageHatchLayerFreeze_ZWD)
        Me.Panel9.Controls.Add(Me.CHK_CoverageHatchLayerFreeze_STD)
        Me.Panel9.Controls.Add(Me.TXT_CoverageHatchLayer_ZWB)
        Me.Panel9.Controls.Add(Me.Label10)
        Me.Panel9.Controls.Add(Me.TXT_CoverageHatchLayer_ZWD)
        Me.Panel9.Controls.Add(Me.Label9)
        Me.Panel9.Controls.Add(Me.TXT_CoverageHatchLayer_STD)
        Me.Panel9.Controls.Add(Me.Label8)
        Me.Panel9.Controls.Add(Me.Label7)
        Me.Panel9.Controls.Add(Me.CMD_drawDetectorHatches)
        Me.Panel9.Controls.Add(Me.CMD_delDetectorHatches)
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel9.Location = New System.Drawing.Point(0, 220)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(430, 94)
        Me.Panel9.TabIndex = 8
        '
        'CHK_CoverageHatchLayerFreeze_ZWB
        '
        Me.CHK_CoverageHatchLayerFreeze_ZWB.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_CoverageHatchLayerFreeze_ZWB.AutoSize = True
        Me.CHK_CoverageHatchLayerFreeze_ZWB.Location = New System.Drawing.Point(412, 72)
        Me.CHK_CoverageHatchLayerFreeze_ZWB.Name = "CHK_CoverageHatchLayerFreeze_ZWB"
        Me.CHK_CoverageHatchLayerFreeze_ZWB.Size = New System.Drawing.Size(15, 14)
        Me.CHK_CoverageHatchLayerFreeze_ZWB.TabIndex = 19
        Me.CHK_CoverageHatchLayerFreeze_ZWB.UseVisualStyleBackColor = True
        '
        'CHK_CoverageHatchLayerFreeze_ZWD
        '
        Me.CHK_CoverageHatchLayerFreeze_ZWD.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_CoverageHatchLayerFreeze_ZWD.AutoSize = True
        Me.CHK_CoverageHatchLayerFreeze_ZWD.Location = New System.Drawing.Point(412, 48)
        Me.CHK_CoverageHatchLayerFreeze_ZWD.Name = "CHK_CoverageHatchLayerFreeze_ZWD"
        Me.CHK_CoverageHatchLayerFreeze_ZWD.Size = New System.Drawing.Size(15, 14)
        Me.CHK_CoverageHatchLayerFreeze_ZWD.TabIndex = 18
        Me.CHK_CoverageHatchLayerFreeze_ZWD.UseVisualStyleBackColor = True
        '
        'CHK_CoverageHatchLayerFreeze_STD
        '
        Me.CHK_CoverageHatchLayerFreeze_STD.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_CoverageHatchLayerFreeze_STD.AutoSize = True
        Me.CHK_CoverageHatchLayerFreeze_STD.Location = New System.Drawing.Point(412, 24)
        Me.CHK_CoverageHatchLayerFreeze_STD.Name = "CHK_CoverageHatchLayerFreeze_STD"
        Me.CHK_CoverageHatchLayerFreeze_STD.Size = New System.Drawing.Size(15, 14)
        Me.CHK_CoverageHatchLayerFreeze_STD.TabIndex = 17
        Me.CHK_CoverageHatchLayerFreeze_STD.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(82, 72)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(100, 16)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "Zw.-Boden:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(82, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 16)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Zw.-Decke:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(82, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(100, 16)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Standard:"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label7.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label7.Location = New System.Drawing.Point(0, 0)
        Me.Label7.Margin = New System.Windows.Forms.Padding(0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(428, 18)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Deckung (Schraffur)"
        '
        'Panel10
        '
        Me.Panel10.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel10.Location = New System.Drawing.Point(0, 314)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(430, 4)
        Me.Panel10.TabIndex = 9
        '
        'CMD_OffsetsErase
        '
        Me.CMD_OffsetsErase.FlatAppearance.BorderSize = 0
        Me.CMD_OffsetsErase.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_OffsetsErase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OffsetsErase.Image = CType(resources.GetObject("CMD_OffsetsErase.Image"), System.Drawing.Image)
        Me.CMD_OffsetsErase.Location = New System.Drawing.Point(-2, 57)
        Me.CMD_OffsetsErase.Name = "CMD_OffsetsErase"
        Me.CMD_OffsetsErase.Size = New System.Drawing.Size(34, 34)
        Me.CMD_OffsetsErase.TabIndex = 15
        Me.TTMain.SetToolTip(Me.CMD_OffsetsErase, "Erase OffsetLines for Detector min-dist to wall")
        Me.CMD_OffsetsErase.UseVisualStyleBackColor = True
        '
        'UC_Main
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.PGMain)
        Me.Controls.Add(Me.Panel10)
        Me.Controls.Add(Me.Panel9)
        Me.Controls.Add(Me.Panel8)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel4)
        Me.Name = "UC_Main"
        Me.Size = New System.Drawing.Size(430, 605)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PGMain As PropertyGrid
    Friend WithEvents TTMain As ToolTip
    Friend WithEvents Panel1 As Panel
    Friend WithEvents CMD_getRoomBorder As Button
    Friend WithEvents CMD_CreateNewDetector As Button
    Friend WithEvents CMD_delRoomBorderWorkLayer As Button
    Friend WithEvents L_HMapMain_DrawEdit As Label
    Friend WithEvents CMD_MoveExistingDetector As Button
    Friend WithEvents CMD_EraseExistingDetector As Button
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents COMB_DetectorTypes As ComboBox
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents COMB_ConfigFiles As ComboBox
    Friend WithEvents CMD_ConfigFiles_ListRefresh As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents Panel5 As Panel
    Friend WithEvents TXT_DetectorElev As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Panel7 As Panel
    Friend WithEvents TXT_BorderLayer_Work As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents TXT_BorderLayerSource As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents TXT_DetectorDataResult_Radius As TextBox
    Friend WithEvents Panel8 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents TXT_CoverageHatchLayer_ZWB As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents TXT_CoverageHatchLayer_ZWD As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TXT_CoverageHatchLayer_STD As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents CMD_drawDetectorHatches As Button
    Friend WithEvents CMD_delDetectorHatches As Button
    Friend WithEvents TXT_BorderLayer_WorkIgnore As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TXT_DetectorDataResult_Monttype As TextBox
    Friend WithEvents Panel10 As Panel
    Friend WithEvents CHK_CoverageHatchLayerFreeze_ZWB As CheckBox
    Friend WithEvents CHK_CoverageHatchLayerFreeze_ZWD As CheckBox
    Friend WithEvents CHK_CoverageHatchLayerFreeze_STD As CheckBox
    Friend WithEvents CMD_OffsetsErase As Button
End Class
