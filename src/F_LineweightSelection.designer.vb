<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.ComponentModel.DefaultProperty("ValueStr")> _
Partial Class F_LineweightSelection
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.PAN_Buttons = New System.Windows.Forms.Panel()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.DGV_ValueList = New System.Windows.Forms.DataGridView()
        Me.PAN_Buttons.SuspendLayout()
        CType(Me.DGV_ValueList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PAN_Buttons
        '
        Me.PAN_Buttons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PAN_Buttons.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_Buttons.Controls.Add(Me.CMD_Cancel)
        Me.PAN_Buttons.Controls.Add(Me.CMD_OK)
        Me.PAN_Buttons.Location = New System.Drawing.Point(2, 184)
        Me.PAN_Buttons.Name = "PAN_Buttons"
        Me.PAN_Buttons.Size = New System.Drawing.Size(198, 25)
        Me.PAN_Buttons.TabIndex = 3
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        Me.CMD_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightBlue
        Me.CMD_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Cancel.Location = New System.Drawing.Point(1, 1)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(82, 21)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Cancel"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.Enabled = False
        Me.CMD_OK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(84, 1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(111, 21)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'DGV_ValueList
        '
        Me.DGV_ValueList.AllowUserToAddRows = False
        Me.DGV_ValueList.AllowUserToDeleteRows = False
        Me.DGV_ValueList.AllowUserToResizeRows = False
        Me.DGV_ValueList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_ValueList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_ValueList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DGV_ValueList.Location = New System.Drawing.Point(2, 2)
        Me.DGV_ValueList.MultiSelect = False
        Me.DGV_ValueList.Name = "DGV_ValueList"
        Me.DGV_ValueList.RowHeadersVisible = False
        Me.DGV_ValueList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGV_ValueList.Size = New System.Drawing.Size(198, 184)
        Me.DGV_ValueList.TabIndex = 2
        '
        'F_LineweightSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(202, 211)
        Me.Controls.Add(Me.PAN_Buttons)
        Me.Controls.Add(Me.DGV_ValueList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "F_LineweightSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Lineweight Selection"
        Me.PAN_Buttons.ResumeLayout(False)
        CType(Me.DGV_ValueList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_Buttons As System.Windows.Forms.Panel
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents DGV_ValueList As System.Windows.Forms.DataGridView
End Class
