' Drives call playback from the DrawScroll slider, the secondary SharpGL floor view, and voice and
' window commands for the main window. A mouse-down on the slider sets IsDraw, so value changes
' move CStep and redraw. Releasing near either end shows a button that steps LstRoutine to the
' next or previous call. DDDSquare turns the ExFrames data for CStep into a fixed-width text in
' GlMsg and passes it to DDDUpdate, while the tilt buttons, floor-grid clicks and ViewTimer move
' VScroll and HScroll in steps of 9. VoiceCmdReceived routes a command ID to patter sequences,
' global buttons or direct moves, relaying to chat by the Chat level, and RevOnOff saves and
' restores routine state around reverse mode.
Imports SharpGL
Imports SharpGL.WPF
Imports System
Imports System.Math
Imports System.Data
Imports System.Media
Imports System.Timers
Imports System.Linq
Imports System.Windows
Imports System.Xml.Linq
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Security.Cryptography

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private StatusText As String

    ''' <summary>
    ''' Marks the slider as user-dragged only while Exec is 0 and neither MRun nor MLoad is set, so
    ''' later value changes redraw only when nothing else is driving playback.
    ''' </summary>
    Private Sub DrawScroll_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles DrawScroll.PreviewMouseDown
        On Error Resume Next
        If Exec = 0 And MRun = False And MLoad = False Then
            IsDraw = True
        End If
    End Sub

    Private Sub DrawScroll_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles DrawScroll.ValueChanged

        On Error Resume Next

        'Synchro Sliders
        If Immune = False Then
            DDDWindow.DDDScroll.Value = DrawScroll.Value
        End If

        ' Redraws only between a user mouse-down and mouse-up, and never while IsLoad is set. CInt
        ' rounds half to even, so a value of 12.5 gives CStep 12 and 13.5 gives 14.
        If IsDraw = True And IsLoad = False Then
            CStep = CInt(DrawScroll.Value)

            DrawSquare()

        End If

    End Sub

    Private Sub DrawScroll_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles DrawScroll.PreviewMouseUp

        On Error Resume Next

        IsDraw = False

        ' Thresholds come from the rounded value and strict comparisons. For example, with Maximum
        ' 200 the limits are 10 and 190: a value of 8 shows the previous button, 195 shows the
        ' next button, and exactly 10 or 100 hides both.
        Select Case CInt(DrawScroll.Value)
            Case Is < CInt(DrawScroll.Maximum * 5 / 100) 'First 5% of the total length of call (This is approximative)
                ShowBtSlide(1)
            Case Is > CInt(DrawScroll.Maximum * 95 / 100) 'Last 5%
                ShowBtSlide(2)
            Case Else
                ShowBtSlide(0) 'hide both
        End Select

    End Sub

    ''' <summary>
    ''' Both buttons are hidden first, so at most one is ever visible. Any Mode other than 1 or 2
    ''' leaves both hidden.
    ''' </summary>
    Private Sub ShowBtSlide(Mode As Integer)

        On Error Resume Next

        BtSlidePrev.Visibility = Windows.Visibility.Hidden
        BtSlideNext.Visibility = Windows.Visibility.Hidden

        Select Case Mode
            Case 1
                BtSlidePrev.Visibility = Windows.Visibility.Visible
            Case 2
                BtSlideNext.Visibility = Windows.Visibility.Visible
        End Select

    End Sub

    ''' <summary>
    ''' Loads the neighbouring call when the slider is in its first or last 5%, measured on the
    ''' unrounded value. After moving forward, the slider goes back to Minimum so the new call plays
    ''' from its start. After moving back, it goes to Maximum so play continues from the end.
    ''' </summary>
    Private Sub DrawScrollButtons()

        Dim LbIndex As Integer = LstRoutine.SelectedIndex

        Dim SliderMax As Double = DrawScroll.Maximum

        On Error Resume Next

        ' With a zero Maximum both thresholds are 0 and neither case can match, so leaving early
        ' just skips the work.
        If SliderMax = 0 Then Exit Sub

        Select Case DrawScroll.Value 'Have we reached beginning or the end of the call? If yes, load the previous or next call
            Case Is > SliderMax * 95 / 100
                ' The list moves forward only while the index is below Count - 2. For example,
                ' with 10 items, index 7 moves to 8, and index 8 stays.
                If LbIndex < LstRoutine.Items.Count - 2 Then
                    LstRoutine.SelectedIndex = LbIndex + 1
                    DrawScroll.Value = DrawScroll.Minimum
                End If
            Case Is < SliderMax * 5 / 100
                ' Moving back needs an index above 2, so index 3 is the lowest position that can
                ' step to a previous item.
                If LbIndex > 2 Then
                    LstRoutine.SelectedIndex = LbIndex - 1
                    DrawScroll.Value = SliderMax
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Both slide buttons call the same method. The slider position decides the direction, not
    ''' which button was pressed.
    ''' </summary>
    Private Sub BtSlideNext_Click(sender As Object, e As RoutedEventArgs) Handles BtSlideNext.Click
        On Error Resume Next
        DrawScrollButtons()
    End Sub

    Private Sub BtSlidePrev_Click(sender As Object, e As RoutedEventArgs) Handles BtSlidePrev.Click
        On Error Resume Next
        DrawScrollButtons()
    End Sub

    ''' <summary>
    ''' Sets up the secondary GL context with depth testing, colour-tracked materials and one
    ''' spotlight. It then installs a 45 degree, square-aspect projection clipped from 0.5 to 200,
    ''' and makes this context the one the shared drawing routines use.
    ''' </summary>
    Private Sub ViewInit(sender As Object, args As SharpGL.SceneGraph.OpenGLEventArgs)
        ' VB sizes the array by its upper bound, so this gives four elements, 0 to 3, matching the
        ' x, y, z, w values the light calls need.
        Dim LightVector(3) As Integer

        On Error Resume Next

        GlSecondary = args.OpenGL

        GlSecondary.ClearColor(0.25F, 0.25F, 0.4F, 1.0F)
        GlSecondary.ClearDepth(1.0)
        GlSecondary.Enable(OpenGL.GL_DEPTH_TEST)

        GlSecondary.Enable(OpenGL.GL_COLOR_MATERIAL)

        GlSecondary.ColorMaterial(OpenGL.GL_FRONT_AND_BACK, OpenGL.GL_AMBIENT_AND_DIFFUSE)
        GlSecondary.Enable(OpenGL.GL_LIGHTING)
        GlSecondary.Enable(OpenGL.GL_LIGHT0)

        LightVector(0) = 10
        LightVector(1) = 10
        LightVector(2) = 10
        ' A w of 1 makes GL_LIGHT0 a positional light at (10, 10, 10). It is then aimed along (-1,
        ' -1, -1) towards the origin, with a 40 degree cone and a falloff exponent of 4.
        LightVector(3) = 1
        GlSecondary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_POSITION, LightVector)
        LightVector(0) = -1
        LightVector(1) = -1
        LightVector(2) = -1
        GlSecondary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_DIRECTION, LightVector)
        GlSecondary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_CUTOFF, 40)
        GlSecondary.Light(OpenGL.GL_LIGHT0, OpenGL.GL_SPOT_EXPONENT, 4)

        GlSecondary.Viewport(0, 0, 333, 333) 'Sets the same viewport as GL1, then I can just switch object
        GlSecondary.MatrixMode(OpenGL.GL_PROJECTION)
        GlSecondary.LoadIdentity()
        GlSecondary.Perspective(45.0F, 1.0F, 0.5F, 200.0F)
        GlSecondary.MatrixMode(OpenGL.GL_MODELVIEW)
        GlSecondary.LoadIdentity()
        GlSecondary.MakeCurrent() 'Claims these instructions for OpenGL object 1, and lets me set the instruction on module 3DLogic

        ' ViewDraw only renders when GlPrimary is the same object as the context raising the
        ' event. Without this assignment the view would never draw.
        GlPrimary = GlSecondary 'Sets which OpenGL object is 3DLogic adjusted to use, 1 or 2.

    End Sub

    ''' <summary>
    ''' Frames raised for any context other than GlPrimary are ignored, as are frames while View1 is
    ''' hidden.
    ''' </summary>
    Private Sub ViewDraw(sender As Object, args As SharpGL.SceneGraph.OpenGLEventArgs)

        On Error Resume Next
        ' Each frame redraws the display lists that DDDUpdate compiled into this view's context.
        If View1.IsVisible And GlPrimary Is args.OpenGL Then DDDDraw(View1, VScroll, HScroll)

    End Sub

    ''' <summary>
    ''' Each dancer adds eight digits to GlSetString: a two-digit dancer number, a two-digit pattern
    ''' code, and two-digit X and Y values computed as coordinate / 100 + 10. For example, dancer 12
    ''' with pattern 5 at (300, -500) gives "12051305". DBusy is raised for the duration of the
    ''' build.
    ''' </summary>
    Private Sub DDDSquare()

        Dim GlSetString As String = ""

        Dim i As Integer
        Dim VLng As Integer
        Dim Pat As Integer
        Dim m As Double
        Dim Exnx As Integer
        Dim Exny As Integer
        Dim prM As Integer
        Dim nxM As Integer

        On Error Resume Next
        'prM/nxM = either picture before/next or movement (anim) depending on logic

        If LbSpeed.Foreground Is Brushes.White Then 'The label is not active, we limit the refresh
            ' A white LbSpeed throttles redraws. When not running, it is turned black and drawing
            ' continues. While running, even steps are skipped unless CStep equals CallLen. For
            ' example, CStep 6 gives Int(3) * 2 = 6 and returns, while CStep 7 gives 6 and is
            ' drawn.
            Select Case MRun
                Case False
                    LbSpeed.Foreground = Brushes.Black
                Case True
                    If CStep <> CallLen And Int(CStep / 2) * 2 = CStep Then Exit Sub 'Refresh every two if = call is running
            End Select
        End If

        ' Because errors resume at the next line, DBusy is reset at the end even if a step in
        ' between fails.
        DBusy = True

        If DcNum = 8 Then 'Float Formula for flow in DDD
            m = (FlowRate / 4900) * Scale
        Else
            m = (FlowRate / 7000) * Scale
        End If

        'Build DDD string
        For i = 1 To DcNum

            ' In heads-only or CPMode display, dancers 12, 14, 22 and 24 skip the frame data and
            ' get pattern 00 with both coordinates set to 99.
            If (ChkHeadsOnly.IsChecked Or CPMode = True) = True Then 'CP
                Select Case ExDancer(i)
                    Case 12, 14, 22, 24
                        GlSetString = GlSetString & Format(ExDancer(i), "00") & "009999"
                        Continue For
                    Case Else

                End Select
            End If


            ' With ExIterate 2 and a previous frame, the shown position is the midpoint of steps
            ' CStep - 1 and CStep. Storing the Double in an Integer rounds half to even, so 300
            ' and 401 give 350.5, stored as 350.
            If CStep > 0 And ExIterate = 2 Then 'interpolate
                Exnx = (ExFrames(CStep, i, 0) + ExFrames(CStep - 1, i, 0)) * 0.5
                Exny = (ExFrames(CStep, i, 1) + ExFrames(CStep - 1, i, 1)) * 0.5
                prM = ExFrames(CStep - 1, i, 2) 'prM = pre (frame before) Move/Pattern code
                nxM = ExFrames(CStep, i, 2) 'nxM = next (frame after) Move/Pattern code

                ' Codes one apart keep the previous code. A gap under 16 takes the average. A
                ' larger gap adds 32 before halving, e.g. prM 30, nxM 2 gives Int((30 + 2 +
                ' 32) * 0.5) = 32.
                Select Case nxM - prM
                    Case Is = -1, 0, 1
                        Pat = prM
                    Case Else
                        ' The two branches are mirror images, so only the size of the gap matters,
                        ' not which code is larger.
                        If nxM > prM Then
                            If nxM - prM < 16 Then
                                Pat = Int((prM + nxM) * 0.5)
                            Else
                                Pat = Int((prM + nxM + 8 * 4) * 0.5)
                            End If
                        Else
                            If prM - nxM < 16 Then
                                Pat = Int((prM + nxM) * 0.5)
                            Else
                                Pat = Int((prM + nxM + 8 * 4) * 0.5)
                            End If
                        End If
                End Select
            Else
                ' Used at CStep 0, where there is no earlier frame to blend with, and whenever
                ' ExIterate is not 2.
                Exnx = ExFrames(CStep, i, 0)
                Exny = ExFrames(CStep, i, 1)
                Pat = ExFrames(CStep, i, 2)
            End If

            ' Exnx / 100 is floating-point division, and Format rounds the result to two digits.
            ' Coordinates within about ±1000 keep each field two characters wide, so the fixed
            ' eight-character layout holds.
            GlSetString = GlSetString & _
            "" & _
            Format(ExDancer(i), "00") & _
            Format(Pat, "00") & _
            Format(Exnx / 100 + 10, "00") & _
            Format(Exny / 100 + 10, "00") & _
            ""

        Next

        GlMsg = GlSetString 'To start the Display call in RenderScene, and LBMsg display

        MarkAsActive(True)
        ' The new GlMsg is rendered with the current tilt values, so a tilt change made meanwhile
        ' stays in effect.
        DDDUpdate(View1, VScroll, HScroll)

        DBusy = False

    End Sub

    ''' <summary>
    ''' Dispatches on the sender's Name. N raises VScroll by 9 while it is below 0, S lowers it
    ''' while above -90, and W and E move HScroll by 9 within -180 to 180. For example, VScroll -9
    ''' becomes 0 on N, and a further N changes nothing.
    ''' </summary>
    Private Sub DDDTilt(sender As Object, e As RoutedEventArgs)
        Dim TempButton As Button

        On Error Resume Next

        TempButton = DirectCast(sender, Button)

        Select Case TempButton.Name
            Case "BtViewN"
                If VScroll < 0 Then
                    VScroll = VScroll + 9
                    DDDUpdate(View1, VScroll, HScroll)
                End If
            Case "BtViewS"
                If VScroll > -90 Then
                    VScroll = VScroll - 9
                    DDDUpdate(View1, VScroll, HScroll)
                End If
            Case "BtViewW"
                If HScroll > -180 Then
                    HScroll = HScroll - 9
                    DDDUpdate(View1, VScroll, HScroll)
                End If
            Case "BtViewE"
                If HScroll < 180 Then
                    HScroll = HScroll + 9
                    DDDUpdate(View1, VScroll, HScroll)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Splits the grid into zones, measuring both axes against ActualWidth. A click in the middle
    ''' 30% to 70% square resets the view to VScroll -63 and HScroll 0. Edge bands under 25% or over
    ''' 75% pick a direction, and corners or the gaps between zones do nothing.
    ''' </summary>
    Private Sub GrdFloorTop_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles GrdFloorTop.MouseDown

        Dim Quest As Integer
        Dim BtnSpd As Integer
        Dim CrsX As Integer
        Dim CrsY As Integer
        Dim LMax As Integer

        On Error Resume Next

        CrsX = e.GetPosition(GrdFloorTop).X
        CrsY = e.GetPosition(GrdFloorTop).Y
        LMax = GrdFloorTop.ActualWidth

        'Cursor in Center
        If CrsX > LMax * 0.3 And CrsX < LMax * 0.7 Then
            If CrsY > LMax * 0.3 And CrsY < LMax * 0.7 Then
                VScroll = -63
                HScroll = 0
                DDDUpdate(View1, VScroll, HScroll)
                Exit Sub
            Else
                If CrsY < LMax * 0.25 Then Quest = 2 'North
                If CrsY > LMax * 0.75 Then Quest = 1 'South
            End If
        End If

        If CrsY > LMax * 0.3 And CrsY < LMax * 0.7 Then
            If CrsX < LMax * 0.25 Then Quest = 3 'West
            If CrsX > LMax * 0.75 Then Quest = 4 'East
        End If

        If Quest > 0 Then
            ' The direction is encoded in the interval itself, as 150 + Quest, for ViewTimer_Tick
            ' to read back. For example, with a width of 400 a click at (200, 50) gives Quest 2
            ' and a 152 ms interval.
            ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 150 + Quest)
            ViewTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' The Milliseconds of the interval selects the job. A 50 ms interval copies GrdFloor once and
    ''' stops. Intervals of 151 to 154 repeat the matching 9-unit tilt on every tick until the limit
    ''' is reached, then stop without a final redraw.
    ''' </summary>
    Private Sub ViewTimer_Tick(sender As Object, e As EventArgs)

        On Error Resume Next

        Select Case ViewTimer.Interval.Milliseconds
            Case Is = 50
                CopyGrid("GrdFloor", 1, True)
                ViewTimer.Stop()
            Case Is = 151 'move N
                If VScroll > -90 Then
                    VScroll = VScroll - 9
                Else
                    ViewTimer.Stop()
                    Exit Sub
                End If
                DDDUpdate(View1, VScroll, HScroll)
            Case Is = 152 'move S
                If VScroll < 0 Then
                    VScroll = VScroll + 9
                Else
                    ViewTimer.Stop()
                    Exit Sub
                End If
                DDDUpdate(View1, VScroll, HScroll)
            Case Is = 153 'move W
                If HScroll > -180 Then
                    HScroll = HScroll - 9
                Else
                    ViewTimer.Stop()
                    Exit Sub
                End If
                DDDUpdate(View1, VScroll, HScroll)
            Case Is = 154 'move E
                If HScroll < 180 Then
                    HScroll = HScroll + 9
                Else
                    ViewTimer.Stop()
                    Exit Sub
                End If
                DDDUpdate(View1, VScroll, HScroll)
        End Select

    End Sub

    ''' <summary>
    ''' Stopping here means a held mouse button keeps turning the view, and releasing it ends the
    ''' turn at the current angle.
    ''' </summary>
    Private Sub GrdFloorTop_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles GrdFloorTop.MouseUp

        ViewTimer.Stop()

    End Sub

    Private Sub BtCloseWaitMsg_Click(sender As Object, e As RoutedEventArgs) Handles BtCloseWaitMsg.Click
        On Error Resume Next
        GrdMsg.Visibility = Windows.Visibility.Hidden
        ' Hiding the message also resets MAppIns to 0.
        MAppIns = 0
    End Sub

    ''' <summary>
    ''' Ignores input while a run is active or the explore or shadow overlays are shown. In chat
    ''' mode it also ignores patter IDs above 1500. Otherwise the spoken text is shown, and the ID
    ''' is routed to patter, globals or direct moves.
    ''' </summary>
    Sub VoiceCmdReceived(ByVal CmdID As Integer, ByVal Speak As String)

        Dim i As Integer
        Dim Dn As Integer
        Dim VCmd As String
        Dim PatText As String
        Dim Select1 As String

        On Error Resume Next

        VCmd = ""

        'Voice cmds are built differently - Just relay
        If MRun = True Or HexMRun = True Or GrdExplore.Visibility = Windows.Visibility.Visible Or GrdAllShadow.Visibility = Windows.Visibility.Visible Then
            LbVoiceInput.Content = ""
            Exit Sub
        ElseIf CmdID > 1500 And Chat > 0 Then 'Only show voice cmds relating to main Call page in chat mode
            LbVoiceInput.Content = ""
            Exit Sub
        Else
            LbVoiceInput.Content = Speak 'Not a command, but a sentence to be interpreted
        End If

        ' ID 1020 replays the last remembered command once and then clears the memory. IDs below
        ' 1000 are remembered. If nothing is stored, 1020 goes on as a direct move.
        If CmdID = 1020 And LastVoiceCmd <> 0 Then 'Stop
            CmdID = LastVoiceCmd
            LastVoiceCmd = 0
        ElseIf CmdID < 1000 Then
            LastVoiceCmd = CmdID
        End If

        Select Case CmdID
            Case Is > 1500 'Patter Calls
                PatText = ""

                Dim Ds3 As New DataSet
                Select1 = "SELECT * FROM Patter WHERE ID = " & CmdID & ";"
                Dim Sqladap1 As New OleDbDataAdapter(Select1, Connection)
                Sqladap1.Fill(Ds3, "Patter")
                ' If no Patter row exists, the error is skipped and PatText stays empty, so the
                ' "#" test below fails and nothing is queued.
                PatText = Ds3.Tables("Patter").Rows(0).Item(1).ToString

                ' The first 20 characters hold five four-digit move IDs, at positions 1, 5, 9, 13
                ' and 17. For example, "0150011200000000000#" queues moves 150 and 112, and the
                ' zero fields are skipped.
                If Mid(PatText, 21, 1) = "#" Then 'Moves are encoded
                    For i = 1 To 17 Step 4
                        Dn = CInt(Mid(PatText, i, 4))
                        VCmd = CallArray(Dn).FullName
                        If Dn > 0 Then AddToStack(SetMvIDFromVoice(Dn), VCmd)
                    Next
                End If


            ' IDs 1320 to 1323 do nothing. ID 1308 runs locally without relaying. In chat, 1302
            ' first needs ChatResetQuest to succeed. Other IDs are relayed as "WW" + index +
            ' four-digit ID + padded user name + "XYZ", and run locally only when Chat is below 2.
            Case 1300 To 1399 'Globals (As in MainWindow)
                Select Case CmdID
                    Case Is = 1320, 1321, 1322, 1323
                        Exit Select
                    Case Is = 1308
                        VoiceButtons(CmdID)
                    Case Is = 1302
                        If Chat > 0 Then
                            If ChatResetQuest() = False Then Exit Sub
                        End If
                        VoiceButtons(CmdID)
                    Case Else
                        If Chat > 0 Then
                            ChatSend("WW" & ChatGetLInd() & Format(CmdID, "0000") & UserName.PadRight(15) & "XYZ")
                        End If
                        If Chat < 2 Then
                            VoiceButtons(CmdID)
                        End If
                End Select
                Exit Sub

            Case Else 'Direct Moves
                ' The display name is taken before 1196 and 1197 are remapped, so the queued move
                ' keeps the spoken call's name while using the substituted ID.
                VCmd = CallArray(CmdID).FullName

                Select Case CmdID 'Replace
                    Case 1196
                        CmdID = 1150
                    Case 1197
                        CmdID = 1160
                    Case 1303
                        If Chat = 2 Then
                            ChatSend("WW" & ChatGetLInd() & "1303" & UserName.PadRight(15) & "XYZ")
                            Exit Sub
                        End If
                End Select

                ' Chat level 2 only relays. Level 1 queues locally and also sends "CC" with the
                ' seven-digit move ID. Level 0 only queues.
                If Chat < 2 Then
                    AddToStack(SetMvIDFromVoice(CmdID), VCmd)
                End If

                If Chat = 1 Then
                    ChatSend("CC" & Format(SetMvIDFromVoice(CmdID), "0000000"))
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Turns a call ID into a move ID. IDs above 1099 become id * 1000 + 997, with CPMode first
    ''' swapping in the substitute's first four digits. IDs 1001 to 1099 become (id - 20) * 1000 +
    ''' 998, and the rest become id * 1000. For example, 1150 gives 1150997, 1050 gives 1030998, and
    ''' 150 gives 150000.
    ''' </summary>
    Private Function SetMvIDFromVoice(ByVal id As Integer) As Integer

        On Error Resume Next

        Select Case id
            Case 0
                Return (0)
            Case Is > 1099
                If CPMode = True Then
                    id = CInt(Mid(CPSubstituteActID(id), 1, 4))
                    ' A CP substitute of 0 yields move ID 0 instead of 997.
                    If id = 0 Then Return (0)
                End If
                Return (id * 1000 + 997)
            Case Is > 1000
                Return ((id - 20) * 1000 + 998)
            Case Else
                Return (id * 1000)
        End Select

    End Function

    Private Sub ImgVoicePause_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ImgVoicePause.MouseDown
        On Error Resume Next
        ToWinVoice("pausefalse")
    End Sub

    Private Sub ImgVoiceListen_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ImgVoiceListen.MouseDown
        On Error Resume Next
        ToWinVoice("pausetrue")
    End Sub

    ''' <summary>
    ''' Mode 0 hides the bar and, once voice has been loaded, runs mode 3. Mode 3 sends "end" and,
    ''' if ChkVoiceOn is ticked, runs mode 1, which shows the start bar again. Mode 2 sends "start"
    ''' the first time and "pausefalse" after that.
    ''' </summary>
    Sub VoiceMode(ByVal Mode As Integer)

        On Error Resume Next

        Select Case Mode

            Case 0 'Close
                GrdVoiceInput.Visibility = Windows.Visibility.Hidden
                If VoiceLoaded = True Then VoiceMode(3)

            Case 1 'Set Green bar
                GrdVoiceInput.Visibility = Windows.Visibility.Visible
                LbVoiceInput.Content = "START VOICE"
                LbVoiceInput.ToolTip = "CLICK TO START VOICE RECOGNITION"
                LbVoiceEnd.Visibility = Windows.Visibility.Hidden
                LbWinCmds.Visibility = Windows.Visibility.Hidden
                ImgVoiceListen.Visibility = Windows.Visibility.Hidden
                ImgVoicePause.Visibility = Windows.Visibility.Hidden

            Case 2 'Start Voice
                TestItem("Start Voice")
                LbVoiceInput.Content = ""
                LbVoiceInput.ToolTip = "VOICE COMMAND RECOGNIZED"
                LbVoiceEnd.Visibility = Windows.Visibility.Visible
                LbWinCmds.Visibility = Windows.Visibility.Visible
                ImgVoiceListen.Visibility = Windows.Visibility.Visible
                ImgVoicePause.Visibility = Windows.Visibility.Visible

                If VoiceLoaded = True Then
                    ToWinVoice("pausefalse")
                Else
                    ToWinVoice("start")
                    VoiceLoaded = True
                End If

            Case 3 'Close
                ToWinVoice("end")
                If ChkVoiceOn.IsChecked = True Then VoiceMode(1)

        End Select

    End Sub

    Private Sub SetVoiceInput()

        Dim CIsWhite As Boolean

        On Error Resume Next

        ' Layouts 1 and 2 always use white text. Layouts 0 and 3 use white only for FloorMode 1 or
        ' 3. Any other LayoutMode leaves CIsWhite False, giving black text.
        Select Case LayoutMode
            Case 1, 2
                CIsWhite = True 'Text should be white
            Case 0, 3
                If FloorMode = 1 Or FloorMode = 3 Then
                    CIsWhite = True
                Else
                    CIsWhite = False
                End If
        End Select

        Select Case CIsWhite
            Case True
                LbVoiceInput.Foreground = Brushes.White
                LbVoiceEnd.Foreground = Brushes.White
                LbVoiceEnd.BorderBrush = Brushes.White
                LbWinCmds.Foreground = Brushes.White
                LbWinCmds.BorderBrush = Brushes.White
            Case False
                LbVoiceInput.Foreground = Brushes.Black
                LbVoiceEnd.Foreground = Brushes.Black
                LbVoiceEnd.BorderBrush = Brushes.Black
                LbWinCmds.BorderBrush = Brushes.Black
                LbWinCmds.Foreground = Brushes.Black
        End Select

        'Voice
        Select Case LayoutMode
            ' Each layout places the voice bar with its own margin. Layouts 0 and 3 make its
            ' background transparent, while layouts 1 and 2 leave the background as it is and send
            ' "color".
            Case 1, 2
                GrdVoiceInput.Margin = New Thickness(6, 12, 6, -12)
                ToWinVoice("color")
            Case 0
                GrdVoiceInput.Margin = New Thickness(6, -6, 6, 6)
                GrdVoiceInput.Background = Brushes.Transparent
            Case 3
                GrdVoiceInput.Margin = New Thickness(6, -38, 6, 38)
                GrdVoiceInput.Background = Brushes.Transparent
        End Select


    End Sub

    Private Sub LstWinCmds_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles LstWinCmds.MouseUp

        Dim LbID As Integer

        On Error Resume Next

        ' The first two entries, and no selection at -1, just close the list. Other entries follow
        ' the same chat rules as the global voice commands: relay when Chat is above 0, run
        ' locally when Chat is below 2, and for 1302 require ChatResetQuest first.
        Select Case LstWinCmds.SelectedIndex

            Case Is < 2
                LstWinCmds.Visibility = Windows.Visibility.Hidden

            Case Else
                LbID = DirectCast(LstWinCmds.Items(LstWinCmds.SelectedIndex), ListItem).ListItemID
                If Chat > 0 And LbID = 1302 Then
                    If ChatResetQuest() = False Then Exit Sub
                End If
                If Chat > 0 Then
                    ChatSend("WW" & ChatGetLInd() & Format(LbID, "0000") & UserName.PadRight(15) & "XYZ")
                End If
                If Chat < 2 Then
                    VoiceButtons(LbID)
                End If

        End Select

    End Sub

    Private Sub BtRevCall_Click(sender As Object, e As RoutedEventArgs) Handles BtRevCall.Click

        On Error Resume Next

        ModeSet("Rev")

    End Sub

    ''' <summary>
    ''' Entering saves the current orientation, formation and routine position in control Tags,
    ''' copies the eight V positions into the P arrays, and loads the reverse view. Leaving clears
    ''' those Tags and re-initialises the routine at the saved index minus 1.
    ''' </summary>
    Private Sub RevOnOff(ByVal Mode As Boolean)

        Dim Mx As Integer

        On Error Resume Next

        Select Case Mode

            Case False
                PrgOn(False)
                CrtMode = 0
                RMode = 0
                Exec = 0
                GrdRevMode.Visibility = Windows.Visibility.Hidden
                GrdRevForm.Visibility = Windows.Visibility.Hidden
                GetShadows("")
                ' The Tag holds the list index saved on entry. For example, an index of 5 gives
                ' InitRoutine(4), while 2 gives 1 and is skipped. Resetting the Tag to "0" below
                ' makes a repeated close skip re-initialisation.
                Mx = CInt(BtRevCall.Tag.ToString) - 1
                If Mx > 1 Then
                    InitRoutine(Mx)
                End If
                'Clear Tag Fields
                ComRevTurns.Items.Clear()
                ChkRevFlip.Tag = "0"
                GrdRevForm.Tag = "0"
                GrdRevMode.Tag = ""
                LstRevCalls.Tag = ""
                BtRevCall.Tag = "0"
                ClearKeyFields(1)
                TxtLong.Text = ""
                TxtMatch.Text = ""

            Case True
                ' An index of at least 1 is needed because the Tag is read from the item before
                ' the selected one, SelectedIndex - 1.
                If LstRoutine.SelectedIndex < 1 Then
                    VBeep(5)
                    Exit Sub
                End If
                If BlockedInMode("RevOnOff") = True Then
                    VBeep(5)
                    Exit Sub
                End If

                ModeReset(True)
                ResetRevLabels("")
                ChkRevFlip.Tag = CStr(Flipped) 'Tag is for storing purpose, but text is string.  Will have to convert to Int when compare
                ' The four values are joined as text, not added, since CStr returns strings.
                GrdRevMode.Tag = CStr(RotB) + CStr(RotG) + CStr(BPlace) + CStr(GPlace)
                GrdRevForm.Tag = CStr(SquForm)
                LstRevCalls.Tag = DirectCast(LstRoutine.Items.Item(LstRoutine.SelectedIndex - 1), ListItem).ListItemTag
                BtRevCall.Tag = CStr(LstRoutine.SelectedIndex)
                TurnID = "00"
                CrtMode = 11
                GrdRevMode.Visibility = Windows.Visibility.Visible
                GrdRevForm.Visibility = Windows.Visibility.Visible

                RevFormation(0, 0, 0)
                GetShadows("ROFBI")
                For Mx = 1 To 8
                    PLeft(Mx) = VLeft(Mx)
                    PTop(Mx) = VTop(Mx)
                    PTag(Mx) = VTag(Mx)
                Next
                RoutBackup()
                RevLoad()
                ClearKeyFields(1)

        End Select

    End Sub

    ''' <summary>
    ''' Closing the panel leaves reverse mode through the same restore path as RevOnOff(False).
    ''' </summary>
    Private Sub RevBtClose_Click(sender As Object, e As RoutedEventArgs) Handles RevBtClose.Click
        On Error Resume Next
        RevOnOff(False)
    End Sub

End Class
