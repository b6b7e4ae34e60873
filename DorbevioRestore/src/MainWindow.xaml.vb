' Lists the installations that can be restored from the application folder and restores the one
' the user picks. Loading adds a "Last Working" entry when both InstBack files exist, then one
' entry for each backup slot 0 to 4 whose .dat and .exe files are both present. Each entry's tag
' carries its slot. Apply asks for confirmation and hands the slot to Restore, then rebuilds the
' list and shows the text Restore returned. Every event handler runs under On Error Resume Next,
' so a failing statement is skipped instead of stopping the handler.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class BackupRestoreWindow
    Dim i As Integer

    ''' <summary>
    ''' These fields are scratch values shared by the handlers; crtdir holds the base directory, and
    ''' file names are appended to it with no separator.
    ''' </summary>
    Dim nme As String = ""
    Dim ModDate As String = ""
    Dim crtdir As String = ""
    Dim txt As String = ""

    ''' <summary>
    ''' Relist also calls this to rebuild the list, and it only appends, so Relist clears the items
    ''' first.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        On Error Resume Next
        Height = 270
        Width = 400
        'get current directory
        crtdir = System.AppDomain.CurrentDomain.BaseDirectory
        'check if Update not completed
        If My.Computer.FileSystem.FileExists(crtdir & "CallBase2InstBack.dat") Then
            ' This entry is added before any backup so that ListBackups can find it by checking
            ' item 0.
            If My.Computer.FileSystem.FileExists(crtdir & "Dorbevio2InstBack.exe") Then
                LstBackups.Items.Add(New ListItem(0, "-1", "Last Working"))
            End If
        End If
        'list available backups
        ListBackups()
    End Sub

    Private Sub ListBackups()
        On Error Resume Next
        'find last used backup file
        For i As Integer = 0 To 4
            ' Slot 2, for example, is listed only if a file named CallBase2Backup2.dat (matched in
            ' any case) and Dorbevio2Backup2.exe both exist at the top level.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(crtdir, FileIO.SearchOption.SearchTopLevelOnly)
                ' Mid is 1-based, so starting at Len(crtdir)+1 removes the folder prefix and
                ' leaves the bare file name.
                nme = Mid(foundFile, Len(crtdir) + 1)
                If UCase(nme) = UCase("CallBase2Backup" & i & ".dat") Then
                    ModDate = System.IO.File.GetLastWriteTime(foundFile).ToShortDateString
                    If My.Computer.FileSystem.FileExists(crtdir & "Dorbevio2Backup" & i & ".exe") Then
                        ' Round-tripping through CDate reformats the short date as MM/dd/yyyy,
                        ' giving entries such as "MM/dd/yyyy Backup 2".
                        ModDate = Format(CDate(ModDate), "MM/dd/yyyy")
                        ' The slot number becomes the tag as a string; AutoBackup converts it back
                        ' with CInt.
                        LstBackups.Items.Add(New ListItem(0, i, ModDate & " Backup " & i))
                        ' Leaving the file scan here keeps each slot to at most one entry.
                        Exit For
                    End If
                End If
            Next
        Next
        If LstBackups.Items.Count = 0 Then
            Message.Text = "No Backup Installation is available."
            Message.Foreground = Brushes.Red
        Else
            If CType(LstBackups.Items.Item(0), ListItem).ListItemNme = "Last Working" Then
                Message.Text = "It appears that an Update was not completed. Select 'Last Working' in the list to restore your installation."
                Message.Foreground = Brushes.Red
            Else
                Message.Text = "Please select a Backup Installation from the list."
                Message.Foreground = Brushes.Black
            End If
        End If

    End Sub
    Private Sub LstBackups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LstBackups.SelectionChanged
        On Error Resume Next
        nme = ""
        ' With no selection, for example after the list is cleared, this call fails and is
        ' skipped, so nme stays "" and the branch below runs.
        nme = LstBackups.SelectedItem.ToString
        If nme = "" Then
            Message.Text = "No Backup selected."
            Message.Foreground = Brushes.Red
            Exit Sub
        End If
        Message.Foreground = Brushes.Black
        If nme = "Last Working" Then
            Message.Text = "Click 'Apply' to restore the installation that worked before the Update."
        Else
            txt = "This is an automated Backup of a previous installation. Click 'Apply' to restore."
            Message.Text = txt & vbCrLf & "The present installation will be saved as a new Backup."
            Message.Foreground = Brushes.Black
        End If
    End Sub

    Private Sub BtApply_Click(sender As Object, e As RoutedEventArgs) Handles BtApply.Click
        Dim lstTxt As String = ""
        Dim lstTag As String = ""
        Dim fldr As String = ""
        Dim bck As String = ""
        On Error Resume Next
        If LstBackups.SelectedIndex < 0 Then
            Message.Text = "Please select an installation from the list."
            Message.Foreground = Brushes.Black
            Exit Sub
        End If
        lstTxt = CType(LstBackups.Items(LstBackups.SelectedIndex), ListItem).ListItemNme
        lstTag = CType(LstBackups.Items(LstBackups.SelectedIndex), ListItem).ListItemTag
        'get backup from list
        Select Case lstTxt
            Case "Last Working"
                txt = "Going to restore the last working installation. Make sure that the Dorbevio program is closed down!"
                ' Cancel returns before anything is restored.
                If MsgBox(txt, vbOKCancel) = vbCancel Then
                    Exit Sub
                End If
                LastWorking()
            Case Else
                txt = "Going to restore " & lstTxt & ". Make sure that the Dorbevio program is closed down!"
                If MsgBox(txt, vbOKCancel) = vbCancel Then
                    Exit Sub
                End If
                AutoBackup(lstTag)
        End Select
    End Sub

    Private Sub BtClose_Click(sender As Object, e As RoutedEventArgs) Handles BtClose.Click
        'start dorbevio
        On Error Resume Next
        If MsgBox("Start Dorbevio?", vbYesNo) = MsgBoxResult.Yes Then
            StartDorbevio()
        End If
        ' End stops the whole process after the window closes, whether or not Dorbevio was
        ' started.
        Me.Close()
        End
    End Sub

    Private Sub StartDorbevio()
        'start Dorbevio
        On Error Resume Next
        Dim start As New ProcessStartInfo
        start.FileName = crtdir & "Dorbevio2.exe"
        ' The integer 0 is converted to the argument string "0".
        start.Arguments = 0
        Process.Start(start)
        ' This ends the process, so when it is called from BtClose the lines after the call there
        ' never run.
        Me.Close()
        End
    End Sub

    Private Sub LastWorking()
        Relist(Restore.LastWorking(crtdir))
    End Sub

    Private Sub AutoBackup(ByVal slot As String)
        Relist(Restore.AutoBackup(crtdir, CInt(slot)))
    End Sub

    Private Sub Relist(ByVal outcome As String)
        'list what the folder holds now, then tell the outcome
        LstBackups.Items.Clear()
        ' The message is set after the reload so that it replaces the text ListBackups just wrote.
        MainWindow_Loaded(Me, Nothing)
        Message.Text = outcome
    End Sub

End Class
