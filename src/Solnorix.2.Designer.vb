Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents Column6 As DataGridViewTextBoxColumn
    Friend WithEvents Column7 As DataGridViewTextBoxColumn
    Friend WithEvents Column8 As DataGridViewTextBoxColumn
    Friend WithEvents Column9 As DataGridViewTextBoxColumn
    Friend WithEvents Column10 As DataGridViewTextBoxColumn
    Friend WithEvents Column11 As DataGridViewTextBoxColumn
    Friend WithEvents Column12 As DataGridViewTextBoxColumn
    Friend WithEvents Column13 As DataGridViewTextBoxColumn
    Friend WithEvents Column14 As DataGridViewTextBoxColumn
    Friend WithEvents tabX4 As Label
    Friend WithEvents tabX3 As Label
    Friend WithEvents tabX2 As Label
    Friend WithEvents tabX1 As Label
    Friend WithEvents tabX0 As Label
    Friend WithEvents DataGridView2 As DataGridView
    Friend WithEvents Column41 As DataGridViewTextBoxColumn
    Friend WithEvents Column42 As DataGridViewTextBoxColumn

    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents tabSeps As Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents myScrollDown As Label
    Friend WithEvents myScrollUp As Label
    Friend WithEvents gridEditBox As TextBox
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents LabelProgress As Label
    Friend WithEvents tabBack As Label
    Friend WithEvents LabelQAtape As Label
    Friend WithEvents DGVshadow As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents WebBrowserTarget As WebBrowser
    Friend WithEvents WebBrowserSource As WebBrowser
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tButton14 As Label
    Friend WithEvents tButton11 As Label
    Friend WithEvents tButton10 As Label
    Friend WithEvents tButton9 As Label
    Friend WithEvents tButton7 As Label
End Class
