' Restores and maintains the split state of the main window, in which two register strings,
' SplitCodeStart and SPLEnds, each describe one formation half by form id, arrangement, acts and
' four packed dancer slots. SPLShowState unpacks both registers into the shared VLeft/VTop/VTag
' arrays, and optionally into frame 0 of ExFrames, then rebuilds the board and calls
' SPLSetRoutine. SPLSetRoutine writes the current acts back into the leading register and builds
' the routine string kept in MState. SPLFindNormal compares the final frame of ExFrames against
' the Formations table, and on a full eight-dancer match it either reports a shadow result or
' leaves split mode. In all three, the second character of ActCode, "3" or "4", decides which
' register leads; TestLabels is a separate admin check of the call labels.
Imports System.Data.OleDb
Imports System.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Timers
Imports System.Windows.Forms
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Speech.Synthesis.TtsEngine
Imports System.Speech.Recognition
Imports System.Speech.AudioFormat
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "SUBROUTINES:"

#Region "SP_Logic"

    ''' <summary>
    ''' Returns False when the second character of ActCode is neither "3" nor "4", otherwise True.
    ''' Running = True skips form selection, the call list and the redraw; SetExFrames = True also
    ''' loads frame 0 of ExFrames and resets playback before drawing.
    ''' </summary>
    Private Function SPLShowState(Running As Boolean, SetExFrames As Boolean) As Boolean
        'return false if condition is beyond scope of currently built progs.
        Dim SlotData As String = ""
        ' Register layout as read here and written by SPLSetRoutine: chars 1-3 form id, char 4
        ' arrangement (1-based), 5-7 acts, 8 flip flag, 9 F/G, 10 0/1, then four 3-char groups
        ' from char 11, each a slot digit followed by a two-digit dancer code.
        Dim CtReg As String = ""
        Dim EndReg As String = ""
        Dim SwAct As String = ""
        Dim FreePos As Integer
        Dim TestF As Integer
        Dim TestD As Integer
        Dim CFormId As Integer

        ' With Resume Next, a bad digit or a short register skips only the failing statement, so
        ' the method still goes on to return True.
        On Error Resume Next
        Select Case Mid(ActCode, 2, 1)
            Case "3"
                CtReg = SplitCodeStart
                EndReg = SPLEnds
            Case "4"
                CtReg = SPLEnds
                EndReg = SplitCodeStart
            Case Else
                Return False
        End Select

        ' A zero VTag marks a free slot for the fill loop below, so all eight slots are cleared
        ' first.
        For FreePos = 1 To 8
            VLeft(FreePos) = 0
            VTop(FreePos) = 0
            VTag(FreePos) = 0
        Next

        'Call GetFormData to insert into a serial order into VTag() starting at position 1:
        For FreePos = 1 To 4
            ' Groups start at chars 11, 14, 17 and 20; the first char of each names the slot the
            ' dancer goes to.
            TestD = Mid(CtReg, 11 + (FreePos - 1) * 3, 1)
            SlotData = GetFormData(Mid(CtReg, 1, 3), TestD)
            VLeft(TestD) = Mid(SlotData, 1, 4)
            VTop(TestD) = Mid(SlotData, 5, 4)
            ' For example, group "512" with slot data ending in "04" puts 1204 in VTag(5): two
            ' dancer digits followed by the two-digit tag from the form data.
            VTag(TestD) = Mid(CtReg, 12 + (FreePos - 1) * 3, 2) & Mid(SlotData, 9, 2)
        Next

        'Fill in the final 4 positions with whoever is left...

        For FreePos = 1 To 4
            For TestF = 1 To 8
                ' Each EndReg entry takes the lowest slot still at zero, and Exit For stops after
                ' one slot, so the four entries fill the four gaps in order.
                If VTag(TestF) = 0 Then
                    TestD = Mid(EndReg, 11 + (FreePos - 1) * 3, 1)
                    SlotData = GetFormData(Mid(EndReg, 1, 3), TestD)
                    VLeft(TestF) = Mid(SlotData, 1, 4)
                    VTop(TestF) = Mid(SlotData, 5, 4)
                    VTag(TestF) = Mid(EndReg, 12 + (FreePos - 1) * 3, 2) & Mid(SlotData, 9, 2)
                    Exit For
                End If
            Next
        Next

        If SetExFrames = True Then

            'Frame 0 correlates with "9", not with "0".  It is the very last frame plotted.

            For FreePos = 1 To 8
                ' The packed tag is split here, with ExDancer getting VTag divided by 100.
                ExDancer(FreePos) = VTag(FreePos) / 100
                ExFrames(0, FreePos, 0) = VLeft(FreePos)
                ExFrames(0, FreePos, 1) = VTop(FreePos)
                ' What is left after removing ExDancer times 100 is stored as the frame's state
                ' value, which SPLFindNormal later compares with formation tags.
                ExFrames(0, FreePos, 2) = VTag(FreePos) - (ExDancer(FreePos) * 100)
            Next
        End If

        CFormId = Mid(CtReg, 1, 3)
        Flipped = Mid(CtReg, 8, 1)
        ' The register stores the arrangement 1-based while SelArr is 0-based here, so "3" gives
        ' SelArr 2.
        SelArr = CInt(Mid(CtReg, 4, 1)) - 1
        SwAct = GetArrTag(SelArr)
        For FreePos = 1 To 4
            NameLab(FreePos) = Mid(SwAct, FreePos, 1)
        Next

        SPLMode = True

        If Running = False Then
            ' Immune is raised only for the duration of SelectForm and cleared right after it.
            Immune = True
            SelectForm(CFormId)
            Immune = False
        End If

        SquForm = CFormId
        ReviseArr(CFormId, True)
        GetActives(CFormId)
        GetPartner()
        ' ActCode was used above to choose the registers and is now recomputed from the selected
        ' form; SPLSetRoutine reads it, so this must run before MState is set.
        ActCode = GetActCode(CFormId)
        SetActsFromCode(ActCode)
        SetFasrLabs("")
        CallBlock = False
        MState = SPLSetRoutine(0)

        If Running = False Then
            ListCalls(0)

            If SetExFrames = True Then
                Exec = 0
                OrientTolerance = False
                CStep = 0
                DrawSquare()

                If FloorMode = 2 Or FloorMode = 3 Then

                    If DDDWindow.Visibility = System.Windows.Visibility.Visible Then
                        ' Restarts the view refresh at a 50 ms interval only when floor mode 2 or
                        ' 3 is shown in a visible DDDWindow.
                        ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                        ViewTimer.Start()
                    End If
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns "failed", "shadow" or "normal". Looks for one formation whose eight stored spots all
    ''' match the dancers in the final frame (ExFrames at CallLen), trying the two halves' rows
    ''' exactly, then with tolerance 700, then every formation outside group 50.
    ''' </summary>
    Private Function SPLFindNormal() As String
        'Similar to GIW, the goal of SPL is to analyze the two forms and find a way to return to
        'purebread mode instead of DI mode.

        Dim TreeQry As Boolean

        Dim GctForm As Integer
        Dim FormCol As Integer
        Dim SchForm As Integer
        Dim Inp As Integer
        Dim SchCol As Integer
        Dim SchRow As Integer
        Dim ArrChk As Integer

        Dim Diff As Integer
        Dim SortTag(8) As Integer

        Dim SchTol(8) As Integer
        Dim SchTolVal As Integer
        Dim SchState(8) As Integer
        Dim SchTop(8) As Integer
        Dim SchArrTag(8) As Integer
        Dim SchDX(8) As Integer
        Dim SchDY(8) As Integer
        Dim SchTolTag(8) As Integer
        Dim SchDancer(8) As String

        Dim SchLeft(8) As Integer
        Dim SchTol2(8) As Integer

        Dim SchSql As String = ""
        Dim SchSort As Integer

        Dim SchFData As String = ""
        Dim SchStr As String = ""
        Dim SchFound As String = ""
        Dim SchFindArr(8) As String

        Dim SchFType As Integer
        Dim ArrOrder(8) As Integer

        Dim OrtSch As String = ""
        Dim ShTagTest As Integer
        Dim ShiftX As Integer
        Dim ShiftY As Integer

        Dim StartNFl As Boolean

        Dim CData As DataSet = New DataSet
        Dim SwAct As String = ""
        Dim SchSort2 As String = ""

        ' Any runtime error jumps to SchAbort, whose Resume Next carries on at the statement after
        ' the one that failed.
        On Error GoTo SchAbort

        Select Case Mid(ActCode, 2, 1)
            Case "3"
                ' Case "3" looks up rows by CtFormName from formation 2 and EndFormName from
                ' formation 1. Case "4" swaps halves and columns, and FormCol (11 or 12) picks the
                ' column read for the exact-match positions.
                SchForm = SPLGetFormation(2, True, True)
                GctForm = SPLGetFormation(1, True, True)
                If (SchForm < 1) Or (GctForm < 1) Then
                    Return "failed"
                End If

                FormCol = 11
                SchFData = GetFormData(SchForm, 41)

                SchStr = GetFormData(GctForm, 42)

                If (SchFData = "") Or (SchStr = "") Then
                    Return "failed"
                End If

                ' OleDb parameters are bound by position, so the two AddWithValue calls below must
                ' follow the order of the ? marks; case "4" lists EndFormName first so the same
                ' two values bind to the swapped columns.
                SchSql = "SELECT * FROM Formations " & _
                            "WHERE CtFormName = ? " & _
                            "AND EndFormName = ? " & _
                            "ORDER BY FGroup;"

            Case "4"

                SchForm = SPLGetFormation(1, True, True)
                GctForm = SPLGetFormation(2, True, True)

                If (SchForm < 1) Or (GctForm < 1) Then
                    Return "failed"
                End If

                FormCol = 12
                SchFData = GetFormData(SchForm, 42)

                SchStr = GetFormData(GctForm, 41)

                If (SchFData = "") Or (SchStr = "") Then
                    Return "failed"
                End If

                SchSql = "SELECT * FROM Formations " & _
                            "WHERE EndFormName = ? " & _
                            "AND CtFormName = ? " & _
                            "ORDER BY FGroup;"
        End Select

        ' Snapshots the final frame, CallLen, into the local Sch arrays; the matched result is
        ' written back into that same frame.
        ExRound(CallLen, 8)
        For Inp = 1 To 8
            SchLeft(Inp) = ExFrames(CallLen, Inp, 0)
            SchTop(Inp) = ExFrames(CallLen, Inp, 1)
            SchState(Inp) = ExFrames(CallLen, Inp, 2)
            SchDancer(Inp) = ExDancer(Inp)
        Next

