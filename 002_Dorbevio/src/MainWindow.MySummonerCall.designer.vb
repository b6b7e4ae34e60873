Partial Class MainWindow
    Inherits System.Windows.Window

    Friend WithEvents HexSLab7 As System.Windows.Controls.Label
    Friend WithEvents HexZLab2 As System.Windows.Controls.Label
    Friend WithEvents HexZLab7 As System.Windows.Controls.Label
    Friend WithEvents HexZLab8 As System.Windows.Controls.Label
    Friend WithEvents HexZLab3 As System.Windows.Controls.Label
    Friend WithEvents HexZLab4 As System.Windows.Controls.Label
    Friend WithEvents HexZLab5 As System.Windows.Controls.Label
    Friend WithEvents HexZLab6 As System.Windows.Controls.Label
    Friend WithEvents HexZLab11 As System.Windows.Controls.Label
    Friend WithEvents HexZLab12 As System.Windows.Controls.Label
    Friend WithEvents HexZLab9 As System.Windows.Controls.Label
    Friend WithEvents HexZLab10 As System.Windows.Controls.Label
    Friend WithEvents HexZLab14 As System.Windows.Controls.Label
    Friend WithEvents HexZLab13 As System.Windows.Controls.Label
    Friend WithEvents HexZLab15 As System.Windows.Controls.Label
    Friend WithEvents HexZLab20 As System.Windows.Controls.Label
    Friend WithEvents HexArkLab2 As System.Windows.Controls.Label
    Friend WithEvents HexZLabelX As System.Windows.Controls.Label
    Friend WithEvents HexZLab0 As System.Windows.Controls.Label
    Friend WithEvents HexZLabS As System.Windows.Controls.Label
    Friend WithEvents HexSLab6 As System.Windows.Controls.Label
    Friend WithEvents HexSLab3 As System.Windows.Controls.Label

    Friend WithEvents Label66 As System.Windows.Controls.Label
    Friend WithEvents StackPanel1 As System.Windows.Controls.StackPanel
    Friend WithEvents StackPanel6 As System.Windows.Controls.StackPanel
    Friend WithEvents StackPanel9 As System.Windows.Controls.StackPanel
    Friend WithEvents Label18 As System.Windows.Controls.Label
    Friend WithEvents GrdRevGen As System.Windows.Controls.Grid
    Friend WithEvents RevALab4 As System.Windows.Controls.Label
    Friend WithEvents RevALab3 As System.Windows.Controls.Label
    Friend WithEvents RevTLab3 As System.Windows.Controls.Label
    Friend WithEvents RevTLab6 As System.Windows.Controls.Label
    Friend WithEvents RevALab0 As System.Windows.Controls.Label
    Friend WithEvents RevTLab4 As System.Windows.Controls.Label
End Class
