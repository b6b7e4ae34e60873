Imports System.Windows.Threading
Imports System.IO.MemoryStream
Imports System.Data.OleDb
Imports System.Environment
Imports System.Windows
Imports System.Windows.Controls
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports System.Windows.Media.Animation

Imports System.Windows.Annotations

Partial Public Class MainWindow2
    Inherits Window

End Class
