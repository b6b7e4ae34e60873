Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variable Declarations"

#End Region

End Class
