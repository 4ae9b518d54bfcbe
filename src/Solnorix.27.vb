Imports System.Threading
Imports System.ComponentModel

Imports System.Collections.Specialized 'enables StringDictionary

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

End Class
