Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents iconMin As System.Windows.Forms.Label
    Friend WithEvents iconMax As System.Windows.Forms.Label
    Friend WithEvents iconClose As System.Windows.Forms.Label
    Friend WithEvents iconBrowse As System.Windows.Forms.Label
    Friend WithEvents gridLabelTestSize As System.Windows.Forms.Label
    Friend WithEvents iconHamburger As System.Windows.Forms.Label
    Friend WithEvents searchReplaceIcon As System.Windows.Forms.Label
    Friend WithEvents myScrollCursor As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents iconFileProperties As System.Windows.Forms.Label
    Friend WithEvents addressBox As System.Windows.Forms.TextBox
    Friend WithEvents searchBox As System.Windows.Forms.TextBox
    Friend WithEvents tabLabel0 As System.Windows.Forms.Label
    Friend WithEvents tabLabel1 As System.Windows.Forms.Label
    Friend WithEvents tabLabel2 As System.Windows.Forms.Label
    Friend WithEvents tabLabel3 As System.Windows.Forms.Label
    Friend WithEvents tabLabel4 As System.Windows.Forms.Label
    Friend WithEvents findNextIcon As System.Windows.Forms.Label
    Friend WithEvents findPrevIcon As System.Windows.Forms.Label
    Friend WithEvents findCaseIcon As System.Windows.Forms.Label
    Friend WithEvents findWholeIcon As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.Label
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.Label
    Friend WithEvents ResultsGrid As System.Windows.Forms.DataGridView
End Class
