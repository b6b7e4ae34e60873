' Looks up a call's name and beat count, then matches a call string against the current position
' codes to load the call's sub-steps and run it. GetBeatsAndName takes the name from CallArray and
' hands the beat count back through the shared MsgCode, using GetBeatsByForm when the beat string
' has more than one entry. GetCall splits MvID, finds the first block in ClStr that matches
' ActCode or SymCode, and fills CallStr, CallAct and CallInd from it. It then sets MsgCode and
' runs ExCall either inline or on a new thread. All three rely on window-level state and use On
' Error handlers, so a failed conversion skips one statement instead of throwing.
Imports System.Threading
Imports System.Globalization

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' BStr begins with a two-digit default beat count, followed by six-character entries one
    ''' character apart starting at position 4: a type letter, a three-digit id and two-digit beats.
    ''' Entries are tried in order and the first that applies wins. For example, with FormID 12,
    ''' FGroup 2 and entries "F01206" at 4 and "G00203" at 11, the result is 6; with FormID 5 it is
    ''' 3; if nothing matches, the default is returned.
    ''' </summary>
    Public Function GetBeatsByForm(ByVal BStr As String, ByVal FormID As Integer, ByVal FGroup As Integer) As Integer
        On Error Resume Next
        Dim i As Integer, j As Integer
        ' Stopping at Len - 5 keeps i + 5, the last beat digit, inside the string.
        For i = 4 To Len(BStr) - 5 Step 7
            Select Case Mid(BStr, i, 1)
                Case "A"
                    ' "A" entries are chosen by digits of ActCode. Id 64 matches nothing and falls
                    ' through to the next entry.
                    Select Case CInt(Mid(BStr, i + 1, 3))
                        Case 1
                            If Mid(ActCode, 2, 1) = "1" Or Mid(ActCode, 2, 1) = "2" Then
                                Return CInt(Mid(BStr, i + 4, 2))
                            End If
                        Case 2
                            If Mid(ActCode, 2, 1) = "3" Or Mid(ActCode, 3, 1) = "5" Or Mid(ActCode, 3, 1) = "6" Then
                                Return CInt(Mid(BStr, i + 4, 2))
                            End If
                        Case 4
                            If Mid(ActCode, 4, 1) = "2" Then
                                Return CInt(Mid(BStr, i + 4, 2))
                            End If

                        Case 8
                            If Mid(ActCode, 4, 1) = "1" Then
                                Return CInt(Mid(BStr, i + 4, 2))
                            End If

                        Case 16
                            If Mid(ActCode, 2, 3) = "000" Then
                                Return CInt(Mid(BStr, i + 4, 2))
                            End If

                        Case 64

                    End Select
                Case "F"
                    ' A zero FormID ends the scan at the first form entry, so any later entries
                    ' are skipped and the default count is used.
                    If FormID = 0 Then Exit For
                    If CInt(Mid(BStr, i + 1, 3)) = FormID Then
                        j = CInt(Mid(BStr, i + 4, 2))
                        Return j
                    End If
                Case "G"
                    If CInt(Mid(BStr, i + 1, 3)) = FGroup Then
                        j = CInt(Mid(BStr, i + 4, 2))
                        Return j
                    End If
            End Select
        Next
        ' Reached only when no entry returned first.
        j = CInt(Mid(BStr, 1, 2))
        Return j
    End Function

    ''' <summary>
    ''' Returns the display name. The beat count comes back only through MsgCode, so callers must
    ''' read MsgCode after this call.
    ''' </summary>
    Public Function GetBeatsAndName(ByVal CallID As Integer, ByVal FormID As Integer, ByVal Combi As Boolean) As String
        Dim MOV As String, BStr As String, Form As String, FGroup As Integer
        GetBeatsAndName = ""
        BStr = ""
        Form = ""
        On Error GoTo L0
        ' With FormID 998 no form is looked up, so Form stays empty and FGroup stays 0.
        If FormID <> 998 Then
            Form = GetFormName(FormID, False)
            ' GetFormName's result holds the group in columns 41-42 and the form name in columns
            ' 21-40, which are read further down.
            FGroup = Mid(Form, 41, 2)
        End If
        Select Case CallID
            ' Ids 991-997 borrow the full name of the entry ten below, e.g. 993 uses
            ' CallArray(983). They use fixed beats: 4 for 991 and 2 for the others.
            Case 991 To 997
                MOV = CallArray(CallID - 10).FullName
                If CallID = 991 Then
                    BStr = "04"
                Else
                    BStr = "02"
                End If
            Case Else
                BStr = CallArray(CallID).Beats
                If OptRoutineKey.IsChecked = True Or Combi = True Then
                    MOV = CallArray(CallID).ShortName
                Else
                    MOV = CallArray(CallID).FullName
                End If
                ' Ids 901-919 are renamed. They get a bare "HOME" for 901 or for form group 2, and
                ' otherwise the trimmed form name followed by " HOME".
                If CallID > 900 And CallID < 920 Then
                    If CallID = 901 Or FGroup = 2 Then
                        MOV = "HOME"
                    Else
                        MOV = Trim(Mid(Form, 21, 20)) & " HOME"
                    End If
                End If
        End Select
        ' A two-character beat string is a plain count; a longer one holds per-form entries and
        ' needs GetBeatsByForm.
        Select Case Len(BStr)
            Case 0
                MsgCode = 0
            Case 2
                MsgCode = CInt(BStr)
            Case Else
                MsgCode = GetBeatsByForm(BStr, FormID, FGroup)
        End Select


        Return MOV
' Any error resumes at the following statement, so a failed lookup leaves earlier values in place
' rather than aborting.
L0:
        Resume Next
    End Function

    ''' <summary>
    ''' MvID packs the call id and the in/out form as CallID * 1000 + form, e.g. 411023 gives CallID
    ''' 411 and MvInOut 23. The result is 0 when nothing runs, and 1 once ExCall is started in the
    ''' default mode. In ZMode 1-4 it is EndForm * 10 + FlipCode.
    ''' </summary>
    Public Function GetCall(ByVal ClStr As String, ByVal MvID As Integer) As Integer
        Dim z As Integer, CallID As Integer
        Dim Code As String
        Dim Isy As Boolean
        Dim IsxZ As Boolean
        Dim ZP As Integer
        Dim x As Integer, x2 As Integer, y As Integer
        Dim IsPtTwo As Boolean
        Dim Typ As Integer, ArryLen As Integer
        GetCall = 0 : Isy = False : ZP = 0
        On Error GoTo L30
        Debug.Print(ClStr)
        CallID = Int(MvID / 1000)
        MvInOut = MvID Mod 1000
        FlowCall2 = CallID
        ' Calls not flagged in InMyCalls only beep; they still run.
        If ChkMyCalls.IsChecked Then
            If CallArray(CallID).InMyCalls = False Then
                VBeep(6)
            End If
        End If
        CallLen = 0
        CCPair = ""
        If CallID > 900 And CallID < 920 Then IsPtTwo = True 'Split Two
        ' Only the first "1" in positions 2-4 of CallGroups counts; the loop exits there whether
        ' or not CallID is in the lists.
        For y = 2 To 4
            If Mid(CallGroups, y, 1) = "1" Then
                Select Case CallID
                    Case 35, 38, 42, 122 To 129, 180, 372, 517
                        IsPtTwo = True
                    Case 14, 15, 178, 440, 445
                        IsPtTwo = True
                End Select
                Exit For
            End If
        Next
        ' Blocks start with "X" (4-character action code, up to 4 sub-entries) or "#" (symmetry
        ' code, up to 8). The first matching block wins, because Isy is never cleared and a match
        ' exits the loop.
        For z = 4 To Len(ClStr) 'Run through call string
            If Mid(ClStr, z, 1) = "X" Or Mid(ClStr, z, 1) = "#" Then
                If Mid(ClStr, z, 1) = "#" Then
                    IsxZ = True : Typ = 8
                Else
                    IsxZ = False : Typ = 4
                End If
                Code = Mid(ClStr, z + 1, 4)
                Select Case IsxZ
                    Case False
                        ' In these modes only the last three characters of the code must agree
                        ' with ActCode; otherwise all four must.
                        If Mid(Code, 1, 1) = "1" Or YBlock = True Or ActCol(17) = 2 Or IsPtTwo = True Then
                            If Right(Code, 3) = Right(ActCode, 3) Then Isy = True
                        Else
                            If Code = ActCode Then Isy = True
                        End If
                    Case True
                        If Mid(Code, 1, 3) = "100" Then
                            ' The first "100" block of move 411023 gets special handling. Flipped
                            ' 1 or 3 cancels the call. Flipped 0 skips that block, and ZP = 1
                            ' ensures later blocks are compared normally.
                            If ZP = 0 And MvID = 411023 Then
                                Select Case Flipped
                                    Case 1, 3
                                        Return 0
                                    Case 0
                                        ZP = 1
                                        Continue For
                                End Select
                            End If
                            If Right(Code, 1) = Right(SymCode, 1) Then Isy = True
                        Else
                            If CInt(Code) = SymCode Then Isy = True
                        End If
                End Select
                x = 0
                If Isy = True Then
                    If EditorLoaded = True Then
                        If IsCustom = 12 Then
                            ' Finds the next block marker or the end of the string. The tag is the
                            ' three-digit in/out form plus this block's text, ending one character
                            ' before the next marker, with "Z" appended.
                            For x = z + 1 To Len(ClStr) + 1
                                If Mid(ClStr, x, 1) = "X" Or Mid(ClStr, x, 1) = "#" Or x = Len(ClStr) + 1 Then
                                    CallEditor.BtFractionalize.Tag = Format(MvID - CallID * 1000, "000") & Mid(ClStr, z, x - z - 1) & "Z"
                                    Exit For
                                End If
                            Next
                            RunOn(False)
                            IsCustom = 0
                            ' ChatBlock is raised only around the selection change.
                            ChatBlock = True
                            LstRoutine.SelectedIndex = 2
                            ChatBlock = False : Return 1
                        End If
                    End If
                    LastMove = MvID
                    LastCode = Code
                    ActChanged = False
                    If ZMode < 5 Then
                        ' The block header follows the 4-character code: a three-digit end form at
                        ' z+5 and a one-digit flip code at z+8. Sub-entries start at z+9.
                        EndForm = CInt(Mid(ClStr, z + 5, 3))
                        If Mid(ActCode, 2, 1) = "3" Or Mid(ActCode, 2, 1) = "4" Then
                            If SplitCodeStart <> "" Or SPLEnds <> "" Then
                                Select Case SPLMode
                                    Case False
                                        ' Outside split mode, the end form is kept only when the
                                        ' move ends in SquForm.
                                        If MvInOut <> SquForm Then EndForm = 0
                                    Case True
                                        If SPLMode = True Then
                                            EndForm = 0
                                            ExRelocateInSplit(MvInOut)
                                        End If
                                End Select
                            End If
                        End If
                        FlipCode = CInt(Mid(ClStr, z + 8, 1))
                        If EndForm = 999 Then
                            If ZMode = 0 And SplitOn = False Then Return 0
                        Else
                            ' For example, end form 23 with flip 1 gives 231. An end form of 999
                            ' leaves GetCall at 0.
                            If ZMode > 0 Then GetCall = EndForm * 10 + FlipCode
                        End If
                    End If
                    If Admin = 2 Then Routines.Txt10.Text = Routines.Txt10.Text & vbCrLf & vbCrLf & CallArray(CallID).ShortName
                    For x = 1 To 8
                        CallStr(x) = ""
                        CallAct(x) = ""
                        CallInd(x) = 0
                    Next
                    ' Each "Y…Z" sub-entry holds an action code (4 characters, or a YMask lookup
                    ' by three digits for "#" blocks), a three-digit length, and the rest up to
                    ' "Z" as the step string. For example, in "Y1010012ABCZ" the action is "1010",
                    ' the length is 12 and the step is "ABC".
                    For x = z + 9 To Len(ClStr)
                        If Mid(ClStr, x, 1) = "X" Or Mid(ClStr, x, 1) = "#" Then Exit For
                        If Mid(ClStr, x, 1) = "Y" Then
                            For x2 = x + 1 To Len(ClStr)
                                If Mid(ClStr, x2, 1) = "Z" Then
                                    ArryLen = ArryLen + 1
                                    If IsxZ = True Then
                                        CallAct(ArryLen) = YMask(CInt(Mid(ClStr, x + 1, 3)))
                                    Else
                                        CallAct(ArryLen) = Mid(ClStr, x + 1, 4)
                                        If Admin = 2 Then Routines.Txt10.Text = Routines.Txt10.Text & vbCrLf & CallAct(ArryLen)
                                    End If
                                    CallInd(ArryLen) = CInt(Mid(ClStr, x + 5, 3))
                                    If Admin = 2 Then Routines.Txt10.Text = Routines.Txt10.Text & vbCrLf & CStr(CallInd(ArryLen))
                                    CallStr(ArryLen) = Mid(ClStr, x + 8, x2 - x - 8)
                                    If Admin = 2 Then Routines.Txt10.Text = Routines.Txt10.Text & vbCrLf & CallStr(ArryLen)
                                    If ArryLen = 1 And CallID = 28 Then
                                        If RollCode = "11111111" Or RollCode = "10101010" Or RollCode = "01010101" Then CallStr(ArryLen) = "C-8025"
                                    End If
                                    If ArryLen = 2 And CallID = 29 Then
                                        If RollCode = "11111111" Or RollCode = "10101010" Or RollCode = "01010101" Then CallStr(ArryLen) = "C-8025"
                                    End If
                                    ' Jumping to the "Z" makes the outer loop resume just past
                                    ' this entry.
                                    x = x2
                                    Exit For
                                End If
                            Next x2
                        End If
                    Next x
                    Exit For
                End If
            End If
        Next z
        ' The colon-joined statements all belong to the If, so the beep and resets happen only
        ' when no block matched.
        If Not Isy Then VBeep(5) : AutoMode = 0 : MvInOut = 0 : Return 0
        ' CallLen becomes the largest sub-entry length. Typ limits the scan to 4 slots for "X"
        ' blocks and 8 for "#" blocks.
        For x = 1 To Typ
            If CallLen < CallInd(x) Then CallLen = CallInd(x)
        Next
        If CallLen = 0 Then Return 0
        MsgCode = 0
        If IsxZ = True Then MsgCode = 6666
        ' This check comes after the 6666 assignment, so 9999 overrides it for a split move ending
        ' in SquForm.
        If SplitOn = True And SPLMode = False And MvInOut = SquForm Then MsgCode = 9999
        Select Case ZMode
            Case 1, 2, 3, 4
                ExCall() : Return GetCall
            Case Else
                If Exec <> 12 And Exec <> 9 And RevSilent = False Then Exec = 1
                ExIterate = 0
                If ChkIterate.IsChecked = True And DSpeed < 151 Then
                    If FloorMode = 0 Or FloorMode = 2 Then ExIterate = 2
                End If
                If FlowOn > 0 Then
                    ' FlowMacs2(1-4) keep, per position, the step string of the last sub-entry
                    ' whose action digit there is 1, 5 or 6. FlowMacs2(0) records those digits,
                    ' with "0" where none applied.
                    For y = 1 To 4
                        FlowMacs2(y) = ""
                    Next
                    FlowMacs2(0) = "0000"
                    For x = 1 To 4
                        If CallStr(x) <> "" Then
                            For y = 1 To 4
                                Select Case Mid(CallAct(x), y, 1)
                                    Case "1", "5", "6"
                                        FlowMacs2(y) = CallStr(x)
                                        Mid(FlowMacs2(0), y, 1) = Mid(CallAct(x), y, 1)
                                End Select
                            Next
                        End If
                    Next
                End If
                ' These modes run ExCall on this thread with iteration off. All other cases start
                ' ExCall on a background thread with invariant culture and return at once.
                If FlowCheck = True Or IsxZ = True Or CrtMode = 11 Or AutoMode > 0 Or RMode = 1 Or ZMode > 0 Or Exec = 12 Or MAppIns = 1 Or _
                    IsCustom = 1 Or IsCustom = 13 Or IsCustom = 19 Then
                    ExIterate = 0 : ExCall()
                Else
                    ExThread = New Thread(AddressOf ExCall)
                    ExThread.CurrentCulture = CultureInfo.InvariantCulture
                    ExThread.Start()
                End If
                Return 1
        End Select
' Reached only through an error; execution resumes at the statement after the one that failed.
L30:
        Resume Next
    End Function


End Class
