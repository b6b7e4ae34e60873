' Lays out the main window for four layout modes (0 Intro, 1 List1, 2 List2, 3 Mini) and for
' several floor display modes, then sizes the window to match. LayoutChange sets LayoutMode from a
' radio button, and FloorChange sets FloorMode from the floor options through SetFloorMode; both
' end in ConfigureMain. ConfigureMain undoes the row and visibility changes made by the previous
' mode (LastMode), applies the new mode, stores LastMode and calls SetMainSize. SetMainSize scales
' the design size MainHeight by MainWidth using Scale. ResetSquare returns the session to its
' starting state once the user confirms.
Option Strict On
Imports System.Math
Imports SharpGL
Imports SharpGL.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Order matters here: the two "configure from" blocks test LastMode against LayoutMode before
    ''' the mode block runs, and LastMode is updated only at the end. Updating it earlier would make
    ''' every pass look like no mode change, so controls moved by Intro or Mini would never be
    ''' restored. A floor change also calls this with LastMode already equal to LayoutMode, so only
    ''' the common and per-mode parts run then.
    ''' </summary>
    Private Sub ConfigureMain()
        ' A failing control call is skipped and the rest of the layout still applies, so a partly
        ' applied layout is possible.
        On Error Resume Next
        'configure main window controls for 4 modes
        Scaling = True
        IntroMsg.Visibility = Visibility.Hidden
        HidePanels()
        SetTitle()

        'adjust mode sensitive grid sizes
        GrdVar.Visibility = Visibility.Hidden
        GrdPlus.Visibility = Visibility.Hidden
        GridA1.Visibility = Visibility.Hidden
        MainGrid2.Visibility = Visibility.Hidden
        GrdExtra.Visibility = Visibility.Hidden
        GrdCustom.Visibility = Visibility.Hidden
        ' The slide scroller and its buttons are shown by default because only the Mini case hides
        ' them again.
        DrawScroll.Visibility = Visibility.Visible
        BtSlidePrev.Visibility = Visibility.Visible
        BtSlideNext.Visibility = Visibility.Visible

        'configure from intro
        If LastMode = 0 And LayoutMode <> 0 Then
            ' Leaving Intro puts back what the Intro case changed: the call buttons, the memory
            ' grid, row 3 for the voice label and a two-row span for the actives. It also restores
            ' the longer rows and spans of the list and routine grids, each two rows further down
            ' or longer than in Intro.
            BtRemoveCall.Visibility = Visibility.Visible
            BtInsertCall.Visibility = Visibility.Visible
            BtRevCall.Visibility = Visibility.Visible
            BtModules.Visibility = Visibility.Visible
            FormatMainGrid(0, 19)
            GrdMems.Visibility = Visibility.Visible
            Grid.SetRow(LbVoiceInput, 3)
            Grid.SetRowSpan(GrdActives, 2)
            Grid.SetRow(GrdFloor, 5)
            Grid.SetRow(GrdRoutCtrls, 17)
            Grid.SetRow(GrdReset, 18)
            Grid.SetRow(GrdInput, 16)
            Grid.SetRowSpan(GrdExplore, 18)
            GrdGen1.Visibility = Visibility.Visible
            Grid.SetRow(GrdList, 5)
            Grid.SetRowSpan(GrdList, 14)
            GrdStack.Visibility = Visibility.Visible
            Grid.SetRow(GrdRoutList, 4)
            Grid.SetRowSpan(GrdRoutList, 15)
            Grid.SetRowSpan(GrdExplore, 18)
            Grid.SetRowSpan(GrdFormShadow, 2)
            Grid.SetRow(GrdInputShadow, 16)
            BordMode.Visibility = Visibility.Visible

        End If

        'configure from Mini
        If LastMode = 3 And LayoutMode <> 3 Then
            ' Leaving Mini while HexMode is above -1 first asks for a square reset. If the user
            ' declines inside ResetSquare, the layout change still goes ahead.
            If HexMode > -1 Then
                ResetSquare()
            End If
            FormatMainGrid(20, 19)
            MiniSpeedScroll.Visibility = Visibility.Hidden
            MiniSpeed.Visibility = Visibility.Hidden
            BtRevCall.Visibility = Visibility.Visible
            BtInsertCall.Visibility = Visibility.Visible
            BtRemoveCall.Visibility = Visibility.Visible
            BtRandomCall.Visibility = Visibility.Visible
            LbRoutine.Visibility = Visibility.Visible
            GrdMems.Visibility = Visibility.Visible
            GrdFormLists.Visibility = Visibility.Visible
            GrdRoutCtrls.Visibility = Visibility.Visible
            GrdReset.Visibility = Visibility.Visible
            GrdInput.Visibility = Visibility.Visible
            GrdStack.Visibility = Visibility.Visible
            GrdActives.Visibility = Visibility.Visible
            GrdGen1.Visibility = Visibility.Visible
            GrdGen2.Visibility = Visibility.Visible
            GrdList.Visibility = Visibility.Visible
            MsGrid.Visibility = Visibility.Visible
            BtRoutExplore.Visibility = Visibility.Visible
            SpeedScroll.Visibility = Visibility.Visible
            LbSpeed.Visibility = Visibility.Visible
            GrdVoiceInput.Margin = New Thickness(2, 8, 2, -6)
            Grid.SetRow(LbVoiceInput, 0)
            Grid.SetRow(GrdFloor, 5)
            Grid.SetRow(GrdRoutList, 4)
            Grid.SetRowSpan(GrdRoutList, 15)
            ' These four appended rows replace the four removed when Mini is entered, so
            ' GrdRoutList has its earlier row count again before the span of 15 is relied on.
            GrdRoutList.RowDefinitions.Add(New RowDefinition)
            GrdRoutList.RowDefinitions.Add(New RowDefinition)
            GrdRoutList.RowDefinitions.Add(New RowDefinition)
            GrdRoutList.RowDefinitions.Add(New RowDefinition)
            ' LstRoutine spans 17 rows outside Mini and 14 inside it, matching the four rows added
            ' or removed around it.
            Grid.SetRowSpan(LstRoutine, 17)
            bordListOptions.Visibility = Visibility.Visible
            BordVoice.Visibility = Visibility.Visible
            BordChoreo.Visibility = Visibility.Visible
            ChkExternal.IsEnabled = True

        End If

        'configure modes & grids
        Select Case LayoutMode
            ' Collapsed, unlike Hidden, gives up the space in the WPF layout, so these option
            ' borders take no room in Intro and Mini.
            Case 0, 3 'Intro & Mini
                BordMode.Visibility = Visibility.Collapsed
                BordData.Visibility = Visibility.Collapsed
                BordLearn.Visibility = Visibility.Collapsed
                BordTools.Visibility = Visibility.Collapsed
            Case 1, 2 'List variant modes
                BordMode.Visibility = Visibility.Visible
                BordData.Visibility = Visibility.Visible
                BordLearn.Visibility = Visibility.Visible
                BordTools.Visibility = Visibility.Visible

        End Select

        ' Each case sets MainHeight and MainWidth as the design size. SetMainSize later scales it,
        ' and their ratio fixes the window's aspect.
        Select Case LayoutMode
            Case 0 'Intro
                IntroMsg.Visibility = Visibility.Visible
                Grid.SetRow(Beeper, 3)
                Grid.SetRow(DrawScroll, 14)
                Grid.SetRow(BtSlidePrev, 14)
                Grid.SetRow(BtSlideNext, 14)
                Grid.SetRow(BordMStop, 15)
                BtRemoveCall.Visibility = Visibility.Hidden
                BtInsertCall.Visibility = Visibility.Hidden
                BtRevCall.Visibility = Visibility.Hidden
                BtModules.Visibility = Visibility.Hidden
                StackOnOff(True)
                GrdList.Visibility = Visibility.Visible
                GrdGen2.Visibility = Visibility.Hidden
                MsGrid.Visibility = Visibility.Hidden
                GrdMems.Visibility = Visibility.Hidden
                Grid.SetRow(LbVoiceInput, 2)
                ' The voice input takes row 2 here, so the actives keep to row 1.
                Grid.SetRowSpan(GrdActives, 1)
                Grid.SetRow(GrdFloor, 3)
                Grid.SetRow(GrdRoutCtrls, 15)
                Grid.SetRow(GrdReset, 16)
                Grid.SetRow(GrdInput, 14)
                Grid.SetRowSpan(GrdExplore, 16)
                GrdGen1.Visibility = Visibility.Hidden
                Grid.SetRow(GrdList, 4)
                Grid.SetRowSpan(GrdList, 13)
                GrdStack.Visibility = Visibility.Hidden
                Grid.SetRow(GrdRoutList, 1)
                Grid.SetRowSpan(GrdRoutList, 16)
                Grid.SetRowSpan(GrdExplore, 16)
                Grid.SetRowSpan(GrdFormShadow, 1)
                Grid.SetRow(GrdInputShadow, 14)
                FormatMainGrid(20, 17)
                ' For example, 740 wide by 520 high gives MainRatio = 740 / 520 ≈ 1.423.
                MainHeight = 520 : MainWidth = 740
            Case 1 'List1
                Grid.SetRow(Beeper, 5)
                Grid.SetRow(DrawScroll, 16)
                Grid.SetRow(BtSlidePrev, 16)
                Grid.SetRow(BtSlideNext, 16)
                Grid.SetRow(BordMStop, 17)
                GrdGen2.Visibility = Visibility.Hidden
                MsGrid.Visibility = Visibility.Hidden
                GrdList.Visibility = Visibility.Visible
                'start with resizing grid to accomodate switches if needed
                FormatMainGrid(20, 0)
                MainHeight = 560 : MainWidth = 740
            Case 2 'List2
                Grid.SetRow(Beeper, 5)
                Grid.SetRow(DrawScroll, 16)
                Grid.SetRow(BtSlidePrev, 16)
                Grid.SetRow(BtSlideNext, 16)
                Grid.SetRow(BordMStop, 17)
                GrdList.Visibility = Visibility.Hidden
                GrdGen2.Visibility = Visibility.Visible
                MsGrid.Visibility = Visibility.Visible
                'start with resizing grid to accomodate switches if needed
                'If button for GridA1 options is checked
                If AdvanceCallsCheckBox.IsChecked Then
                    GridA1.Visibility = Visibility.Visible
                    MainGrid2.Visibility = Visibility.Visible
                    FormatMainGrid(28, 0)
                    MainHeight = 560 : MainWidth = 1000
                Else
                    If ChkPLUS.IsChecked Or ChkExtra.IsChecked _
                        Or ChkCustom.IsChecked Then
                        FormatMainGrid(23, 0)
                        MainHeight = 560 : MainWidth = 860
                    Else
                        FormatMainGrid(20, 0)
                        MainHeight = 560 : MainWidth = 740
                    End If
                End If
                'GrdPlus has no width border so doesn't effect width, GradentStops are in order
                If ChkPLUS.IsChecked Then GrdPlus.Visibility = Visibility.Visible
                ' The final LabExtra border colour depends on both boxes. Extra alone ends
                ' SkyBlue. Custom alone ends PapayaWhip. With both checked, this block sets
                ' PapayaWhip and the Custom block then overwrites it with SkyBlue.
                If ChkExtra.IsChecked Then
                    GrdExtra.Visibility = Visibility.Visible
                    'resets the Extra/Custom Border Colors
                    If ChkCustom.IsChecked Then
                        LabExtra.BorderBrush = Brushes.PapayaWhip
                    Else
                        LabExtra.BorderBrush = Brushes.SkyBlue
                    End If
                End If
                If ChkCustom.IsChecked Then
                    GrdCustom.Visibility = Visibility.Visible
                    If ChkExtra.IsChecked Then
                        LabExtra.BorderBrush = Brushes.SkyBlue
                    Else
                        LabExtra.BorderBrush = Brushes.PapayaWhip
                    End If
                End If
                OldProgOnOff()

            Case 3 'Mini
                ' Mini hides the call buttons, the list grids and the speed scroller, and shows
                ' its own speed controls. The actives grids for all three kinds are hidden as
                ' well.
                Grid.SetRow(Beeper, 2)
                Grid.SetRow(BordMStop, 11)
                DrawScroll.Visibility = Visibility.Hidden
                BtSlidePrev.Visibility = Visibility.Hidden
                BtSlideNext.Visibility = Visibility.Hidden
                StackOnOff(True)
                MiniSpeedScroll.Visibility = Visibility.Visible
                MiniSpeed.Visibility = Visibility.Visible
                BtRevCall.Visibility = Visibility.Hidden
                BtInsertCall.Visibility = Visibility.Hidden
                BtRemoveCall.Visibility = Visibility.Hidden
                BtRandomCall.Visibility = Visibility.Hidden
                LbRoutine.Visibility = Visibility.Hidden
                GrdMems.Visibility = Visibility.Hidden
                GrdFormLists.Visibility = Visibility.Hidden
                GrdRoutCtrls.Visibility = Visibility.Hidden
                GrdReset.Visibility = Visibility.Hidden
                GrdInput.Visibility = Visibility.Hidden
                GrdStack.Visibility = Visibility.Hidden
                GrdActives.Visibility = Visibility.Hidden
                GrdHexActives.Visibility = Visibility.Hidden
                GrdCTActives.Visibility = Visibility.Hidden
                GrdZActives.Visibility = Visibility.Hidden
                GrdGen1.Visibility = Visibility.Hidden
                GrdGen2.Visibility = Visibility.Hidden
                GrdList.Visibility = Visibility.Hidden
                MsGrid.Visibility = Visibility.Hidden
                GrdVoiceInput.Margin = New Thickness(2, 0, 2, 2)
                Grid.SetRow(LbVoiceInput, 1)
                Grid.SetRow(GrdFloor, 2)
                Grid.SetRow(GrdRoutList, 1)
                ' Rows are removed from the highest index down so that each RemoveAt still finds
                ' its target. This needs at least 15 row definitions, and the four rows come back
                ' through the Add calls when Mini is left. A layout pass that stays in Mini (a floor
                ' change) leaves them alone.
                If LastMode <> 3 Then
                    GrdRoutList.RowDefinitions.RemoveAt(14)
                    GrdRoutList.RowDefinitions.RemoveAt(13)
                    GrdRoutList.RowDefinitions.RemoveAt(12)
                    GrdRoutList.RowDefinitions.RemoveAt(11)
                End If
                Grid.SetRowSpan(GrdRoutList, 11)
                Grid.SetRowSpan(LstRoutine, 14)
                BtRoutExplore.Visibility = Visibility.Hidden
                SpeedScroll.Visibility = Visibility.Hidden
                LbSpeed.Visibility = Visibility.Hidden
                bordListOptions.Visibility = Visibility.Collapsed
                BordVoice.Visibility = Visibility.Collapsed
                BordChoreo.Visibility = Visibility.Collapsed
                ChkExternal.IsEnabled = False
                ' While IsLoad is True, handlers that test it return at once, as FloorChange does.
                ' The forced External, voice and smart settings therefore do not start their own
                ' reconfiguration.
                IsLoad = True
                ChkExternal.IsChecked = False
                ChkVoiceOn.IsChecked = True
                ChkSmart.IsChecked = True
                IsLoad = False
                ' The design size for Mini is 520 wide by 400 high, giving a ratio of 1.3.
                FormatMainGrid(14, 12)
                MainHeight = 400 : MainWidth = 520
        End Select
        SetVoiceInput()
        'mode changes
        LastMode = LayoutMode
        ' Scaling is cleared before SetMainSize, which sets it again for the span of the resize.
        Scaling = False
        ' For example, List2 with advanced calls gives 1000 / 560 ≈ 1.786.
        MainRatio = MainWidth / MainHeight
        SetMainSize()
        TxtKey.Focus()

    End Sub
    ''' <summary>
    ''' The height is MainHeight times Scale, truncated. The width is derived from that height times
    ''' MainRatio, so the aspect of the design size is kept. The font is 11 at design height and
    ''' grows in proportion: at an actual height of 700 with MainHeight 560, 11 × 1.25 = 13.75
    ''' truncates to 13.
    ''' </summary>
    Private Sub SetMainSize()
        ' An error jumps to Errata, which only calls VBeep(0), so the steps after the failing one
        ' do not run.
        On Error GoTo Errata
        Scaling = True
        Me.Height = CInt(Int(MainHeight * Scale))
        Me.Width = CInt(Int(Me.Height * MainRatio))
        Me.FontSize = CInt(Int(11 * Me.ActualHeight / MainHeight))
        If RoutOpened > 0 Then Routines.RoutSize()
        If IsNothing(MP3Player) = False Then
            If MP3Player.IsVisible Then MP3Player.Resize()
        End If

        ' DrawSquare redraws the square at the new size with CStep set back to 0.
        CStep = 0
        DrawSquare()

        ' The reverse-formation panel is redrawn only when it is shown.
        If GrdRevForm.Visibility = Visibility.Visible Then RevFormation(0, 0, 0)
        Scaling = False
        Exit Sub

Errata:
        VBeep(0)
    End Sub
    ''' <summary>
    ''' Each move of the main window reruns MP3Player.Resize, but only when that window exists and
    ''' is visible.
    ''' </summary>
    Private Sub MainWindow_LocationChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        On Error Resume Next
        If IsNothing(MP3Player) = False Then
            If MP3Player.IsVisible Then MP3Player.Resize()
        End If
    End Sub
    ''' <summary>
    ''' Maps the floor options to FloorMode. Checkers without External gives 0, and 3D without
    ''' External gives 1. With External, checkers gives 2 if the external checkers option is set and
    ''' 4 otherwise, and 3D gives 3. Changes made while loading, while Immune is set or before
    ''' WinLoaded are ignored.
    ''' </summary>
    Private Sub FloorChange(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        If IsLoad Or Immune Or WinLoaded = False Then Exit Sub
        If OptCheckers.IsChecked Then
            If ChkExternal.IsChecked Then
                If OptExtCheckers.IsChecked Then
                    FloorMode = 2
                Else
                    FloorMode = 4
                End If
            Else
                FloorMode = 0
            End If
        Else
            If ChkExternal.IsChecked Then
                If OptExtCheckers.IsChecked = True Then
                    ' With 3D chosen for the main floor, the external checkers option is switched
                    ' to 3D. Immune makes any reentry into this handler from that switch return at
                    ' once.
                    Immune = True
                    OptExt3D.IsChecked = True
                    Immune = False
                End If
                FloorMode = 3
            Else
                FloorMode = 1
            End If
        End If
        SetFloorMode()
        GrdFloorOptions.Visibility = Visibility.Visible

    End Sub
    ''' <summary>
    ''' Modes 2 to 4 need DDDWindow. DDDExtern records its state: 0 means never shown, 1 hidden and
    ''' 2 showing. On first use the window is placed 100 pixels right of and below the main window
    ''' and opened with Show; later uses only toggle Visibility. Modes 0 and 1 hide it only if it
    ''' was ever shown.
    ''' </summary>
    Private Sub SetFloorMode()
        On Error Resume Next
        If FloorMode > 1 Then
            If DDDExtern = 0 Then
                DDDWindow.Left = Me.Left + 100
                DDDWindow.Top = Me.Top + 100
                DDDWindow.Show()
            Else
                DDDWindow.Visibility = Visibility.Visible
            End If
            DDDExtern = 2
        Else
            If DDDExtern > 0 Then
                DDDWindow.Visibility = Visibility.Hidden
                DDDExtern = 1
            End If
        End If
        SetVoiceInput()
        ' Each mode makes two ShowView calls: one of 1 or 2 for the main window, then one of 3 or
        ' 4 for DDDWindow. Modes 0 and 2 leave GlPrimary unchanged. Mode 1 points it at
        ' GlSecondary, and mode 4 points it at GlTertiary.
        Select Case FloorMode
            Case 0
                MenFloor.Source = ImgCheckers.Source
                ShowView(1)
                ShowView(3)
            Case 1 'default DDD
                MenFloor.Source = ImgDDD.Source
                ShowView(2)
                ShowView(3)
            Case 2 'Checkers on DDD Window
                MenFloor.Source = ImgCheckers.Source
                ShowView(1)
                ShowView(3)
            Case 3 'DDD on Main Window
                ShowView(2)
                ShowView(3)
            Case 4
                ShowView(1)
                ShowView(4)
        End Select

        ' ConfigureMain is rerun so that the voice input and layout reflect the new floor.
        ' LastMode already equals LayoutMode, so no mode transition is replayed.
        ConfigureMain()
    End Sub
    ''' <summary>
    ''' Modes 1 and 2 hide or show the main window's view buttons and View1. Modes 3 and 4 swap the
    ''' DDD window's floor image for its View2 and buttons. Only modes 2 and 4 change GlPrimary.
    ''' </summary>
    Private Sub ShowView(ByVal Mode As Integer)
        On Error Resume Next
        Select Case Mode
            Case 1
                BtViewN.Visibility = Visibility.Hidden
                BtViewS.Visibility = Visibility.Hidden
                BtViewW.Visibility = Visibility.Hidden
                BtViewE.Visibility = Visibility.Hidden
                View1.Visibility = Visibility.Hidden
            Case 2
                BtViewN.Visibility = Visibility.Visible
                BtViewS.Visibility = Visibility.Visible
                BtViewW.Visibility = Visibility.Visible
                BtViewE.Visibility = Visibility.Visible
                View1.Visibility = Visibility.Visible
                GlPrimary = GlSecondary
            Case 3
                DDDWindow.DDDFloor.Visibility = Visibility.Visible
                DDDWindow.BtViewN.Visibility = Visibility.Hidden
                DDDWindow.BtViewS.Visibility = Visibility.Hidden
                DDDWindow.BtViewW.Visibility = Visibility.Hidden
                DDDWindow.BtViewE.Visibility = Visibility.Hidden
                DDDWindow.View2.Visibility = Visibility.Hidden
            Case 4
                DDDWindow.DDDFloor.Visibility = Visibility.Hidden
                DDDWindow.BtViewN.Visibility = Visibility.Visible
                DDDWindow.BtViewS.Visibility = Visibility.Visible
                DDDWindow.BtViewW.Visibility = Visibility.Visible
                DDDWindow.BtViewE.Visibility = Visibility.Visible
                DDDWindow.View2.Visibility = Visibility.Visible
                GlPrimary = GlTertiary
        End Select
    End Sub
    ''' <summary>
    ''' Ignored while CrtMode is not 0. The mode comes from the sender's Name after its first three
    ''' characters, so a name such as "OptMini" yields "Mini" and LayoutMode 3. An unmatched suffix
    ''' leaves LayoutMode unchanged but still reruns ConfigureMain.
    ''' </summary>
    Private Sub LayoutChange(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        If CrtMode <> 0 Then Exit Sub
        Dim Sorc As System.Windows.Controls.RadioButton, CLayout As String
        Sorc = CType(e.Source, System.Windows.Controls.RadioButton)
        CLayout = Mid(Sorc.Name, 4)
        On Error Resume Next
        Select Case CLayout
            Case "Intro"
                ' Moving to Intro or Mini can require ReadyToQuit when BlockedInMode reports a
                ' block. A refusal jumps to Cancel, which only unchecks the sender, so LayoutMode
                ' and the layout stay as they were.
                If BlockedInMode("Intro") Then
                    If ReadyToQuit() = False Then GoTo Cancel
                End If
                LayoutMode = 0
            Case "ListMode"
                LayoutMode = 1
            Case "LabelMode"
                LayoutMode = 2
            Case "Mini"
                If BlockedInMode("Mini") Then
                    If ReadyToQuit() = False Then GoTo Cancel
                End If
                LayoutMode = 3
        End Select

        ConfigureMain()
        LastListCalls = ""
        ListCalls(-1)
        Exit Sub
Cancel:
        Sorc.IsChecked = False
    End Sub
    ''' <summary>
    ''' Two confirmations can stop the reset before anything changes. In Append/Insert mode (MAppIns
    ''' &gt; 0), a reply of MsgCode 3 cancels, and ReadyToQuit can also refuse. After that, the
    ''' program, the autocaller, the routine, the stack, the timers and the split state are all
    ''' cleared.
    ''' </summary>
    Public Sub ResetSquare()
        On Error Resume Next
        If MAppIns > 0 Then
            Msg = "Exit Append/Insert mode?"
            CallMessage(2, 12, 3, "Reset Square", "")
            If MsgCode = 3 Then Exit Sub
        End If
        If ReadyToQuit() = False Then Exit Sub
        PrgOn(False)
        TestItem("CCC")
        TestItem("RRR")
        TxtRollCode.Text = ""
        GetShadows("")
        AutoMode = 0
        MarkLab(AutoMode)
        GrdAutoCall.Visibility = Visibility.Hidden
        ' A Tag of "0" marks the autocaller image as paused. It is set back to the running image
        ' and Tag "1" so that the next click offers to pause.
        If Image9.Tag.ToString = "0" Then
            Image9.Tag = "1"
            Image9.Source = ImgRunning.Source
            Image9.ToolTip = "PAUSE AUTOCALLER"
        End If
        If PlayerLoaded = True Then Player.BtDemo.Background = Brushes.LightGray
        Reps = 0 : RMode = 0 : IsCustom = 0
        LbCopyRight.Visibility = Visibility.Hidden
        BtFloorCopy.Visibility = Visibility.Visible
        BtRandomCall.Visibility = Visibility.Visible
        DrawScroll.Visibility = Visibility.Visible
        WMoved = False
        RoutReset()
        ModeReset(False)
        StackOnOff(True)
        HidePanels()
        GrdMsg.Visibility = Visibility.Hidden
        ' A label still reading "START VOICE" keeps its prompt, and any other content is cleared.
        If LbVoiceInput.Content.ToString <> "START VOICE" Then LbVoiceInput.Content = ""
        CallBlock = False
        SetStack(0)
        StackTimer.Stop()
        ExTimer.Stop()
        SetVisibility(False)
        SplitOn = False : SplitCodeStart = "" : SPLEnds = "" : SPLMode = False
        FlowReset()
        ' HexMode -1 selects the normal square path. The other values take the hex path, which
        ' switches hex off and reinitialises the formation with InitForm(2).
        Select Case HexMode
            Case -1
                ZReset()
                YOpen(0)
                ' ChatBlock is held True while ListFGroups and ActClick run and released
                ' afterwards. CPMode picks 1 or 0 as ActClick's first argument.
                ChatBlock = True
                ListFGroups(1, 2, 2)
                If CPMode Then
                    ActClick(1, 1)
                Else
                    ActClick(0, 1)
                End If
                ChatBlock = False
            Case Else
                HexOnOff()
                HexZOn(0)
                HexSLab4.Visibility = Visibility.Hidden
                HexActClick(0, False)
                InitForm(2)
        End Select
    End Sub
End Class
