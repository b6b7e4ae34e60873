' Runs and edits the routine shown in LstRoutine, whose rows 0 and 1 hold the formation and
' arrangement headings and whose later rows hold calls encoded in their tags. RoutRun calls
' RunOn(True) to set the run flags and starts RoutTimer. Each tick plays the selected row and
' moves the selection on. At the last row it calls RunOn(False) and reinitialises. RoutFwd
' single-steps the same way. The editing and run commands return at once while Exec, RMode or MRun
' (and in most of them MLoad) show other work in progress. SetRoutine and SwapActs build the tag
' strings that RoutClear and RoutCrop decode.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Controls


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "--------------- Declarations and Methods -------------------------------"
    ''' <summary>
    ''' Written only by RunOn(True) while VoiceLoaded is true and read by RunOn(False); stopping
    ''' does not reset it.
    ''' </summary>
    Private _voiceWasOn As Boolean


    ''' <summary>
    ''' Resets the routine to its two heading rows, keeping the formation (chars 5-7) and
    ''' arrangement digit (char 8) from row 1's tag, which must be read before Clear destroys it. In
    ''' CPMode the list is left empty and ResetSquare is called instead.
    ''' </summary>
    Private Sub RoutClear()
        Dim Z As Integer
        Dim A As String
        Dim SA As String

        SA = ""
        On Error Resume Next

        If ReadyToQuit() = False Or Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Then Exit Sub


        ' form number
        A = CType(Me.LstRoutine.Items(1), ListItem).ListItemTag
        ' IsLoad is held true around Clear, the same flag the run code sets so that selection
        ' changes made by code are not handled as user picks.
        IsLoad = True
        LstRoutine.Items.Clear()
        IsLoad = False
        SquForm = Mid(A, 5, 3)
        If CPMode = True Then
            ResetSquare()
            Return
        End If

        SA = GetFormName(SquForm, False)
        ' Form names come back as two 20-char fields, which are trimmed and joined with one space.
        SA = Trim(Mid(SA, 1, 20)) & " " & Trim(Mid(SA, 21, 20))
        Me.LstRoutine.Items.Add(New ListItem(0, "", SA))

        ReviseArr(SquForm, False)
        ' Char 8 is 1-based, so a '3' reads TempArrC(2).
        Z = CInt(Mid(A, 8, 1))
        SA = Space(3) & GetArrName(TempArrC(Z - 1)) & "  ARR."
        ' The kept tag gets '000' over its first three chars before becoming row 1's tag.
        Mid(A, 1, 3) = "000"
        LstRoutine.Items.Add(New ListItem(0, A, SA))
        InitRoutine(1)

    End Sub

    ''' <summary>
    ''' Makes the selected call the first call: rows between the headings and the selection are
    ''' removed, and both headings are rebuilt from the tag of the row just above the selection.
    ''' RoutBackup runs before anything is removed, and MsgCode 3 from the confirm box cancels.
    ''' </summary>
    Private Sub RoutCrop()
        Dim Z As Integer
        Dim YV As Integer
        Dim MT As Integer
        Dim SN As String
        Dim SA As String
        Dim Manual As Boolean
        Dim Y As Integer
        Dim SX As String
        Dim Act As String
        Dim MvInd As Integer

        Dim SU As String

        SU = ""
        SN = ""
        SA = ""
        Act = ""
        SX = ""

        On Error Resume Next
        If Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Or LstRoutine.SelectedIndex < 2 Then
            Return
        End If

        Msg = "Remove calls above selected spot?"
        Msg = Msg & vbCrLf & vbCrLf & "-you can restore the routine if you do not like the result-"
        CallMessage(2, 12, 4, "RoutCrop", "")
        If MsgCode = 3 Then Exit Sub

        RoutBackup()

        MvInd = LstRoutine.SelectedIndex - 1
        Act = CType(LstRoutine.Items(MvInd), ListItem).ListItemTag
        ' Removing from the highest index down keeps lower indices valid; with selection 6, rows 5
        ' to 2 go and the selected call moves to index 2.
        For Z = MvInd To 2 Step -1
            LstRoutine.Items.RemoveAt(Z)
        Next Z
        SN = "UNKNOWN" & " " & "FORMATION"
        ' Char 4 tells the layout: '.', '*', 'N', 'E' keep the formation in chars 5-7 and an
        ' arrangement digit in char 8. 'Z' repeat tags keep them at chars 17/21 or 37/41 by the
        ' repeat number in char 5. 'W' is named MANUAL. Any other tag counts only at 18 chars,
        ' with the formation in chars 4-6.
        Select Case Mid(Act, 4, 1)
            Case ".", "*", "N", "E"
                YV = 1
                MT = Mid(Act, 5, 3)
            Case "Z"
                YV = 3
                Select Case CInt(Mid(Act, 5, 1)) 'repeat call number
                    Case 1, 3
                        MT = Mid(Act, 17, 3)
                    Case 2
                        MT = Mid(Act, 37, 3)
                End Select
            Case "W"
                SA = "MANUAL"
            Case Else
                If Len(Act) = 18 Then
                    YV = 2
                    MT = CInt(Mid(Act, 4, 3))
                    Manual = True
                End If
        End Select
        ' MT stays 0 for 'W', an unmatched layout or a zero formation, leaving UNKNOWN FORMATION.
        If MT = 0 Then GoTo SetFormRow

        Select Case HexMode
            Case -1
                SN = GetFormName(MT, False)
            Case Else
                SN = GetFormName(MT, True)
        End Select
        SN = Trim(Mid(SN, 1, 20)) & " " & Trim(Mid(SN, 21, 20))
