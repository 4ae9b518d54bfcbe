Partial Class gloCompanion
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WebBrowserGlo = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserGlo
        '
        Me.WebBrowserGlo.AllowNavigation = False
        Me.WebBrowserGlo.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserGlo.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowserGlo.Margin = New System.Windows.Forms.Padding(2)
        Me.WebBrowserGlo.MinimumSize = New System.Drawing.Size(10, 10)
        Me.WebBrowserGlo.Name = "WebBrowserGlo"
        Me.WebBrowserGlo.Size = New System.Drawing.Size(150, 208)
        Me.WebBrowserGlo.TabIndex = 194
        '
        'gloCompanion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(198, 234)
        Me.ControlBox = False
        Me.Controls.Add(Me.WebBrowserGlo)
        Me.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "gloCompanion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Terminology"
        Me.ResumeLayout(False)

    End Sub

End Class
