' Keeps the routine list and the stored formation state in step with each other. RoutFinish closes
' a routine: it appends a "TO" line and an indented arrangement line built from the fixed-position
' state string in MState, stamps that state on the last original item's tag, and lets CleanRepCall
' fold short runs of items whose tags share a code into one "ALL" entry. InitRoutine works the
' other way: it reads the state string kept in a list item's tag and restores the display and the
' split, manual, asymmetric or combination settings from it. In every state string, character 4
' selects the kind of state, and later fields are read by position with Mid.
Imports System.Media
Imports System.Speech
Imports System.Speech.Synthesis
Imports SharpGL
Imports SharpGL.WPF
Imports SharpGL.Enumerations
Imports SharpGL.SceneGraph
Imports System.Data.OleDb
Imports System.Windows.Markup
Imports System.Windows.Controls


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Needs at least three items and a non-empty MState. It returns before RoutBackup when the
    ''' item two from the end already starts with "TO ", so a finished routine is neither backed up
    ''' nor extended again.
    ''' </summary>
    Public Sub RoutFinish()

        Dim FName1 As String
        Dim Zz As Integer
        Dim i As Integer
        Dim Sp As Integer
        Dim BackTrack As Boolean
        Dim ZStr As String
        Dim Temp As String = ""
        Dim ZD As Integer
        Dim S2 As String = ""

        FName1 = ""

        ' A failed conversion, such as a non-digit field read into Zz or Sp, skips only its own
        ' statement, and the variable keeps its earlier value.
        On Error Resume Next

        If LstRoutine.Items.Count < 3 Then Exit Sub
        SetStack(0)
        Reps = 0

        If MState = "" Or Mid(LstRoutine.Items.Item(LstRoutine.Items.Count - 2).ListItemNme, 1, 3) = "TO " Then Exit Sub
        If LstRoutine.Items.Count > 2 Then
            RoutBackup()
        End If

        FName1 = ""

        Select Case HexMode
            Case True
                Select Case Mid(MState, 4, 1)
                    Case "W"
                        LstRoutine.Items.Add(New MainModule.ListItem(0, Space(50), "TO UNKNOWN"))
                        LstRoutine.Items.Add(New MainModule.ListItem(0, Space(18), Space(3) & "MANUAL FORMATION"))
                        GoTo L1
                    Case ".", "*"
                        ' States "." and "*" carry their three-digit form code at chars 5-7. The
                        ' name is built from it after the Select.
                        Zz = Mid(MState, 5, 3)
                    Case "N", "E"
                        ' For "N" the first name part comes from chars 28-30 and the second from
                        ' chars 5-7. "E" swaps the two fields.
                        If Mid(MState, 4, 1) = "N" Then
                            FName1 = GetFormData(Mid(MState, 28, 3), 42) & "/" & GetFormData(Mid(MState, 5, 3), 41)
                        Else
                            FName1 = GetFormData(Mid(MState, 5, 3), 42) & "/" & GetFormData(Mid(MState, 28, 3), 41)
                        End If
                        LstRoutine.Items.Add(New MainModule.ListItem(0, Space(50), "TO " & FName1))
                        LstRoutine.Items.Add(New MainModule.ListItem(0, Space(18), Space(3) & "SPLIT FORMATION"))
                        GoTo L1
                    Case "Z", "P"
                        Temp = "[SPLIT FORMATION]"
                        LstRoutine.Items.Add(New MainModule.ListItem(0, "", "TO UNDEFINED"))
                        LstRoutine.Items.Add(New MainModule.ListItem(0, "", Space(3) & "SPLIT FORMATION"))
                        GoTo L1
                    Case Else
                        ' Other states hold the form code one position earlier, at chars 4-6.
                        ' BackTrack makes the arrangement line come from the region lookup below
                        ' instead of SelArr.
                        BackTrack = True
                        Zz = Mid(MState, 4, 3)
                End Select
                FName1 = GetFormName(Zz, False)
            Case Else
                Select Case Mid(MState, 4, 1)
                    Case "W"
                        LstRoutine.Items.Add(New MainModule.ListItem(0, "", "TO UNKNOWN"))
                        LstRoutine.Items.Add(New MainModule.ListItem(0, "", Space(3) & "MANUAL FORMATION"))
                        GoTo L1
                    Case Else
                        ' Outside HexMode, char 11 holds a digit. 4 (or a "Z" state) gives the
                        ' unknown pair. Below 3 reads the form at 5-7 and the arrangement at 29. 3
                        ' reads the form at 8-10, prefixes "CT" and takes the arrangement at 31.
                        ' Other digits add no lines.
                        Sp = Mid(MState, 11, 1)
                        If Mid(MState, 4, 1) = "Z" Then Sp = 4
                        Select Case Sp
                            Case 4
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", "TO UNKNOWN FORMATION"))
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", "   UNKNOWN ARR."))
                            Case Is < 3
                                FName1 = GetFormName(Mid(MState, 5, 3), True)
                                ' GetFormName is read as two 20-character halves that are trimmed
                                ' and joined by one space, so halves "LEFT" and "RIGHT" with
                                ' padding give "TO LEFT RIGHT".
                                Temp = "TO " & Trim(Mid(FName1, 1, 20)) & " " & Trim(Mid(FName1, 21, 20))
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))
                                FName1 = GetArrName(Mid(MState, 29, 1))
                                Temp = Space(3) & FName1 & " ARR."
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))
                            Case 3
                                FName1 = GetFormName(Mid(MState, 8, 3), True)
                                Temp = "TO CT " & Trim(Mid(FName1, 1, 20)) & " " & Trim(Mid(FName1, 21, 20))
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))
                                Select Case CInt(Mid(MState, 31, 1))
                                    Case 0
                                        Temp = Space(3) & "OTHER ARR."
                                    Case Else
                                        Temp = Space(3) & GetArrName(i) & " ARR."
                                End Select
                                FName1 = GetArrName(Mid(MState, 31, 1))
                                Temp = Space(3) & FName1 & " ARR."
                                LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))
                        End Select
                        GoTo L1
                End Select
        End Select
        FName1 = "TO " & Trim(Mid(FName1, 1, 20)) & Space(1) & Trim(Mid(FName1, 21, 20))
        ' CPMode replaces the whole name, and below it also chooses the arrangement text from the
        ' form code rather than SelArr.
        If CPMode = True Then FName1 = "TO 2-COUPLE FORMATION"
        Temp = FName1
        LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))
        ' BackTrack is set only in the HexMode fallback. There YRegNme reads the registry entry at
        ' chars 7-9 minus 100 ("103" gives 3): an asymmetric region gives its name, and a
        ' symmetric one gives its arrangement number in MsgCode, which is looked up in S2.
        Select Case BackTrack
            Case False
                Select Case CPMode
                    Case False
                        Temp = Space(3) & GetArrName(SelArr) & "  ARR."
                    Case True
                        ' Form code 2 gives an unindented "HOME". Every other code uses
                        ' GetFormData field 41.
                        If Zz = 2 Then
                            Temp = "HOME"
                        Else
                            Temp = Space(3) & GetFormData(Zz, 41)
                        End If
                End Select
            Case True
                S2 = GetFormArrCode(Zz, False)
                Msg = YRegNme(Mid(MState, 7, 3) - 100, 3)
                Select Case MsgCode
                    Case 0
                        Temp = Space(3) & Msg
                    Case Else
                        Sp = MsgCode
                        ' Finds the digit MsgCode among the six characters of S2, and its position
                        ' is the arrangement number. With MsgCode 3 and S2 "512346", the match is
                        ' at position 4, so GetArrName(4) is used.
                        For i = 1 To 6
                            If Mid(S2, i, 1) = Sp Then
                                Temp = Space(3) & GetArrName(i) & "  ARR."
                                Exit For
                            End If
                        Next
                End Select
        End Select


        LstRoutine.Items.Add(New MainModule.ListItem(0, "", Temp))

L1:
        ' When two lines were appended, Count-3 is the last item that existed before RoutFinish
        ' added them, so the closing state lands on that item's tag.
        LstRoutine.Items.Item(LstRoutine.Items.Count - 3).ListItemTag = MState
        ' Skips item 0 and the appended pair. A tag starting "497.", "498." or "499." marks an
        ' item whose following items may be folded, and the items that follow must carry code 1, 2
        ' or 8.
        For i = 1 To LstRoutine.Items.Count - 3
            ZD = 0
            ZStr = LstRoutine.Items.Item(i).ListItemTag.ToString

            Select Case Mid(ZStr, 1, 4)
                Case "497."
                    ZD = 1
                Case "498."
                    ZD = 2
                Case "499."
                    ZD = 8
            End Select

            If ZD > 0 Then CleanRepCall(i, ZD)

        Next

        LstRoutine.Items.Refresh()

    End Sub

    ''' <summary>
    ''' Counts up to three consecutive items after ind whose tags start with alt as a three-digit
    ''' code followed by ".", stopping at the first that doesn't. The count only looks below
    ''' Count-3, so the appended closing lines are never included.
    ''' </summary>
    Private Sub CleanRepCall(ind As Integer, alt As Integer)

        Dim AA As Integer
        Dim BB As Integer
        Dim ZZ As Integer
        Dim MI As Integer
        Dim NoCounts As Integer

        Dim CC As String
        Dim DD As String = ""

        ZZ = 0

        On Error Resume Next
        For MI = ind + 1 To ind + 3
            If MI <= LstRoutine.Items.Count - 3 Then
                CC = LstRoutine.Items.Item(MI).ListItemTag
                If Mid(CC, 4, 1) = "." And CInt(Mid(CC, 1, 3)) = alt Then
                    NoCounts += 1
                Else
                    Exit For
                End If
            End If
        Next
        If NoCounts = 0 Then Exit Sub
        ' DD keeps the tag of the first item after the run, because that item is removed below and
        ' its tag moves onto the surviving "ALL" entry.
        DD = LstRoutine.Items.Item(ind + 1 + NoCounts).ListItemTag
        ' Maps alt and the run length to a CallArray index. The rows for a count of 0 never run,
        ' because that case has already returned.
        Select Case alt
            Case 1
                Select Case NoCounts
                    Case 0
                        AA = 1
                    Case 1
                        AA = 161
                    Case 2
                        AA = 328
                    Case 3
                        AA = 327
                End Select
            Case 2
                Select Case NoCounts
                    Case 0
                        AA = 2
                    Case 1
                        AA = 162
                    Case 2
                        AA = 330
                    Case 3
                        AA = 329
                End Select
            Case 8
                Select Case NoCounts
                    Case 0
                        AA = 8
                    Case 1
                        AA = 7
                    Case 2
                        AA = 9
                    Case 3
                        AA = 172
                End Select
        End Select
        ' Removes from the highest index down so that lower indexes stay valid. It deletes ind+2
        ' through ind+1+NoCounts: all counted items except the first, plus the item after the run.
        For BB = ind + 1 + NoCounts To ind + 2 Step -1
            LstRoutine.Items.RemoveAt(BB)
        Next
        If OptRoutineKey.IsChecked = True Then
            LstRoutine.Items.Item(ind + 1).ListItemNme = "ALL " & CallArray(AA).ShortName
        Else
            LstRoutine.Items.Item(ind + 1).ListItemNme = "ALL " & CallArray(AA).FullName
        End If
        LstRoutine.Items.Item(ind + 1).ListItemID = CInt(Mid(CallArray(AA).Beats, 1, 2))
        CC = LstRoutine.Items.Item(ind).ListItemTag
        ' With alt 2 and two "002." items after ind, AA is 330. Items ind+3 and ind+2 go, item
        ' ind+1 becomes "ALL" plus the name of call 330, and ind's tag changes from "498" to
        ' "330".
        Mid(CC, 1, 3) = Format(AA, "000")
        LstRoutine.Items.Item(ind).ListItemTag = CC
        LstRoutine.Items.Item(ind + 1).ListItemTag = DD

    End Sub


    ''' <summary>
    ''' Restores the display from the state string in item LInd's tag. A negative LInd is used as
    ''' its absolute index, skips RunOn and the form and display restoring, and goes straight to
    ''' CMInitRoutine.
    ''' </summary>
    Private Sub InitRoutine(ByVal LInd As Integer)

        Dim SqFormNdx As Integer
        Dim FormIsSpl As Boolean
        Dim Ind As Integer
        Dim R1 As String
        Dim W As Boolean
        Dim W2 As Boolean
        Dim ActStr As String = ""
        Dim NN2 As Integer
        Dim Lb1 As Label

        ' The L6 handler resumes at the next statement, so any failing step is skipped and loading
        ' carries on.
        On Error GoTo L6

        GrdModules.Visibility = Windows.Visibility.Hidden

        If LInd < 0 Then
            LInd = LInd * -1
            W = True
        Else
            RunOn(False)
        End If

        R1 = LstRoutine.Items.Item(LInd).ListItemTag.ToString
        If Trim(R1) = "" Then Exit Sub

        Select Case Mid(R1, 4, 1)
            Case "N", "E"
                Select Case Mid(R1, 4, 1)
                    Case "N"
                        ' "N" takes the start state from chars 5-26 and the end state from 28-49,
                        ' and "E" swaps them. In both cases ActCode is chars 4-7 of the end
                        ' segment.
                        SplitCodeStart = Mid(R1, 5, 22)
                        SPLEnds = Mid(R1, 28, 22)
                        ActCode = Mid(R1, 31, 4)
                    Case "E"
                        SplitCodeStart = Mid(R1, 28, 22)
                        SPLEnds = Mid(R1, 5, 22)
                        ActCode = Mid(R1, 8, 4)
                End Select
                GrdAsym.Visibility = Windows.Visibility.Hidden
                CrtMode = 0
                ZMode = 0
                ' The split display is shown through SPLShowState. If it returns False, the
                ' routine beeps and leaves without writing checkers.
                If MRun = True Or RMode = 1 Then W2 = True
                SPLMode = True
                If SPLShowState(W2, True) = False Then
                    VBeep(0)
                    Exit Sub
                End If
                If Checkers Then WriteCheckers()
                Exit Sub

            Case Else
                SplitCodeStart = ""
                SPLEnds = ""
                SPLMode = False
        End Select

        ' Manual "W" states rebuild the dancers from the string and take GSwap from char 48.
        ' WStart runs only when neither MRun nor MLoad is set.
        If Mid(R1, 4, 1) = "W" Then
            WSetDancersFromWStr(R1)
            Select Case Mid(R1, 48, 1)
                Case "G", "T"
                    GSwap = 1
                Case Else
                    GSwap = 0
            End Select
            If MRun = False And MLoad = False Then WStart()
            Exit Sub
        End If

        If CrtMode = 13 Then ManOn(False)
        ZMode = 0

        Select Case Mid(R1, 4, 1)
            Case ".", "*"

                If IsNumeric(Mid(R1, 12, 4)) = False Then

                End If

                SqFormNdx = Mid(R1, 5, 3) '3 Digit form code
                ActStr = Mid(R1, 8, 4) '4 Digit action code 26 92 88 00

                ' Digits 2, 4, 6 or 8 at char 17 swap a "1" or "2" in the action code's second
                ' place, so "0123" becomes "0223". These digits leave GSwap as it was, while G or
                ' T sets it and any other character clears it.
                Select Case Mid(R1, 17, 1)
                    Case "2", "4", "6", "8"
                        Select Case Mid(ActStr, 2, 1)
                            Case "1"
                                ActStr = Mid(ActStr, 1, 1) & "2" & Mid(ActStr, 3, 2)
                            Case "2"
                                ActStr = Mid(ActStr, 1, 1) & "1" & Mid(ActStr, 3, 2)
                        End Select

                    Case "G", "T"
                        GSwap = 1
                    Case Else
                        GSwap = 0
                End Select

            Case Else
                FormIsSpl = True
                ' These states hold the form code at chars 4-6, build the action code from "0"
                ' plus chars 10-12, and read the G/T flag at char 18.
                SqFormNdx = Mid(R1, 4, 3)
                ActStr = "0" & Mid(R1, 10, 3) 'Arr Code from state

                Select Case Mid(R1, 18, 1)
                    Case "G", "T"
                        GSwap = 1
                    Case Else
                        GSwap = 0
                End Select

        End Select

        If W = True Then

        Else

            GrdAsym.Visibility = Windows.Visibility.Hidden

            CrtMode = 0

            ' Immune is True only while SelectForm runs. The call is skipped while MRun is set or
            ' RMode is 1.
            If Not MRun And RMode <> 1 Then
                Immune = True
                SelectForm(SqFormNdx)
                Immune = False
            End If

            SquForm = SqFormNdx
            ReviseArr(SqFormNdx, True)

            Select Case FormIsSpl

                Case False

                    If AsymIsOn Then YOpen(0)

                    SetFasrFromRoutine(R1)

                    SetActsFromCode(ActStr)

                Case True

                    ' Chars 7-9 minus 100 give the region index, so "104" gives 4.
                    Ind = CInt(Mid(R1, 7, 3)) - 100

                    YRegNme(Ind, 2)

                    Select Case Mid(R1, 11, 1)
                        ' "#" resets every non-zero ActCol entry to 1, paints labels YActLab0-8
                        ' with color 1, then paints the label numbered by char 10 with color 2.
                        Case "#"
                            For NN2 = 1 To 16
                                If ActCol(NN2) <> 0 Then ActCol(NN2) = 1
                            Next

                            SyncALabs()

                            For NN2 = 0 To 8
                                Lb1 = GrdAsym.FindName("YActLab" & NN2)
                                Lb1.Background = GetColor(1)
                            Next

                            Lb1 = GrdAsym.FindName("YActLab" & Mid(R1, 10, 1))
                            Lb1.Background = GetColor(2)

                            YCode()

                            YCalls(SqFormNdx)

                            Flipped = CInt(Mid(R1, 17, 1))
                            SetFasrLabs("F")
                        Case Else
                            ' A letter at char 17 (code above 64) is passed to YSetFlip as its
                            ' character code. A digit is stored directly in Flipped.
                            Select Case Asc(Mid(R1, 17, 1))
                                Case Is > 64
                                    YSetFlip(Asc(Mid(R1, 17, 1)))
                                Case Else
                                    Flipped = CInt(Mid(R1, 17, 1))
                                    SetFasrLabs("F")
                            End Select
                            SetActsFromCode(ActStr)
                    End Select
                    ' NSequ is the sum of the YReadN values of chars 13-14 and 15-16.
                    NSequ = YReadN(Mid(R1, 13, 2))
                    NSequ += YReadN(Mid(R1, 15, 2))
            End Select

            ' MLoad stays True through ShowState and the combination-mode setup, and is cleared
            ' only near the end.
            MLoad = True

            Select Case FormIsSpl
                Case False
                    ShowState(0, 0)
                    GetPartner()
                    SetFasrLabs("W")
                Case True
                    ShowState(2, 0)

            End Select

            ' A "C" at char 19 leads on to CMInitRoutine, and any other character there skips it.
            ' A tag of 18 characters or fewer also hides combination mode if it is showing.
            If Len(R1) > 18 Then
                If Mid(R1, 19, 1) <> "C" Then
                    GoTo L3
                End If
            Else
                GoTo L4
            End If
        End If

        ' The next item's form code at chars 5-7 is stored as integer text, so "012" becomes "12".
        LstCMForms.Tag = CStr(CInt(Mid(LstRoutine.Items.Item(LInd + 1).ListItemTag.ToString, 5, 3)))
        CMInitRoutine(R1)
L3:
        GoTo L5

L4:     If GrdCombiMode.Visibility = Windows.Visibility.Visible Then CMOnOFF(0)
L5:

        ' The call list and the outs refresh only when MRun is not set and RMode isn't 1. ActCode
        ' is recomputed from SquForm on every path that reaches here.
        If Not MRun And RMode <> 1 Then ListCalls(0)

        If Not MRun And RMode <> 1 Then CheckOuts(SquForm)

        ActCode = GetActCode(SquForm)

        MLoad = False
        If Checkers Then WriteCheckers()

        Exit Sub

L6:
        Resume Next

    End Sub


End Class