LoopBack:
        Dim CTab As OleDbDataAdapter = New OleDbDataAdapter(SchSql, Connection)
        If Not TreeQry Then
            CTab.SelectCommand.Parameters.AddWithValue("?", SchFData)
            CTab.SelectCommand.Parameters.AddWithValue("?", SchStr)
        End If
        ' Each pass fills the same "Forms" table of the same DataSet, so after the fallback query
        ' the rows from the first query are still in the table ahead of the new ones.
        CTab.Fill(CData, "Forms")

        If CData.Tables("Forms").Rows.Count = 0 Then
            Return "failed"
        End If

        If TreeQry = True Then
            Diff = 700
        Else
            Diff = 0
        End If

TolLoop:
        For SchRow = 0 To (CData.Tables("Forms").Rows.Count - 1)
            ' GctForm is overwritten with each candidate's first column, so at FoundIt it holds
            ' the matched row's id.
            GctForm = CInt(CData.Tables("Forms").Rows(SchRow).Item(0))

            ' A value of 50 in column 29 marks a start row: all its positions use zero tolerance,
            ' and a match takes the shadow path at FoundIt.
            If CInt(CData.Tables("Forms").Rows(SchRow).Item(29)) = 50 Then
                StartNFl = True
            Else
                StartNFl = False
            End If

            SchFData = GetFormData(SchForm, FormCol)

            'Find the mirrored members of the first two positions.

            SchCol = CInt(Mid(SchFData, 1, 1)) + 4
            ' Appends the opposite position, adding 4 and wrapping past 8; a stored "15" becomes
            ' "155", then "1551", so chars 1-4 name two positions and their mirrors.
            If SchCol > 8 Then
                SchCol -= 8
            End If
            SchFData &= SchCol

            SchCol = CInt(Mid(SchFData, 2, 1)) + 4
            If SchCol > 8 Then
                SchCol -= 8
            End If
            SchFData &= SchCol

            SchFType = 0