SetFormRow:
        CType(Me.LstRoutine.Items(0), ListItem).ListItemNme = SN

        If SA <> "" Then GoTo SetArrRow
        Select Case YV
            Case 1
                Z = CInt(Mid(Act, 8, 1))
                SA = Space(3) & GetArrName(Z - 1) & "  ARR."
            Case 2, 3
                Select Case YV
                    Case 2
                        ' For example, chars 7-9 of '107' give Z = 7 for the YRegNme lookup.
                        Z = CInt(Mid(Act, 7, 3)) - 100
                    Case 3
                        Select Case CInt(Mid(Act, 5, 1)) 'repeat call number
                            Case 1, 3
                                Z = CInt(Mid(Act, 21, 3))
                            Case 2
                                Z = CInt(Mid(Act, 41, 3))
                        End Select
                        If Z < 10 Then
                            SA = Space(3) & GetArrName(Z) & "  ARR."
                            GoTo SetArrRow
                        End If
                End Select
                ' Chars 12 onward of the YRegNme entry hold an arrangement number. Zero uses the
                ' entry's first 11 chars as the label. Otherwise the formation's six-digit
                ' arrangement code is searched, and the position of the first matching digit is
                ' named: code '314265' with Z = 4 names arrangement 3.
                SX = YRegNme(Z, 3)
                Z = Mid(SX, 12)
                Select Case Z
                    Case 0
                        SA = Trim(Mid(SX, 1, 11))
                    Case Else
                        SU = GetFormArrCode(MT, False)
                        For Y = 1 To 6
                            If CInt(Mid(SU, Y, 1)) = Z Then
                                SA = Space(3) & GetArrName(Y) & "  ARR."
                                Exit For
                            End If
                        Next Y
                End Select
        End Select
