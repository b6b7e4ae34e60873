Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Plays the caller's dance music from a file the user picks, with WPF's MediaPlayer (any format
''' that Windows Media Foundation reads, such as mp3, wma and wav).
''' </summary>
Partial Public Class Mp3PlayerWindow

    Dim Main As MainWindow = Application.Current.MainWindow
    Dim WinHeight As Integer = 100
    Dim WinWidth As Integer = 300
    Dim WithEvents Music As New MediaPlayer

    Public Sub LoadMP3Player()
        On Error Resume Next
        Resize()
    End Sub

    ''' <summary>
    ''' Sized with Scale and kept at the lower end of the main window's call area, so that it
    ''' follows the main window when that is moved or resized.
    ''' </summary>
    Public Sub Resize()
        On Error Resume Next
        Me.Height = Scale * WinHeight
        Me.Width = Scale * WinWidth
        Me.FontSize = 11 * Scale
        Left = Main.Left + Main.GrdRoutList.ActualWidth + Main.GrdFloor.ActualWidth + 20
        Top = Main.Top + Main.ActualHeight - Me.Height - 20
    End Sub

    Private Sub MP3Player_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        ' Unless the program is shutting down, closing only hides the window and the music plays
        ' on until it is stopped.
        If ShutDown Then
            Music.Close()
        Else
            e.Cancel = True
            Hide()
        End If
    End Sub

    Private Sub BtClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        On Error Resume Next
        Select Case Mid(CType(sender, Button).Name, 3)
            Case "Open" : OpenMusic()
            Case "Play" : Music.Play()
            Case "Pause" : Music.Pause()
            Case "Stop" : Music.Stop()
        End Select
    End Sub

    Private Sub OpenMusic()
        Dim Dlg As New Microsoft.Win32.OpenFileDialog
        On Error Resume Next
        Dlg.Title = "Select Music File"
        Dlg.Filter = "Music Files (*.mp3;*.wma;*.wav)|*.mp3;*.wma;*.wav"
        If Dlg.ShowDialog() <> True Then Exit Sub
        Music.Stop()
        Music.Open(New Uri(Dlg.FileName))
        LbMusicFile.Content = IO.Path.GetFileNameWithoutExtension(Dlg.FileName)
    End Sub

    Private Sub Music_MediaFailed(ByVal sender As Object, ByVal e As ExceptionEventArgs) Handles Music.MediaFailed
        Msg = "Cannot play this music file."
        Main.CallMessage(1, 2, 2, "Music", "")
    End Sub

End Class
