Imports Microsoft.Win32
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports System.Windows.Threading
Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
