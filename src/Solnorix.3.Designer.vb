Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents tButton8 As Label
    Friend WithEvents tButton6 As Label
    Friend WithEvents tButton13 As Label
    Friend WithEvents tButton12 As Label
    Friend WithEvents tButton5 As Label
    Friend WithEvents tButton4 As Label
    Friend WithEvents tButton3 As Label
    Friend WithEvents tButton2 As Label
    Friend WithEvents tButton1 As Label
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents Column21 As DataGridViewTextBoxColumn
    Friend WithEvents Column22 As DataGridViewTextBoxColumn
    Friend WithEvents Column23 As DataGridViewTextBoxColumn
    Friend WithEvents Column15 As DataGridViewTextBoxColumn
    Friend WithEvents Column16 As DataGridViewTextBoxColumn
    Friend WithEvents Column17 As DataGridViewTextBoxColumn
    Friend WithEvents Column18 As DataGridViewTextBoxColumn
    Friend WithEvents Column19 As DataGridViewTextBoxColumn
    Friend WithEvents Column20 As DataGridViewTextBoxColumn
    Friend WithEvents Column24 As DataGridViewTextBoxColumn
    Friend WithEvents Column25 As DataGridViewTextBoxColumn
    Friend WithEvents Column26 As DataGridViewTextBoxColumn
    Friend WithEvents Column27 As DataGridViewTextBoxColumn
    Friend WithEvents Column28 As DataGridViewTextBoxColumn
    Friend WithEvents tButton0 As Label
    Friend WithEvents WebSrcWYSIWYG As WebBrowser
    Friend WithEvents WebTrgWYSIWYG As WebBrowser
End Class
