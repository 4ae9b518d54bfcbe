Partial Class QAform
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QAform))
        Me.dgvGlo = New System.Windows.Forms.DataGridView()
        Me.ColumnQA1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnQA2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.dgvGlo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvGlo
        '
        Me.dgvGlo.AllowUserToAddRows = False
        Me.dgvGlo.AllowUserToDeleteRows = False
        Me.dgvGlo.AllowUserToResizeColumns = False
        Me.dgvGlo.AllowUserToResizeRows = False
        Me.dgvGlo.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvGlo.ColumnHeadersVisible = False
        Me.dgvGlo.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnQA1, Me.ColumnQA2})
        Me.dgvGlo.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvGlo.Location = New System.Drawing.Point(0, 0)
        Me.dgvGlo.Margin = New System.Windows.Forms.Padding(2)
        Me.dgvGlo.MultiSelect = False
        Me.dgvGlo.Name = "dgvGlo"
        Me.dgvGlo.RowHeadersVisible = False
        Me.dgvGlo.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvGlo.ShowCellErrors = False
        Me.dgvGlo.ShowCellToolTips = False
        Me.dgvGlo.ShowEditingIcon = False
        Me.dgvGlo.ShowRowErrors = False
        Me.dgvGlo.Size = New System.Drawing.Size(120, 78)
        Me.dgvGlo.TabIndex = 0
        '
        'ColumnQA1
        '
        Me.ColumnQA1.HeaderText = "ColumnQA1"
        Me.ColumnQA1.Name = "ColumnQA1"
        '
        'ColumnQA2
        '
        Me.ColumnQA2.HeaderText = "ColumnQA2"
        Me.ColumnQA2.Name = "ColumnQA2"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Image = Global.PlusTools.My.Resources.Resources.postIt
        Me.Label1.Location = New System.Drawing.Point(164, 51)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 27)
        Me.Label1.TabIndex = 1
        Me.Label1.Visible = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.LightYellow
        Me.Label2.Location = New System.Drawing.Point(150, 119)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Label2"
        Me.Label2.Visible = False
        '
        'QAform
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.ClientSize = New System.Drawing.Size(244, 173)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dgvGlo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "QAform"
        Me.Text = "QAform"
        CType(Me.dgvGlo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvGlo As DataGridView
    Friend WithEvents ColumnQA1 As DataGridViewTextBoxColumn
    Friend WithEvents ColumnQA2 As DataGridViewTextBoxColumn
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
End Class
