' Matches the dancers' final frame against a formation record read from the Formations table, then
' updates the square's state and display. GetFormation picks a formation ID from EndForm and tries
' the record in four quarter-turn orientations, first exactly and then with looser tolerances. On
' a match it snaps the last frame in ExFrames to the exact spots, fills the view arrays, and looks
' for a stored couple arrangement before refreshing routine state. ExMessage reports failures and
' halts execution. The rest maps the speed sliders to a beats-per-minute value and keeps the flow
' options and buffers in step.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions 'Must add this to use Regular expressions
Imports System.IO 'Must add this to work with files
Imports System.Windows
Imports System.Windows.Threading
Imports SharpGL
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' When True, a successful GetFormation ends by calling WriteCheckers.
    ''' </summary>
    Private Checkers As Boolean
    ''' <summary>
    ''' Flow state set by the check boxes: 0 when flow is off, 1 when flow and overflow are both on,
    ''' 2 when flow is on without overflow.
    ''' </summary>
    Private FlowOn As Integer
    Private FlowCheck As Boolean


    ''' <summary>
    ''' GetFormation in the Sub form that ExDelegate takes, for Dispatcher.Invoke in ExStart.
    ''' </summary>
    Private Sub RequestFormation()
        GetFormation()
    End Sub

    ''' <summary>
    ''' Returns False when no formation can be resolved or matched. The On Error handler resumes at
    ''' the statement after any that fails, so a runtime error does not stop the routine.
    ''' </summary>
    Private Function GetFormation() As Boolean
        Dim skipArrange As Boolean
        Dim flipTries As Integer
        Dim rollMode As Boolean
        ' angleTol and posTol start at 0, so the first pass accepts only exact positions and
        ' facings.
        Dim routineCode, angleTol, posTol As Integer
        Dim idx As Integer
        Dim arrTag As String = ""
        Dim arrOrder As String = ""
        Dim coupleNums(8) As String
        Dim adapter As OleDbDataAdapter
        Dim dancerIds(8) As Integer
        Dim formData As New DataSet
        Dim posX(8), posY(8), facing(8) As Integer
        Dim slot, angleDiff As Integer
        Dim newFacing(8) As Integer
        Dim turn As Integer
        Dim posCode As String = ""
        Dim sql As String
        Dim rollStr As String = ""
        Dim dancer As Integer
        Dim match(8) As Integer
        Dim curX(8), curY(8), curFacing(8) As Integer
        Dim curIds(8) As Integer
        Dim rollVal As Integer
        Dim shadowForm As Boolean
        Dim arrFound As Boolean

        On Error GoTo ErrHandler
        ' With RMode above zero, the routine reports success without matching anything.
        If RMode > 0 Then
            Return True
        End If
        If SPLMode Then
            EndForm = 0
        End If

        ' Decodes EndForm. A negative value is made positive and marks routine code 2, and a value
        ' over 1000 keeps its last three digits and turns on roll tracking (1280 gives 280). A
        ' value of 0 or 999 continues only when the split search returns "shadow". A value of 4
        ' becomes 280 in CPMode.
        Select Case EndForm
            Case Is < 0
                EndForm = EndForm * -1
                routineCode = 2
            Case Is > 1000
                EndForm = CInt(Right(CStr(EndForm), 3))
                rollMode = True
            Case 0, 999
                shadowForm = False
                If SplitOn Then
                    If Mid(ActCode, 2, 1) = "3" Or Mid(ActCode, 2, 1) = "4" Then
                        If SplitCodeStart <> "" Or SPLEnds <> "" Then
                            Select Case SPLFindNormal()
                                Case "failed"
                                    If SPLGetFormation(0, True, False) = -1 Then
                                        ExMessage(0)
                                        Return False
                                    End If
                                    Return True
                                Case "normal"
                                    Return True
                                Case "shadow"
                                    SplitCodeStart = ""
                                    SPLEnds = ""
                                    shadowForm = True
                            End Select
                        End If
                    End If
                End If
                If Not shadowForm Then
                    ExMessage(0)
                    Return False
                End If
            Case 4
                If CPMode Then
                    EndForm = 280
                    FlipCode = 0
                End If
        End Select

        ' Only IDs from 1 to 499 are looked up; anything else is reported as an undefined
        ' formation.
        If EndForm <= 0 Or EndForm >= 500 Then
            ExMessage(0)
            Return False
        End If

        sql = "SELECT * FROM Formations WHERE FormID = " & CStr(EndForm) & ";"
        adapter = New OleDbDataAdapter(sql, Connection)
        adapter.Fill(formData, "Forms")
        ' A positive value in column 33 of the record skips the arrangement search further down.
        If CInt(formData.Tables("Forms").Rows(0)(33)) > 0 Then
            skipArrange = True
        End If

        ' FlipCode -1 resets the orientation; otherwise it adds quarter turns, wrapped into 0 to 3
        ' (3 plus 2 gives 1).
        If FlipCode = -1 Then
            Flipped = 0
        Else
            Flipped = Flipped + FlipCode
            If Flipped > 3 Then
                Flipped = Flipped - 4
            End If
        End If
        ExRound(CallLen, 8)

        Do
            For dancer = 1 To 8
                curX(dancer) = ExFrames(CallLen, dancer, 0)
                curY(dancer) = ExFrames(CallLen, dancer, 1)
                curFacing(dancer) = ExFrames(CallLen, dancer, 2)
                curIds(dancer) = ExDancer(dancer)
            Next
            rollStr = "00000000"
            For slot = 1 To 8
                ' Columns 1 to 8 each hold one slot: characters 1-4 are X, 5-8 are Y, and 9-10 are
                ' a facing in 32 steps.
                posCode = formData.Tables("Forms").Rows(0)(slot).ToString()
                facing(slot) = CInt(Mid(posCode, 9, 2))
                ' Each orientation turns the slot a further quarter about the 4400 span and adds 8
                ' facing steps. For X 1200, Y 3400, facing 5: orientation 1 gives 3400, 3200, 13;
                ' orientation 2 gives 3200, 1000, 21; orientation 3 gives 1000, 1200, 29.
                Select Case Flipped
                    Case 0
                        posX(slot) = CInt(Mid(posCode, 1, 4))
                        posY(slot) = CInt(Mid(posCode, 5, 4))
                    Case 1
                        posX(slot) = CInt(Mid(posCode, 5, 4))
                        posY(slot) = 5000 - CInt(Mid(posCode, 1, 4)) - 600
                        facing(slot) = facing(slot) + 8
                        If facing(slot) > 31 Then
                            facing(slot) = facing(slot) - 32
                        End If
                    Case 2
                        posX(slot) = 5000 - CInt(Mid(posCode, 1, 4)) - 600
                        posY(slot) = 5000 - CInt(Mid(posCode, 5, 4)) - 600
                        facing(slot) = facing(slot) + 16
                        If facing(slot) > 31 Then
                            facing(slot) = facing(slot) - 32
                        End If
                    Case 3
                        posX(slot) = 5000 - CInt(Mid(posCode, 5, 4)) - 600
                        posY(slot) = CInt(Mid(posCode, 1, 4))
                        facing(slot) = facing(slot) + 24
                        If facing(slot) > 31 Then
                            facing(slot) = facing(slot) - 32
                        End If
                End Select
                match(slot) = 0
                ' The first dancer inside posTol on both axes and within angleTol on facing claims
                ' the slot.
                For dancer = 1 To 8
                    If posX(slot) <= curX(dancer) + posTol And posX(slot) >= curX(dancer) - posTol Then
                        If posY(slot) <= curY(dancer) + posTol And posY(slot) >= curY(dancer) - posTol Then
                            angleDiff = facing(slot) - curFacing(dancer)
                            ' The second test covers wraparound. With angleTol 4, facings 31 and 1
                            ' differ by 30, which is at least 28, so they match.
                            If Math.Abs(angleDiff) <= angleTol Or Math.Abs(angleDiff) >= 32 - angleTol Then
                                match(slot) = dancer
                                ShapeIds(dancer) = slot
                                dancerIds(slot) = curIds(dancer)
                                newFacing(slot) = facing(slot)
                                ' The couple number is the ID's tens part: ID 21 gives "2".
                                coupleNums(slot) = CStr(Int(dancerIds(slot) / 10))
                                If rollMode Then
                                    rollVal = 0
                                    ' Walks back from the last frame to the first non-zero facing
                                    ' change. A change of 1 to 12, or below -20 across the wrap,
                                    ' gives 1; a change of -1 to -12, or above 20, gives 2. For
                                    ' example, 30 to 2 is -28, which gives 1. Changes of 13 to 20
                                    ' in either direction are passed over.
                                    For idx = CallLen To 1 Step -1
                                        turn = ExFrames(idx, dancer, 2) - ExFrames(idx - 1, dancer, 2)
                                        Select Case turn
                                            Case Is < -20
                                                rollVal = 1
                                                Exit For
                                            Case 1 To 12
                                                rollVal = 1
                                                Exit For
                                            Case -12 To -1
                                                rollVal = 2
                                                Exit For
                                            Case Is > 20
                                                rollVal = 2
                                                Exit For
                                        End Select
                                    Next
                                    Mid(rollStr, slot, 1) = CStr(rollVal)
                                End If
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next

            ' Any unmatched slot restarts the search. It tries three further quarter turns, then
            ' one looser pass (position within 500, facing within 4) that again tries all four
            ' orientations. After that it fails. The orientation that finally matched is left in
            ' Flipped.
            For slot = 1 To 8
                If match(slot) = 0 Then
                    If flipTries < 3 Then
                        flipTries = flipTries + 1
                        Flipped = (Flipped + 1) Mod 4
                        Continue Do
                    End If
                    If angleTol = 0 Then
                        angleTol = 4
                        posTol = 500
                        flipTries = 0
                        Flipped = 0
                        Continue Do
                    End If
                    ' On final failure, the caller context decides the outcome. Roll mode,
                    ' IsCustom 19, and CrtMode 13 or 11 fail silently, and IsCustom 13 becomes 99.
                    ' Message 1 is shown only when MAppIns is above zero or CrtMode is 0.
                    If rollMode Then
                        Return False
                    End If
                    Select Case IsCustom
                        Case 13
                            IsCustom = 99
                            Return False
                        Case 19
                            Return False
                    End Select
                    If CrtMode = 13 Or CrtMode = 11 Then
                        Return False
                    End If
                    If MAppIns > 0 Or CrtMode = 0 Then
                        ExMessage(1)
                    End If
                    Return False
                End If
            Next
            Exit Do
        Loop

        ' Writes the record's exact coordinates and facing into the last frame, so a match within
        ' tolerance leaves no drift.
        For slot = 1 To 8
            If ExFrames(CallLen, match(slot), 0) <> posX(slot) Then
                ExFrames(CallLen, match(slot), 0) = posX(slot)
            End If
            If ExFrames(CallLen, match(slot), 1) <> posY(slot) Then
                ExFrames(CallLen, match(slot), 1) = posY(slot)
            End If
            If ExFrames(CallLen, match(slot), 2) <> newFacing(slot) Then
                ExFrames(CallLen, match(slot), 2) = newFacing(slot)
            End If
        Next
        ' IsCustom 13 needs only the corrected frame.
        If IsCustom = 13 Then
            Return True
        End If

        For slot = 1 To 8
            VLeft(slot) = posX(slot)
            VTop(slot) = posY(slot)
            ' Packs the dancer ID and facing together: ID 21 facing 13 gives 2113.
            VTag(slot) = dancerIds(slot) * 100 + newFacing(slot)
        Next
        If CrtMode = 11 Then
            Return True
        End If
        ' rollStr converts above zero only when at least one slot recorded a turn direction.
        If rollMode And CInt(rollStr) > 0 Then
            RollCode = "Z" & rollStr
        End If
        If ZMode = 0 And RMode = 0 Then
            SelectForm(EndForm)
        End If

        arrFound = False
        If Not skipArrange Then
            ' Joins the couple digits in slot order into one string, which is compared against the
            ' tags GetArrTag returns for arrangements 1 to 6.
            For slot = 1 To 8
                coupleNums(0) = coupleNums(0) & coupleNums(slot)
            Next
            For slot = 1 To 4
                NameLab(slot) = CInt(coupleNums(slot))
            Next
            arrOrder = formData.Tables("Forms").Rows(0)(22).ToString()
            For slot = 1 To 6
                arrTag = GetArrTag(slot)
                If coupleNums(0) = arrTag Then
                    ' Column 22 lists arrangement numbers by position. SelArr becomes the position
                    ' of the matched arrangement: with "231456", a match on arrangement 1 gives
                    ' SelArr 3.
                    For idx = 1 To 6
                        If CInt(Mid(arrOrder, idx, 1)) = slot Then
                            SelArr = idx
                            SetFasrLabs("R")
                            Exit For
                        End If
                    Next
                    If AsymIsOn() Or GrdAsym.Visibility = Visibility.Visible Then
                        GetRot()
                        If RotB > 0 And RotG > 0 Then
                            YOpen(0)
                        End If
                    End If
                    arrFound = True
                    Exit For
                End If
            Next
        End If
        ' When no stored arrangement fits, routine code 1 is used and YGet and YCalls run for this
        ' formation.
        If Not arrFound Then
            routineCode = 1
            YGet(EndForm, "00000000", 1)
            YCalls(EndForm)
        End If

        If CrtMode = 11 Then
            MsgCode = SelArr
            Return True
        End If
        If ZMode = 5 Or ZMode = 6 Then
            CMOnOFF(0)
        End If
        ' From here the formation is accepted. SPLMode is cleared so the next call decodes EndForm
        ' normally, and SquForm records the new formation.
        SPLMode = False
        SelectForm(EndForm)
        ReviseArr(EndForm, True)
        GetRot()
        GetActives(EndForm)
        GetPartner()
        ActCode = GetActCode(EndForm)
        SquForm = EndForm
        ' IsCustom 1 stops before the call list and labels are refreshed.
        If IsCustom = 1 Then
            Return True
        End If
        SyncALabs()
        ListCalls(0)
        CheckOuts(EndForm)
        ShowCrams(False)
        SetFasrLabs("")
        CallBlock = False
        MState = SetRoutine(EndForm, routineCode)
        If Checkers Then
            WriteCheckers()
        End If
        Return True
