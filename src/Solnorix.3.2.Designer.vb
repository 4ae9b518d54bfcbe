Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

End Class
