' Keeps a queue of pending integer command IDs in StackList, shown in LstStack, and turns each one
' into a move. AddToStack adds to the queue, and StackTimer drains it one entry at a time through
' NextFromStack. NextCall decodes an ID by its low three digits, its thousands and an optional
' millions prefix, resolves group codes 981–993 into concrete moves, and updates LastCall,
' FlowCall1 and Reps. InitCall then reads the move text from the Moves or HexMoves table and
' passes it to the handler for the current mode. HexMode picks the square (-1), hex (0–1) or CT
' (other) routines throughout, and StackOn, Exec, CallBlock and CrtMode 13 decide whether the
' queue advances.
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Sub SetSmartActs(ByVal XNum As Integer)


        ' Errors are skipped silently, so an ActCol index outside the array leaves that step
        ' undone without stopping the rest.
        On Error Resume Next

        Dim I As Integer
        Dim Num As Integer

        If XNum = 0 Then Exit Sub

        ' Any marker at state 2 drops back to 1, so only the entry chosen below ends up at 2.
        For I = 0 To 16
            If ActCol(I) = 2 Then ActCol(I) = 1
        Next I

        If CPMode Then
            ' Mid on the integer reads its decimal digits as text. For example, XNum 22 gives
            ' ActCode of its first character plus "100" and sets ActCol(1) to 2.
            If Mid(XNum, 1, 1) = 2 Then
                ActCode = Mid(ActCode, 1, 1) & "100"
            Else
                ActCode = Mid(ActCode, 1, 1) & "300"
            End If
            If Mid(XNum, 2, 1) = 2 Then
                ActCol(1) = 2
            Else
                ActCol(3) = 2
            End If
            SyncALabs()
            Exit Sub
        End If

        ' ActCode always becomes four characters here, which the in-place Mid assignments below
        ' depend on.
        ActCode = Mid(ActCode, 1, 1) & "000"
        AltActs = 0
        Select Case XNum

            Case 1
                Num = 0
            Case 2 To 7
                ' For XNum 4, character 2 becomes "3", giving first char + "300", and ActCol(3) is
                ' marked.
                Mid(ActCode, 2, 1) = XNum - 1
                Num = XNum - 1
            Case 70, 80
                Mid(ActCode, 3, 2) = XNum
                ' For 70 the index is 7+2=9, and for 80 it is 8+2=10.
                Num = CInt(XNum / 10) + 2
            Case Else
                Mid(ActCode, 3, 2) = XNum
                ' Two-digit codes fill characters 3–4 of ActCode. For example, 10 marks ActCol(7)
                ' and 20 marks ActCol(8).
                Num = CInt(XNum / 10) + 6
        End Select
        ActCol(Num) = 2

        SyncALabs()

    End Sub
    ''' <summary>
    ''' When stacking is on, the manual Next and Clear buttons are hidden and the timer starts only
    ''' if the queue already has entries. When it is off, the timer stops and the buttons return.
    ''' </summary>
    Public Sub StackOnOff(ByVal Mode As Boolean)

        Select Case Mode

            Case Is = False
                StackOn = False
                LbStack.Background = ColRed.Background
                LbStack.ToolTip = "CLICK TO PROCESS COMMANDS"
                BtStackNext.Visibility = Windows.Visibility.Visible
                BtClearStack.Visibility = Windows.Visibility.Visible
                StackTimer.Stop()
            Case True
                StackOn = True
                LbStack.Background = ColGreen.Background
                LbStack.ToolTip = "CLICK TO STACK COMMANDS"
                BtStackNext.Visibility = Windows.Visibility.Hidden
                BtClearStack.Visibility = Windows.Visibility.Hidden
                If StackList.Count > 0 Then StackTimer.Start()
        End Select

    End Sub
    Public Sub AddToStack(ByVal CmdID As Integer, ByVal Nme As String)

        ' The Static value persists across calls and holds a rolling log of recent IDs for the
        ' "Copy" request.
        Static RecentCommands As String = ""
        Dim At As String
        Dim L As String
        Dim ID As Integer

        At = ""

        On Error Resume Next
        ' CmdID 0 is a control request, not a command. It is never queued, and only Nme "Copy"
        ' does anything.
        If CmdID = 0 Then
            If Nme = "Copy" Then Clipboard.SetText(RecentCommands)
            Exit Sub
        End If

        RecentCommands = RecentCommands & Format(CmdID, "00000000") & vbCrLf
        ' Each entry is 10 characters (8 digits plus CRLF), so keeping 64 characters retains about
        ' the last six entries, and the oldest may be cut mid-entry.
        If Len(RecentCommands) > 64 Then RecentCommands = Right(RecentCommands, 64)

        Select Case AutoMode

            Case 1 To 5

                ' Speech happens only in AutoMode 1–5 with the checkbox on and DSpeed below 136.
                If ChkSpeakEnter.IsChecked And DSpeed < 136 Then
                    L = CmdID
                    Select Case Right(L, 3)
                        Case Is = "997"
                            ' A 997-ending ID is not spoken yet. Its text, looked up by the first
                            ' four characters, builds up in ActsAdd until a normal ID arrives.
                            At = CallArray.Item(Mid(L, 1, 4)).Spoken
                            ActsAdd = ActsAdd & " " & At
                        Case Else
                            ID = Mid(L, 1, Len(L) - 3)
                            ' When the buffered prefix matches the one spoken last time, only the
                            ' move is spoken, which avoids repeating the prefix.
                            If Trim(ActsAdd) = LastUsed Then
                                Synthesizer.SpeakAsync(GetSpeak(ID, SquForm, ""))
                            Else
                                Synthesizer.SpeakAsync(ActsAdd & " " & GetSpeak(ID, SquForm, ""))
                            End If
                            LastUsed = Trim(ActsAdd)
                            ActsAdd = ""
                    End Select
                End If
        End Select

        ' During repetitions, any queue already on screen is dropped, so only the newest command
        ' waits.
        If Reps > 0 And LstStack.Items.Count > 0 Then StackList.Clear()
        StackList.Add(New ListItem(CmdID, "", Nme))
        SetStack(1)
        If LstStack.Items.Count > 0 Then LstStack.ScrollIntoView(LstStack.Items.Item(LstStack.Items.Count - 1))

    End Sub
    ''' <summary>
    ''' Cmd 0 empties the queue, 2 drops the head, 3 drops the tail, and any other value (AddToStack
    ''' passes 1) only refreshes the display. The list is then rebuilt in full from StackList.
    ''' </summary>
    Public Sub SetStack(ByVal Cmd As Integer)

        On Error GoTo Lbl
        Dim I As Integer

        LstStack.Items.Clear()
        Select Case Cmd
            Case Is = 0
                StackList.Clear()
            Case Is = 2
                If StackList.Count > 0 Then StackList.RemoveAt(0)
            Case Is = 3
                If StackList.Count > 0 Then StackList.RemoveAt(StackList.Count - 1)
        End Select
        For I = 0 To StackList.Count - 1
            LstStack.Items.Add(StackList(I))
        Next
        ' An empty queue always stops the timer, while a non-empty one restarts it only while
        ' StackOn is set.
        If StackList.Count = 0 Then
            BtClearStack.IsEnabled = False
            StackTimer.Stop()
        Else
            BtClearStack.IsEnabled = True
            If StackOn Then StackTimer.Start()
        End If
        Exit Sub
Lbl:
        Resume Next
    End Sub
    Private Sub NextFromStack()

        Dim ID As Integer
        Dim Key As Integer
        Dim KeyID As Integer
        Dim NextID As Integer
        Dim I As Integer
        Dim Nme As String


        Nme = ""
        On Error GoTo Lbl

        ' The head entry is only read here. It is removed by SetStack(2) after dispatch, so the
        ' early Exit Sub paths leave it in place or clear the whole queue.
        If Exec = 0 And StackList.Count > 0 Then

            ID = StackList(0).ListItemID
            Nme = StackList(0).ListItemNme

            Select Case Right(ID, 3)
                Case Is = "000"
                    If AutoMode > 0 And AutoMode < 5 Then StackTimer.Stop()
                    Key = Int(ID / 1000)
                    ' A bare group code such as 985000 becomes 985998. NextCall then reads the 998
                    ' suffix and takes arrangement 5.
                    If Key > 980 And Key < 998 Then
                        ID = ID + 998
                        NextCall(ID, Nme)
                        Exit Select
                    End If

                    ' NextID is an alternate key. Any KeyList entry matching either the primary or
                    ' the alternate key wins, and the first one found is used.
                    If ID = 120000 And Mid(CallGroups, 4, 1) = "1" Then NextID = 111
                    If Key = 518 Then NextID = 575

                    For I = 0 To KeyList.Count - 1
                        ' Characters 83–90 of each KeyList entry hold an 8-digit ID. Thousands
                        ' above 999 keep only their last three digits, so 12345047 gives key 345.
                        KeyID = Mid(KeyList(I), 83, 8)
                        Key = Int(KeyID / 1000)
                        If Key > 999 Then
                            If KeyID > 97000000 Then VBeep(6)
                            Key = Key - (Int(Key / 1000) * 1000)
                        End If

                        If Key = Int(ID / 1000) Then
                            NextCall(KeyID, Nme)
                            Exit Select
                        End If

                        If NextID > 0 Then
                            If Key = NextID Then
                                NextCall(KeyID, Nme)
                                Exit Select
                            End If
                        End If
                    Next
                    ' With no match, the whole queue is discarded, not just the head, and the
                    ' auto-call panel is reset.
                    VBeep(1)
                    SetStack(0)

                    If GrdAutoCall.Visibility = Windows.Visibility.Visible Then
                        SetAutoLabs(5)
                        BoxRoutine.Text = "Random Routine"
                    End If

                    Exit Sub

                Case Is = "997"
                    ' A 997-ending entry sets actives from its thousands part instead of calling a
                    ' move. On failure the queue is cleared.
                    If SetActsFromCmd(Int(ID / 1000)) = False Then
                        VBeep(5)
                        SetStack(0)
                        Exit Sub
                    End If
                Case Else
                    NextCall(ID, Nme)

            End Select

            SetStack(2)
            LstStack.SelectedIndex = 0

            If LstStack.Items.Count > 0 Then LstStack.ScrollIntoView(LstStack.Items.Item(0))

        End If

        Exit Sub
Lbl:
        Resume Next
    End Sub
    Private Sub StackTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        On Error Resume Next
        ' CrtMode 13 pauses draining without stopping the timer.
        If CrtMode = 13 Then Exit Sub

        On Error Resume Next
        If StackOn = True And CallBlock = False And Exec = 0 And StackList.Count > 0 Then
            NextFromStack()
        End If

    End Sub
    ''' <summary>
    ''' The result is True during repetitions, or when calls are not blocked and nothing is queued.
    ''' Bp only controls whether a refusal beeps.
    ''' </summary>
    Public Function ReadyToCall(ByVal Bp As Boolean) As Boolean

        On Error Resume Next
        If Reps > 0 Then Return True
        If CallBlock = False And StackList.Count = 0 Then Return True
        If Bp = True Then VBeep(1)
        Return False

    End Function
    ''' <summary>
    ''' The decoding matches NextFromStack and returns the full 8-digit ID of the first match, or 0
    ''' with a beep.
    ''' </summary>
    Private Function FindInKeyList(ByVal id As Integer) As Integer

        On Error Resume Next
        Dim Id1 As Integer
        Dim Id2 As Integer
        Dim LCall As Integer
        Dim I As Integer

        For I = 0 To KeyList.Count - 1
            LCall = Mid(KeyList(I), 83, 8)
            Id1 = Int(LCall / 1000)
            If Id1 > 1000 Then Id1 = Id1 - (Int(Id1 / 1000) * 1000)
            If Id1 = id Then
                Return LCall
            End If
        Next
        VBeep(1)
        Return 0

    End Function
    Public Sub NextCall(ByVal MvID As Integer, ByVal Name As String)

        Dim Rep As Integer
        Dim ID As Integer
        Dim Id1 As Integer
        Dim I As Integer
        Dim ArrN As Integer
        Dim LCall As String
        Dim Dummy As String

        Dummy = ""

        LCall = ""
        On Error GoTo Lbl
        If CrtMode = 13 Then Exit Sub

        Select Case MvID

            ' Bare group codes get the 998 suffix. For example, 991 becomes 991998, which gives
            ' ArrN 11 (sweep) below.
            Case Is = 981, 982, 983, 984 To 988, 991, 992, 993
                MvID = (MvID * 1000) + 998

            Case Else

        End Select


        Id1 = CInt(Right(MvID, 3))
        If Id1 = 998 Then
            ' ArrN is the thousands part minus 980. So 985998 gives 5, and 992998 and 993998 give
            ' 12 and 13, the label-held calls.
            ArrN = Int(MvID / 1000) - 980

            Select Case ArrN
                Case 1 To 7
                    FlowCall2 = 998

                    Select Case HexMode
                        Case -1
                            If CrtMode = 15 Then
                                CMSetTags(ArrN + 980, SquForm)
                                Exit Sub
                            End If
                            Select Case ZMode
                                Case 0
                                    OkCode = GetTurn(ArrN, SquForm)
                                    If OkCode = 99 Then
                                        VBeep(5)
                                        Exit Sub
                                    End If
                                Case 1 To 4
                                    OkCode = ZTurn(ArrN)
                            End Select
                        Case 0 To 1
                            OkCode = HexGetTurn(ArrN, HexForm)
                        Case 2 To 3
                            OkCode = HexCTGetTurn(ArrN, CTForm)
                        Case Else
                            OkCode = HexCTGetTurn(ArrN, CTForm)
                    End Select

                    ' An OkCode of 0 is a failure. A value below 10 means the turn was handled, so
                    ' only LastMove and LastCall are recorded. Any larger value is the concrete
                    ' move ID to continue with.
                    Select Case OkCode
                        Case Is = 0
                            If TestOn And GrdRoll.Visibility = Windows.Visibility.Visible Then
                                MoveTimer.Start()
                            Else
                                ExMessage(3)
                            End If
                            Exit Sub
                        Case Is < 10
                            LastMove = 980 + ArrN
                            LastCall = 980 + ArrN
                            Exit Sub
                        Case Else
                            MvID = OkCode
                    End Select

                Case 12
                    ' The label's Tag stores the move ID, and an empty Tag means none was
                    ' assigned.
                    LCall = CLabGen12.Tag.ToString
                    If LCall = "" Then
                        VBeep(5)
                        Exit Sub
                    Else
                        MvID = LCall
                        CrtName = CLabGen12.ToolTip.ToString
                        LastCall = 992
                    End If
                Case 13
                    LCall = CLabGen13.Tag.ToString
                    If LCall = "" Then
                        VBeep(1)
                        Exit Sub
                    Else
                        MvID = LCall
                        CrtName = CLabGen13.ToolTip.ToString
                        LastCall = 993
                    End If

                Case 11
                    MvID = GetSweep()
                    If MvID = 0 Then
                        VBeep(1)
                        Exit Sub
                    End If
                    LastCall = CInt(MvID / 1000)

            End Select
        End If

        ' IDs whose text begins with "987" skip every later step and go straight to InitCall.
        If Mid(MvID, 1, 3) = "987" Then
            ID = Mid(MvID, 4, 3)
            Id1 = 987
            LastForm = SquForm
            LastCall = Id1
            InitCall(MvID)
            Exit Sub
        End If

        ID = CInt(Right(MvID, 3))
        ' IDs above 999999 carry a smart-act prefix in their millions. For example, 4123047
        ' applies SetSmartActs(4) and continues as 123047. A prefix of 97 only beeps, but it is
        ' stripped just the same.
        If MvID > 999999 Then
            I = Int(MvID / 1000000)
            If I = 97 Then
                VBeep(6)
            Else
                Select Case HexMode
                    Case -1
                        SetSmartActs(I)
                    Case 0 To 1
                        HexSetSmartActs(I)
                    Case 2 To 3
                        HexCTSetSmartActs(I)
                End Select
            End If
            VBeep(3)
            MvID = MvID - (I * 1000000)
        End If

        ' Moves with thousands 28 or 29 refresh the roll state before execution.
        If Int(MvID / 1000) = 28 Or Int(MvID / 1000) = 29 Then
            GetRoll()
        End If

        Select Case HexMode
            Case -1
                LastForm = SquForm
            Case 0 To 1
                LastForm = HexForm
            Case Else
                LastForm = CTForm
        End Select
        Id1 = Int(MvID / 1000)

        If AutoOptStandard.IsChecked Then
        End If

        LastSetting = "F" & Flipped & "  A" & ArrC(SelArr) & "/" & SelArr & "  " & ActCode

        ' FlowCall1 keeps the previous call before LastCall is reset and then set to this call's
        ' thousands.
        FlowCall1 = LastCall
        LastCall = 0

        If Reps > 0 Then Reps = Reps - 1
        ' When no routine runs, a 497/498/499 call with no active selection queues the same fixed
        ' ID three more times and sets Reps to 3. Each later NextCall decrements Reps, so the
        ' preset stops after the queued copies.
        If MRun = False And RMode = 0 Then

            ArrN = 0
            Select Case Id1
                Case Is = 499
                    ArrN = 8011
                Case Is = 497
                    ArrN = 1047
                Case Is = 498
                    ArrN = 2047
            End Select
            If ArrN <> 0 Then
                If Reps = 0 And Mid(ActCode, 2, 3) = "000" Then
                    For Rep = 1 To 3
                        AddToStack(ArrN, Name & " 1/4")
                    Next
                    Reps = 3
                End If
            End If
        End If
        LastCall = Id1

        ' Calls 991–997 discard any active selection first and reset ActCode to SelArr*1000.
        If Id1 > 990 And Id1 < 998 Then
            If Mid(ActCode, 2, 3) <> "000" Then
                Select Case HexMode
                    Case -1
                        ActClick(0, 0)
                    Case Else
                        HexActClick(0, False)
                End Select
                ActCode = SelArr * 1000
                SyncALabs()
            End If
        End If
        InitCall(MvID)
        Exit Sub
Lbl:
        Resume Next
    End Sub
    Private Sub InitCall(ByVal MvID As Integer)

        Dim LCall As String
        Dim ID As Integer
        Dim Id1 As Integer
        Dim BeatText As String

        BeatText = ""
        LCall = ""
        ' The routine selection is captured before anything changes, so it can be restored if the
        ' call fails.
        Dim LItem As Integer = LstRoutine.SelectedIndex
        On Error GoTo Lbl

        GrdVar.Visibility = Windows.Visibility.Hidden
        ' CT modes (HexMode above 1) go to their own initialiser before AppForm or the database
        ' are touched.
        If HexMode > 1 Then
            HexCTInitCall(MvID)
            Exit Sub
        End If

        AppForm = 0

        If Mid(MvID, 1, 3) = "987" Then
            ID = Mid(MvID, 4, 3)
            Id1 = 987
        Else
            ' The ID splits into thousands and remainder. For example, 190047 gives Id1 190 and ID
            ' 47.
            Id1 = Int(MvID / 1000)
            ID = MvID - (Id1 * 1000)
            If ZMode > 0 And ZMode < 5 Then
                ZCall(MvID)
                Exit Sub
            End If
            If CrtMode = 15 Then
                CMSetTags(Id1, ID)
                Exit Sub
            End If
        End If

        Dim da As OleDbDataAdapter
        Dim ds As New DataSet
        Dim sSql As String = ""

        Select Case HexMode
            Case Is = 0, 1
                Select Case LastMove
                    ' After these particular last moves, hex roll moves 28047 and 29047 are
                    ' remapped to 998 and 999 for the query.
                    Case Is = 162047, 329047, 454047, 998, 999
                        Select Case MvID
                            Case Is = 28047
                                MvID = 998
                            Case Is = 29047
                                MvID = 999
                        End Select
                End Select
                Select Case Id1
                    Case Is = 190
                        Select Case Flipped
                            ' In hex mode with Flipped 1 or 3, the listed sub-IDs of call 190 are
                            ' read from group 913 instead. For example, 190047 becomes 913047.
                            Case 1, 3
                                Select Case ID
                                    Case 11, 12, 47, 50, 53, 55, 56
                                        Id1 = 913
                                        MvID = 913000 + ID
                                End Select
                        End Select
                End Select
                ' The SQL text is built by concatenating the integer MvID.
                sSql = "SELECT Move from HexMoves WHERE MvID=" & MvID & ";"
            Case Else
                sSql = "SELECT Move from Moves WHERE MvID=" & MvID & ";"
        End Select

        da = New OleDbDataAdapter(sSql, Connection)
        da.Fill(ds, "Move")

        ' A missing row shows message 3, while an empty Move field only beeps.
        If ds.Tables("Move").Rows.Count = 0 Then
            ExMessage(3)
            If AutoMode > 0 Then SetAutoLabs(5)
            Exit Sub
        End If
        LCall = ds.Tables("Move").Rows(0).Item(0).ToString
        If LCall = "" Then
            VBeep(1)
            Exit Sub
        End If

        If Mid(MvID, 1, 3) = "987" Then
            ' A 987 call is recorded as 997000 plus its sub-ID with a fixed 2 beats. It still
            ' falls through to GetCall below, using that rewritten ID.
            MvID = 997000 + ID
            CrtBeats = 2
            CrtName = "AND ROLL"
            If FlowCheck = False And MLoad = False And MRun = False And RMode <> 1 Then WriteRoutine(MvID, "")
        Else

            ' IDs 900–920 take their name from a fixed text or the label tooltip, not from
            ' CallArray. Their Beats are still read from CallArray.
            If Id1 < 900 Or Id1 > 920 Then
                CrtName = CallArray.Item(Id1).FullName
            Else
                If ID = 11 Then
                    CrtName = "PROMENADE HOME"
                Else
                    CrtName = CLabGen12.ToolTip.ToString
                End If
            End If

            BeatText = CallArray.Item(Id1).Beats
            ' A two-character Beats value is used directly as the count. Any other non-empty value
            ' is resolved against the current formation.
            Select Case Len(BeatText)
                Case 0
                    CrtBeats = 0
                Case 2
                    CrtBeats = BeatText
                Case Else
                    CrtBeats = GetBeatsByForm(BeatText, ID, CrtGroup)
            End Select

            ' The call is written to the routine only while no flow check, load, run or RMode 1 is
            ' active.
            If FlowCheck = False And MLoad = False And MRun = False And RMode <> 1 Then
                Select Case HexMode
                    Case Is = -1
                        WriteRoutine(MvID, "")
                    Case Else
                        HexWriteRoutine(MvID, "")
                End Select
            End If


            ' Custom mode records the call but does not execute it.
            If IsCustom = 1 Then Exit Sub

        End If

        Select Case HexMode
            Case Is = -1
                OkCode = GetCall(LCall, MvID)
            Case 0 To 1
                OkCode = HexGetCall(LCall, MvID)
            Case Else
                OkCode = HexCTGetCall(LCall, MvID)
        End Select

        ' A failed execution cancels pending repetitions. With move testing on, it also appends
        ' the ID to TestMsg, copies it to the clipboard and lets MoveTimer continue.
        If OkCode = 0 Then
            Reps = 0
            VBeep(1)
            If Player.ChkMoves.IsChecked Then
                TestMsg = TestMsg & MvID & vbCrLf
                Clipboard.SetText(TestMsg)
                MoveTimer.Start()
            End If
            LstRoutine.SelectedIndex = LItem
        End If
        Exit Sub
Lbl:
        Resume Next
    End Sub

    Public Function GetSweep() As Integer

        Dim ActIDs As String
        Dim TempLoc As Integer
        Dim Loc As Integer
        Dim Temp As Integer
        Dim Digit As Integer
        Dim Id As Integer
        Dim Num As Integer

        ActIDs = ""

        Num = 4
        On Error Resume Next
        ' GetRoll runs before RollCode is read below.
        GetRoll()
        Select Case HexMode
            Case -1
                TempLoc = SquForm
                ActIDs = GetActiveDcrs("11111111")
            Case 0 To 1
                TempLoc = HexForm
                Num = 6
                ActIDs = HexGetTurnActs("111111111111")
            Case Else
                TempLoc = CTForm
                GetActives(CTForm)
                SetActsFromCode((CTCode))
                ActIDs = GetActiveDcrs("11111111")
        End Select

        ' Only positions whose active flag is "1" and whose roll digit is non-zero count, and all
        ' of them must share one digit. For example, RollCode "0101" with ActIDs "1111" gives Id 1
        ' and returns 170000 plus the formation, while "0102" returns 0.
        For Loc = 1 To Num
            Digit = Mid(RollCode, Loc, 1)
            If Mid(ActIDs, Loc, 1) = "1" And Digit <> 0 Then
                If Id <> 0 Then
                    If Digit <> Id Then Return 0
                End If
                Id = Digit
            End If
        Next

        ' A digit of 1 maps to group 170 and 2 to group 169. Any other digit leaves Temp at 0, so
        ' the caller beeps.
        If Id = 0 Then Return 0
        Select Case Id
            Case Is = 1
                Temp = 170000 + TempLoc
                Return Temp
            Case Is = 2
                Temp = 169000 + TempLoc
                Return Temp
            Case Is = 0
                Temp = 0
        End Select
        Return Temp

    End Function

End Class
