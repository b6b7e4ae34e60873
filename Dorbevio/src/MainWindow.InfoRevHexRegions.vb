Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " INFO SECTION "

#End Region

#Region " REV SECTION "

#End Region

#Region " WAIT MSG BOX "

#End Region

#Region " HEXAGON "

#End Region

End Class
