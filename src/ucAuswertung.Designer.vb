<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAuswertung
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
        Me.cmdStartQuery = New System.Windows.Forms.Button()
        Me.cmbQuery = New System.Windows.Forms.ComboBox()
        Me.dg_Erg = New System.Windows.Forms.DataGridView()
        CType(Me.dg_Erg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdStartQuery
        '
        Me.cmdStartQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStartQuery.Location = New System.Drawing.Point(505, 3)
        Me.cmdStartQuery.Name = "cmdStartQuery"
        Me.cmdStartQuery.Size = New System.Drawing.Size(75, 23)
        Me.cmdStartQuery.TabIndex = 0
        Me.cmdStartQuery.Text = "Start"
        Me.cmdStartQuery.UseVisualStyleBackColor = True
        '
        'cmbQuery
        '
        Me.cmbQuery.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbQuery.DisplayMember = "Bezeichnung"
        Me.cmbQuery.FormattingEnabled = True
        Me.cmbQuery.Location = New System.Drawing.Point(3, 3)
        Me.cmbQuery.Name = "cmbQuery"
        Me.cmbQuery.Size = New System.Drawing.Size(496, 21)
        Me.cmbQuery.TabIndex = 1
        '
        'dg_Erg
        '
        Me.dg_Erg.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dg_Erg.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg_Erg.Location = New System.Drawing.Point(4, 31)
        Me.dg_Erg.Name = "dg_Erg"
        Me.dg_Erg.Size = New System.Drawing.Size(576, 711)
        Me.dg_Erg.TabIndex = 2
        '
        'ucAuswertung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dg_Erg)
        Me.Controls.Add(Me.cmbQuery)
        Me.Controls.Add(Me.cmdStartQuery)
        Me.Name = "ucAuswertung"
        Me.Size = New System.Drawing.Size(583, 745)
        CType(Me.dg_Erg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdStartQuery As System.Windows.Forms.Button
    Friend WithEvents cmbQuery As System.Windows.Forms.ComboBox
    Friend WithEvents dg_Erg As DataGridView
End Class