ErrHandler:
        Resume Next
    End Function
    ''' <summary>
    ''' While an append or insert is in progress (MAppIns above zero), any message number gives one
    ''' prompt naming the last routine entry; the routine is restored when the reply leaves MsgCode
    ''' at 1, and the square is reset.
    ''' </summary>
    Public Sub ExMessage(ByVal MsgNum As Integer)
        On Error Resume Next
        If MAppIns > 0 Then
            Msg = "An error occurred in Append/Insert. Check routine list at "
            Msg &= CType(LstRoutine.Items(LstRoutine.Items.Count - 1), MainModule.ListItem).ListItemNme
            Msg &= vbCrLf & vbCrLf & "Click cancel to restore the routine now."
            CallMessage(3, 17, 1, CStr(MsgNum), "")
            If MsgCode = 1 Then
                RoutRestore()
            End If
            ResetSquare()
            Exit Sub
        End If
        Select Case MsgNum
            Case 0
                Msg = "Ending Formation for last Call is not defined."
                CallMessage(3, 2, 2, "Get Formation", "")
            Case 1
                VBeep(1)
            ' Number 3 only beeps and sets the stack, leaving the timer and execution state
            ' running.
            Case 3
                VBeep(1)
                SetStack(0)
                Exit Sub
        End Select
        ' Numbers 0, 1 and any others stop the timer and clear the execution, auto and move flags.
        ExTimer.Stop()
        Exec = 0
        AutoMode = 0
        MvInOut = 0
        CallBlock = False
    End Sub
    ''' <summary>
    ''' In layout 3 the mini slider is in charge and changes here are ignored. Otherwise this slider
    ''' sets the speed and copies its value to the mini slider, whose handler then does nothing
    ''' outside layout 3.
    ''' </summary>
    Private Sub SpeedScroll_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SpeedScroll.ValueChanged
        On Error Resume Next
        If LbSpeed Is Nothing Or MiniSpeed Is Nothing Or MiniSpeedScroll Is Nothing Or WinLoaded = False Then
            Exit Sub

        End If
        If WinLoaded = False Or LayoutMode = 3 Then
            Exit Sub
        End If

        SetDSpeed(Int(SpeedScroll.Value))

        If LayoutMode = 3 Then
        Else
            MiniSpeedScroll.Value = SpeedScroll.Value
        End If
    End Sub
    Private Sub MiniSpeedScroll_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles MiniSpeedScroll.ValueChanged
        On Error Resume Next
        If SpeedScroll Is Nothing Or WinLoaded = False Then
            Exit Sub
        End If
        If LayoutMode = 3 Then
            ' Setting SpeedScroll here raises its handler, which exits in layout 3, so the change
            ' does not loop.
            SpeedScroll.Value = MiniSpeedScroll.Value
            SetDSpeed(Int(MiniSpeedScroll.Value))
        End If
    End Sub
    ''' <summary>
    ''' A piecewise map from the slider value to BPM, clamped to 30 to 900. Values below 18 give
    ''' 5·sp+10 (17 gives 95). Values 18 to 68 give sp+82 (100 to 150). Values 69 to 83 step by 10
    ''' (160 to 300). Values above 83 step by 30 (84 gives 330, and 103 reaches the 900 cap).
    ''' </summary>
    Public Sub SetDSpeed(ByVal sp As Integer)
        On Error Resume Next
        Select Case sp
            Case Is < 18
                DSpeed = Int(sp * 5 + 10)
            Case 18 To 68
                DSpeed = Int(sp + 82)
            Case 69 To 83
                DSpeed = Int((sp - 68) * 10 + 150)
            Case Else
                DSpeed = Int((sp - 83) * 30 + 300)
        End Select
        If DSpeed > 900 Then DSpeed = 900
        If DSpeed < 30 Then DSpeed = 30
        LbSpeed.Content = DSpeed & " BPM"
        MiniSpeed.Content = CStr(DSpeed)
    End Sub
    Private Sub ChkFlow_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkFlow.Unchecked
        On Error Resume Next
        ' While IsLoad is set, check box changes are ignored, so restoring saved settings does not
        ' rewrite the flow state.
        If IsLoad Then
            Exit Sub
        End If
        FlowOn = 0
        ' The overflow box is disabled while flow is off, so its handlers only change FlowOn while
        ' flow is on.
        ChkOverflow.IsEnabled = False
        FlowLab.Visibility = Visibility.Hidden
        FlowOverFlag.Visibility = Visibility.Hidden
    End Sub
    Private Sub ChkFlow_Checked(sender As Object, e As RoutedEventArgs) Handles ChkFlow.Checked
        On Error Resume Next
        If IsLoad Then
            Exit Sub
        End If
        ChkOverflow.IsEnabled = True
        If ChkOverflow.IsChecked Then
            FlowOn = 1
        Else
            FlowOn = 2
        End If
        FlowLab.Visibility = Visibility.Visible
    End Sub
    Private Sub ChkOverFlow_Checked(sender As Object, e As RoutedEventArgs) Handles ChkOverflow.Checked
        On Error Resume Next
        If IsLoad Then
            Exit Sub
        End If
        FlowOn = 1
    End Sub
    Private Sub ChkOverFlow_UnChecked(sender As Object, e As RoutedEventArgs) Handles ChkOverflow.Unchecked
        On Error Resume Next
        If IsLoad Then
            Exit Sub
        End If
        FlowOn = 2
    End Sub
    ''' <summary>
    ''' Clears every flow buffer. There is one "N" per dancer in each code, macro slots 0 to 4,
    ''' frames 0 to 25 with three values for each of the 8 dancers, and the hand codes. The label is
    ''' shown only when FlowOn is non-zero.
    ''' </summary>
    Private Sub FlowReset()
        On Error Resume Next
        FlowCheck = False

        If FlowOn > 0 Then
            FlowLab.Visibility = Visibility.Visible
        Else
            FlowLab.Visibility = Visibility.Hidden
        End If
        FlowCode1 = "NNNNNNNN"
        FlowCode2 = "NNNNNNNN"
        For x = 0 To 4
            FlowMacs1(x) = ""
            FlowMacs2(x) = ""
        Next
        For x = 1 To 8
            FlowDancer(x) = 0
            For i = 0 To 25
                FlowFrames(i, x, 0) = 0
                FlowFrames(i, x, 1) = 0
                FlowFrames(i, x, 2) = 0
            Next
        Next
        FlowHands1 = "0000"
        FlowHands2 = "0000"

        FlowLab.BorderBrush = Brushes.White


    End Sub
    ''' <summary>
    ''' Cleared by ExMessage whenever it halts execution.
    ''' </summary>
    Private MvInOut As Integer
    ''' <summary>
    ''' When set, GetFormation treats the target as formation 0. It is cleared once a formation is
    ''' accepted.
    ''' </summary>
    Private SPLMode As Boolean

End Class
