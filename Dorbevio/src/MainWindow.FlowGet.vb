' Runs one or two stored moves on a working copy of eight figures and checks where they end,
' returning FlowCol or a negative failure code. Each pass reads a move string from the Moves table
' and picks the exit section that matches the current side code. It splits that section into up to
' four call strings and runs their tokens through the ExMacro routines, which fill ExFrames frame
' by frame. The last frame is matched slot by slot against the end formation, retrying once with
' that formation turned a quarter. The arrangement that results decides whether the CallOut move
' may follow. Shared globals such as ActCode, LastForm, EndForm, SquForm, HdSwap, NameLab and
' slots 1-8 of the figure arrays are overwritten while working and restored at BuildExit.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.SceneGraph.Quadrics
Imports SharpGL.WPF
Imports System.IO.Ports
Imports System.Data.OleDb
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' CallIn and CallOut are fixed-width digit strings: characters 1-3 hold a call id, 4-6 a
    ''' formation id and 7-10 a four-character side code whose first digit minus one is an
    ''' arrangement number. CallIn also holds the end formation id in characters 11-13. The first
    ''' six characters of each string form the Moves key for that pass.
    ''' </summary>
    Private Function FlowGet(ByVal CallIn As String, ByVal CallOut As String) As Integer
        Dim FromID As Integer = CInt(Mid(CallIn, 1, 3))
        Dim FID As Integer
        Dim CID As Integer = CInt(Mid(CallIn, 4, 3))
        Dim SideCode As String = Mid(CallIn, 7, 4)
        Dim StartAr As Integer = CInt(Mid(CallIn, 7, 1)) - 1
        Dim EndFormNo As Integer = CInt(Mid(CallIn, 11, 3))
        Dim ToID As Integer = CInt(Mid(CallOut, 1, 3))
        Dim COut As Integer = CInt(Mid(CallOut, 4, 3))
        Dim ES As String = Mid(CallOut, 7, 4)
        Dim ChangeAr As Integer = CInt(Mid(CallOut, 7, 1)) - 1
        Dim fds As New DataSet
        Dim SqlText As String = ""

        Dim NCod As String
        Dim Seq As String = ""
        Dim SArr(8) As Integer
        Dim EArr(8) As Integer
        Dim CalSw As Integer = 1


        Dim SCode As String
        Dim ECode As String
        Dim ExCode As String
        Dim ExitCode As String
        Dim StnArr As Integer
        Dim ESelf As Integer

        Dim j As Integer
        Dim k As Integer

        Dim chk1 As Integer

        Dim CStat As String
        Dim SFm As String
        Dim CStr2 As String
        Dim j2 As Integer
        Dim k2 As Integer
        Dim Calls As Integer
        Dim CallNo As Integer
        Dim BuildCode As Integer
        Dim FRes1 As Integer

        Dim csw As Boolean
        Dim FlowSw As Boolean
        Dim ARN As Boolean
        Dim svAct As String = ""
        Dim svLastForm As Integer = LastForm
        Dim svEndForm As Integer = EndForm
        Dim svSqu As Integer = SquForm

        Dim Sw1 As Integer
        Dim Sw2 As Integer
        Dim Sw3 As Integer
        Dim Sw4 As Integer


        Dim SvEx(8) As Integer
        Dim svNam(6) As Integer
        Dim SvLeft(8) As Integer
        Dim SvTop(8) As Integer
        Dim SvTag(8) As Integer

        Dim svSwap As Integer = HdSwap

        Dim mds As DataSet

        ' Any runtime error, such as an empty query result or CInt on non-digits, jumps to EndIt,
        ' and Resume Next there continues with the statement after the one that failed.
        On Error GoTo EndIt
        ExClear()
        FlowOn = 2

        svAct = ActCode
        svLastForm = LastForm
        svEndForm = EndForm
        svSqu = SquForm

        ' Saves the shared state that BuildExit copies back, so the caller's data is the same
        ' whatever result is returned.
        For Sw1 = 1 To 6
            svNam(Sw1) = NameLab(Sw1)
        Next

        For Sw1 = 1 To 8
            SvEx(Sw1) = ExDancer(Sw1)
            SvLeft(Sw1) = VLeft(Sw1)
            SvTop(Sw1) = VTop(Sw1)
            SvTag(Sw1) = VTag(Sw1)
        Next

        ' CalSw is always 1 here. A side code whose first digit is 1 gives StartAr 0, and only
        ' then are arrangement 1, formation CID and SideCode installed and the head swap cleared.
        If CalSw = 1 Then
            FID = CID
            If StartAr = 0 Then
                StartAr = 1
                StnArr = StartAr
                SquForm = CID
                ActCode = SideCode
                HdSwap = 0
            End If
        End If
        SetActsFromCode(ActCode)

        SqlText = "SELECT * FROM Formations WHERE FormID = ?;"
        Dim FormCom1 As New OleDbDataAdapter(SqlText, Connection)
        FormCom1.SelectCommand.Parameters.AddWithValue("?", FID)
        FormCom1.Fill(fds, "Forms")

        CrtGroup = CInt(fds.Tables("Forms").Rows(0).Item(29))

        ' The arrangement tag is read as eight digits, one per figure; a digit other than 1 or 2
        ' leaves that figure's SArr at 0.
        SCode = GetArrTag(ArrC(StnArr))
        For Sw1 = 1 To 8
            EArr(Sw1) = CInt(Mid(SCode, Sw1, 1))
        Next

        NSequ = "12341234"
        Sw3 = 0
        Sw4 = 0

        For Sw1 = 1 To 6
            NameLab(Sw1) = 0
        Next

        ' Numbers figures 1-4 within each group in order of appearance. Example: tag 11221122
        ' gives SArr 1,2,1,2,3,4,3,4, NameLab 1,1,2,2 for the first four, and ExDancer
        ' 11,12,21,22,13,14,23,24 below.
        For Sw1 = 1 To 8
            Sw2 = EArr(Sw1)

            Select Case Sw2
                Case 1
                    Sw3 = Sw3 + 1
                    SArr(Sw1) = CInt(Mid(NSequ, Sw3, 1))
                    If Sw3 = 1 Or Sw3 = 2 Then
                        NameLab(Sw1) = 1
                    End If
                Case 2
                    Sw4 = Sw4 + 1
                    SArr(Sw1) = CInt(Mid(NSequ, Sw4 + 4, 1))
                    If Sw4 = 1 Or Sw4 = 2 Then
                        NameLab(Sw1) = 2
                    End If
            End Select
        Next

        ' Start frame 0 comes from formation columns 1-8, each holding four digits of x, four of y
        ' and two of facing.
        If CalSw = 1 Then
            For Sw1 = 1 To 8
                ExDancer(Sw1) = EArr(Sw1) * 10 + SArr(Sw1)
                SFm = fds.Tables("Forms").Rows(0).Item(Sw1).ToString
                ExFrames(0, Sw1, 0) = CInt(Mid(SFm, 1, 4))
                ExFrames(0, Sw1, 1) = CInt(Mid(SFm, 5, 4))
                ExFrames(0, Sw1, 2) = CInt(Mid(SFm, 9, 2))
            Next
        End If

        FlowReset()

        ' Runs at most twice. Pass one (CalSw 1) runs the CallIn move. If its end arrangement
        ' suits CallOut, pass two (CalSw 2) runs the CallOut move and leaves through packit.
        Do

            ExitCode = ""
            NCod = ""
            CStat = ""
            mds = New DataSet

            ' Pass one resets the flow code, macro and hand globals; pass two only sets FromID and
            ' ToID as the call pair.
            Select Case CalSw
                Case 1
                    BuildCode = CInt(Mid(CallIn, 1, 6))
                    Calls = FromID
                    CStat = SideCode
                    LastForm = CID
                    FlowCall1 = 0
                    FlowCall2 = FromID
                    FlowCode1 = "NNNNNNNN"
                    FlowCode2 = "NNNNNNNN"
                    For Sw1 = 0 To 4
                        FlowMacs1(Sw1) = ""
                        FlowMacs2(Sw1) = ""
                    Next
                    FlowHands1 = "0000"
                    FlowHands2 = "0000"
                Case 2
                    BuildCode = CInt(Mid(CallOut, 1, 6))
                    Calls = ToID
                    CStat = ES
                    LastForm = COut
                    FlowCall1 = FromID
                    FlowCall2 = ToID
            End Select

            CallLen = 0
            CCPair = ""
            csw = False

            SqlText = "SELECT Move from Moves WHERE MvID=?;"
            Dim MoveAdap As New OleDbDataAdapter(SqlText, Connection)
            MoveAdap.SelectCommand.Parameters.AddWithValue("?", BuildCode)
            MoveAdap.Fill(mds, "Moves")
            ExitCode = mds.Tables("Moves").Rows(0).Item(0).ToString

            ' csw is set when any of characters 2-4 of CallGroups is 1 and the call id is in the
            ' listed set; it loosens the state match below.
            For Sw1 = 2 To 4
                If Mid(CallGroups, Sw1, 1) = "1" Then
                    Select Case Calls
                        Case 35, 38, 42, 122 To 129, 180, 372, 517
                            csw = True
                        Case 14, 15, 178, 440, 445
                            csw = True
                    End Select
                End If
            Next

            ARN = False
            ' Exit sections begin with X and a four-character state. The state must equal CStat
            ' exactly, unless it starts with 1 or YBlock, ActCol(17)=2 or csw holds; then only the
            ' last three characters must agree. The first match wins.
            For j = 4 To Len(ExitCode)
                If Mid(ExitCode, j, 1) = "X" Then
                    NCod = Mid(ExitCode, j + 1, 4)
                    If Mid(NCod, 1, 1) = "1" Or YBlock = True Or ActCol(17) = 2 Or csw Then
                        If Right(NCod, 3) = Right(CStat, 3) Then ARN = True
                    Else
                        If NCod = CStat Then ARN = True
                    End If
                    If ARN Then
                        ' Three digits of end formation follow the state. The next character is
                        ' skipped, and call groups are read until the following X or #.
                        EndForm = CInt(Mid(ExitCode, j + 5, 3))
                        CallNo = 0
                        For k = 1 To 8
                            CallStr(k) = ""
                            CallAct(k) = ""
                            CallInd(k) = 0
                        Next
                        For k = j + 9 To Len(ExitCode)
                            If Mid(ExitCode, k, 1) = "X" Or Mid(ExitCode, k, 1) = "#" Then
                                Exit For
                            ElseIf Mid(ExitCode, k, 1) = "Y" Then
                                ' A group is Y, a four-character action, a three-digit index, and
                                ' a macro string closed by Z. Example: Y at 20 and Z at 34 give
                                ' action 21-24, index 25-27 and string 28-33 (34-20-8=6
                                ' characters); k becomes 34 and scanning resumes at 35.
                                For k2 = k + 1 To Len(ExitCode)
                                    If Mid(ExitCode, k2, 1) = "Z" Then
                                        CallNo = CallNo + 1
                                        CallAct(CallNo) = Mid(ExitCode, k + 1, 4)
                                        CallInd(CallNo) = CInt(Mid(ExitCode, k + 5, 3))
                                        CallStr(CallNo) = Mid(ExitCode, k + 8, k2 - k - 8)
                                        k = k + Len(CallStr(CallNo)) + 8
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                        Exit For
                    End If
                End If
            Next

            ' -2: no exit section fits the current state.
            If ARN = False Then
                FRes1 = -2
                GoTo BuildExit
            End If

            ' CallLen, the largest index among the first four calls, is the frame read below as
            ' the final position; -3 follows if it is 0.
            For k = 1 To 4
                If CallLen < CallInd(k) Then CallLen = CallInd(k)
            Next

            If CallLen = 0 Then
                FRes1 = -3
                GoTo BuildExit
            End If

            For Sw1 = 1 To 4
                FlowMacs2(Sw1) = ""
            Next
            FlowMacs2(0) = "0000"

            ' Each position whose action digit is 1, 5 or 6 gets that call's string in FlowMacs2
            ' and the digit in FlowMacs2(0); later calls overwrite earlier ones.
            For k = 1 To 4
                If CallStr(k) <> "" Then
                    For Sw1 = 1 To 4
                        Select Case Mid(CallAct(k), Sw1, 1)
                            Case "1", "5", "6"
                                FlowMacs2(Sw1) = CallStr(k)
                                Mid(FlowMacs2(0), Sw1, 1) = Mid(CallAct(k), Sw1, 1)

                        End Select
                    Next
                End If
            Next

            ECode = ""
            ExCode = ""

            ' FlowOn is set to 2 on entry, so this and the other FlowOn = 1 branches act only if a
            ' called routine sets it to 1.
            If FlowOn = 1 Then
                FlowCtOver("", 0)
                FlowOverOff()
            End If
            MsgCode = 0
            ExClear()


            ' Frame 0 is rebuilt from the V arrays, where VTag packs dancer id times 100 plus
            ' facing; VTag 1305 gives dancer 13, facing 5. In pass two these arrays hold the
            ' positions written by pass one.
            For j = 0 To 8
                ExFrames(0, j, 0) = VLeft(j)
                ExFrames(0, j, 1) = VTop(j)
                ExDancer(j) = CInt(Int(VTag(j) / 100))
                ExFrames(0, j, 2) = VTag(j) - (ExDancer(j) * 100)
            Next

            CCPair = ""
            CMBlock = ""
            CustMoves = ""

            For j = 1 To 4
                If CallAct(j) <> "" Then
                    FlowSw = False
                    For Sw1 = 0 To 8
                        ShellAct(Sw1) = False
                    Next
                    CPair = ""
                    CMBlock = ""
                    Select Case CInt(CallAct(j))
                        ' Actions above 4000 pair figures for couple macros: digit 5 adds the
                        ' figure at that position, and digit 6 adds the figure four slots later,
                        ' to CPair, with their ids going to CCPair. ExMacroGetCouples then sets
                        ' slot 0, and frame 0 is reloaded for it.
                        Case Is > 4000
                            ''sort out pairs for couple and double macros
                            For Sw1 = 1 To 4
                                If Mid(CallAct(j), Sw1, 1) = "5" Then
                                    CPair = CPair & Sw1
                                    CCPair = CCPair & CStr(ExDancer(Sw1))
                                End If
                                If Mid(CallAct(j), Sw1, 1) = "6" Then
                                    ' & binds looser than +, so this appends the number Sw1+4,
                                    ' e.g. 6 for position 2.
                                    CPair = CPair & Sw1 + 4
                                    CCPair = CCPair & CStr(ExDancer(Sw1 + 4))
                                End If
                            Next
                            ExMacroGetCouples(0)
                            ExFrames(0, 0, 0) = VLeft(0)
                            ExFrames(0, 0, 1) = VTop(0)
                            ExFrames(0, 0, 2) = VTag(0) - (CInt(VTag(0) / 100) * 100)
                            ExDancer(0) = CInt(VTag(0) / 100)
                        Case Else
                            ' Otherwise a 1 activates both figures of that column, Sw1 and Sw1+4.
                            For Sw1 = 1 To 4
                                If Mid(CallAct(j), Sw1, 1) = "1" Then
                                    ShellAct(Sw1) = True
                                    ShellAct(Sw1 + 4) = True
                                End If
                            Next
                    End Select

                    ' Each ExMacro routine takes the current step and returns the next, so the
                    ' tokens chain frame by frame.
                    CStep = 0
                    ' Tokens are a letter plus fixed width: P 4, T 6, L 14, R 16, S 5, H 15, I 16,
                    ' and C 6, or 17 with * as its fourth character. Sw1 jumps to the token's last
                    ' character, so Next lands on the following letter; unknown characters are
                    ' skipped singly.
                    For Sw1 = 1 To Len(CallStr(j))
                        Select Case Mid(CallStr(j), Sw1, 1)
                            Case "P"
                                ExCode = Mid(CallStr(j), Sw1, 4)
                                CStep = ExMacroP(ExCode, CStep)
                                ' In flow mode an override is reported by P tokens numbered above
                                ' 8, L tokens above 900, and every T and R token, which pass their
                                ' field negated.
                                If FlowOn = 1 And CInt(Mid(ExCode, 2, 3)) > 8 Then
                                    FlowSw = True
                                    FlowCtOver(CallAct(j), 0)
                                End If
                                Sw1 = Sw1 + 3
                            Case "T"
                                ExCode = Mid(CallStr(j), Sw1, 6)
                                CStep = ExMacroT(ExCode, CStep)
                                If FlowOn = 1 Then
                                    FlowSw = True
                                    FlowCtOver(CallAct(j), CInt(Mid(ExCode, 2, 2)) * -1)
                                End If
                                Sw1 = Sw1 + 5
                            Case "L"
                                ExCode = Mid(CallStr(j), Sw1, 14)
                                CStep = ExMacroL(ExCode, CStep)
                                If FlowOn = 1 And CInt(Mid(ExCode, 2, 4)) > 900 Then
                                    FlowSw = True
                                    FlowCtOver(CallAct(j), 0)
                                End If
                                Sw1 = Sw1 + 13
                            Case "R"
                                ExCode = Mid(CallStr(j), Sw1, 16)
                                CStep = ExMacroR(ExCode, CStep)
                                If FlowOn = 1 Then
                                    FlowSw = True
                                    FlowCtOver(CallAct(j), CInt(Mid(ExCode, 3, 3)) * -1)
                                End If
                                Sw1 = Sw1 + 15
                            Case "S"
                                ExCode = Mid(CallStr(j), Sw1, 5)
                                CStep = ExMacroS(ExCode, CStep)
                                Sw1 = Sw1 + 4
                            Case "H"
                                ExCode = Mid(CallStr(j), Sw1, 15)
                                CStep = ExMacroH(ExCode, CStep)
                                If FlowOn = 1 Then
                                    ' Characters 7-12 are compared with a quarter turn in radians:
                                    ' below it gives -8 times digit 2, above it +8 times, and
                                    ' equal reports nothing.
                                    Dim fval As Single = CSng(Mid(ExCode, 7, 6))
                                    If fval < 1.5707964 Then
                                        FlowSw = True
                                        FlowCtOver(CallAct(j), CInt(Mid(ExCode, 2, 1)) * -8)
                                    ElseIf fval > 1.5707964 Then
                                        FlowSw = True
                                        FlowCtOver(CallAct(j), CInt(Mid(ExCode, 2, 1)) * 8)
                                    End If
                                End If
                                Sw1 = Sw1 + 14
                            Case "C"

                                If Mid(CallStr(j), Sw1 + 3, 1) = "*" Then
                                    ExCode = Mid(CallStr(j), Sw1, 17)
                                Else
                                    ExCode = Mid(CallStr(j), Sw1, 6)
                                End If
                                CStep = ExMacroC(ExCode, CStep)
                                Sw1 = Sw1 + Len(ExCode) - 1
                            Case "I"
                                ExCode = Mid(CallStr(j), Sw1, 16)
                                CStep = ExMacroZ(ExCode, CStep)
                                Sw1 = Sw1 + 15
                        End Select
                    Next
                End If
                ' A call with no override still reports once with value 0.
                If FlowOn = 1 And FlowSw = False And CallAct(j) <> "" Then FlowCtOver(CallAct(j), 0)
            Next
            ExComplete(8)

            ' Heads 1-4 ending where they started, with the same facing, clear the FlowOver slot
            ' of their id: 11 and 13 clear 1, 21 and 23 clear 2, 12 and 14 clear 3, and 22 and 24
            ' clear 4.
            If FlowOn = 1 Then
                For j = 1 To 4
                    If ExFrames(0, j, 2) = ExFrames(CallLen, j, 2) Then
                        If ExFrames(0, j, 0) = ExFrames(CallLen, j, 0) And ExFrames(0, j, 1) = ExFrames(CallLen, j, 1) Then
                            Select Case ExDancer(j)
                                Case 11, 13
                                    FlowOver(1) = 0
                                Case 21, 23
                                    FlowOver(2) = 0
                                Case 12, 14
                                    FlowOver(3) = 0
                                Case 22, 24
                                    FlowOver(4) = 0
                            End Select
                        End If
                    End If
                Next
            End If

            FlowSetCalls("")

            Dim DXP(8) As Integer
            Dim DYP(8) As Integer
            Dim DAt(8) As Integer
            Dim PS(8) As Integer
            Dim RotState(8) As Integer
            Dim fxp(8) As Integer
            Dim fyp(8) As Integer
            Dim DancerState(8) As String
            Dim fat(8) As Integer
            Dim DR(8) As Integer
            Dim FromArr(8) As String
            CStr2 = ""
            FormCom1.Dispose()
            fds = New DataSet

            SqlText = "SELECT * FROM Formations WHERE FormID = ?;"
            FormCom1 = New OleDbDataAdapter(SqlText, Connection)
            ' Both passes check against the CallIn end formation EndFormNo.
            FormCom1.SelectCommand.Parameters.AddWithValue("?", EndFormNo)
            FormCom1.Fill(fds, "Forms")
            Flipped = 0


