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

    ''' <summary>
    ''' Set before LoadComponent runs and never cleared, so a repeated InitializeComponent call
    ''' returns without loading the XAML again.
    ''' </summary>
    Private _contentLoaded As Boolean

    Public Sub InitializeComponent()
        If _contentLoaded Then
        Else
            _contentLoaded = True
            Dim resourceLocater As Uri = New Uri("/Dorbevio;component/winvoice.xaml", UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
        End If
    End Sub

End Class