FlipBack:
            ' The Do body runs once per reading; FlipBack re-enters it for the rotated reading,
            ' and Exit Do leaves after counting.
            Do
                For SchSort = 1 To 8
                    SchTol(SchSort) = 0
                    SchTol2(SchSort) = 0
                    SchTolTag(SchSort) = 0
                Next

                ShTagTest = 0

                For SchSort = 1 To 8

                    ' SchTolTag was just cleared, so this test is true for every position.
                    If SchTolTag(SchSort) = 0 Then
                        If StartNFl = True Then
                            SchTolVal = 0
                        Else
                            SchTolVal = Diff
                        End If

                        ' Positions named in chars 1-4 of SchFData must match exactly; the
                        ' fallback query skips this check.
                        If Not TreeQry Then
                            For SchCol = 1 To 4
                                If CInt(Mid(SchFData, SchCol, 1)) = SchSort Then
                                    SchTolVal = 0
                                    Exit For
                                End If
                            Next
                        End If

                        ' Columns 1-8 of a Formations row each hold one spot: four digits of X,
                        ' four of Y and a two-digit arrangement tag.
                        SchFound = CData.Tables("Forms").Rows(SchRow).Item(SchSort).ToString
                        SchArrTag(SchSort) = CInt(Mid(SchFound, 9, 2))

                        Select Case SchFType
                            Case 0
                                SchDX(SchSort) = CInt(Mid(SchFound, 1, 4))
                                SchDY(SchSort) = CInt(Mid(SchFound, 5, 4))
                            Case 1
                                SchDX(SchSort) = CInt(Mid(SchFound, 5, 4))
                                ' Rotated reading: X takes the stored Y, Y becomes 4400 minus the
                                ' stored X, and the tag advances by 8 modulo 32; X 1200, Y 2000,
                                ' tag 28 reads as X 2000, Y 3200, tag 4.
                                SchDY(SchSort) = 5000 - CInt(Mid(SchFound, 1, 4)) - 600
                                SchArrTag(SchSort) += 8

                                If SchArrTag(SchSort) > 31 Then
                                    SchArrTag(SchSort) -= 32
                                End If
                        End Select

                        'Now compare every square on the floor with this one...

                        SchTolTag(SchSort) = 0

                        For Inp = 1 To 8
                            ' A floor dancer matches when both coordinates lie within SchTolVal of
                            ' the spot and its state equals the tag; Exit For keeps the first such
                            ' dancer.
                            If SchDX(SchSort) <= SchLeft(Inp) + SchTolVal And SchDX(SchSort) >= SchLeft(Inp) - SchTolVal Then
                                If SchDY(SchSort) <= SchTop(Inp) + SchTolVal And SchDY(SchSort) >= SchTop(Inp) - SchTolVal Then
                                    If SchArrTag(SchSort) = SchState(Inp) Then

                                        'A Match!  Do Everything

                                        If SchTolVal > 0 Then
                                            ' Offsets from the spot are kept for a toleranced
                                            ' match, while -1 marks a zero-tolerance match.
                                            SchTol(SchSort) = SchLeft(Inp) - SchDX(SchSort)
                                            SchTol2(SchSort) = SchTop(Inp) - SchDY(SchSort)
                                        Else
                                            SchTol(SchSort) = -1
                                            SchTol2(SchSort) = -1
                                        End If

                                        SchTolTag(SchSort) = Inp

                                        ' ShapeIds, shared with other code, maps each floor dancer
                                        ' to the formation position it matched.
                                        ShapeIds(Inp) = SchSort

                                        SortTag(SchSort) = CInt(SchDancer(Inp))
                                        ArrOrder(SchSort) = SchArrTag(SchSort)

                                        ' Keeps the tens digit of the dancer code, so 12 gives
                                        ' "1"; these digits are later joined to pick the
                                        ' arrangement.
                                        SchFindArr(SchSort) = CStr(Int(SortTag(SchSort) / 10))

                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                ' If any position failed on the normal reading, the whole row is retried rotated;
                ' after the rotated reading, unmatched positions only lower the count.
                For SchSort = 1 To 8
                    If SchTolTag(SchSort) = 0 Then
                        If SchFType = 0 Then
                            SchFType = 1
                            GoTo FlipBack
                        End If
                    Else
                        ShTagTest += 1
                    End If
                Next
                Exit Do
            Loop
            If ShTagTest = 8 Then
                GoTo FoundIt
            End If
        Next

        ' When every row fails at zero tolerance, the same rows are rescanned with 700, though
        ' start rows and exact positions still use zero.
        If Diff = 0 Then
            Diff = 700
            GoTo TolLoop
        End If

        ' As a last resort, every formation outside group 50 is queried without parameters at
        ' tolerance 700; TreeQry prevents another round.
        If Not TreeQry Then
            SchSql = "SELECT * FROM Formations WHERE NOT FGroup = 50 ORDER BY FormID;"
            Diff = 700
            TreeQry = True
            GoTo LoopBack
        End If

        Return "failed"

