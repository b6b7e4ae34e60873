Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

End Class
