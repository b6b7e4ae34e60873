' Runs the voice command window, which loads the command list and starts voice recognition the
' first time it is shown, and then serves as an editor for those commands. It shares state such as
' VoiceLoaded, Pause, EditMode, Silent, IsBlocked and Result with the rest of the program. Every
' move to another command and every close calls SaveCommand(True) first: a Result above 3 stops
' the action, and lower values let it go on. ShowWinVoice must run before the editor or the
' listener is used, because it does the one-time load. The scroll timer steps through LstCommands
' automatically until editing stops.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Media
Imports System.Windows.Threading
Partial Public Class MainWindow2
    Inherits System.Windows.Window

    ''' <summary>
    ''' Taken when the window is created. It is used to place this window relative to the main
    ''' window and to share its pause and listen images.
    ''' </summary>
    Private Main As MainWindow = Application.Current.MainWindow
    Private WinHeight As Integer = 420
    ''' <summary>
    ''' Set in ShowWinVoice as width divided by height. For 600 by 420 that is about 1.43, and
    ''' SetWinSize keeps this ratio when it rescales.
    ''' </summary>
    Private WinRatio As Double
    Private VScl As Double = 1
    Private Scaling As Boolean = True

    Private SelChecks As String = "00000000000000"
    ''' <summary>
    ''' Rebuilt as CallGroups followed by "01111" each time the command list is refreshed for
    ''' listening.
    ''' </summary>
    Private SelList As String = "11110011001111"
    Private SelEdit As String = "11110011001111"
    ''' <summary>
    ''' Reset to this same default by UpdateVoice(True) before GetOptions reads it.
    ''' </summary>
    Private SelOptions As String = "10000010000000010"
    Private CmdChanged As Boolean = False
    Private PtrChanged As Boolean = False
    Private ModChanged As Boolean = False
    Private ScrlMode As Integer
    Private CommandNames(6) As String
    Private CommandCheck As Boolean
    Private CommandID As Integer
    Private IndxC As Integer

    ''' <summary>
    ''' The Loaded handler attaches the Tick handler and sets a 500 ms interval. ScrlMode chooses
    ''' the direction of each step.
    ''' </summary>
    Public ScrlTimer As New DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' While voice is loaded, closing is cancelled and the window is only hidden through
    ''' CloseEditor, so listening continues.
    ''' </summary>
    Private Sub WinVoice_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        If VoiceLoaded Then
            e.Cancel = True
            CloseEditor()
        End If
    End Sub

    Private Sub WinVoice_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        On Error Resume Next
        AddHandler ScrlTimer.Tick, AddressOf ScrlTimer_Tick
        ScrlTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        ClearModFields()
    End Sub
    Private Sub WinVoice_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        On Error Resume Next
        ' These key codes switch pause on or off. The key is marked handled even when voice is not
        ' loaded.
        Select Case KeyInterop.VirtualKeyFromKey(e.Key)
            Case 94, 96, 192
                If VoiceLoaded Then
                    If Pause Then
                        ToWinVoice("pausefalse")
                    Else
                        ToWinVoice("pausetrue")
                    End If
                End If
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' Scaling stays True only for the duration of the resize. With VScl 1.5 the height is 630, the
    ''' width is 630 times the ratio, and the font is CInt(16.5), which is 16 under banker's
    ''' rounding.
    ''' </summary>
    Private Sub SetWinSize()
        On Error Resume Next
        Scaling = True
        Me.Height = CInt(WinHeight * VScl)
        Me.Width = Me.Height * WinRatio
        Me.FontSize = CInt(11 * VScl)
        LbCommand.Width = 250 * VScl
        Scaling = False
    End Sub
    Public Sub ShowWinVoice(ShowWindow As Boolean)
        On Error Resume Next
        VScl = Scale
        Me.Height = 420 * VScl
        Me.Width = 600 * VScl
        WinRatio = Me.Width / Me.Height

        ' IsBlocked is raised while the window is moved, so handlers that check it ignore the
        ' change of position.
        IsBlocked = True
        Me.Left = Main.Left + 200
        Me.Top = Main.Top + 200
        IsBlocked = False
        If ChkOnTop.IsChecked = True Then Me.Topmost = True
        ScrlTimer.Stop()
        ' The one-time load runs in this order: list commands, patterns and modules, start the
        ' voice engine, wait two seconds, then load the commands into it.
        If Not VoiceLoaded Then
            GrdModules.Visibility = Visibility.Hidden
            OptCallsEnable(False)
            SelList = CallGroups + "01111"
            ListCommands()
            TestItem("Commands loaded: " & LstCommands.Items.Count)
            ListPatter()
            ListModules()
            InitVoice()
            Sleep(2000)
            LoadCommands()
            Pause = False

        End If
        VoiceLoaded = True
        ' From here on, an error is logged by Err_ShowWin and execution resumes at the next
        ' statement.
        On Error GoTo Err_ShowWin
        If ShowWindow Then
            Me.Show()
        Else
            ' With ShowWindow False the load still happens, so listening can start without the
            ' window appearing.
            Me.Visibility = Visibility.Hidden
        End If
        Exit Sub

