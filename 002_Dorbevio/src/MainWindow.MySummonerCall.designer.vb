Partial Class MainWindow
    Inherits System.Windows.Window

    Friend WithEvents HexZLabS As System.Windows.Controls.Label
    Friend WithEvents Label66 As System.Windows.Controls.Label
    Friend WithEvents StackPanel1 As System.Windows.Controls.StackPanel
    Friend WithEvents ChkExplore1 As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExplore2 As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExplore3 As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExplore4 As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExplore7 As System.Windows.Controls.CheckBox
    Friend WithEvents LstExploreCalls As System.Windows.Controls.ListBox
    Friend WithEvents StackPanel6 As System.Windows.Controls.StackPanel
    Friend WithEvents ChkExploreArrs As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExploreActs As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExploreFlip As System.Windows.Controls.CheckBox
    Friend WithEvents LstExploreForms As System.Windows.Controls.ListBox
    Friend WithEvents StackPanel9 As System.Windows.Controls.StackPanel
    Friend WithEvents BtExploreDefs As System.Windows.Controls.Button
    Friend WithEvents ChkExploreCallVars As System.Windows.Controls.CheckBox
    Friend WithEvents ChkExplore8 As System.Windows.Controls.CheckBox
    Friend WithEvents BtExploreClose As System.Windows.Controls.Button
    Friend WithEvents GrdExploreDef As System.Windows.Controls.Grid
    Friend WithEvents TxtExploreDef As System.Windows.Controls.TextBox
    Friend WithEvents BtExplDefClose As System.Windows.Controls.Button
    Friend WithEvents Label18 As System.Windows.Controls.Label
    Friend WithEvents BtExploreCopy As System.Windows.Controls.Button
    Friend WithEvents GrdMyCalls As System.Windows.Controls.Grid
    Friend WithEvents ComMyLists As System.Windows.Controls.ComboBox
    Friend WithEvents StckMyCalls As System.Windows.Controls.StackPanel
    Friend WithEvents ComMySelect As System.Windows.Controls.ComboBox
    Friend WithEvents BtMySave As System.Windows.Controls.Button
    Friend WithEvents BtMyNew As System.Windows.Controls.Button
    Friend WithEvents BtMyDelete As System.Windows.Controls.Button
    Friend WithEvents BtMyRename As System.Windows.Controls.Button
    Friend WithEvents BtMyClose As System.Windows.Controls.Image
    Friend WithEvents LstMy As System.Windows.Controls.ListBox
    Friend WithEvents OptMyCalls As System.Windows.Controls.RadioButton
    Friend WithEvents OptMyForms As System.Windows.Controls.RadioButton
    Friend WithEvents ComMyArrs As System.Windows.Controls.ComboBox
    Friend WithEvents LbExploreID As System.Windows.Controls.Label
    Friend WithEvents GrdRevGen As System.Windows.Controls.Grid
End Class