SetArrRow:
        ' Any path that found no label, including a search with no matching digit, ends here.
        If SA = "" Then SA = "  UNKNOWN ARR."
        CType(Me.LstRoutine.Items(1), ListItem).ListItemNme = SA
        ' The kept tag is stored unchanged, unlike RoutClear, which zeroes its first three chars.
        CType(Me.LstRoutine.Items(1), ListItem).ListItemTag = Act
        Me.LstRoutine.SelectedIndex = 2

    End Sub

    ''' <summary>
    ''' An error reading the box is swallowed and the function then returns Nothing.
    ''' </summary>
    Public Function GetRoutName() As String
        On Error Resume Next

        Return Routines.BoxRoutName.Text

    End Function
#End Region '-------------------- Routine Run Methods ----------------------

#Region "================ ROUTINE COPY ==============================="
    Private Sub RoutCopy()
        Dim Z As Integer
        Dim SA As String

        SA = ""
        On Error GoTo ErrHandler
        If Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Then Exit Sub

        SA = CType(LstRoutine.Items(0), ListItem).ListItemNme.ToString
        If Admin = 1 Then SA = SA & CType(LstRoutine.Items(0), ListItem).ListItemTag.ToString

        ' The text starts with row 0's tag, then one line per row name, with each row's tag
        ' appended when Admin is 1.
        SA = CType(LstRoutine.Items(0), ListItem).ListItemTag.ToString
        For Z = 0 To LstRoutine.Items.Count - 1
            SA = SA & vbCrLf & CType(LstRoutine.Items(Z), ListItem).ListItemNme.ToString
            If Admin = 1 Then SA = SA & CType(LstRoutine.Items(Z), ListItem).ListItemTag.ToString
        Next Z


        Clipboard.SetText(SA)

        VBeep(4)
        Exit Sub
ErrHandler:
        Resume Next
    End Sub

#End Region

#Region "------------ Run Methods ----------------------"

    ''' <summary>
    ''' Plays one row and advances; MInd 0 means the current selection, and row MInd plays as
    ''' routine index MInd-1. Outside HexMode -1 the guard skips MLoad, so RoutTimer_Tick, which has
    ''' already set MLoad, can step through here. In that mode RunOn sets HexMRun rather than MRun.
    ''' </summary>
    Public Sub RoutFwd(ByVal MInd As Integer)

        On Error Resume Next
        If HexMode = -1 Then
            If Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Then
                Exit Sub
            End If
        Else
            If Exec > 0 Or RMode > 0 Or MRun Then
                Exit Sub
            End If
        End If
        If MInd = 0 Then MInd = LstRoutine.SelectedIndex
        If MInd < 0 Then Exit Sub
        Reps = 0

        ' MLoad stays true for the whole step, so commands guarded on it wait until it is cleared
        ' at the end.
        MLoad = True

        If ChkSpeakPlay.IsChecked = True Then
            Synthesizer.SpeakAsync(GetSpeakFromRoutine(MInd - 1))
        End If

        If HexMode = -1 Then
            RunRoutine(MInd - 1)
        Else
            HexRunRoutine(MInd - 1)
        End If

        IsLoad = True
        ChatBlock = True

        ' With 12 rows the selection stops advancing at 10.
        If MInd < LstRoutine.Items.Count - 2 Then
            MInd = MInd + 1
            LstRoutine.SelectedIndex = MInd
        End If

        LbBeats.Content = GetRoutineBeats(MInd - 1)

        ' Both selection changes happen under IsLoad and ChatBlock, so only MInd stays selected
        ' before row MInd+2 is scrolled into view.
        If (LstRoutine.Items.Count - 2) > MInd Then
            LstRoutine.SelectedIndex = MInd + 5
            LstRoutine.SelectedIndex = MInd
            LstRoutine.ScrollIntoView(LstRoutine.Items(MInd + 2))
        End If
        ChatBlock = False
        IsLoad = False
        MLoad = False


        If Chat = 1 Then
            ' Peers get a fixed-width message: 'WW', three digits, code 1312, the user name padded
            ' to 15, then 'XYZ'. MInd 7 gives 'WW0071312' followed by the name.
            ChatSend("WW" & Format(MInd, "000") & "1312" & UserName.PadRight(15) & "XYZ")
        End If

    End Sub

    Public Sub RoutRun()
        Dim OrigInd As Integer

        OrigInd = LstRoutine.SelectedIndex

        On Error Resume Next
        If Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Then Exit Sub
        ' --------------- Enter and prepare to run a routine --------------------------------

        If MLoad = True Or LstRoutine.Items.Count < 3 Then
            Exit Sub
        End If
        Reps = 0


        ' With 10 rows only selections 0 to 7 start a run; anything else, including -1, calls
        ' RoutTop instead.
        If OrigInd < 0 Or OrigInd > LstRoutine.Items.Count - 3 Then
            RoutTop()
            Exit Sub
        End If
        ' RunOn(True) sets the flags that block other commands before the timer starts. MStop and
        ' SpkStep are reset so that a leftover stop request does not end this run on its first
        ' tick.
        RunOn(True)
        MStop = False
        SpkStep = 0
        RoutTimer.Start()
        ' Mode 1 announces the start with code 1304; mode 2 drops the speed to 38, which
        ' RunOn(False) raises back to 58.
        Select Case Chat
            Case 1
                ChatSend("WW" & Format(OrigInd, "000") & "1304" & UserName.PadRight(15) & "XYZ")

            Case 2
                SpeedScroll.Value = 38
                SetDSpeed(38)

        End Select

    End Sub

    ''' <summary>
    ''' Moves only within rows 2 to Count-3; with 10 rows and row 7 selected, dir +1 would reach 8
    ''' and is ignored.
    ''' </summary>
    Private Sub RoutUpDown(ByVal dir As Integer)
        Dim MvInd As Integer

        On Error Resume Next
        If Exec > 0 Or RMode > 0 Or MRun = True Or MLoad = True Then Exit Sub

        MvInd = LstRoutine.SelectedIndex
        If MvInd = -1 Or MvInd + dir > LstRoutine.Items.Count - 3 Or MvInd + dir < 2 Then Exit Sub
        ChatBlock = True
        LstRoutine.SelectedIndex = MvInd + dir
        ChatBlock = False

    End Sub


    ''' <summary>
    ''' False clears both run flags, restores shadows when AutoMode is 0 and resumes voice only if
    ''' it was running. True sets MRun when HexMode is -1 and HexMRun otherwise, and pauses a loaded
    ''' voice module.
    ''' </summary>
    Public Sub RunOn(ByVal RunOn As Boolean)

        On Error Resume Next
        Select Case RunOn
            Case False
                MRun = False
                HexMRun = False
                If AutoMode = 0 Then GetShadows("")
                If _voiceWasOn = True Then VoiceModule.ToWinVoice("pausefalse")
                BordMStop.BorderBrush = Brushes.Transparent
                If Chat = 2 Then
                    SpeedScroll.Value = 58
                    SetDSpeed(58)
                End If
            Case True
                If HexMode = -1 Then
                    MRun = True
                    HexMRun = False
                Else
                    MRun = False
                    HexMRun = True
                End If
                GetShadows("ROFLB")
                BordMStop.BorderBrush = Brushes.Tomato

                ' _voiceWasOn records whether voice was running before this pause, so stopping
                ' resumes it only in that case.
                If VoiceLoaded = True Then
                    If Pause = True Then
                        _voiceWasOn = False
                    Else
                        _voiceWasOn = True
                    End If
                    VoiceModule.ToWinVoice("pausetrue")
                End If

        End Select


    End Sub


    ''' <summary>
    ''' Plays one row per tick; the timer is stopped on entry and this method does not start it
    ''' again.
    ''' </summary>
    Private Sub RoutTimer_Tick(sender As Object, e As EventArgs)
        Dim RowInd As Integer


        On Error Resume Next
        RoutTimer.Stop()

        ' A new incoming text starting with 'LLP', the stop message this method itself sends, ends
        ' the run; otherwise pending chat is read.
        If Chat > 0 And Permission > 1 Then
            If GetText <> "" And GetText <> LastReceived Then
                If Mid(GetText, 1, 3) = "LLP" Then
                    RunOn(False)
                    Exit Sub
                End If
            End If
            ChatGet()
        End If

        RowInd = (LstRoutine.SelectedIndex)
        ' A stop request is honoured only when Chat is below 2. It also switches off demo play
        ' (AutoMode 9).
        If MStop = True Then
            If Chat < 2 Then
                If AutoMode = 9 Then
                    AutoMode = 0
                    Player.BtDemo.Background = Brushes.LightGray
                End If
                SpkStep = 0
                ' Setting RowInd to -1 sends the step into the stop branch below.
                RowInd = -1
            End If
        End If
        If RowInd < 0 Then
            RunOn(False)
            MLoad = False
            MStop = False
            If Chat = 1 Then
                ChatSend("LLP" & UserName.PadRight(15) & ChatGetLInd() & "XYZ")
            End If
            Exit Sub
        End If

        MLoad = True


        ' Speech runs only below speed 136. The first tick speaks the current row at once. Later
        ' ticks derive SpkStep from the next row's text: 45 chars at DSpeed 60 gives 5 * 1000 /
        ' 200 = 25. Empty text gives 0, so the next tick speaks at once again.
        If ChkSpeakPlay.IsChecked = True And DSpeed < 136 Then
            If SpkStep = 0 Then
                Synthesizer.SpeakAsync(GetSpeakFromRoutine(RowInd - 1))
                SpkStep = 1
            End If
            SpkTxt = GetSpeakFromRoutine(RowInd)

            SpkStep = Len(SpkTxt) / 9 * 1000 / (60000 / DSpeed / 5)
        End If

        LstRoutine.ScrollIntoView(LstRoutine.Items(RowInd + 1))

        ' Hex mode goes through RoutFwd, which plays the same index and already moves the
        ' selection; the block below then sets that same next row again.
        If HexMode = -1 Then
            RunRoutine(RowInd - 1)
        Else
            RoutFwd(RowInd)

        End If

        ' With 12 rows, row 10 is the last played before the run ends.
        If RowInd < LstRoutine.Items.Count - 2 Then
            '  do not call main selection_changed event when running or paused

            IsLoad = True
            RowInd = (RowInd + 1)
            ChatBlock = True
            LstRoutine.SelectedIndex = RowInd
            LbBeats.Content = GetRoutineBeats(RowInd)
            If (LstRoutine.Items.Count - 4) > RowInd Then
                LstRoutine.SelectedIndex = RowInd + 5
                LstRoutine.SelectedIndex = RowInd
            End If
            ChatBlock = False
            IsLoad = False

        Else
            RunOn(False)

            SpkStep = 0
            MStop = False
            LastActName = ""
            ' MState takes list row RowInd-1's tag and the routine is reinitialised at index
            ' RowInd-1 in the matching mode.
            MState = CType(LstRoutine.Items(RowInd - 1), ListItem).ListItemTag.ToString
            If HexMode = -1 Then
                InitRoutine(RowInd - 1)
            Else
                HexInitRoutine(RowInd - 1)
            End If
            ' MLoad is cleared before the follow-up calls, since the guards in this class refuse
            ' to act while it is true.
            MLoad = False
            If IsCustom = 2 Then CallEditor.TestFormations()
            If AutoMode = 9 Then Player.PlayNext()
            If FlowNum > 1 Then FlowCodes()
        End If
        MLoad = False

    End Sub

    ''' <summary>
    ''' Builds a call's tag string, whose char positions RoutClear and RoutCrop read back. RotPoint
    ''' is 'F' or 'G' from GSwap and stays empty for other values. Errors resume at the next
    ''' statement, so a failed piece is left out and the rest is still appended.
    ''' </summary>
    Private Function SetRoutine(ByVal MvID As Integer, ByVal Mode As Integer) As String
        Dim FF As Integer
        Dim DF As Integer
        Dim YS As Integer
        Dim SF As Integer
        Dim PadCrtName As String

        Dim ActC As String
        Dim RotPoint As String


        ActC = ""
        RotPoint = ""
        On Error GoTo ErrHandler

        Select Case GSwap
            Case 0
                RotPoint = "F"
            Case 1
                RotPoint = "G"
        End Select

        SetRoutine = ""

        ' In CrtMode 13, IDs 1-999 return MState. ID 0 builds four rotation numbers with 'W' after
        ' the third, then three two-digit values from frame 273 for each of four dancers (first
        ' two divided by 100), then the 18-char padded name, RotPoint and the beats. Other IDs
        ' fall through.
        If CrtMode = 13 Then
            If MvID > 0 And MvID < 1000 Then
                SetRoutine = MState
                Exit Function
            End If
            If MvID = 0 Then
                SetRoutine = ""

                For FF = 1 To 4
                    SetRoutine = SetRoutine & GetRotNum(ExDancer(FF))
                    If FF = 3 Then SetRoutine = SetRoutine & "W"
                Next FF
                For FF = 1 To 4
                    SetRoutine = SetRoutine & Format(Int(ExFrames(273, FF, 0) / 100), "00")
                    SetRoutine = SetRoutine & Format(Int(ExFrames(273, FF, 1) / 100), "00")
                    SetRoutine = SetRoutine & Format(ExFrames(273, FF, 2), "00")
                Next FF

                If Mid(CrtName, 1, 3) = "XXX" Then
                    CrtName = Mid(CrtName, 4)
                End If
                If Len(CrtName) > 18 Then
                    CrtName = Mid(CrtName, 1, 18)
                End If
                PadCrtName = CrtName.PadRight(18)
                SetRoutine = SetRoutine & PadCrtName & RotPoint

                SetRoutine = SetRoutine & Format(CrtBeats, "00")
                Exit Function
            End If
        End If
        ' And binds tighter than Or, so any Mode becomes 1 whenever RotG is 0.
        If Mode = 0 And RotB = 0 Or RotG = 0 Then Mode = 1

        Select Case Mode
            Case 0, 2, 4
                ' 23045 gives '023.045': char 4 is the '.' RoutCrop tests, chars 5-7 the part it
                ' reads as formation, and char 8 the first char of the action code.
                FF = Int(MvID / 1000)
                DF = MvID - (FF * 1000)
                SetRoutine = Format(FF, "000") & "." & Format(DF, "000")
                ' Mode 2 takes the code and AltActs from CombiLabel1's tag; modes 0 and 4 use
                ' AltActs as it already stands.
                If CPMode = True Then
                    ActC = ActCode
                Else
                    Select Case Mode
                        Case 0, 4
                            ActC = ActCode

                        Case 2
                            ActC = Mid(CombiLabel1.Tag.ToString, 7, 4)
                            AltActs = CInt(Mid(CombiLabel1.Tag.ToString, 11, 1))

                    End Select
                    ActC = SwapActs(ActC, AltActs)
                End If
                SetRoutine = SetRoutine & ActC & RotB & RotG & BPlace & GPlace

            Case 1
                ' Six digits put MvID's last three digits in chars 4-6, the slot RoutCrop reads
                ' for an 18-char tag.
                SetRoutine = Format(MvID, "000000")
                If FromYList = True Then
                    SetRoutine = SetRoutine & SymCode & "#0"
                Else
                    SetRoutine = SetRoutine & Mid(SymCode, 1, 3) & Mid(ActCode, 2, 3)
                End If

                Msg = ""
                For DF = 1 To 8
                    If Mid(VTag(DF), 1, 1) = "1" Then Msg = Msg & Mid(VTag(DF), 2, 1)
                Next DF
                SetRoutine = SetRoutine & YWriteN(Msg)

                Msg = ""
                For DF = 1 To 8
                    If Mid(VTag(DF), 1, 1) = "2" Then Msg = Msg & Mid(VTag(DF), 2, 1)
                Next DF
                SetRoutine = SetRoutine & YWriteN(Msg)


                If FromYList = True Then
                    SetRoutine = SetRoutine & Flipped
                Else
                    ' Flipped 1 with SelArr 2 gives 8 + 64 = 'H'.
                    SF = (Flipped * 6) + SelArr
                    SetRoutine = SetRoutine & Chr(SF + 64)
                End If

        End Select

        ' Only layouts other than mode 1 get Flipped and the final ActCol(17) digit.
        If Mode <> 1 Then SetRoutine = SetRoutine & Flipped


        SetRoutine = SetRoutine & RotPoint
        If Mode <> 1 Then
            If ActCol(17) = 2 Then
                SetRoutine = SetRoutine & "1"
            Else
                SetRoutine = SetRoutine & "0"
            End If
        End If

        ' Mode 2 adds 'C' and CMLimit1's ID, then nine chars: a three-digit number, a swapped
        ' four-char act code and CMLimit2's ID, or nine zeros. Each scroll value follows as a
        ' letter from 96 (1 gives 'a'), then '00'.
        If Mode = 2 Then
            SetRoutine = SetRoutine & "C" & Format(CType(CMLimit1.Items(CMLimit1.SelectedIndex), ListItem).ListItemID, "00")
            If CombiLabel2.Tag.ToString = "" Then

                SetRoutine = SetRoutine & "000000000"
            Else
                YS = CInt(Mid(CombiLabel2.Tag.ToString, 1, 3))
                SetRoutine = SetRoutine & Format(YS, "000")

                ActC = Mid(CombiLabel2.Tag.ToString, 7, 4)
                AltActs = CInt(Mid(CombiLabel2.Tag.ToString, 11, 1))
                ActC = SwapActs(ActC, AltActs)
                SetRoutine = SetRoutine & ActC _
                        & Format(CType(CMLimit2.Items(CMLimit2.SelectedIndex), ListItem).ListItemID, "00")
            End If

            SetRoutine = SetRoutine & Chr(CInt(CMScroll1.Value) + 96) & Chr(CInt(CMScroll2.Value) + 96)

            SetRoutine = SetRoutine & "00"

        End If
        Exit Function

