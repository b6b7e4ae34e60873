' Plays a call back on screen step by step and handles the bookkeeping around it. ExStart picks
' the starting formation, works out the total playback time from the beats and speed, sets the
' first step and starts ExTimer. ExTimer_Tick then draws a step each time the stopwatch passes
' that step's due time, forward or in reverse, and hands over to ExFinish. ExFinish starts the
' next action (routine, auto call, stack or move timer) according to Exec, AutoMode and the run
' flags. UpdateVTags records end-of-call positions in VLeft/VTop/VTag, ExRelocateInSplit uses them
' to rebuild PLeft/PTop/PTag for a split formation, and SetCustomMoves appends an encoded move
' record for one call to CustMoves.
Imports System.IO.Ports
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports SharpGL
Imports Dorbevio.MainModule

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Builds the P arrays (left, top, tag) for slots 1 to 8 from the V arrays filled by
    ''' UpdateVTags. Dancers named in a relocation map take the positions stored for formation
    ''' DefID, and the rest keep their old place. On Error Resume Next passes over conversion
    ''' errors, so a bad digit leaves that entry unchanged.
    ''' </summary>
    Private Sub ExRelocateInSplit(ByVal DefID As Integer)

        Dim Dnc As Integer
        Dim F As Integer
        Dim RelocMap As String = ""
        Dim FTag As Integer, DcrNum As Integer, I As Integer
        Dim LineData As String = ""

        On Error Resume Next

        ' The second character of ActCode chooses form-data field 11 or 12 as the map; any other
        ' value leaves F at 0.
        Select Case Mid(ActCode, 2, 1)
            Case "3"
                F = 11
            Case "4"
                F = 12
        End Select
        RelocMap = GetFormData(DefID, F)

        'set reloc map for guys moving from 1,2 - change string
        For I = 1 To 2
            ' Each of the two map digits is mirrored by adding 4 and wrapping past 8, and the
            ' result is appended, so a map such as 27 becomes 2763 and names four slots.
            Dnc = CInt(Mid(RelocMap, I, 1)) + 4
            If Dnc > 8 Then Dnc = Dnc - 8
            RelocMap = RelocMap & Dnc
        Next I

        ' PTag -1 marks a slot as still free; the leftover pass below fills only such slots.
        For I = 1 To 8
            PLeft(I) = 0
            PTop(I) = 0
            PTag(I) = -1
        Next I

        For I = 1 To 8
            LineData = GetFormData(DefID, I)
            'is this dancer moving?
            For Dnc = 1 To 4
                If CInt(Mid(RelocMap, Dnc, 1)) = I Then
                    'move it to new place
                    PLeft(I) = CInt(Mid(LineData, 1, 4))
                    PTop(I) = CInt(Mid(LineData, 5, 4))
                    'what's Id in tag there?
                    For FTag = 1 To 8
                        ' The V entry already standing on the target spot supplies the dancer,
                        ' taken from its tag divided by 100, and the two-digit tag at character 9
                        ' of the form data replaces the rest. Zeroing VTag marks the entry as used
                        ' so the leftover pass skips it.
                        If VLeft(FTag) = PLeft(I) And VTop(FTag) = PTop(I) Then
                            DcrNum = VTag(FTag) / 100
                            PTag(I) = (DcrNum * 100) + CInt(Mid(LineData, 9, 2))
                            VTag(FTag) = 0
                            Exit For
                        End If
                    Next FTag
                    Exit For
                End If
            Next Dnc
        Next I

        'move leftovers
        For FTag = 1 To 8
            ' Each V entry among 1 to 8 not used above keeps its own position and tag and goes
            ' into the lowest free P slot; if only slots 3 and 7 were relocated, the first unused
            ' entry lands in slot 1.
            If VTag(FTag) > 0 Then
                For I = 1 To 8
                    If PTag(I) = -1 Then
                        PLeft(I) = VLeft(FTag)
                        PTop(I) = VTop(FTag)
                        PTag(I) = VTag(FTag)
                        VTag(FTag) = 0
                        Exit For
                    End If
                Next I
            End If
        Next FTag

    End Sub

    ''' <summary>
    ''' Appends to CustMoves a record for call c: J…K for a triangle move, Y…Z otherwise, each
    ''' holding a four-character move code, the call index as three digits and the call string. For
    ''' atom calls (ZMode 5 or 6) the call is first cut to the stored fraction.
    ''' </summary>
    Private Sub SetCustomMoves(ByVal c As Integer) 'we get last move from call and call index
        Dim MvPtr As Integer
        Dim PMove As Integer
        Dim UMove As String
        Dim SName As String, SList As String
        Dim MPtr As Integer, MCnt As Integer, DF As Integer
        Dim TCall As String
        Dim SrcPtr As Integer
        Dim BCnt As Integer
        Dim TStr As String
        Dim NewPtr As Integer
        Dim DLen As Integer

        MvPtr = CallInd(c)
        SName = CallStr(c)
        UMove = "0000"
        TStr = ""
        SList = ""

        If ZMode = 5 Or ZMode = 6 Then 'it is an atom call
            ' CMActs characters 9-10 (ZMode 5) or 11-12 (ZMode 6) hold the fraction in twelfths;
            ' 06 with CallLen 24 gives MvPtr 12, while 12 keeps the full length.
            If ZMode = 5 And Not CInt(Mid(CMActs, 9, 2)) = 12 Then MvPtr = Int(CInt(Mid(CMActs, 9, 2)) * CallLen / 12) ' no easy out as a 12th move
            If ZMode = 6 And Not CInt(Mid(CMActs, 11, 2)) = 12 Then MvPtr = Int(CInt(Mid(CMActs, 11, 2)) * CallLen / 12)
            If MvPtr < CallInd(c) Then
                TCall = SName & "Z"
                BCnt = Len(TCall)
                For MPtr = 1 To BCnt
                    Select Case Mid(TCall, MPtr, 1)
                        Case "P", "T", "L", "R", "S", "H", "C", "I"
                            For NewPtr = MPtr + 1 To Len(TCall)
                                Select Case Mid(TCall, NewPtr, 1)
                                    Case "P", "T", "L", "R", "S", "H", "C", "I", "Z"
                                        TStr = Mid(TCall, MPtr, NewPtr - MPtr)
                                        DLen = CInt(Right(TStr, 3))
                                        SrcPtr = SrcPtr + DLen
                                        Select Case SrcPtr
                                            Case Is < MvPtr
                                                SList = SList & TStr
                                            Case Is = MvPtr
                                                SList = SList & TStr
                                                GoTo SkipOut
                                            Case Is > MvPtr
                                                TStr = CallEditor.MacFraction(TStr, SrcPtr, MvPtr)
                                                SList = SList & TStr
                                                GoTo SkipOut
                                        End Select
                                        Exit For
                                End Select
                            Next NewPtr
                    End Select
                Next MPtr
SkipOut:
                ' The cut string and length replace the call, and the fraction is reset to 12 so a
                ' later pass sees a whole call and cuts nothing.
                CallStr(c) = SList
                CallInd(c) = MvPtr
                Select Case ZMode
                    Case 5
                        Mid(CMActs, 9, 2) = "12"
                    Case 6
                        Mid(CMActs, 11, 2) = "12"
                End Select
            End If
        End If

        ' Triangle moves record which CDancer slots hold the two dancers named by CPair, plus the
        ' first two characters of CDist.
        If CInt(CallAct(c)) > 4000 Then ' it is a triangle move
            For PMove = 1 To 2
                For MCnt = 1 To 8
                    If ExDancer(CInt(Mid(CPair, PMove, 1))) = CDancer(MCnt) Then
                        Mid(UMove, PMove, 1) = CStr(MCnt)
                        Exit For
                    End If
                Next MCnt
            Next PMove
            Mid(UMove, 3, 2) = Mid(CStr(CDist), 1, 2)
            CustMoves = CustMoves & "J" & UMove & Format(CallInd(c), "000") & CallStr(c) & "K"
        Else
            For PMove = 1 To 4
                If ZMode = 5 Or ZMode = 6 Then  ' atom call -ignore moves not in correct fraction
                    If Not CInt(Mid(CMActs, PMove, 1)) = ZMode Then
                        GoTo ZNext
                    End If
                End If
                ' Each moving dancer is looked up in CDancer; slots 5 to 8 fold onto 1 to 4 (slot
                ' 6 writes position 2) and the dancer's action digit goes there. A code still 0000
                ' means nothing moved, so no record is added.
                For MCnt = 1 To 8
                    If ExDancer(PMove) = CDancer(MCnt) Then
                        DF = MCnt
                        If DF > 4 Then DF = DF - 4
                        Mid(UMove, DF, 1) = Mid(CallAct(c), PMove, 1)
                        Exit For
                    End If
                Next MCnt
ZNext:
            Next PMove
            If Not UMove = "0000" Then
                CustMoves = CustMoves & "Y" & UMove & Format(CallInd(c), "000") & CallStr(c) & "Z"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Snapshots frame CallLen for 12 dancers: position plus a tag holding the dancer in the
    ''' hundreds, so dancer 3 with frame tag 5 gives 305, which ExRelocateInSplit reads back by
    ''' dividing by 100.
    ''' </summary>
    Private Sub UpdateVTags()

        Dim f As Integer

        On Error Resume Next

        For f = 1 To 12
            VLeft(f) = ExFrames(CallLen, f, 0)
            VTop(f) = ExFrames(CallLen, f, 1)
            VTag(f) = (ExDancer(f) * 100) + ExFrames(CallLen, f, 2)
        Next
    End Sub


    Private Sub ExStart()

        On Error Resume Next

        ' HexMode 4 and 5 fetch their formation here, which is why those cases do nothing in the
        ' dispatch further down.
        If HexMode > 3 Then HexZGetFormation()
        If HexMode > -1 And Not Exec = 13 Then UpdateVTags()
        If GrdExplore.Visibility = Windows.Visibility.Visible Then
            Sleep(1000)
        End If

        If IsCustom = 2 Then
            CustSteps = CustSteps + CallLen
        End If

        If HexMode = -1 Then
            If IsCustom = 19 Then
                CallEditor.TestResult(GetFormation)
                Return
            End If
        End If

        ' Inserts and IsCustom 1 skip animation: Exec is cleared and the end formation is taken at
        ' once for the current HexMode.
        If MAppIns = 1 Or IsCustom = 1 Then
            Exec = 0
            Select Case HexMode
                Case -1
                    If ZMode = 6 Then
                        CMGetFormation(CallLen, True)
                    Else
                        GetFormation()
                    End If
                Case 0, 1
                    HexGetFormation()
                Case 2, 3
                    HexCTGetFormation()
                Case 4, 5
                    HexZGetFormation()
            End Select
            Exit Sub
        End If
        'if it is not a run to beat - need to set exint
        If CrtBeats = 0 Then CrtBeats = 1
        ' ExIndex is the whole playback time in ms: one measure of CrtBeats at DSpeed beats per
        ' minute, less 250. For 4 beats at 120 this is 1750; with CallLen 400 that is under 5 ms a
        ' step, so it is raised to 2000.
        ExIndex = CInt(CrtBeats * 60000 / DSpeed) - 250
        If Not CallLen = 0 Then
            If CInt(ExIndex / CallLen) < 5 Then ExIndex = CallLen * 5 'dont let speed get too fast for a call
        End If

        ' Silent reverses reset state and only resize the scroll bars; an animated reverse starts
        ' one step before the end and counts down in ExTimer_Tick.
        If RMode = 1 Then
            If RevSilent Then
                RMode = 0
                Exec = 0
                RunOn(False)
                CallBlock = False
                DrawScroll.Maximum = CallLen
                DDDWindow.DDDScroll.Maximum = CallLen

                Exit Sub
            Else
                CStep = CallLen - 1
            End If
        Else
            If IsAnimated Then 'stop call in middle for120 degree triangle correction
                CStep = 1
            Else
                ' Starting at CallLen means the tick draws only the final frame and then finishes.
                CStep = CallLen
            End If
        End If

        ' Flash mode (Exec 13) and reverse playback start the timer without fetching a formation.
        If Exec = 13 Then
            ExTimer.Start()
            ExWatch.Reset()
            Return
        End If

        If RMode = 1 Then
            ExTimer.Start()
            ExWatch.Reset()
            Return
        End If

        Select Case HexMode
            Case -1
                Select Case Exec
                    Case 4 'ZGetForm will start animation when the formation is set - but reverses may resolve in setform
                        ZGetForm() 'this gets formatione
                    Case 9
                        CMGetFormation(CallLen, True)
                    Case Else
                        If AutoMode > 0 Then
                            GetFormation()  'initialize with first setform
                        Else
                            Dispatcher.Invoke(New ExDelegate(AddressOf RequestFormation))
                        End If
                End Select
            Case 0, 1
                Dispatcher.Invoke(New ExDelegate(AddressOf HexGetFormation))
            Case 2, 3
                Dispatcher.Invoke(New ExDelegate(AddressOf HexCTGetFormation))
            Case 4, 5
        End Select

        ' Reset leaves the stopwatch at zero, which is how the first tick knows to start it.
        ExTimer.Start()
        ExWatch.Reset()

    End Sub

    ''' <summary>
    ''' Advances at most one step per tick, and only once the stopwatch has passed the current
    ''' step's due time. Errors resume at the next statement through S1.
    ''' </summary>
    Private Sub ExTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        Dim T2 As Integer
        Dim TDif As Integer

        On Error GoTo S1

        TDif = ExWatch.ElapsedMilliseconds
        ' Flash mode draws nothing: Beeper is shown on even steps and hidden on odd ones until
        ' CallLen steps are done.
        If Exec = 13 Then
            If TDif = 0 Then
                ExWatch.Start()
            End If
            T2 = CInt((ExIndex * (CStep + 1)) / CallLen)
            If TDif <= T2 Then Exit Sub
            If CStep < CallLen Then
                If CStep Mod 2 = 0 Then
                    Beeper.Visibility = Windows.Visibility.Visible
                Else
                    Beeper.Visibility = Windows.Visibility.Hidden
                End If
                CStep += 1
            Else
                ExTimer.Stop()
                ExFinish()
            End If
            Exit Sub
        End If
        ' The first tick after ExStart sees a zero stopwatch, starts it and sets up the scroll
        ' bar, then waits for the next tick.
        If TDif = 0 Then
            ExWatch.Start()
            DrawScroll.Maximum = CallLen
            DDDWindow.DDDScroll.Maximum = CallLen
            DrawScroll.IsEnabled = True
            DrawScroll.Value = 0
            Exit Sub
        Else
            DrawScroll.Value = CStep
        End If
        ' T2 is the due time of step CStep. With ExIndex 1750 and CallLen 10, forward step 3 is
        ' due at 700 ms and reverse step 7 at 525 ms.
        If CallLen > 0 Then
            If RMode = 1 Then
                T2 = (ExIndex * (CallLen - CStep)) / CallLen
            Else
                T2 = (ExIndex * (CStep + 1)) / CallLen
            End If
        End If
        If TDif <= T2 Then Exit Sub
        If RMode = 1 Then
            If CStep > 0 Then
                DrawSquare()
                CStep -= 1
            Else
                ExTimer.Stop()
                ExFinish()
            End If
            Exit Sub
        End If

        ' Once the remaining steps drop to SpkStep, SpkTxt is spoken asynchronously; setting
        ' SpkStep to 1 stops it firing again.
        If ChkSpeakPlay.IsChecked AndAlso SpkStep > 1 Then
            If CallLen - CStep <= SpkStep Then
                SpkStep = 1
                Synthesizer.SpeakAsync(SpkTxt)
            End If
        End If

        ' LbTest shows how many ms DrawSquare took. Past the last step the timer stops and LbSpeed
        ' turns white if the run went over ExIndex by more than 300 ms.
        If CStep <= CallLen Then
            DrawSquare()
            LbTest.Content = CStr(CInt(ExWatch.ElapsedMilliseconds) - TDif)
        Else
            ExTimer.Stop()
            If TDif > ExIndex + 300 Then
                LbSpeed.Foreground = System.Windows.Media.Brushes.White
            Else
                LbSpeed.Foreground = System.Windows.Media.Brushes.Black
            End If
            ExFinish()
            Exit Sub
        End If
        'need to account for slight faster/slower rendering due to processing chunk -add this to the steptime
        If ExIterate > 0 Then   'an iterative extract just hits a miss-beat - scale problem to half a beat tolerance at slowe ST, 1/4 beat at fast ST
            If TDif - T2 > (ExIndex / CallLen) * 2 + 100 Then LbSpeed.Foreground = System.Windows.Media.Brushes.White
            ' ExIterate alternates between 2 and 1 and advances CStep only on every other due
            ' tick, so steps are drawn on two ticks; the late-tick limit is two step times plus
            ' 100 ms instead of one.
            If ExIterate = 2 Then
                ExIterate = 1
            Else
                CStep += 1
                ExIterate = 2
            End If
        Else
            If TDif - T2 > (ExIndex / CallLen) + 100 Then LbSpeed.Foreground = System.Windows.Media.Brushes.White
            CStep += 1
        End If
        Exit Sub
