Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes


Partial Public Class MainWindow
    Inherits Window

#Region " -=-=-= Fields =-=-=- "

#End Region

End Class
