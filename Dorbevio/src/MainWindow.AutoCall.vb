Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports SharpGL.WPF

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Picks one random move from the current formation that passes the call-group, chosen-call,
    ''' chosen-formation and flow filters, then queues it (auto modes) or shows and speaks it (mode
    ''' 0).
    ''' </summary>
    Private Sub AutoCall()
        'Call this method when a call is completed in autocall mode and the next random call is required.
        On Error Resume Next
        Dim MCz, MCx, CX, SFx, SFy, FLx, FGx, N, l, RejectedID, z, i As Integer
        Dim PrevForm, FirstForm As Integer
        Dim _codeIndex, StartForm, CurGroup As Integer
        Dim SQLx As String
        Dim DSQL As OleDb.OleDbDataAdapter
        If CPMode Then
            If AutoMode = 0 Then
                AutoCP()
            End If
            Return
        End If
        ' Mode 11 is reset to 0 and skips the mode checks, so it falls through to a manual pick
        ' shown at KeyCall.
        If AutoMode = 11 Then
            AutoMode = 0
        Else
            If AutoMode > 0 And Image9.Tag.ToString = "0" Then BoxRoutine.Text = "Random Routine" : Return
            MarkLab(AutoMode)
            Select Case AutoMode
                Case 0 : Return
                Case 1, 2, 3, 4
                    If FlowCheck = False Then
                        If AutoOptOnly.IsChecked = True Or AutoOptSel.IsChecked = True Then
                            If AutoSwitch() = 1 Then Return
                        End If
                    End If
            End Select
            'If the autocaller has been started but no items have been added and no formation has been selected
            'then there's nothing to do - stop auto and exit.
            If AutoMode = 4 And FlowCheck = False Then
                Select Case AutoCheckRes()
                    Case 1 : Return
                    Case 2 : AutoMode = 0 : BoxRoutine.Text = "Random Routine" : SetAutoLabs(9) : Return
                End Select
            End If
            BoxRoutine.Text = "Random Routine"
            If AutoMode = 1 Then AutoMode = 0 : SetAutoLabs(9) : VBeep(5) : Return
        End If
        ' Static locals keep their values between calls. The QueuePick path on a later call reuses
        ' the candidates, _lastText and _currentText built here.
        Static _pendingItems As New List(Of MainModule.ListItem)
        Static _lastText As String = ""
        Static _currentText As String = ""
        Static StatusText As String = ""
        Static _pendingGroup As Integer = 0
        Static _pendingIndex As Integer = 0
        Dim NowFn As String = "00000000"
        Dim RejectedStatus As String = ""
        Dim SendFn As String = ""
        Dim LiX As String = ""
        Dim rs As New DataSet
        ' Xit does Resume Next, so from here on a runtime error skips only the failing statement
        ' and the routine carries on.
        On Error GoTo Xit
        If HexMode <> -1 Or CrtMode > 0 Then VBeep(5) : Return
        ' The second pass of a flow-checked call jumps straight to QueuePick and works on the
        ' candidate picked on the previous pass.
        If FlowCheck = True And AutoModFlow.IsChecked = True Then
            FlowCheck = False : FGx = _pendingGroup : _codeIndex = _pendingIndex : GoTo QueuePick
        Else
            IsMod = False : FlowCheck = False
        End If
GatherMoves:
        _pendingItems.Clear()
        CurGroup = GetFGroup(SquForm, False)

        Select Case AutoMode
            Case 1, 2
                If CurGroup > 5 Then AutoMode = 3 : MarkLab(AutoMode)
            Case 3
                If Autos < 1 And AutoEndLess = False Then AutoMode = 4 : MarkLab(AutoMode)
        End Select
        If AutoMode > 0 And GrdAutoCall.IsVisible = True And AutoPref.IsChecked = True Then
            If PrefList.Items.Count > 0 Then
                If AutoPreferred() Then Return
            End If
        End If
        ' Kept so the move ID can be rebuilt as call * 1000 + formation when flow checking.
        StartForm = SquForm
        SQLx = "SELECT * FROM Moves WHERE FormID = ? ORDER BY CallID ASC;"
        DSQL = New OleDb.OleDbDataAdapter(SQLx, Connection)
        DSQL.SelectCommand.Parameters.AddWithValue("FormID", SquForm)
        DSQL.Fill(rs, "Moves")
        For i = 0 To rs.Tables("Moves").Rows.Count - 1
            ' The move ID packs the call number in its thousands: 123045 gives call 123 (see the
            ' Int(MCx / 1000) further down).
            MCz = CInt(rs.Tables("Moves").Rows(i).Item(1))
            MCx = CInt(rs.Tables("Moves").Rows(i).Item(0))
            LiX = rs.Tables("Moves").Rows(i).Item(3).ToString
            'If the user has manually selected any calls from the App Selector grid then
            'only these calls can be executed. All others will be ignored.
            If AutoMode > 0 And GrdAutoCall.IsVisible = True And AutoMyCalls.IsChecked = True Then
                If AutoMyList.Items.Count > 0 Then
                    SendFn = CType(ComAutoMyCalls.Items(ComAutoMyCalls.SelectedIndex), MainModule.ListItem).ListItemTag.ToString
                    If Mid(SendFn, MCz, 1) <> "1" Then
                        Continue For
                    End If
                End If
            End If
            ' These high move IDs are used only when digits 7-9 of the ID equal LastCall, for
            ' example 987001042 needs LastCall 42. If the action code also matches, 987998 is
            ' queued directly and the random pick is skipped.
            If MCx > 987000000 And Mid$(CallGroups, 2, 1) = "1" Then
                If LastCall = CInt(Mid$(MCx, 7, 3)) Then
                    If Mid$(LiX, 6, 3) = Mid$(ActCode, 2, 3) Then
                        AddToStack(987998, "")
                        GoTo PickDone
                    End If
                Else
                    Continue For
                End If
            End If
            CX = CallArray(MCz).CGroup
            'If the call is one of the control actions or its call group is switched off, continue to the next call.
            If CX = 6 Or CX = 9 Or Mid$(CallGroups, CX, 1) <> "1" Then Continue For
            'Ignore the autocaller's common calls...
            Select Case AutoMode
                Case 1, 2, 3, 4, 5
                    Select Case MCz
                        Case 15, 178, 320, 321, 436, 437, 522, 523, 518, 575 : Continue For
                    End Select
            End Select
            'Ignore the autocaller's special calls in conjunction with secondary selection...
            Select Case AutoMode
                Case 2, 3
                    Select Case MCz
                        Case 168, 68, 169, 170, 190, 349, 427, 428, 465, 497, 498, 499 : Continue For
                        Case 9, 7, 8, 14, 15, 45, 171, 172, 501, 500, 502, 174, 178, 332, 334, 335, 336, 436, 437, 441, 451 : Continue For
                    End Select
                Case 4
                    Select Case MCz
                        Case 168
                            If ControlLabel168.Uid <> "1" Then Continue For
                        Case 171
                            If ControlLabel171.Uid <> "1" Then Continue For
                        Case 5
                            If ControlLabel5.Uid <> "1" Then Continue For
                    End Select
            End Select
            'looks like your call is good (so far!) to add a new item with this call in it to
            'the thread collections...
            'examines the call to see if any of the target forms are on the right foot
            For _codeIndex = 4 To Len(LiX)
                'If an X is found then there is at least one target form in the call that needs
                'to be evaluated. If any target form is not on the right foot then Continue For -
                'will stop the item being added to the collection. 
                If Mid$(LiX, _codeIndex, 1) = "X" Then
                    SFx = CInt(Mid$(LiX, _codeIndex + 1, 1))
                    ' SFx 1 always passes. Any other value passes only when SFx - 1 equals SelArr.
                    If SFx = 1 Or SFx - 1 = SelArr Then
                        'determines if the next form is available within the preferred call groups.
                        SFy = CInt(Mid$(LiX, _codeIndex + 5, 3))
                        Select Case SFy
                            Case 0, 999 : Continue For
                        End Select
                        If AutoMyForms.IsChecked = True And GrdAutoCall.IsVisible = True And AutoMode > 0 Then
                            If AutoMyFormsList.Items.Count > 0 Then
                                SendFn = CType(ComAutoMyForms.Items(ComAutoMyForms.SelectedIndex), MainModule.ListItem).ListItemTag.ToString
                                If Mid$(SendFn, SFy, 1) <> "1" Then Exit For
                            End If
                        End If
                        If AutoMode <> 0 Then
                            Select Case SFy
                                Case 0, 999 : Continue For
                                Case 213 To 220 : Continue For
                                Case 281 To 288 : Continue For
                            End Select
                        End If
                        FLx = CInt(Mid$(LiX, _codeIndex + 9, 1))
                        FGx = GetFGroup(SFy, False)
                        If AutoMode = 1 Then
                            If FGx > 5 Then Continue For
                        End If
                        Select Case FGx
                            Case 13, 14, 18
                                If Mid$(CallGroups, 2, 1) = "0" Then Continue For
                        End Select
                        Select Case AutoMode
                            Case 0
                            Case 1
                                Select Case FGx
                                    Case 1
                                        AutoMode = 2
                                        MarkLab(AutoMode)
                                        ' Reaching group 1 in mode 1 switches to mode 2 and
                                        ' restarts from GatherMoves, which discards every
                                        ' candidate gathered so far.
                                        GoTo GatherMoves
                                    Case 2, 3, 4, 5
                                End Select
                            Case 2, 3
                                If FGx < 6 Then Continue For
                        End Select
                        StatusText = Mid$(LiX, _codeIndex + 1, 4)
                        If AutoOptStandard.IsChecked = True And AutoMode <> 0 Then
                            If Mid(StatusText, 3, 1) = "7" Or Mid(StatusText, 3, 1) = "8" Then Continue For
                        End If
                        ' Weighting in standard mode: status "000" adds 4 copies and "100" to
                        ' "400" add 2. With one "000" target and one other target, the first is
                        ' picked 4 times in 5.
                        N = 1
                        If AutoOptStandard.IsChecked = True Then
                            Select Case Mid$(StatusText, 2, 3)
                                Case "000" : N = 4
                                Case "100", "200", "300", "400" : N = 2
                            End Select
                        End If
                        For l = 1 To N
                            ' Tag layout is formation(3) group(2) foot(1). For example 45, 7, 2
                            ' gives "045072", which is parsed back after the pick.
                            _pendingItems.Add(New MainModule.ListItem(MCx, (Format$(SFy, "000") & Format$(FGx, "00") & Format$(FLx, "0")), StatusText))
                        Next
                    End If
                End If
            Next
        Next
        RejectedID = 0
        If AutoMode <> 0 And FlowOn > 0 Then
            If RollCode <> "" Then
                NowFn = RollCode
            Else
                NowFn = "00000000"
            End If
            ' Layout is 8 + 4 + 4 + LastCode + 8. QueuePick reads it back assuming LastCode is 4
            ' characters.
            _lastText = Format$(LastMove, "00000000") & Format$(LastCall, "0000") & Format$(LastForm, "0000") & LastCode & NowFn
        End If
        FlashLevel = 0
        z = 0
        i = 0
        For l = 6 To 18
            If FormList(l) > 0 Then
                z += FormList(l)
                i += 1
            End If
        Next
        ' Average use of the groups 6-18 that have been used. Counts 3 and 5 give 4.
        FlashLevel = z / i
' Retry point. Each rejected pick comes back here with RejectedID and RejectedStatus set.
PickAgain:  If _pendingItems.Count = 0 Then
            If AutoMode = 0 Then Return
            SetAutoLabs(5)
            BoxRoutine.Text = "Random Routine"
            Return
        End If
        ' Removes every copy of the rejected move with the same status, weighted duplicates
        ' included. The upper bound is fixed when the loop starts, so the ii < Count guard and ii
        ' -= 1 keep the indexes valid after RemoveAt.
        If RejectedID > 0 Then
            For ii As Integer = 0 To _pendingItems.Count - 1
                If ii < _pendingItems.Count Then
                    If _pendingItems.Item(ii).ListItemID = RejectedID Then
                        If _pendingItems.Item(ii).ListItemNme.ToString = RejectedStatus Then
                            _pendingItems.RemoveAt(ii)
                            ii -= 1
                        End If
                    End If
                End If
            Next
        End If
        RejectedID = 0
        If _pendingItems.Count = 0 Then GoTo PickAgain
        Randomize()
        _codeIndex = CInt(Int(_pendingItems.Count * Rnd()))
        MCx = _pendingItems.Item(_codeIndex).ListItemID
        SFy = CInt(Mid$(_pendingItems.Item(_codeIndex).ListItemTag, 1, 3))
        FGx = CInt(Mid$(_pendingItems.Item(_codeIndex).ListItemTag, 4, 2))
        FLx = CInt(Mid$(_pendingItems.Item(_codeIndex).ListItemTag, 6, 1))
        StatusText = _pendingItems.Item(_codeIndex).ListItemNme.ToString
        MCz = Int(MCx / 1000)
        If AutoMode = 0 Then GoTo KeyCall
        If AutoFormCheck(MCx, StatusText, SFy, FLx) = False Then
            RejectedID = MCx
            RejectedStatus = StatusText
            GoTo PickAgain
        End If
        ' The later filters run only while the pool is large enough (more than 9, 5 or 12
        ' candidates). Below that, the pick is accepted.
        If _pendingItems.Count > 9 And AutoOptStandard.IsChecked = True Then
            If AutoCallCheck(MCz, SquForm, StatusText) = False Then
                RejectedID = MCx
                RejectedStatus = StatusText
                GoTo PickAgain
            End If
        End If
        If AutoNoRepeat(MCz, False) Then
            If _pendingItems.Count > 5 Then
                RejectedID = MCx
                RejectedStatus = StatusText
                GoTo PickAgain
            End If
        End If
        If AutoMode = 3 And Autos > 0 And _pendingItems.Count > 12 Then
            ' With an average of 4, a group already used more than 5 times is rejected.
            If FormList(FGx) > FlashLevel * 1.25 Then
                RejectedID = MCx
                RejectedStatus = StatusText
                GoTo PickAgain
            End If
        End If

        Select Case AutoMode
            Case 0 : GoTo KeyCall
            Case 1, 2, 3, 4
                SendFn = GetIDFromActCode(StatusText)
                PrevForm = Mid$(SendFn, 1, 4)
                FirstForm = Mid$(SendFn, 5, 4)
                ' SendFn holds two 4-digit formation IDs. If both are zero, the move is rejected.
                If PrevForm = 0 And FirstForm = 0 Then RejectedID = MCx : RejectedStatus = StatusText : GoTo PickAgain
                If AutoMode > 0 And AutoMode < 5 Then
                    ' Sends the call now and returns. The next AutoCall, with FlowCheck set,
                    ' resumes at QueuePick to queue it.
                    If FlowOn > 0 And AutoModFlow.IsChecked = True Then
                        FlowCheck = True
                        _pendingGroup = FGx
                        _pendingIndex = _codeIndex
                        MCx = (MCz * 1000) + StartForm
                        ActCode = StatusText
                        _currentText = Format$(PrevForm, "0000") & Format$(FirstForm, "0000") & Format$(MCz, "0000")
                        StackOnOff(False)
                        NextCall(MCx, "")
                        StackOnOff(True)
                        Return
                    End If
                End If
            Case Else : Return
        End Select
QueuePick:  If AutoModFlow.IsChecked = True Then
            If FlowOn <= 0 Then
                Msg = "'Avoid Bad Flow' in AutoCaller will only work if Flow Monitor is active in general calling."
                Msg = Msg & vbNewLine & vbNewLine & "Turn Flow Monitor on?"
                CallMessage(2, 12, 4, "Flow Monitor", "")
                If MsgCode = 4 Then
                    ChkFlow.IsChecked = True
                Else
                    AutoModFlow.IsChecked = False
                End If
            End If
            If FlowOn > 0 And _lastText <> "" Then
                LastMove = Mid$(_lastText, 1, 8)
                LastCall = Mid$(_lastText, 9, 4)
                LastForm = Mid$(_lastText, 13, 4)
                LastCode = Mid$(_lastText, 17, 4)
                RollCode = Mid$(_lastText, 21, 8)
                'Flow Monitor with Collision Monitor can cut in here and remove an
                'unwanted pending item then go back to the beginning to pick another one.
                If FlowCol > 2 And _pendingItems.Count > 1 Then
                    ' Removes only the candidate chosen on the previous pass, then picks again.
                    _pendingItems.RemoveAt(_codeIndex)
                    GoTo PickAgain
                Else
                    PrevForm = Mid$(_currentText, 1, 4)
                    FirstForm = Mid$(_currentText, 5, 4)
                    MCz = Mid$(_currentText, 9, 4)
                End If
            End If
        End If
        ' Formation steps are queued as form * 1000 + 997, for example 12 gives 12997. FirstForm
        ' is skipped when it equals PrevForm.
        If PrevForm > 0 Then AddToStack((PrevForm * 1000) + 997, "")
        If FirstForm > 0 And FirstForm <> PrevForm Then AddToStack((FirstForm * 1000) + 997, "")
        ' Per-group use count that feeds FlashLevel.
        FormList(FGx) += 1
        AddToStack(MCz * 1000, "")
PickDone:
        CallBlock = False : StackOnOff(True)

        If AutoMode = 3 Then
            ' When Autos drops below 1, mode 3 moves to mode 4 on the next call, unless
            ' AutoEndLess is set.
            Autos -= 1
            AutoRemLab.Content = Str(Autos)
        End If

        ' Layout is prev(4) first(4) call(4) formation(3), a space, the call text, then CRLF.
        Me.LastSent = Format$(PrevForm, "0000") & Format$(FirstForm, "0000") & Format$(MCz, "0000") _
                      & Format$(SquForm, "000") & " " & CallArray(MCz).ShortName & vbCrLf

        Return
KeyCall:
        ClearKeyFields(1)
        LbKeyCmd.Content = Trim(CallArray(MCz).FullName)
        LbKeyCmd.Tag = CStr(MCx)
        SendFn = GetActNameFromCode(Mid$(StatusText, 2, 3), SquForm, False)
        LbKeyAct.Content = SendFn
        LbKeyAct.Tag = "%" & StatusText
        LbKeyCmd.Background = System.Windows.Media.Brushes.LightSkyBlue
        If ChkSpeakEnter.IsChecked = True Then
            LastSpeak = ""
            ' MCx - MCz * 1000 is the low three digits of the move ID.
            Synthesizer.SpeakAsync(GetSpeak(MCz, MCx - MCz * 1000, StatusText))
        End If
        Return
Xit:
        Resume Next

    End Sub

End Class
