Partial Class MainWindow
    Inherits System.Windows.Window

    Friend WithEvents HexZLabS As System.Windows.Controls.Label
    Friend WithEvents Label66 As System.Windows.Controls.Label
    Friend WithEvents StackPanel1 As System.Windows.Controls.StackPanel
    Friend WithEvents StackPanel6 As System.Windows.Controls.StackPanel
    Friend WithEvents StackPanel9 As System.Windows.Controls.StackPanel
    Friend WithEvents Label18 As System.Windows.Controls.Label
    Friend WithEvents GrdRevGen As System.Windows.Controls.Grid
End Class
