' Chooses and queues the automatic calls for the square. AutoNoRepeat screens a candidate call
' against the newest LstRoutine lines, using CallArray for each line's Program and CGroup.
' AutoCheckRes tries a fixed series of checks in order, queuing codes with AddToStack at the first
' that applies. In AutoMode 4 it hands some formations to AutoOut2F, which picks a dash-joined
' token string from SquForm, or from SelArr, RotB, RotG, GPlace and BPlace. AutoAddToStack turns
' those tokens into stack codes.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.Enumerations
Imports Microsoft.Win32
Imports SharpGL.SceneGraph.Assets
Imports System.Windows
Imports System.Windows.Media.Effects
Imports System.Windows.Controls.Primitives
Imports System.Speech.Synthesis

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when CallID should be rejected because of recent LstRoutine history, and False
    ''' when it may be used. With Pref True only the two newest lines are scanned, and only the
    ''' same-call and same-Program tests apply. With Pref False up to twelve lines are scanned and
    ''' the level-window tests also apply.
    ''' </summary>
    Private Function AutoNoRepeat(ByVal CallID As Integer, ByVal Pref As Boolean) As Boolean
        AutoNoRepeat = True                         'Will roll the new call if no repeat issues
        Dim backcall As Integer
        ' backsub and backtag are the candidate's own Program and CGroup, compared below against
        ' each history entry's values in CallArray.
        Dim backsub As Integer = CallArray(CallID).Program
        Dim backfld As Integer = LstRoutine.Items.Count - 1
        Dim backid, backtag As Integer
        Dim calltag As String
        Dim NSrch As Integer = 2
        backtag = CallArray(CallID).CGroup
        calltag = ""
        ' backfld is the last index, so a list of fewer than three lines (e.g. Count 2 gives
        ' backfld 1) returns False and accepts the call.
        If backfld < 2 Then                     'No history to examine, so no repeat issue
            AutoNoRepeat = False
            Exit Function
        End If
        If Pref = False Then                    'Decide on search depth
            ' Indexes 0 and 1 are never scanned. With 20 lines backfld is 19, so Pref False scans
            ' 8 to 19 and Pref True scans 18 to 19. With 5 lines Pref False scans 2 to 4.
            NSrch = Math.Max(backfld - 11, 2)   'Get at least one preference
        ElseIf Pref = True Then
            NSrch = Math.Max(backfld - 1, 2)
        End If
        For backid = NSrch To backfld
            calltag = CType(LstRoutine.Items(backid), ListItem).ListItemTag.ToString
            ' A line with an empty tag is skipped entirely, including the level checks below.
            If calltag <> "" Then               'Check against newest actives
                ' The tag must begin with a three-digit index into CallArray. This function has no
                ' error handler, so a non-numeric start raises an exception to the caller.
                backcall = CInt(Mid(calltag, 1, 3))
                If backcall = CallID Then       'Block the exact same call
                    AutoNoRepeat = True
                    Exit Function
                End If
                ' A Program of zero means no group, so only calls sharing a nonzero Program block each
                ' other.
                If backsub > 0 And CallArray(backcall).Program = backsub Then  'Block calls with the same number
                    AutoNoRepeat = True
                    Exit Function
                End If
            End If
            ' The first conflict found returns True and ends the scan.
            If Pref = False And calltag <> "" Then                'As these next two checks are against " preferences", skip if rolled before
                ' Count - 2 - backid below 3 covers the newest four lines, e.g. indexes 16 to 19
                ' of 20. A Plus call (CGroup = 2) is blocked if another call of the same level is
                ' that close. Calls 138 and 390 are exempt.
                If AutoLessPlus.IsChecked And backtag = 2 And LstRoutine.Items.Count - 2 - backid < 3 Then     'Check  + calls against recent action and move on
                    If CallID <> 138 And CallID <> 390 Then
                        ' Only the history entry's CGroup is compared, so a nearby Plus entry
                        ' blocks a Plus candidate whatever its Program.
                        If CallArray(backcall).CGroup = backtag Then Return True
                    End If
                End If
                ' This is the same rule for CGroup 3 or 4, with a six-line window (below 5), e.g.
                ' indexes 14 to 19 of 20.
                If AutoLessA.IsChecked And (backtag > 2 And backtag < 5) And LstRoutine.Items.Count - 2 - backid < 5 Then        'Check A calls against recent action and move on
                    If CallArray(backcall).CGroup = backtag Then Return True
                End If
            End If
        Next
        ' Reached only when no scanned line conflicted.
        Return False
    End Function

    ''' <summary>
    ''' Returns 0 when nothing was queued. It returns 2 after the placement sequence or the 3/1/3
    ''' completion, and 1 after the 2F pushes or an AutoMode 4 exit. The first check that queues
    ''' anything returns, so earlier flags take precedence.
    ''' </summary>
    Private Function AutoCheckRes() As Integer

        ' A runtime error in any statement is passed over and execution continues with the next
        ' statement.
        On Error Resume Next
        If ControlLabel5.Uid = "1" Then                     'Block resolve after some moves (not checked)
            If SquForm <> 2 And LastCall <> 171 Then
                ' Each Flipped value pairs with exactly one BPlace. For example, Flipped 1
                ' triggers only with BPlace 4, and Flipped 3 only with BPlace 2.
                If (Flipped = 0 And BPlace = 1) Or (Flipped = 1 And BPlace = 4) Or (Flipped = 2 And BPlace = 3) Or (Flipped = 3 And BPlace = 2) Then
                    ' These two pushes are the codes AutoAddToStack would build from "1100-0005".
                    ' They are pushed directly, so GrdFasr's visibility is not changed.
                    AddToStack(1100997, "")
                    AddToStack(5000, "")
                    Return 2
                End If
            End If
        End If

        If ControlLabel168.Uid = "1" Then             ' Need to handle resolve after 2F/4F (perse, not considering which is which?)
            If SquForm <> 53 And SquForm <> 46 Then
                AddToStack(1100997, "")
                AddToStack(168000, "")                 ' END2F
                AddToStack(171000, "")                 ' 2F (we could call these anytime)
                Return 1
            End If
        End If
        ' With both flags set and SquForm 53, the block above is skipped and this one queues 2F
        ' without END2F.
        If ControlLabel171.Uid = "1" And SquForm <> 46 Then
            AddToStack(1100997, "")
            AddToStack(171000, "")                 ' 2F
            Return 1
        End If
        If SquForm = 11 Or SquForm = 12 Then
            Dim StepCode As String
            ' An empty result lets the later checks run. Otherwise the string is converted as a
            ' complete stack code, not multiplied by 1000 as AutoAddToStack does.
            StepCode = AutoGetPRH(SquForm)
            Select Case StepCode
                Case ""
                Case Else
                    AddToStack(1100997, "")
                    AddToStack(CInt(StepCode), "")          ' The other step to complete the 3/1/3
                    Return 2                           ' Done
            End Select
        End If
        If AutoMode = 4 Then
            Select Case SquForm
                ' For these formations AutoResolve is never tried. If AutoOut2F finds no sequence,
                ' the function falls through to return 0.
                Case 5, 21, 25, 26, 27, 46, 49
                    If AutoOut2F() = True Then Return 1
                Case Else
                    ' Any other formation goes to AutoResolve with the group that GetFGroup gives
                    ' for SquForm.
                    If AutoResolve(GetFGroup(SquForm, False)) = True Then
                        Return 1
                    End If
            End Select
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Queues one prepared token string and returns True when the formation or arrangement matches
    ''' a listed case. Otherwise it returns False and nothing is queued. SquForm is checked first
    ''' and SelArr second.
    ''' </summary>
    Private Function AutoOut2F() As Boolean

        'Rolls out of 2F/4F using pre-configured options
        'For now we simply resolve the square before asking for the next call

        Dim calllib, num As String
        Dim actual As Integer
        calllib = ""
        num = ""
        On Error Resume Next
        ' SquForm 46 skips the formation table, so SelArr alone decides.
        If SquForm <> 46 Then
            Select Case SquForm
                Case 21
                    calllib = "1100-0088"
                    AutoAddToStack(calllib)
                    Return True
                Case 25
                    calllib = "1100-0088-1191-0118"
                    AutoAddToStack(calllib)
                    Return True
                Case 5
                    calllib = "1100-0080-1130-0088-1100-1191-0079"
                    AutoAddToStack(calllib)
                    Return True
                Case 49
                    calllib = "1100-0080-1130-0024-1100-0088"
                    AutoAddToStack(calllib)
                    Return True
                Case 26
                    calllib = "1130-0075"
                    AutoAddToStack(calllib)
                    Return True
                Case 27
                    calllib = "1140-0075"
                    AutoAddToStack(calllib)
                    Return True
            End Select
        End If
        ' SelArr values outside 1 to 6 match no case and reach Return False.
        Select Case SelArr
            Case 2
                calllib = "1105-0076"
                AutoAddToStack(calllib)
                Return True
            Case 3, 4
                calllib = "1130-0077"
                AutoAddToStack(calllib)
                Return True
            Case 5
                calllib = "1100-0048-0046-1130-0024-1100-0088"
                AutoAddToStack(calllib)
                Return True
            Case 6
                calllib = "1100-0048-0046-1140-0079-1100-0088"
                AutoAddToStack(calllib)
                Return True
            Case 1
                ' Adding 4 once maps a difference of -3 to -1 onto 1 to 3. For example, GPlace 1
                ' and BPlace 3 give -2, which becomes 2.
                actual = GPlace - BPlace
                If actual < 0 Then actual += 4
                ' SelArr is 1 here, so every key starts with "1". For example, RotB 2, RotG 1 and
                ' actual 3 give "1213". Keys not listed, such as one with RotB 0, fall through to
                ' Return False.
                num = CStr(SelArr) & CStr(RotB) & CStr(RotG) & CStr(actual)
                Select Case num
                    Case "1110"
                        calllib = "1100-0048-0168"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1111"
                        calllib = "1106-0092-1100-0048-0168"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1112"
                        calllib = "1106-0075-1100-0168-0545"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1113"
                        calllib = "1106-0075-1100-0092-0168"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1120"
                        ' In most keys that test BPlace, a BPlace of 1 or 3 picks the first
                        ' sequence and any other BPlace picks the second.
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0981-1106-0077-1100-0092-0168"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0981-1106-0077-1100-0168"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1121"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0981-1106-0077-0092-1100-0168"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0981-1106-0076-1100-0171"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1122"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0981-1106-0117-1100-0168"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0092-1106-0077-1100-0048-0168"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1123"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1106-0077-1100-0374-0048-0168"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1106-0092-1100-0096-1130-0052-1100-0168"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1210"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1106-0981-1105-0076-1100-0168"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1106-0981-1105-0076-1100-0168-0015-0171"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1211"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0084-1106-0107-1100-0171"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0084-1106-0107-1100-0024-0090-0171"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1212"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0075-0077-1100-0181-0171"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0075-0077-1100-0141-0171"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1213"
                        If BPlace = 1 Or BPlace = 3 Then
                            calllib = "1105-0075-0077-1100-0171"
                            AutoAddToStack(calllib)
                            Return True
                        Else
                            calllib = "1105-0075-0077-1100-0092-0171"
                            AutoAddToStack(calllib)
                            Return True
                        End If
                    Case "1220"
                        calllib = "1106-0117-1105-0075-0077-1100-0171"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1221"
                        calllib = "1100-1191-0077-1106-0981-1105-0092-1100-0171"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1222"
                        calllib = "1105-0084-1106-0117-1100-0059-0465"
                        AutoAddToStack(calllib)
                        Return True
                    Case "1223"
                        calllib = "1100-1191-0084-1106-0075-1100-0168"
                        AutoAddToStack(calllib)
                        Return True
                End Select
        End Select
        Return False
    End Function

    ''' <summary>
    ''' CodeList holds 4-digit tokens joined by single dashes, and each token becomes one stack
    ''' code, e.g. "1100-0088" queues 1100997 then 88000.
    ''' </summary>
    Private Sub AutoAddToStack(ByVal CodeList As String)
        'The only purpose of this is that if an auto (or imported script) is requested
        'the results are not visible.
        On Error Resume Next
        GrdFasr.Visibility = Visibility.Hidden
        Dim i As Integer
        ' Tokens are read at positions 1, 6, 11 and so on. Each must be exactly four characters
        ' with one separator between them. For "1100-0088" (length 9), i takes 1 and 6.
        For i = 1 To Len(CodeList) - 3 Step 5
            Dim A As Integer = CInt(Mid(CodeList, i, 4))
            ' Values above 1000 get suffix 997 (1106 gives 1106997), and 981 to 1000 get 998 (0981
            ' gives 981998). All others become A times 1000 (0545 gives 545000). The 901 to 915
            ' branch gives the same result as the default.
            Select Case A
                Case Is > 1000
                    AddToStack((A * 1000) + 997, "")
                Case Is > 980
                    AddToStack((A * 1000) + 998, "")
                Case 901 To 915
                    AddToStack(A * 1000, "")
                Case Else
                    AddToStack(A * 1000, "")
            End Select
        Next
    End Sub


End Class