S1:
        Resume Next
    End Sub

    ''' <summary>
    ''' Ends a playback run, reports timing and starts the follow-up chosen by Exec, AutoMode and
    ''' the routine flags; several branches return early.
    ''' </summary>
    Private Sub ExFinish()

        Dim ITotal As Long, IBeat As Integer
        Dim RtIndex As Integer

        On Error Resume Next

        IBeat = (CrtBeats * 60000) / DSpeed 'figure mseconds in a wmeasure
        ' LbTest gets elapsed time minus one measure, so a positive value is how far the run
        ' overshot it.
        ITotal = ExWatch.ElapsedMilliseconds - IBeat
        LbTest.Content = CStr(ITotal)
        ExWatch.Stop()
        CallBlock = False
        MLoad = False
        If TestOn And GrdRoll.Visibility = Windows.Visibility.Visible Then
            If LastMove = 987 Then MoveTimer.Start()
        End If
        ' AutoMode 10 hands straight to MoveTimer and returns before Exec is cleared.
        If AutoMode = 10 Then
            MoveTimer.Start()
            Exit Sub
        End If

        ' Exec says which kind of run just ended; 55, and 7 while a hex routine runs, return
        ' early, the latter leaving Exec unchanged.
        Select Case Exec
            Case 55
                Exec = 0
                Exit Sub
            Case 4
                If RMode <= 0 Then ZGetForm() 'fram returning after nested reverse
            Case 7
                HexZGetFormation()
                If HexMRun Then Exit Sub
            Case 9
                CMOnOFF(0)
            ' After a flash the routine is reinitialised at index minus 1, from CurrentIndex when
            ' the selection is below 2, else from the selection, unless a routine is already
            ' running.
            Case 13
                WGetAfterFlash()
                ExTimer.Tag = ""
                If LstRoutine.SelectedIndex < 2 Then
                    RtIndex = CurrentIndex
                Else
                    RtIndex = LstRoutine.SelectedIndex
                End If
                If Not MRun And Not HexMRun Then
                    Select Case HexMode
                        Case -1
                            InitRoutine(RtIndex - 1)
                        Case Else
                            HexInitRoutine(RtIndex - 1)
                    End Select
                End If
        End Select
        Exec = 0
        If GrdExplore.Visibility = Windows.Visibility.Visible Then RMode = 0
        ' While a routine runs, RoutTimer takes over and the reverse, insert and auto-call
        ' handling below is skipped.
        If HexMode = -1 And MRun Then
            RoutTimer.Start()
            Exit Sub
        End If
        If HexMode > -1 And HexMRun Then
            RoutTimer.Start()
            Exit Sub
        End If
        If RMode = 1 Then 'must be from single proc -turn off reverse mode
            RMode = 0
            ' ChatBlock is held True only while the saved selection LastRInd is restored.
            ChatBlock = True
            LstRoutine.SelectedIndex = LastRInd
            ChatBlock = False
        End If
        If MAppIns = 3 Then 'this is going to get called 3 times -back up.down and forward calling
            CheckAfterInsert()
        End If
        ' AutoMode 1 to 5 issues the next auto call only when StackList is empty; 49 runs
        ' AutoTestAll. StackTimer restarts last whenever StackOn is set.
        Select Case AutoMode
            Case 1 To 5
                If StackList.Count = 0 Then AutoCall()
            Case 49
                AutoTestAll()
        End Select
        If StackOn Then StackTimer.Start()
    End Sub

End Class
