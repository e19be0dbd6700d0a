<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_QueryAndReplace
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_QueryAndReplace))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TREE_GeomReplacements = New System.Windows.Forms.TreeView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CMD_removeGeomItem = New System.Windows.Forms.Button()
        Me.CMD_NewReplacementItem = New System.Windows.Forms.Button()
        Me.CMD_addGeomItem = New System.Windows.Forms.Button()
        Me.CMD_ConfigFileSave = New System.Windows.Forms.Button()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.COMB_ConfigFiles = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CMD_ConfigFiles_ListRefresh = New System.Windows.Forms.Button()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PG_SourceObjectFilter = New System.Windows.Forms.PropertyGrid()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.PG_DestObjectProperties = New System.Windows.Forms.PropertyGrid()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.Panel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.TREE_GeomReplacements)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.CMD_removeGeomItem)
        Me.Panel1.Controls.Add(Me.CMD_NewReplacementItem)
        Me.Panel1.Controls.Add(Me.CMD_addGeomItem)
        Me.Panel1.Controls.Add(Me.CMD_ConfigFileSave)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 50)
        Me.Panel1.MinimumSize = New System.Drawing.Size(2, 150)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(370, 150)
        Me.Panel1.TabIndex = 0
        '
        'TREE_GeomReplacements
        '
        Me.TREE_GeomReplacements.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TREE_GeomReplacements.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TREE_GeomReplacements.HideSelection = False
        Me.TREE_GeomReplacements.Location = New System.Drawing.Point(1, 19)
        Me.TREE_GeomReplacements.Name = "TREE_GeomReplacements"
        Me.TREE_GeomReplacements.Size = New System.Drawing.Size(334, 128)
        Me.TREE_GeomReplacements.TabIndex = 8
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
        Me.Label3.Size = New System.Drawing.Size(368, 18)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Abfragen/Ersetzungen"
        '
        'CMD_removeGeomItem
        '
        Me.CMD_removeGeomItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_removeGeomItem.FlatAppearance.BorderSize = 0
        Me.CMD_removeGeomItem.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_removeGeomItem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_removeGeomItem.Image = CType(resources.GetObject("CMD_removeGeomItem.Image"), System.Drawing.Image)
        Me.CMD_removeGeomItem.Location = New System.Drawing.Point(334, 81)
        Me.CMD_removeGeomItem.Name = "CMD_removeGeomItem"
        Me.CMD_removeGeomItem.Size = New System.Drawing.Size(34, 34)
        Me.CMD_removeGeomItem.TabIndex = 10
        Me.CMD_removeGeomItem.UseVisualStyleBackColor = True
        '
        'CMD_NewReplacementItem
        '
        Me.CMD_NewReplacementItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_NewReplacementItem.FlatAppearance.BorderSize = 0
        Me.CMD_NewReplacementItem.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_NewReplacementItem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_NewReplacementItem.Image = CType(resources.GetObject("CMD_NewReplacementItem.Image"), System.Drawing.Image)
        Me.CMD_NewReplacementItem.Location = New System.Drawing.Point(334, 15)
        Me.CMD_NewReplacementItem.Name = "CMD_NewReplacementItem"
        Me.CMD_NewReplacementItem.Size = New System.Drawing.Size(34, 34)
        Me.CMD_NewReplacementItem.TabIndex = 9
        Me.CMD_NewReplacementItem.UseVisualStyleBackColor = True
        '
        'CMD_addGeomItem
        '
        Me.CMD_addGeomItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_addGeomItem.FlatAppearance.BorderSize = 0
        Me.CMD_addGeomItem.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_addGeomItem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_addGeomItem.Image = CType(resources.GetObject("CMD_addGeomItem.Image"), System.Drawing.Image)
        Me.CMD_addGeomItem.Location = New System.Drawing.Point(334, 48)
        Me.CMD_addGeomItem.Name = "CMD_addGeomItem"
        Me.CMD_addGeomItem.Size = New System.Drawing.Size(34, 34)
        Me.CMD_addGeomItem.TabIndex = 7
        Me.CMD_addGeomItem.UseVisualStyleBackColor = True
        '
        'CMD_ConfigFileSave
        '
        Me.CMD_ConfigFileSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ConfigFileSave.FlatAppearance.BorderSize = 0
        Me.CMD_ConfigFileSave.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_ConfigFileSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigFileSave.Image = CType(resources.GetObject("CMD_ConfigFileSave.Image"), System.Drawing.Image)
        Me.CMD_ConfigFileSave.Location = New System.Drawing.Point(334, 113)
        Me.CMD_ConfigFileSave.Name = "CMD_ConfigFileSave"
        Me.CMD_ConfigFileSave.Size = New System.Drawing.Size(34, 34)
        Me.CMD_ConfigFileSave.TabIndex = 11
        Me.CMD_ConfigFileSave.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel4.Controls.Add(Me.Panel6)
        Me.Panel4.Controls.Add(Me.Label1)
        Me.Panel4.Controls.Add(Me.CMD_ConfigFiles_ListRefresh)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(370, 46)
        Me.Panel4.TabIndex = 6
        '
        'Panel6
        '
        Me.Panel6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel6.Controls.Add(Me.COMB_ConfigFiles)
        Me.Panel6.Location = New System.Drawing.Point(2, 20)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(343, 21)
        Me.Panel6.TabIndex = 8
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
        Me.COMB_ConfigFiles.Size = New System.Drawing.Size(344, 21)
        Me.COMB_ConfigFiles.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(368, 18)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Einstellungen/Konfig"
        '
        'CMD_ConfigFiles_ListRefresh
        '
        Me.CMD_ConfigFiles_ListRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ConfigFiles_ListRefresh.FlatAppearance.BorderSize = 0
        Me.CMD_ConfigFiles_ListRefresh.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CMD_ConfigFiles_ListRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigFiles_ListRefresh.Image = CType(resources.GetObject("CMD_ConfigFiles_ListRefresh.Image"), System.Drawing.Image)
        Me.CMD_ConfigFiles_ListRefresh.Location = New System.Drawing.Point(346, 17)
        Me.CMD_ConfigFiles_ListRefresh.Name = "CMD_ConfigFiles_ListRefresh"
        Me.CMD_ConfigFiles_ListRefresh.Size = New System.Drawing.Size(21, 24)
        Me.CMD_ConfigFiles_ListRefresh.TabIndex = 7
        Me.CMD_ConfigFiles_ListRefresh.UseVisualStyleBackColor = True
        '
        'Panel5
        '
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel5.Location = New System.Drawing.Point(0, 46)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(370, 4)
        Me.Panel5.TabIndex = 7
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.PG_SourceObjectFilter)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 204)
        Me.Panel3.MinimumSize = New System.Drawing.Size(2, 120)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(370, 240)
        Me.Panel3.TabIndex = 9
        '
        'PG_SourceObjectFilter
        '
        Me.PG_SourceObjectFilter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_SourceObjectFilter.HelpVisible = False
        Me.PG_SourceObjectFilter.LineColor = System.Drawing.SystemColors.ControlDark
        Me.PG_SourceObjectFilter.Location = New System.Drawing.Point(0, 18)
        Me.PG_SourceObjectFilter.Name = "PG_SourceObjectFilter"
        Me.PG_SourceObjectFilter.PropertySort = System.Windows.Forms.PropertySort.NoSort
        Me.PG_SourceObjectFilter.Size = New System.Drawing.Size(368, 220)
        Me.PG_SourceObjectFilter.TabIndex = 8
        Me.PG_SourceObjectFilter.ToolbarVisible = False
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
        Me.Label2.Size = New System.Drawing.Size(368, 18)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Objekterkennung"
        '
        'Panel8
        '
        Me.Panel8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel8.Controls.Add(Me.PG_DestObjectProperties)
        Me.Panel8.Controls.Add(Me.Label4)
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel8.Location = New System.Drawing.Point(0, 448)
        Me.Panel8.MinimumSize = New System.Drawing.Size(2, 120)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(370, 120)
        Me.Panel8.TabIndex = 11
        '
        'PG_DestObjectProperties
        '
        Me.PG_DestObjectProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_DestObjectProperties.HelpVisible = False
        Me.PG_DestObjectProperties.LineColor = System.Drawing.SystemColors.ControlDark
        Me.PG_DestObjectProperties.Location = New System.Drawing.Point(0, 18)
        Me.PG_DestObjectProperties.Name = "PG_DestObjectProperties"
        Me.PG_DestObjectProperties.PropertySort = System.Windows.Forms.PropertySort.NoSort
        Me.PG_DestObjectProperties.Size = New System.Drawing.Size(368, 100)
        Me.PG_DestObjectProperties.TabIndex = 9
        Me.PG_DestObjectProperties.ToolbarVisible = False
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label4.Location = New System.Drawing.Point(0, 0)
        Me.Label4.Margin = New System.Windows.Forms.Padding(0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(368, 18)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Objektersetzung"
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 200)
        Me.Splitter1.MinExtra = 40
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(370, 4)
        Me.Splitter1.TabIndex = 12
        Me.Splitter1.TabStop = False
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter2.Location = New System.Drawing.Point(0, 444)
        Me.Splitter2.MinExtra = 40
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(370, 4)
        Me.Splitter2.TabIndex = 13
        Me.Splitter2.TabStop = False
        '
        'UC_QueryAndReplace
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel8)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel4)
        Me.Name = "UC_QueryAndReplace"
        Me.Size = New System.Drawing.Size(370, 567)
        Me.Panel1.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel8.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CMD_addGeomItem As System.Windows.Forms.Button
    Friend WithEvents CMD_removeGeomItem As Button
    Friend WithEvents CMD_NewReplacementItem As Button
    Friend WithEvents TREE_GeomReplacements As TreeView
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents COMB_ConfigFiles As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents CMD_ConfigFiles_ListRefresh As Button
    Friend WithEvents Panel5 As Panel
    Friend WithEvents CMD_ConfigFileSave As Button
    Friend WithEvents Panel3 As Panel
    Friend WithEvents PG_SourceObjectFilter As PropertyGrid
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel8 As Panel
    Friend WithEvents PG_DestObjectProperties As PropertyGrid
    Friend WithEvents Splitter1 As Splitter
    Friend WithEvents Splitter2 As Splitter
    Friend WithEvents Label4 As Label
End Class
