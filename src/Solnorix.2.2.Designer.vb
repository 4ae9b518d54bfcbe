Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    Friend WithEvents DGV As DataGridView
End Class