FoundIt:
        ' Start rows redirect through column 39 of the matched formation: its first three chars
        ' give the formation kept in EndForm, and four groups from char 5 give X and Y shifts in
        ' hundreds for each mirror pair.
        If StartNFl Then
            OrtSch = GetFormData(GctForm, 39)
            GctForm = CInt(Mid(OrtSch, 1, 3))
            SchSort = 0
            For SchCol = 5 To 17 Step 4
                SchSort += 1
                ShiftX = CInt(Val(Mid(OrtSch, SchCol, 2))) * 100
                ShiftY = CInt(Val(Mid(OrtSch, SchCol + 2, 2))) * 100
                Select Case SchFType
                    Case 0
                        ExFrames(CallLen, SchTolTag(SchSort), 0) = SchDX(SchSort) + ShiftX
                        ' Position n+4 gets the opposite shift of position n; "0302" places
                        ' position 1 at its spot plus 300,200 and position 5 at its spot minus
                        ' 300,200.
                        ExFrames(CallLen, SchTolTag(SchSort + 4), 0) = SchDX(SchSort + 4) + ShiftX * -1
                        ExFrames(CallLen, SchTolTag(SchSort), 1) = SchDY(SchSort) + ShiftY
                        ExFrames(CallLen, SchTolTag(SchSort + 4), 1) = SchDY(SchSort + 4) + ShiftY * -1
                    Case 1
                        ' For a rotated match the shift is remapped as X = old Y and Y =
                        ' -old X before use.
                        ArrChk = ShiftY
                        ' For example, a shift of 300,200 becomes 200,-300.
                        ShiftY = ShiftX * -1
                        ShiftX = ArrChk
                        ExFrames(CallLen, SchTolTag(SchSort), 0) = SchDX(SchSort) + ShiftX
                        ExFrames(CallLen, SchTolTag(SchSort + 4), 0) = SchDX(SchSort + 4) + ShiftX * -1
                        ExFrames(CallLen, SchTolTag(SchSort), 1) = SchDY(SchSort) + ShiftY
                        ExFrames(CallLen, SchTolTag(SchSort + 4), 1) = SchDY(SchSort + 4) + ShiftY * -1
                End Select
            Next
            EndForm = GctForm
            FlipCode = SchFType
            ' The shadow path leaves the registers, SPLMode and the board as they were; FlipCode
            ' records which reading matched.
            Return "shadow"
        End If

        ' After a toleranced match, the final frame is snapped to the formation's exact spots
        ' before the board is rebuilt.
        If Diff > 0 Then
            For SchSort = 1 To 8
                If Not (ExFrames(CallLen, SchTolTag(SchSort), 0) = SchDX(SchSort)) Then
                    ExFrames(CallLen, SchTolTag(SchSort), 0) = SchDX(SchSort)
                End If
                If Not (ExFrames(CallLen, SchTolTag(SchSort), 1) = SchDY(SchSort)) Then
                    ExFrames(CallLen, SchTolTag(SchSort), 1) = SchDY(SchSort)
                End If
            Next
        End If

        For SchSort = 1 To 8
            VLeft(SchSort) = ExFrames(CallLen, SchTolTag(SchSort), 0)
            VTop(SchSort) = ExFrames(CallLen, SchTolTag(SchSort), 1)

            ' Repacks each tag as dancer code times 100 plus arrangement tag, the same four-digit
            ' form SPLShowState builds from the registers.
            VTag(SchSort) = (SortTag(SchSort) * 100) + SchArrTag(SchSort)
        Next

        For SchSort = 1 To 8
            ' SchFindArr(0) starts empty and collects the eight tens digits in position order.
            SchFindArr(0) = SchFindArr(0) & SchFindArr(SchSort)
        Next

        'Now we assign

        For SchSort = 1 To 4
            NameLab(SchSort) = SchFindArr(SchSort)
        Next

        ' Column 22 holds one digit per arrangement 1-6; the index of the digit equal to the
        ' matching GetArrTag number becomes SelArr, so "213456" with a match on 1 gives SelArr 2.
        SchSort2 = GetFormData(GctForm, 22)

        For SchSort = 1 To 6
            SwAct = GetArrTag(SchSort)
            If SchFindArr(0) = SwAct Then
                For ArrChk = 1 To 6
                    If CInt(Mid(SchSort2, ArrChk, 1)) = SchSort Then
                        SelArr = ArrChk
                        SetFasrLabs("R")
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        ' Clearing both registers and SPLMode leaves split mode before the board is rebuilt from
        ' the matched formation.
        SplitCodeStart = ""
        SPLEnds = ""
        SPLMode = False

        SelectForm(GctForm)
        SquForm = GctForm

        ReviseArr(GctForm, True)
        GetRot()
        GetActives(GctForm)
        GetPartner()
        ActCode = GetActCode(GctForm)
        SyncALabs()
        ListCalls(0)
        CheckOuts(GctForm)
        ShowCrams(False)
        SetFasrLabs("")
        CallBlock = False
        ' SetRoutine is used here instead of SPLSetRoutine, since the state is no longer split.
        MState = SetRoutine(GctForm, 0)

        If Checkers = True Then
            WriteCheckers()
        End If

        Return "normal"