' Flipped 0 reads the formation as stored and 1 turns it a quarter. chk1 is never reset, so this
' label is re-entered at most once per FlowGet call.
VsAgain:

            ExRound(CallLen, 8)


            For j = 1 To 8
                fxp(j) = ExFrames(CallLen, j, 0)
                fyp(j) = ExFrames(CallLen, j, 1)
                fat(j) = ExFrames(CallLen, j, 2)
                DancerState(j) = CStr(ExDancer(j))
            Next

            For j = 1 To 8
                SFm = fds.Tables("Forms").Rows(0).Item(j).ToString
                DAt(j) = CInt(Mid(SFm, 9, 2))
                Select Case Flipped
                    Case 0
                        DXP(j) = CInt(Mid(SFm, 1, 4))
                        DYP(j) = CInt(Mid(SFm, 5, 4))
                    Case 1
                        DXP(j) = CInt(Mid(SFm, 5, 4))
                        ' The turned reading maps x to stored y and y to 4400 minus stored x, and
                        ' adds 8 of 32 facing steps with wrap. Example: 1200, 3400, facing 28
                        ' becomes 3400, 3200, facing 4.
                        DYP(j) = -CInt(Mid(SFm, 1, 4)) + 5000 - 600
                        DAt(j) = DAt(j) + 8
                        If DAt(j) > 31 Then DAt(j) = DAt(j) - 32
                End Select

                DR(j) = 0
                ' A slot matches the first figure with equal x, y and facing; FromArr keeps the
                ' tens digit of that figure's id.
                For k = 1 To 8
                    If DXP(j) = fxp(k) Then
                        If DYP(j) = fyp(k) Then
                            If DAt(j) = fat(k) Then
                                DR(j) = k
                                ShapeIds(k) = j
                                PS(j) = CInt(DancerState(k))
                                RotState(j) = DAt(j)
                                FromArr(j) = CStr(Int(PS(j) / 10))
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next

            ' One unmatched slot triggers the turned retry; if the retry was already used, the
            ' result is -4.
            For j = 1 To 8
                If DR(j) = 0 Then
                    If chk1 < 1 Then
                        chk1 = chk1 + 1
                        Flipped = Flipped + 1
                        GoTo VsAgain
                    Else
                        FRes1 = -4
                        GoTo BuildExit
                    End If
                End If
            Next

            ' The V arrays now hold the end slots with their matched ids, ready for pass two.
            For j = 1 To 8
                VLeft(j) = DXP(j)
                VTop(j) = DYP(j)
                VTag(j) = PS(j) * 100 + RotState(j)
            Next

            ' FromArr(0) joins the group digits of slots 1-8 into a tag comparable with GetArrTag.
            For j = 1 To 8
                FromArr(0) = FromArr(0) & FromArr(j)
            Next
            For j = 1 To 4
                NameLab(j) = CInt(FromArr(j))
            Next
            Seq = fds.Tables("Forms").Rows(0).Item(22).ToString

            ' The matching arrangement number is looked up in Seq (column 22), and ESelf is its
            ' position. Example: arrangement 3 with Seq 251364 gives ESelf 4.
            For j = 1 To 6
                CStr2 = GetArrTag(j)
                If FromArr(0) = CStr2 Then
                    For j2 = 1 To 6
                        If CInt(Mid(Seq, j2, 1)) = j Then
                            SelArr = j2
                            ESelf = j2
                            Exit For
                        End If
                    Next
                    GoTo NextArr
                End If
            Next
            ' -5: the group pattern matches none of the six arrangements.
            FRes1 = -5
            GoTo BuildExit
