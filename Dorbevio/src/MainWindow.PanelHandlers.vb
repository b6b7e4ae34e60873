' Event handlers for the main window's buttons, check boxes, labels and option images, plus the
' voice-command dispatcher, all route clicks to drawing, routine, stack, voice, help and mode
' routines by part of the sender's name, tag or a numeric command ID. The panel grids overlay one
' another: HidePanels closes them, and each opener calls it before showing its own grid. When Chat
' is 2, undo, next and cram requests go out through ChatSend instead of running locally. ModeSet
' switches between square and hex modes, resetting shared state (HexMode, CrtMode, DcNum, forms,
' call arrays) in a fixed order. Every handler uses On Error Resume Next, so a failing statement
' is skipped and the rest still runs.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shared click handler for buttons; the case is chosen from the control name without its first
    ''' two characters, so "BtReset" selects "Reset".
    ''' </summary>
    Private Sub Buttons(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Dim bt As Button = sender
        Select Case Mid(bt.Name, 3)
            Case "Reset"
                ' Each step here can cancel the reset: ReadyToQuit, the auto-caller question
                ' (MsgCode 3 aborts), then the chat question; ResetSquare runs only if all three
                ' let it through.
                If Not ReadyToQuit() Then Exit Sub
                If GrdAutoCall.IsVisible Then
                    Msg = "Close Auto Caller?"
                    CallMessage(2, 12, 3, "Reset Square", "")
                    If MsgCode = 3 Then Exit Sub
                End If
                If Chat > 0 Then
                    If Not ChatResetQuest() Then Exit Sub
                End If
                ResetSquare()
            Case "UndoCall"
                If Chat = 2 Then
                    ' The message is "WW", the ChatGetLInd value, the command ID 1303 (the same ID
                    ' VoiceButtons maps to UndoCall), the user name padded to 15 characters, and
                    ' "XYZ".
                    ChatSend("WW" & ChatGetLInd() & "1303" & UserName.PadRight(15) & "XYZ")
                Else
                    UndoCall()
                End If
            Case "NextCall"
                If Chat = 2 Then
                    ' Same layout as the undo message, with ID 1305, which VoiceButtons maps to
                    ' DoNextCall.
                    ChatSend("WW" & ChatGetLInd() & "1305" & UserName.PadRight(15) & "XYZ")
                Else
                    DoNextCall()
                End If
            Case "RndColor"
                ' HexMode is -1 only in square mode (ModeSet sets it), so the colour buttons beep
                ' and do nothing in hex mode.
                If HexMode <> -1 Then VBeep(5) : Exit Sub
                If Not ChkColRnd.IsChecked Then
                    ' CheckBoxes returns at once while IsLoad is True, so any handler raised by
                    ' ticking ChkColRnd here cannot redraw a second time before RandomColors runs.
                    IsLoad = True
                    ChkColRnd.IsChecked = True
                    IsLoad = False
                End If
                RandomColors() : SetColors()
                ' CStep is set to 0 before each DrawSquare call in this file.
                CStep = 0
                DrawSquare()
            Case "StackNext"
                NextFromStack()
            Case "ClearStack"
                SetStack(0)
            Case "RoutOpen"
                Routines.ShowRoutines()
            Case "RandomCall"
                If Chat = 0 Then
                    ' Random calls are available only outside chat; AutoMode 11 is set before
                    ' AutoCall reads it.
                    AutoMode = 11
                    AutoCall()
                Else
                    VBeep(5)
                End If
            Case "SaveColors"
                If HexMode <> -1 Then VBeep(5) : Exit Sub
                SaveColors()
            Case "DefaultColors"
                If HexMode <> -1 Then VBeep(5) : Exit Sub
                DefaultColors()
            Case "RevertColors"
                If HexMode <> -1 Then VBeep(5) : Exit Sub
                RevertColors(0)
        End Select
    End Sub
    ''' <summary>
    ''' Runs a command by numeric ID. The stack commands (1300, 1301, 1309-1311) work only when Chat
    ''' is 0, while the second Select runs whatever the chat state is.
    ''' </summary>
    Public Sub VoiceButtons(ByVal CmdID As Integer)
        On Error Resume Next
        If Chat = 0 Then
            Select Case CmdID
                Case 1300
                    SetStack(3)
                Case 1301
                    SetStack(0)
                Case 1309
                    NextFromStack()
                Case 1310
                    StackOnOff(True)
                Case 1311
                    StackOnOff(False)
            End Select
        End If
        Select Case CmdID
            Case 1302
                ResetSquare()
            Case 1303
                UndoCall()
            Case 1304
                RoutRun()
            Case 1305
                DoNextCall()
            Case 1306
                RoutBack()
            Case 1307
                RoutTop()
            Case 1308
                RoutStop()
            Case 1312
                RoutFwd(0)
            Case 1313
                RoutSave()
            Case 1314
                RoutClear()
            Case 1315
                RoutCrop()
            Case 1318
                RoutUpDown(1)
            Case 1319
                RoutUpDown(-1)
            Case 1324
                RoutRestore()
            Case 1325
            Case 1326
            Case 1327
            Case 1328
        End Select
    End Sub
    ''' <summary>
    ''' Shared handler for check boxes, keyed on the name without its first three characters, so
    ''' "ChkColGray" gives "ColGray"; it does nothing while IsLoad is set.
    ''' </summary>
    Private Sub CheckBoxes(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If IsLoad Then Exit Sub
        Dim chk As CheckBox = sender
        Select Case Mid(chk.Name, 4)
            Case "Smart", "Extend"
                ' LastListCalls is emptied before every ListCalls(-1) call in this file;
                ' ListOptions follows the same order.
                LastListCalls = ""
                ListCalls(-1)
            Case "ColNumbers", "ColMark"
                CStep = 0
                DrawSquare()
            Case "ColGray"
                SetColors()
                CStep = 0
                DrawSquare()
            Case "ColBW"
                Select Case chk.IsChecked
                    Case False
                        CStep = 0
                        DrawSquare()
                    Case True
                        ' Ticking black-and-white goes through IconNormalClick; unticking only
                        ' redraws.
                        IconNormalClick()
                End Select
            Case "ColRnd"
                SetColors()
                CStep = 0
                DrawSquare()
            Case "VoiceOn"
                Select Case ChkVoiceOn.IsChecked
                    Case True
                        VoiceMode(1)
                        ' The voice editor label is enabled only while voice is on.
                        LbEditVoice.IsEnabled = True
                    Case False
                        VoiceMode(0)
                        LbEditVoice.IsEnabled = False
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Handles clicks on option images by their Tag. A tag longer than three characters names a
    ''' panel grid, found with GrdMain.FindName, while short tags ("RES", "CH", "X") are window
    ''' actions; any other tag just closes the panels.
    ''' </summary>
    Private Sub OptionButtons(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Dim ope As Image = e.Source
        If IsNothing(ope) Then Exit Sub
        Dim inf As String = Trim(ope.Tag.ToString)
        Dim gr As Grid
        ' In CPMode, a click while the CP panel is hidden only calls CPSet(0), and the Mode and
        ' Tools panels cannot be opened.
        If CPMode Then
            If GrdCPMode.Visibility <> Visibility.Visible Then CPSet(0) : Exit Sub
            Select Case inf
                Case "GrdMode", "GrdTools"
                    Exit Sub
            End Select
        End If
        If Len(inf) > 3 Then
            gr = GrdMain.FindName(inf)
            If Chat > 0 Then
                ' While chatting, the Mode and Data panels are not opened; the click closes every
                ' panel instead.
                If (gr.Name = "GrdMode") Or (gr.Name = "GrdData") Then
                    HidePanels()
                    Exit Sub
                End If
            End If
            If LbInfEnd.Content.ToString Like "Forever" Then
                Label49.Content = "Licensed Forever"
                InfoOkButton.Visibility = Visibility.Hidden
            End If
            ' In the mini layout (LayoutMode 3, per SetTitle), help opens in the help window
            ' rather than in the GrdHelp panel.
            If LayoutMode = 3 And gr.Name = "GrdHelp" Then
                ToHelpWindow("Help.xps", 0, "")
                HidePanels()
                Exit Sub
            End If
            ' A panel that is already visible stays open, so clicking its image again does not
            ' toggle it off.
            If gr.Visibility = Visibility.Hidden Then
                HidePanels()
                gr.Visibility = Visibility.Visible
            End If
        Else
            HidePanels()
        End If
        Select Case inf
            Case "RES"
                Me.WindowState = WindowState.Normal
                ' Restores the normal window state and DefaultScale before SetMainSize recomputes
                ' the layout.
                Scale = DefaultScale
                SetMainSize()
            Case "CH"
                Player.LoadPlayer()
                Player.Show()
            Case "X"
                CloseAll(False)
        End Select
    End Sub
    Private Sub IntroMsg_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles IntroMsg.MouseDown
        On Error Resume Next
        Msg = "To use advanced features, select 'List' or 'Label' Mode in the 'LAYOUT' tab."
        CallMessage(1, 2, 2, "Options", "")
        ' The layout panel opens without HidePanels, so other open panels stay visible.
        GrdLayout.Visibility = Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Shared handler for clickable labels, keyed on the name without its first two characters, so
    ''' "LbHelpMS" gives "HelpMS".
    ''' </summary>
    Private Sub Labels(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Dim lb As Label = sender
        Select Case Mid(lb.Name, 3)
            Case "KeyCmd"
                KeyEnter()
            Case "Stack"
                If Chat = 0 Then
                    ' The current tooltip text decides the argument: an empty tooltip or "CLICK TO
                    ' STACK COMMANDS" passes False, while "CLICK TO PROCESS COMMANDS" passes True;
                    ' any other text does nothing.
                    Select Case LbStack.ToolTip.ToString
                        Case "", "CLICK TO STACK COMMANDS"
                            StackOnOff(False)
                        Case "CLICK TO PROCESS COMMANDS"
                            StackOnOff(True)
                    End Select
                End If
            Case "Crams"
                ' An empty crams label means there is nothing to show, so the click is ignored.
                If LbCrams.Content.ToString = "" Then Exit Sub
                If Chat = 2 Then
                    ChatSend("WW0001328" & UserName.PadRight(15) & "XYZ")
                Else
                    ShowCrams(True)
                End If
            Case "ActList"
                ' Each click flips the list between Visible and Hidden; a Collapsed value matches
                ' neither case and is left as it is.
                Select Case GrdListActs.Visibility
                    Case Windows.Visibility.Visible
                        GrdListActs.Visibility = Windows.Visibility.Hidden
                    Case Windows.Visibility.Hidden
                        GrdListActs.Visibility = Windows.Visibility.Visible
                End Select
            Case "WinCmds"
                Select Case LstWinCmds.Visibility
                    Case Windows.Visibility.Visible
                        LstWinCmds.Visibility = Windows.Visibility.Hidden
                    Case Windows.Visibility.Hidden
                        LstWinCmds.Visibility = Windows.Visibility.Visible
                End Select
            Case "VoiceEnd"
                VoiceMode(3)
            Case "VoiceInput"
                ' Voice input starts only when the label reads "START VOICE"; with any other text
                ' the click does nothing.
                If LbVoiceInput.Content.ToString = "START VOICE" Then
                    VoiceMode(2)
                    Sleep(2000)
                    TestItem("CCC")
                End If
            Case "EditVoice", "EditVoice2"
                ' The voice system is started with mode 2 before the editor opens if it is not
                ' loaded yet.
                If Not VoiceLoaded Then VoiceMode(2)
                ToWinVoice("editor")
                GrdVoiceOptions.Visibility = Windows.Visibility.Hidden
            Case "VoiceHelp", "HelpVoice"
                ' The third argument names the help section to open; an empty string opens the
                ' document without a section.
                ToHelpWindow("Help.xps", 0, "6.2  Calling with Voice")
                HidePanels()
            Case "Help"
                ToHelpWindow("Help.xps", 0, "")
                HidePanels()
            Case "HelpIntro"
                ToHelpWindow("Help.xps", 0, "2  Getting Started")
                HidePanels()
            Case "HelpLicense"
                ToHelpWindow("Help.xps", 0, "1  Dorbevio Licensing")
                HidePanels()
            Case "HelpMS"
                ToHelpWindow("Definitions_MS.xps", 0, "")
                HidePanels()
            Case "HelpPLUS"
                ToHelpWindow("Definitions_PLUS.xps", 0, "")
                HidePanels()
            Case "HelpA"
                ToHelpWindow("Definitions_A.xps", 0, "")
                HidePanels()
        End Select
    End Sub
    ''' <summary>
    ''' Hides every option panel. GrdInfo is hidden only once WinLoaded is set, and keyboard focus
    ''' then returns to TxtKey. GrdCPMode, GrdAutoCall and GrdListActs are left as they are.
    ''' </summary>
    Private Sub HidePanels()
        On Error Resume Next
        GrdLayout.Visibility = Windows.Visibility.Hidden
        GrdFloorOptions.Visibility = Windows.Visibility.Hidden
        GrdIcons.Visibility = Windows.Visibility.Hidden
        GrdCalls.Visibility = Windows.Visibility.Hidden
        GrdListOptions.Visibility = Windows.Visibility.Hidden
        GrdMode.Visibility = Windows.Visibility.Hidden
        GrdVoiceOptions.Visibility = Windows.Visibility.Hidden
        GrdHelp.Visibility = Windows.Visibility.Hidden
        GrdData.Visibility = Windows.Visibility.Hidden
        GrdTools.Visibility = Windows.Visibility.Hidden
        GrdLearn.Visibility = Windows.Visibility.Hidden
        If WinLoaded Then GrdInfo.Visibility = Windows.Visibility.Hidden
        MyFlagOnOff()
        TxtKey.Focus()
    End Sub
    ''' <summary>
    ''' Shows shadow overlays from a key of letters. An empty key hides them all, unless GrdExplore
    ''' is visible, in which case nothing changes.
    ''' </summary>
    Private Sub GetShadows(ByVal key As String)
        On Error Resume Next
        If (GrdExplore.Visibility = Windows.Visibility.Visible) And (key = "") Then Exit Sub
        Dim j As Integer
        Select Case key
            Case ""
                GrdRoutShadow.Visibility = Windows.Visibility.Hidden
                GrdOptionShadow.Visibility = Windows.Visibility.Hidden
                GrdFormShadow.Visibility = Windows.Visibility.Hidden
                GrdListShadow.Visibility = Windows.Visibility.Hidden
                GrdLabelShadow.Visibility = Windows.Visibility.Hidden
                GrdInputShadow.Visibility = Windows.Visibility.Hidden
                BrdExplFwd.Visibility = Windows.Visibility.Hidden
                BrdExplBacK.Visibility = Windows.Visibility.Hidden
                GrdLearn.Visibility = Windows.Visibility.Hidden
                GrdAllShadow.Visibility = Windows.Visibility.Hidden
                GrdRangeShadow.Visibility = Windows.Visibility.Hidden
            Case Else
                ' Letters only add overlays and never hide one, so "RL" shows the routine and list
                ' shadows and leaves any others as they were; unknown letters are ignored. "C"
                ' shows GrdLearn rather than a shadow grid.
                For j = 1 To Len(key)
                    Select Case Mid(key, j, 1)
                        Case "R" : GrdRoutShadow.Visibility = Windows.Visibility.Visible
                        Case "O" : GrdOptionShadow.Visibility = Windows.Visibility.Visible
                        Case "F" : GrdFormShadow.Visibility = Windows.Visibility.Visible
                        Case "L" : GrdListShadow.Visibility = Windows.Visibility.Visible
                        Case "B" : GrdLabelShadow.Visibility = Windows.Visibility.Visible
                        Case "I" : GrdInputShadow.Visibility = Windows.Visibility.Visible
                        Case "C" : GrdLearn.Visibility = Windows.Visibility.Visible
                        Case "A" : GrdAllShadow.Visibility = Windows.Visibility.Visible
                        Case "M" : GrdRangeShadow.Visibility = Windows.Visibility.Visible
                    End Select
                Next
        End Select
    End Sub
    Private Sub ListOptions(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        ' While Immune is set, list option changes do not rebuild the list.
        If Immune Then Exit Sub
        LastListCalls = ""
        ListCalls(-1)
    End Sub
    Private Sub ModeOptions(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        ' The mode is the button name after its first six characters, so "BtModeHex" gives "Hex"
        ' and "BtMode2CP" gives "2CP".
        Dim bt As Button = e.Source
        ' The auto-call panel is hidden when switching to hex.
        If bt.Name = "BtModeHex" Then GrdAutoCall.Visibility = Visibility.Hidden
        ModeSet(Mid(bt.Name, 7))
    End Sub
    Private Sub ModeSet(ByVal ModeName As String)
        On Error Resume Next
        ' In CPMode, only "Man" is accepted; every other mode request returns before HidePanels.
        If CPMode Then
            If ModeName <> "Man" Then Exit Sub
        End If
        ' Only the changes that replace the whole layout (square, hex, two-CP) ask ReadyToQuit
        ' first.
        If (ModeName = "Square") Or (ModeName = "Hex") Or (ModeName = "2CP") Then
            If Not ReadyToQuit() Then Exit Sub
        End If
        Select Case ModeName
            Case "Square"
                ' Runs only when leaving hex mode; choosing Square while already in square mode
                ' changes nothing and just closes the panels.
                If HexMode <> -1 Then
                    ModeReset(True)
                    If Not Routines.EditCleared() Then
                        Exit Sub
                    End If
                    Routines.ClearPreview()
                    Routines.OptSelectSquare.IsEnabled = True
                    Routines.OptSelectSquare.IsChecked = True
                    Routines.OptSelectHex.IsEnabled = False
                    ' Square state is HexMode -1 with DcNum 8, while hex uses HexMode 0 and DcNum
                    ' 12. These must be set before LoadCallArray, HexOnOff and InitForm run.
                    HexMode = -1
                    CrtMode = 0
                    CTArr = 0
                    DcNum = 8
                    HexMRun = False
                    BtModeHex.BorderBrush = Media.Brushes.LightGray
                    BtModeSquare.BorderBrush = Media.Brushes.Black
                    BtMode2CP.Visibility = Visibility.Visible
                    BtModeAsym.Visibility = Visibility.Visible
                    LoadCallArray()
                    HexOnOff()
                    SquForm = 2
                    InitForm(SquForm)
                    ' The voice window is updated only if voice is already loaded.
                    If VoiceLoaded Then
                        ToWinVoice("update")
                    End If
                    ResetMems()
                    RevertColors(1)
                    BtRevCall.Visibility = Windows.Visibility.Visible
                    BtRandomCall.Visibility = Windows.Visibility.Visible
                End If
            Case "Hex"
                If HexMode = -1 Then
                    ' Here the editor is checked before ModeReset, so a refusal leaves the square
                    ' mode as it was.
                    If Not Routines.EditCleared() Then
                        Exit Sub
                    End If
                    ModeReset(True)
                    Routines.ClearPreview()
                    Routines.OptSelectHex.IsEnabled = True
                    Routines.OptSelectHex.IsChecked = True
                    Routines.OptSelectSquare.IsEnabled = False
                    HexMode = 0
                    CrtMode = 0
                    DcNum = 12
                    MRun = False
                    BtModeHex.BorderBrush = Media.Brushes.Black
                    BtModeSquare.BorderBrush = Media.Brushes.LightGray
                    BtMode2CP.Visibility = Visibility.Hidden
                    BtModeAsym.Visibility = Visibility.Hidden
                    LoadCallArray()
                    HexOnOff()
                    HexForm = 2
                    InitForm(HexForm)
                    If VoiceLoaded Then
                        ToWinVoice("update")
                    End If
                    ResetMems()
                    IconLabClick(1)
                    BtRevCall.Visibility = Windows.Visibility.Hidden
                    BtRandomCall.Visibility = Windows.Visibility.Hidden
                End If
            Case "Man"
                If (CrtMode = 0) Then ManOn(True)
            Case "Rev"
                RevOnOff(True)
            Case "Asym"
                YStart()
            Case "Com"
                ' Com and 2CP work only in square mode with CrtMode 0.
                If CrtMode = 0 And HexMode = -1 Then CMOnOFF(1) : ListCalls(0)
            Case "2CP"
                If CrtMode = 0 And HexMode = -1 Then CPSet(1)
        End Select
        ' Panels close only when ModeSet runs to the end; any early Exit Sub leaves them open.
        HidePanels()
    End Sub
    ''' <summary>
    ''' Clears mode-specific overlays and sub-modes. YOpen(0) runs only in square mode, and the CP
    ''' panel and CrtMode are reset only when All is True or CPMode is off; both callers here pass
    ''' True.
    ''' </summary>
    Private Sub ModeReset(ByVal All As Boolean)
        On Error Resume Next
        GrdRevMode.Visibility = Windows.Visibility.Hidden
        ManOn(False)
        If HexMode = -1 Then YOpen(0)
        GetShadows("")
        CMOnOFF(0)
        HexZOn(0)
        If All Or Not CPMode Then
            GrdCPMode.Visibility = Windows.Visibility.Hidden
            CrtMode = 0
        End If
    End Sub
    ''' <summary>
    ''' A CrtMode or LayoutMode value outside the listed cases adds no text. For example, CrtMode 1
    ''' with LayoutMode 2 gives "DORBEVIO RECTANGLE -LABEL MODE".
    ''' </summary>
    Private Sub SetTitle()
        Dim st As String = ""
        On Error Resume Next
        Select Case CrtMode
            Case 0 : st = "DORBEVIO SQUARE "
            Case 1 : st = "DORBEVIO RECTANGLE "
        End Select
        Select Case LayoutMode
            Case 0 : st += "-INTRO"
            Case 1 : st += "-LIST MODE"
            Case 2 : st += "-LABEL MODE"
            Case 3 : st += "-MINI"
        End Select
        ' With both values outside the listed cases, the title is set to an empty string.
        Me.Title = st
    End Sub
    ''' <summary>
    ''' Any click on a call-group check box rebuilds the groups through SetCallGroups.
    ''' </summary>
    Private Sub CallChecks(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        SetCallGroups()
    End Sub
End Class
