' Declares six WPF Label fields on the partial window class MainWindow2.
Imports System.Windows.Controls

Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' WithEvents lets methods use Handles clauses for these labels' events.
    ''' </summary>
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label17 As Label

End Class