NextArr:

            ' CallOut may follow only if its arrangement digit equals ESelf or is 0. Its formation
            ' and side code then become current, with character 2 swapped between 1 and 2 when
            ' HdSwap is 1.
            If CalSw = 1 Then
                If ESelf = ChangeAr Or ChangeAr = 0 Then
                    FID = COut
                    StnArr = ChangeAr
                    SquForm = COut
                    LastForm = CID
                    GetRot()
                    GetActives(CID)
                    GetPartner()
                    If HdSwap = 1 Then
                        If Mid(ES, 2, 1) = "1" Then
                            Mid(ES, 2, 1) = "2"
                        ElseIf Mid(ES, 2, 1) = "2" Then
                            Mid(ES, 2, 1) = "1"
                        End If
                    End If
                    ActCode = ES
                    SetActsFromCode(ActCode)
                    CalSw = 2
                Else
                    Exit Do
                End If
            Else
                GoTo packit
            End If


        Loop

        ' -6: pass one ended in an arrangement CallOut does not accept.
        FRes1 = -6
        GoTo BuildExit
packit:
        ' Both passes matched; the result is FlowCol as left by the routines above.
        FRes1 = FlowCol

BuildExit:

        ActCode = svAct
        LastForm = svLastForm
        EndForm = svEndForm
        SquForm = svSqu

        HdSwap = svSwap
        For j = 1 To 6
            NameLab(j) = svNam(j)
        Next
        For j = 1 To 8
            ExDancer(j) = SvEx(j)
            VLeft(j) = SvLeft(j)
            VTop(j) = SvTop(j)
            VTag(j) = SvTag(j)
        Next

        FlowGet = FRes1
        Exit Function
EndIt:
        Resume Next

    End Function

End Class
