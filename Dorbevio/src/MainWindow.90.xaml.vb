Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

#Region "Variables"

#End Region

End Class