SchAbort:
        Resume Next
    End Function

    ''' <summary>
    ''' Writes the current acts into the leading register and returns the three-digit CallID, then
    ''' the leading register tagged N or E, followed by the other register. Returns an empty string
    ''' when ActCode is neither split code.
    ''' </summary>
    Private Function SPLSetRoutine(CallID As Integer) As String

        Dim NewRoutine As String = ""
        Dim FerState As String = ""
        Dim SwAct As String = ""

        On Error GoTo SchAbort

        ' Any GSwap value other than 0 or 1 leaves FerState empty, and a Mid statement with an
        ' empty value changes nothing, so char 9 keeps its old value.
        Select Case GSwap
            Case 0
                FerState = "F"
            Case 1
                FerState = "G"
        End Select

        ' NewRoutine is still empty at this point, so SwAct is just "1" or "0".
        If (ActCol(17) = 2) Then
            SwAct = NewRoutine & "1"
        Else
            SwAct = NewRoutine & "0"
        End If

        Select Case Mid(ActCode, 2, 1)
            Case "3"
                ' The Mid statements overwrite the register in place: chars 5-7 take chars 2-4 of
                ' the SwapActs result, char 9 gets F or G, and char 10 gets the 0/1 flag.
                Mid(SplitCodeStart, 5, 3) = Mid(SwapActs(ActCode, AltActs), 2, 3)
                Mid(SplitCodeStart, 9, 1) = FerState
                Mid(SplitCodeStart, 10, 1) = SwAct

                ' For example, CallID 7 gives "007N" followed by SplitCodeStart, "E" and SPLEnds.
                NewRoutine = Format(CallID, "000") & "N" & SplitCodeStart & "E" & SPLEnds
            Case "4"
                Mid(SPLEnds, 5, 3) = Mid(SwapActs(ActCode, AltActs), 2, 3)
                Mid(SPLEnds, 9, 1) = FerState
                Mid(SPLEnds, 10, 1) = SwAct

                NewRoutine = Format(CallID, "000") & "E" & SPLEnds & "N" & SplitCodeStart
        End Select

        Return NewRoutine

SchAbort:
        ' Errors, such as a Mid statement on a register shorter than its start position, resume at
        ' the next statement.
        Resume Next
    End Function

#End Region

    ''' <summary>
    ''' Admin check that each call with CGroup below 5 has a matching Label on GrdMain; each missing
    ''' label sounds VBeep(6).
    ''' </summary>
    Private Sub TestLabels()

        ' Non-admin users only hear VBeep(5).
        If Not (Admin > 0) Then
            VBeep(5)
            Exit Sub
        End If

        Dim CSet As Integer
        Dim CallID As Integer
        Dim CGroup As Integer
        Dim CallVar As Integer

        Dim CData As DataSet = New DataSet

        Dim CLab As System.Windows.Controls.Label

        On Error Resume Next

        Dim SQL As String = "SELECT CallID, CGroup, Var, Hex FROM Calls " & _
                    "Where CGroup < 5 " & _
                    "ORDER BY CallID ASC;"

        Dim CTab As OleDbDataAdapter = New OleDbDataAdapter(SQL, Connection)
        CTab.Fill(CData, "Calls")

        For CSet = 0 To (CData.Tables("Calls").Rows.Count - 1)
            CallID = CData.Tables("Calls").Rows(CSet).Item(0)
            CGroup = CData.Tables("Calls").Rows(CSet).Item(1)
            CallVar = CData.Tables("Calls").Rows(CSet).Item(2)
            CLab = Nothing

            ' A Var below -1 beeps with code 0 without any lookup; 0 or -1 looks up CLab plus the
            ' call id; a positive Var looks up CLab plus Var, so that call is checked against
            ' another call's label.
            Select Case CallVar

                Case Is < -1
                    VBeep(0)

                Case 0, -1
                    CLab = CType(GrdMain.FindName("CLab" & CallID), System.Windows.Controls.Label)
                    If IsNothing(CLab) Then
                        VBeep(6)
                    End If

                Case Is > 0
                    CLab = CType(GrdMain.FindName("CLab" & CallVar), System.Windows.Controls.Label)
                    If IsNothing(CLab) Then
                        VBeep(6)
                    End If

            End Select

        Next

    End Sub

#End Region

#Region "FORM CONTROLS:"

#Region "Auto components:"
#End Region

#End Region
End Class