ErrHandler:
        Resume Next
    End Function


    ''' <summary>
    ''' With HdSwap 1, a '1' or '2' in the second char trades places first. AltActs 1, 2, 5 or 6
    ''' then replace that char ('A312' with 2 gives 'A212'), while 3 or 4 write '0' and AltActs+2
    ''' over chars 2-3 ('A123' with 3 gives 'A053').
    ''' </summary>
    Private Function SwapActs(ByVal ActC As String, ByVal AltActs As Integer) As String
        ' Swap Current $Active ActCode
        ' save as different ActCode

        On Error Resume Next
        If HdSwap = 1 Then
            Select Case Mid(ActC, 2, 1)
                Case "1"
                    Mid(ActC, 2, 1) = "2"
                Case "2"
                    Mid(ActC, 2, 1) = "1"
            End Select
        End If
        Select Case AltActs
            Case 0
                SwapActs = ActC
            Case 1, 2
                SwapActs = Mid(ActC, 1, 1) & AltActs & Right(ActC, 2)
            Case 3, 4
                SwapActs = Mid(ActC, 1, 1) & "0" & AltActs + 2 & Right(ActC, 1)
            Case 5, 6
                SwapActs = Mid(ActC, 1, 1) & AltActs & Right(ActC, 2)
            Case Else
                SwapActs = ActC
        End Select

    End Function

#End Region '------------------- End Routine Run Methods ----------------------

End Class
