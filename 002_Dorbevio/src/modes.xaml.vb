Imports System.Windows.Controls

Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every field is WithEvents, so methods in other parts of this partial class can attach to
    ''' these controls with a Handles clause. Reassigning a field detaches those handlers from the
    ''' old control and attaches them to the new one. Being Friend, the fields can be read or
    ''' replaced by any code in the assembly.
    ''' </summary>
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents BordToTop As Border
    Friend WithEvents ImgToTop As Image
    Friend WithEvents BordSelect As Border
    Friend WithEvents ImgSelect As Image
    Friend WithEvents BordUp As Border
    Friend WithEvents ImgUp As Image
    Friend WithEvents BordToBottom As Border
    Friend WithEvents ImgToBottom As Image
    Friend WithEvents BordStop As Border
    Friend WithEvents ImgStop As Image
    Friend WithEvents BordDown As Border
    Friend WithEvents ImgDown As Image
    Friend WithEvents ChkAlias As CheckBox
    Friend WithEvents ChkIndent As CheckBox
    Friend WithEvents BtAllCmds As Button
    Friend WithEvents LstCommands As ListBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxtSearch As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents StkTypes1 As StackPanel
    Friend WithEvents Label12 As Label
    Friend WithEvents OptTypeAll As RadioButton
    Friend WithEvents OptTypeCalls As RadioButton
    Friend WithEvents OptTypeActs As RadioButton
    Friend WithEvents StkTypes2 As StackPanel
    Friend WithEvents OptTypeDorbevio As RadioButton
    Friend WithEvents OptTypeWinVoice As RadioButton
    Friend WithEvents StkCalls1 As StackPanel
    Friend WithEvents Label13 As Label
    Friend WithEvents OptCallsAll As RadioButton
    Friend WithEvents OptCallsSet As RadioButton
    Friend WithEvents OptCallsSelected As RadioButton
    Friend WithEvents StkCalls2 As StackPanel
    ''' <summary>
    ''' The ChkCalls numbering skips 5 and 6, so code that builds these names from an index must not
    ''' assume an unbroken run.
    ''' </summary>
    Friend WithEvents ChkCalls1 As CheckBox
    Friend WithEvents ChkCalls2 As CheckBox
    Friend WithEvents ChkCalls3 As CheckBox
    Friend WithEvents ChkCalls4 As CheckBox
    Friend WithEvents ChkCalls7 As CheckBox
    Friend WithEvents ChkCalls8 As CheckBox
    Friend WithEvents StkEdit As StackPanel
    Friend WithEvents BtHelp As Button
    Friend WithEvents BtReset As Button
    Friend WithEvents BtSave As Button
    Friend WithEvents BtSendCommand As Button
    Friend WithEvents BtUpdate As Button
    Friend WithEvents Label14 As Label
    Friend WithEvents LbLanguage As Label
    Friend WithEvents BtPatter As Button
    Friend WithEvents BtModules As Button
    Friend WithEvents BtClear As Button
    Friend WithEvents LbType As Label
    Friend WithEvents GrdSearch As Grid
    Friend WithEvents Label24 As Label
    Friend WithEvents LstSearch As ListBox
    Friend WithEvents BtSearchClose As Button
    Friend WithEvents ChkAudio As CheckBox
    Friend WithEvents GrdModules As Grid
    Friend WithEvents StackPanel1 As StackPanel
    Friend WithEvents ChkAZ As CheckBox
    Friend WithEvents BtClearMod As Button
    Friend WithEvents BtAddMod As Button
    Friend WithEvents BtSaveMod As Button
    Friend WithEvents BtDeleteMod As Button
    Friend WithEvents BtTestMod As Button
    Friend WithEvents BtCloseMod As Button
    Friend WithEvents TxtMod As TextBox
    ''' <summary>
    ''' The LbCall fields are TextBox, not Label, so their value is read and set through Text rather
    ''' than Content.
    ''' </summary>
    Friend WithEvents LbCall1 As TextBox
    Friend WithEvents LbCall2 As TextBox
    Friend WithEvents LbCall4 As TextBox
    Friend WithEvents LbCall5 As TextBox
    Friend WithEvents LbCall3 As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label

End Class
