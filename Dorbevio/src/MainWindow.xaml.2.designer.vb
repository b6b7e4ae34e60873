Partial Public Class MainWindow
    Inherits System.Windows.Window

    Friend WithEvents Label27 As System.Windows.Controls.Label
    Friend WithEvents Label28 As System.Windows.Controls.Label
    Friend WithEvents Label29 As System.Windows.Controls.Label
    Friend WithEvents GrdSplit As System.Windows.Controls.Grid
    Friend WithEvents BtSPLClose As System.Windows.Controls.Button
    Friend WithEvents LbSPLEnds As System.Windows.Controls.Label
    Friend WithEvents LbSPLCenters As System.Windows.Controls.Label
    Friend WithEvents Label47 As System.Windows.Controls.Label
    Friend WithEvents Label50 As System.Windows.Controls.Label
    Friend WithEvents CheckBox1 As System.Windows.Controls.CheckBox
    Friend WithEvents LbbVoiceOptions As System.Windows.Controls.Label
    Friend WithEvents BtVoiceOptClose As System.Windows.Controls.Button
    Friend WithEvents Label3 As System.Windows.Controls.Label
    Friend WithEvents Label7 As System.Windows.Controls.Label
    Friend WithEvents Label60 As System.Windows.Controls.Label
    Friend WithEvents TextBlock2 As System.Windows.Controls.TextBlock
    Friend WithEvents Label65 As System.Windows.Controls.Label
    Friend WithEvents Label36 As System.Windows.Controls.Label
    Friend WithEvents Label37 As System.Windows.Controls.Label
    Friend WithEvents Label38 As System.Windows.Controls.Label

End Class
