Imports Microsoft.Win32
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Declares further WithEvents label and text box fields of MainWindow2, so event handlers with
    ''' Handles clauses can bind to these controls.
    ''' </summary>
    Friend WithEvents Label18 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents TextBox8 As TextBox
    Friend WithEvents Label21 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents TextBox2 As TextBox

End Class