Err_ShowWin:
        TestItem("Error Show WinVoice")
        Resume Next
    End Sub
    Private Sub BtCloseEditor_Click(sender As Object, e As RoutedEventArgs) Handles BtCloseEditor.Click
        CloseEditor()
    End Sub
    Private Sub CloseEditor()
        On Error Resume Next
        ' A Result below 4 allows the editor to close. Only a Result of 2 leaves Silent off during
        ' the reload.
        Result = SaveCommand(True)
        If Result < 4 Then
            If Result <> 2 Then Silent = True
            EditMode = False
            UpdateVoice(False)
            Silent = False
            Me.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub SetCmdQuery(CmdID As Integer)
        On Error Resume Next
        ' VcLanguage 2 selects the columns ending in DE, and any other value selects the plain
        ' columns. The column order is the same in both.
        Select Case VcLanguage
            Case 2
                CmdQuery = "SELECT CallID, CGroup, Spk, Voice1DE, Voice2DE, Voice3DE, Voice4DE, Voice5DE, Voice6DE, SpkCheckDE "
            Case Else
                CmdQuery = "SELECT CallID, CGroup, Spk, Voice1, Voice2, Voice3, Voice4, Voice5, Voice6, SpkCheck "
        End Select
        ' A CmdID of 0 lists all matching calls sorted by Spk. When HexMode is -1, rows with Hex
        ' of 2 or more are also excluded. Any other CmdID fetches that single row.
        If CmdID = 0 Then
            Select Case HexMode
                Case -1
                    CmdQuery += "FROM Calls WHERE CGroup <> 9 AND Gen < 2 AND Hex < 2 AND Var > -1 ORDER BY Spk ASC;"
                Case Else
                    CmdQuery += "FROM Calls WHERE CGroup <> 9 AND Gen < 2 AND Var > -1 ORDER BY Spk ASC;"
            End Select
        Else
            CmdQuery += "FROM Calls  WHERE CallID=" & CmdID.ToString & ";"
        End If
    End Sub
    Public Sub SetPause(Status As Boolean)
        ' The 0 branch marks voice as active and the 1 branch as paused. Each branch copies the
        ' matching image and tooltip to both this window and the main window.
        Select Case Status
            Case 0
                Pause = False
                ImgListen.Source = Main.ImgVoiceListen.Source
                ImgListen.ToolTip = "VOICE IS ACTIVE"
                Main.ImgVoiceListen.Visibility = Visibility.Visible
                Main.LbVoiceInput.Content = ""
                Main.LbVoiceInput.ToolTip = "VOICE ACTIVE"
            Case 1
                Pause = True
                ImgListen.Source = Main.ImgVoicePause.Source
                ImgListen.ToolTip = "VOICE PAUSED"

                Main.ImgVoiceListen.Visibility = Visibility.Hidden
                Main.LbVoiceInput.Content = ""
                Main.LbVoiceInput.ToolTip = "VOICE PAUSED"

        End Select
    End Sub
    Public Sub OpenEditor(Mode As Boolean)
        On Error Resume Next
        Select Case Mode
            Case 0
                Me.Visibility = Visibility.Hidden
            Case 1
                EditMode = True
                IsBlocked = True
                ' With IsBlocked set, the box is first cleared, then checked again with IsBlocked
                ' off, so its change to True is not suppressed.
                OptTypeAll.IsChecked = False
                IsBlocked = False
                OptTypeAll.IsChecked = True
                Silent = True
                UpdateVoice(True)
                Silent = False
                TxtSearch.Text = ""
                TxtSearch.Focus()

        End Select
    End Sub
    Public Sub UpdateVoice(Edit As Boolean)
        On Error Resume Next
        ' Listening is paused while the lists reload, and the previous pause state is restored
        ' afterwards.
        Dim vPause As Boolean = Pause
        Pause = True
        Select Case Edit
            Case False
                SelList = CallGroups + "01111"
                ListCommands()
                LoadCommands()
            Case True
                SelOptions = "10000010000000010"
                GetOptions(True)
                ListCommands()
                LoadCommands()
                ' After an editor reload nothing is pending, so the update button is disabled.
                VoiceChanged = False
                BtUpdate.IsEnabled = False
        End Select
        Pause = vPause
    End Sub
    Public Sub CallsChanged()
        On Error Resume Next
        ' The warning and save prompt appear only when the editor is visible. The reload happens
        ' in every case.
        If Me.Visibility = Visibility.Visible Then
            Msg = "Changing the selection of program calls in Dorbevio. Please save any changes you made in Voice Editor"
            Main.CallMessage(2, 2, 2, "Voice Calls Changed", "")
            SaveOK()
        End If
        Silent = True
        OptCallsEnable(False)
        SelList = CallGroups + "01111"
        ListCommands()
        LoadCommands()
    End Sub
    Private Sub ScrollToTop()
        On Error Resume Next
        ScrlTimer.Stop()
        Result = SaveCommand(True)
        If Result > 3 Then Exit Sub
        ' The selection moves only if the save did not stop the action.
        If LstCommands.Items.Count > 0 Then LstCommands.SelectedIndex = 0
    End Sub
    Private Sub ScrollToBottom()
        On Error Resume Next
        ScrlTimer.Stop()
        Result = SaveCommand(True)
        If Result > 3 Then Exit Sub
        If LstCommands.Items.Count > 0 Then LstCommands.SelectedIndex = LstCommands.Items.Count - 1
    End Sub
    Private Sub ScrollUp()
        On Error Resume Next
        Dim NewIndx As Integer
        ScrlTimer.Stop()
        Result = SaveCommand(True)
        If Result > 3 Then Exit Sub
        ' This needs at least two items. If nothing is selected, the first item is chosen. At
        ' index 0 the new index would be -1, so the selection stays where it is.
        If LstCommands.Items.Count > 1 Then
            If LstCommands.SelectedIndex = -1 Then
                LstCommands.SelectedIndex = 0
            Else
                NewIndx = LstCommands.SelectedIndex - 1
                If NewIndx > -1 Then LstCommands.SelectedIndex = NewIndx
            End If
        End If
    End Sub
    Private Sub ScrollDown()
        On Error Resume Next
        Dim NewIndx As Integer
        ScrlTimer.Stop()
        Result = SaveCommand(True)
        If Result > 3 Then Exit Sub
        If LstCommands.Items.Count > 1 Then
            If LstCommands.SelectedIndex = -1 Then
                ' If nothing is selected, the last item is chosen. At the last index the selection
                ' stays where it is.
                LstCommands.SelectedIndex = LstCommands.Items.Count - 1
            Else
                NewIndx = LstCommands.SelectedIndex + 1
                If NewIndx < LstCommands.Items.Count Then LstCommands.SelectedIndex = NewIndx
            End If
        End If
    End Sub


    Public Sub ScrlTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        Dim NewIndx As Integer
        ' Pending edits are saved before stepping. A Result above 3 stops the timer and skips this
        ' step.
        If CmdChanged Then
            Result = SaveCommand(True)
            If Result > 3 Then ScrlTimer.Stop() : Exit Sub
        End If

        ' The timer is stopped when blocked, when a change is pending, or when not editing. The
        ' current tick still moves one step.
        If IsBlocked Or CmdChanged Or Not EditMode Then ScrlTimer.Stop()
        Select Case ScrlMode
            ' Mode 1 steps down the list. Mode 2 steps up, and only when there are at least two
            ' items.
            Case 1
                If LstCommands.SelectedIndex = -1 Then
                    LstCommands.SelectedIndex = 0
                Else
                    NewIndx = LstCommands.SelectedIndex + 1
                    If NewIndx < LstCommands.Items.Count Then LstCommands.SelectedIndex = NewIndx
                End If
            Case 2
                If LstCommands.Items.Count > 1 Then
                    If LstCommands.SelectedIndex = -1 Then
                        LstCommands.SelectedIndex = 0
                    Else
                        NewIndx = LstCommands.SelectedIndex - 1
                        If NewIndx > -1 Then LstCommands.SelectedIndex = NewIndx
                    End If
                End If
        End Select

    End Sub
End Class
