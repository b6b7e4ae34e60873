' Builds a combination of one or two calls, each done by its own set of dancers, writes it into
' the routine list and fits the dancers' end positions to a stored formation. CMInitCall reads the
' two combination slots and marks in the shared CMActs string which dancer each call moves. It
' then runs the calls in turn under ZMode 5 and 6: turn codes go through GetTurn and CMSetTurn,
' and other moves go through the Moves table and GetCall. CMWriteRoutine logs the entry with beats
' scaled by the fraction sliders, using CMGetActName for its text. CMGetFormation matches the
' final ExFrames positions against the Formations table and appends glide frames to the matched
' spots.
Imports System.Printing
Imports System.Data.OleDb
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.Enumerations
Imports SharpGL.SceneGraph.Cameras
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Entry point for a combination. It resolves the active dancers per slot, checks that enough
    ''' dancers are marked, then runs slot 1 under ZMode 5 and slot 2 under ZMode 6. Any failure
    ''' jumps to NonAvail.
    ''' </summary>
    Private Sub CMInitCall()
        'initialize call for combinations

        Dim J, N, P, R, V, X As Integer
        Dim NStr, ZSt, FStr As String
        Dim C As OleDbDataAdapter
        Dim Ds As DataSet
        ' NLen is the number of calls to run. It drops to 1 when only one slot is filled.
        Dim NLen As Integer = 2
        ZSt = ""
        NStr = ""
        FStr = ""
        ' Errors resume at the next line, so a failed parse or lookup does not stop the routine.
        On Error GoTo Err
        ' The backup taken here is paired with MakeBackup(1) at NonAvail, under the same IsCustom
        ' condition.
        If IsCustom = 0 Then
            MakeBackup(0)
        End If
        ' When only slot 2 is filled, its label, tag, limit and fraction move into slot 1, and
        ' slot 2 is reset to empty with fraction 12.
        If CombiLabel1.Content.ToString = "" Then
            If CombiLabel2.Content.ToString = "" Then
                VBeep(0)
                Return
            End If
            CMSelectLab(1)
            CombiLabel1.Content = CombiLabel2.Content
            CombiLabel2.Content = ""
            CombiLabel1.Tag = CombiLabel2.Tag.ToString
            CombiLabel2.Tag = ""
            CMLimit1.SelectedIndex = CMLimit2.SelectedIndex
            CMLimit2.SelectedIndex = 0
            CMLimit1.Tag = CMLimit2.Tag.ToString
            CMLimit2.Tag = ""
            CMScroll1.Value = CMScroll2.Value
            CMScroll2.Value = 12
            ScrollLab1.Content = ScrollLab2.Content.ToString
            ScrollLab2.Content = ""
            CMSelectLab(1)
            NLen = 1
        Else
            If CombiLabel2.Content.ToString = "" Then NLen = 1
        End If
        ' Slot tags hold the call number in chars 1-3, the formation in chars 4-6 and an active
        ' code in chars 7-10.
        V = Mid(CombiLabel1.Tag.ToString, 4, 3)
        ' Chars 1-8 hold one flag per dancer: 0 for idle, or 5 or 6 for the slot that moves that
        ' dancer. Chars 9-12 later receive the two fraction values.
        CMActs = "000000001212"
        For N = 1 To NLen
            Select Case N
                Case 1
                    CMSelectLab(1)
                    SetActsFromCode(Mid(CombiLabel1.Tag.ToString, 7, 4))
                    CMGetActives(GetActCode(V))
                    ' J is the selected limit's ID, and ZSt is that limit's tag, read as one "1"
                    ' or "0" per dancer.
                    J = CType(CMLimit1.Items(CMLimit1.SelectedIndex), ListItem).ListItemID
                    ZSt = CMLimit1.Tag.ToString
                Case 2
                    CMSelectLab(2)
                    SetActsFromCode(Mid(CombiLabel2.Tag.ToString, 7, 4))
                    CMGetActives(GetActCode(V))
                    J = CType(CMLimit2.Items(CMLimit2.SelectedIndex), ListItem).ListItemID
                    ZSt = CMLimit2.Tag.ToString
            End Select
            ' A dancer already claimed by slot 1 stays with slot 1, because only "0" flags are
            ' overwritten.
            For R = 1 To 8
                If Mid(ZSt, R, 1) = "1" Then
                    If Mid(CMActs, R, 1) = "0" Then
                        Select Case J
                            ' Limit 99 takes every dancer that ZSt allows. Any other limit takes a
                            ' dancer only if ActTag(J) lists that dancer or its opposite.
                            Case 99
                                Mid(CMActs, R, 1) = CStr(N + 4)
                            Case Else
                                For P = 1 To Len(ActTag(J).ToString)
                                    X = Mid(ActTag(J), P, 1)
                                    If X = R Then
                                        Mid(CMActs, R, 1) = CStr(N + 4)
                                        GoTo AIn
                                    End If
                                    ' Opposite dancer, wrapped within 1-8. For example, digit 6
                                    ' becomes 10, then 2.
                                    X += 4
                                    If X > 8 Then X -= 8
                                    If X = R Then
                                        Mid(CMActs, R, 1) = CStr(N + 4)
                                        GoTo AIn
                                    End If
                                Next
                        End Select
                    End If
                End If
AIn:
            Next
        Next
        ' The digit sum must reach 10. For example, two dancers flagged 5 give 10 and pass, while
        ' one dancer flagged 5 gives only 5 and fails.
        P = 0
        For R = 1 To 8
            P += CInt(Mid(CMActs, R, 1))
        Next
        If P < 10 Then GoTo NonAvail
        ' Slider values are stored as two digits, so 6 becomes "06".
        Mid(CMActs, 9, 2) = Format(CInt(CMScroll1.Value), "00")
        Mid(CMActs, 11, 2) = Format(CInt(CMScroll2.Value), "00")

        ZMode = 5

        While True
            Select Case ZMode
                Case 5
                    ' The first six tag chars form the move ID. N div 1000 is the call number and
                    ' N mod 1000 is the formation: for example, 981004 gives J 981 and V 4.
                    N = Mid(CombiLabel1.Tag.ToString, 1, 6)
                    SetActsFromCode(Mid(CombiLabel1.Tag.ToString, 7, 4))
                    ActCode = GetActCode(V)
                Case 6
                    N = Mid(CombiLabel2.Tag.ToString, 1, 6)
                    SetActsFromCode(Mid(CombiLabel2.Tag.ToString, 7, 4))
                    ActCode = GetActCode(V)
            End Select
            ' Only slot 1 writes the routine entry, and it does so only outside run, load, RMode 1
            ' and custom modes.
            If ZMode = 5 And Not MRun And Not MLoad And Not RMode = 1 And Not IsCustom = 1 Then CMWriteRoutine()
            J = Int(N / 1000)
            V = N - J * 1000
            While True
                Select Case J
                    ' Codes 981-987 are turn moves handled by GetTurn. A result of 0 fails, 1
                    ' applies the turn through CMSetTurn with Msg, and above 1000 re-dispatches on
                    ' OkCode div 1000 while V is kept.
                    Case 981 To 987
                        SetActsFromCode(ActCode)
                        OkCode = GetTurn(J - 980, V)
                        Select Case OkCode
                            Case 0
                                GoTo NonAvail
                            Case 1
                                CMSetTurn(Msg)
                                Exit While
                            Case Is > 1000
                                J = Int(OkCode / 1000)
                            Case Else
                                Exit While
                        End Select
                    Case Else
                        ' Other codes look up the Move string for MvID N, and GetCall runs it. A
                        ' result of 0 fails.
                        Ds = New DataSet
                        FStr = "SELECT MvID, Move FROM Moves WHERE MvID = " + CStr(N) + ";"
                        C = New OleDbDataAdapter(FStr, Connection)
                        C.Fill(Ds, "Moves")
                        NStr = Ds.Tables("Moves").Rows(0)(1).ToString
                        OkCode = GetCall(NStr, N)
                        If OkCode = 0 Then GoTo NonAvail
                        Exit While
                End Select
            End While
            ' After slot 1, the loop continues into slot 2 only when NLen is 2. After slot 2, the
            ' routine returns here, so the code below runs only for a single call.
            If ZMode = 5 Then
                ZMode = 6
                If NLen <> 2 Then Exit While
            Else
                Return
            End If
        End While
        ' With a single call, a second call is issued that keeps chars 1-4 and 9-14 of the last
        ' Move string and fills the rest with fixed values.
        NStr = Mid(NStr, 1, 4) + "1000" + Mid(NStr, 9, 6) + "1111001P001Z"
        OkCode = GetCall(NStr, N)
        If OkCode = 0 Then GoTo NonAvail
        Return
' Failure path: report the combination as unavailable and, outside custom mode, switch the
' combination controls off with CMOnOFF(0).
NonAvail:
        Msg = "Combi Call not available."
        CallMessage(1, 2, 2, "CMInitCall", "")
        If IsCustom = 0 Then
            CMOnOFF(0)
            MakeBackup(1)
        End If
        Return
Err:
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds turn-in-place frames. Each of RStr's first eight digits selects a turn for that
    ''' dancer, and 0 leaves the dancer still.
    ''' </summary>
    Private Sub CMSetTurn(ByVal RStr As String)

        Dim TurnFrames, Z, J, T, X As Integer
        On Error Resume Next
        ' Only the first call clears the buffers and seeds frame 0, so the second call's frames
        ' are added beside the first's from the same start.
        If ZMode = 5 Then
            ExClear()
            For X = 0 To 8
                ExFrames(0, X, 0) = VLeft(X)
                ExFrames(0, X, 1) = VTop(X)
                ' VTag packs dancer and facing. For example, 312 gives dancer 3 and facing 12.
                ExDancer(X) = Int(VTag(X) / 100)
                ExFrames(0, X, 2) = VTag(X) - ExDancer(X) * 100
            Next
        End If
        For X = 1 To 8
            J = Mid(RStr, X, 1)
            If J Then
                ' Codes 1 and 2 turn 2 units per frame over 4 frames, which is 8 units of a
                ' 32-unit circle; codes 3 and 4 take 8 frames, which is 16 units. Odd codes add,
                ' even codes subtract.
                Select Case J
                    Case 1
                        T = 2
                        TurnFrames = 4
                    Case 2
                        T = -2
                        TurnFrames = 4
                    Case 3
                        T = 2
                        TurnFrames = 8
                    Case 4
                        T = -2
                        TurnFrames = 8
                End Select
                For Z = 1 To TurnFrames
                    ExFrames(Z, X, 0) = ExFrames(0, X, 0)
                    ExFrames(Z, X, 1) = ExFrames(0, X, 1)
                    J = ExFrames(0, X, 2) + Z * T
                    ' Facing wraps within 0-31. For example, a dancer at 30 with code 1 reads 0,
                    ' 2, 4, 6 over four frames.
                    If J > 31 Then J -= 32
                    If J < 0 Then J += 32
                    ExFrames(Z, X, 2) = J
                Next
            End If
        Next
        ' TurnFrames is the frame count of the last turning dancer, or 0 if none turned. The combination
        ' lasts as long as the longer call.
        Select Case ZMode
            Case 5
                CMLen(1) = TurnFrames
            Case 6
                CMLen(2) = TurnFrames
                If CMLen(1) > TurnFrames Then
                    CallLen = CMLen(1)
                Else
                    CallLen = TurnFrames
                End If
                ExComplete(8)
                ExStart()
        End Select
    End Sub

    ''' <summary>
    ''' Inserts the combination into LstRoutine with a text label and a beat count taken from the
    ''' longer of the two scaled calls.
    ''' </summary>
    Private Sub CMWriteRoutine()

        Dim P1, P2, L1, L2, N As Integer
        Dim DStr, C, A1, A2, SStr As String
        Dim Ax = ""
        SStr = ""
        On Error GoTo Err
        P1 = Mid(CombiLabel1.Tag.ToString, 1, 3)
        L1 = Mid(CombiLabel1.Tag.ToString, 4, 3)
        A1 = Trim(CMGetActName(1) + " " + ScrollLab1.Content.ToString)
        ' Base beats come from CallArray for the call number and are adjusted for the start
        ' formation by GetBeatsByForm.
        C = CallArray(P1).Beats
        DStr = GetFormName(L1, False)
        L1 = GetBeatsByForm(C, L1, Mid(DStr, 41))
        ' The beat count is scaled by fraction/12. For example, 8 beats at fraction 6 gives 4, and
        ' a result of 0 is raised to 1.
        L1 = L1 * CInt(CMScroll1.Value) / 12
        If L1 = 0 Then L1 = 1
        ' With no second call, L2 stays 0 and A2 stays empty, so the label omits " / " and slot 1
        ' sets the beats.
        If CombiLabel2.Tag.ToString = "" Then GoTo NoAct2
        P2 = Mid(CombiLabel2.Tag.ToString, 1, 3)
        L2 = Mid(CombiLabel2.Tag.ToString, 4, 3)
        A2 = Trim(CMGetActName(2) + " " + ScrollLab2.Content.ToString)
        C = CallArray(P2).Beats
        DStr = GetFormName(L2, False)
        L2 = GetBeatsByForm(C, L2, Mid(DStr, 41))
        L2 = L2 * CInt(CMScroll2.Value) / 12
        If L2 = 0 Then L2 = 1
NoAct2:
        Ax = A1
        If A2 <> "" Then Ax += " / " + A2
        SStr = SetRoutine(Mid(CombiLabel1.Tag.ToString, 1, 6), 2)
        LastActName = ""
        ' IsLoad is forced on during the insert and restored on every exit below.
        Dim WasLoading = IsLoad
        IsLoad = True
        N = GetWriteSpot()
        ' No entry is written when the write spot is below 2.
        If N < 2 Then IsLoad = WasLoading : Return
        If L1 > L2 Then
            CrtBeats = L1
        Else
            CrtBeats = L2
        End If
        LstRoutine.Items.Insert(N, New ListItem(CrtBeats, "", Ax))
        LbBeats.Content = GetRoutineBeats(LstRoutine.Items.Count - 1)
        LstRoutine.ScrollIntoView(LstRoutine.Items(N))
        ' The routine string from SetRoutine goes on the entry just above the inserted one.
        CType(LstRoutine.Items(N - 1), ListItem).ListItemTag = SStr
        ' The list is capped by dropping its first item once it passes 196 entries.
        If LstRoutine.Items.Count > 196 Then LstRoutine.Items.RemoveAt(0)
        IsLoad = WasLoading
        SaveFlag(True)
        Return
Err:
        Resume Next
    End Sub

    ''' <summary>
    ''' Reduces F/12 to lowest terms. For example, 8 gives "2/3" and 9 gives "3/4", while 12 or any
    ''' value outside 1-11 gives an empty string.
    ''' </summary>
    Public Function CMWriteFraction(ByVal F As Integer) As String

        On Error Resume Next
        Select Case F
            Case 1, 5, 7, 11
                Return CStr(F) + "/12"
            Case 2, 10
                Return CStr(CInt(F / 2)) + "/6"
            Case 3, 9
                Return CStr(CInt(F / 3)) + "/4"
            Case 4, 8
                Return CStr(CInt(F / 4)) + "/3"
            Case 6
                Return "1/2"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Builds the display name for slot Ind. For example, limit "Heads" with call "Square Thru"
    ''' gives "[Heads] Square Thru".
    ''' </summary>
    Private Function CMGetActName(ByVal Ind As Integer) As String

        Dim Al, AN As String
        Al = ""
        AN = ""
        On Error Resume Next
        Select Case Ind
            Case 1
                Al = CType(CMLimit1.Items(CMLimit1.SelectedIndex), ListItem).ListItemNme
                AN = CombiLabel1.Content.ToString
            Case 2
                Al = CType(CMLimit2.Items(CMLimit2.SelectedIndex), ListItem).ListItemNme
                AN = CombiLabel2.Content.ToString
        End Select
        If AN = "" Then Return ""
        ' The limit prefix is dropped when the limit is "All" or when the call name already starts
        ' with it, ignoring case.
        If UCase(Al) = "ALL" Or UCase(Al) = UCase(Mid(AN, 1, Len(Al))) Then
            Return AN
        End If
        Return "[" + Al + "] " + AN
    End Function

    ''' <summary>
    ''' Matches the positions at frame CLen against Formations rows. It returns the four spot digits
    ''' when Combi is False, and otherwise returns the negated FormID after adding four glide
    ''' frames, or "" on failure.
    ''' </summary>
    Public Function CMGetFormation(ByVal CLen As Integer, ByVal Combi As Boolean) As String

        Dim SearchPass, ChosenForm, TryRow, JI, SpCt, TmpI, MatchRow, FRes As Integer
        Dim DanLeft(8), DanTop(8), DanFacing(8) As Integer
        Dim FlipPass, SearchRadius, MaxOffset As Integer
        Dim FacingDiff, Ssq, BSt(8), TSt(8), LSt(8) As Integer
        Dim SpotIndex(4), OppSpot, OSpot(8) As Integer
        Dim SpotTaken() As Boolean
        Dim B1, SpotStr, WStr, DStr As String
        Dim C3 As OleDbDataAdapter
        Dim Ds As DataSet
        Dim MovesStr As String
        SpotTaken = New Boolean(8) {}
        B1 = ""
        WStr = ""
        DStr = ""
        On Error GoTo Err
        ' Only dancers 1-4 are matched. Each match also reserves the opposite spot, which leaves
        ' dancers 5-8 to the other four spots.
        For SpCt = 1 To 8
            DanLeft(SpCt) = ExFrames(CLen, SpCt, 0)
            DanTop(SpCt) = ExFrames(CLen, SpCt, 1)
            DanFacing(SpCt) = ExFrames(CLen, SpCt, 2)
        Next
        ' In custom mode ChosenForm keeps its default 0, so the search covers all allowed groups.
        If Not IsCustom = 1 Then
            ChosenForm = CInt(LstCMForms.Tag.ToString)
        End If
NextGRoup:
        Select Case ChosenForm
            Case Is > 0
                DStr = "SELECT * FROM Formations WHERE FormID = " + CStr(ChosenForm) + ";"
            Case 0
                DStr = "SELECT * FROM Formations WHERE FGroup < 20 AND NOT FGRoup = 15 AND NOT FGroup = 17 ORDER BY FormID ASC;"
        End Select


        Ds = New DataSet
        C3 = New OleDbDataAdapter(DStr, Connection)
        C3.Fill(Ds, "Forms")
        SearchPass = 1
NextSearch:
        ' Six passes run from strict to loose. Even passes read the formation turned a quarter,
        ' and SearchRadius/MaxOffset set the position tolerance: pass 1 is exact and pass 6 allows up to 600.
        Select Case SearchPass
            Case 1
                FlipPass = 0
                SearchRadius = 0
                MaxOffset = 0
            Case 2
                FlipPass = 1
                SearchRadius = 0
                MaxOffset = 0
            Case 3
                FlipPass = 0
                SearchRadius = 300
                MaxOffset = 600
            Case 4
                FlipPass = 1
                SearchRadius = 300
                MaxOffset = 600
            Case 5
                FlipPass = 0
                SearchRadius = 600
                MaxOffset = 1200
            Case 6
                FlipPass = 1
                SearchRadius = 600
                MaxOffset = 1200
        End Select

        For TryRow = 0 To Ds.Tables("Forms").Rows.Count - 1

            ' Column 0 is FormID. Columns 1-8 hold spots as four digits of left, four of top and
            ' two of facing.
            FRes = CInt(Ds.Tables("Forms").Rows(TryRow)(0))
            For Ssq = 1 To 8
                SpotTaken(Ssq) = False
                SpotStr = Ds.Tables("Forms").Rows(TryRow)(Ssq).ToString
                Select Case FlipPass
                    Case 0
                        TSt(Ssq) = Mid(SpotStr, 9, 2)
                        LSt(Ssq) = Mid(SpotStr, 1, 4)
                        BSt(Ssq) = Mid(SpotStr, 5, 4)
                    Case 1
                        TSt(Ssq) = CInt(Mid(SpotStr, 9, 2)) + 8
                        If TSt(Ssq) > 31 Then TSt(Ssq) -= 32
                        LSt(Ssq) = Mid(SpotStr, 5, 4)
                        ' The turned reading swaps the axes. For example, left 1000, top 2000,
                        ' facing 0 reads as left 2000, top 3400, facing 8.
                        BSt(Ssq) = 5000 - CInt(Mid(SpotStr, 1, 4)) - 600
                End Select
            Next
            OrientTolerance = False
            For SpCt = 1 To 4
                SpotIndex(SpCt) = 0
                ' The search box widens in steps of 150 up to SearchRadius, so a nearer spot is taken
                ' before a farther one. On exact passes only JI = 0 runs.
                For JI = 0 To SearchRadius Step 150
                For Ssq = 1 To 8
                    If Not SpotTaken(Ssq) Then
                        FacingDiff = Math.Abs(DanFacing(SpCt) - TSt(Ssq))
                        ' Facing must be within 3 units on the 32-unit circle, and a difference of
                        ' 29-31 counts as a wrap-around.
                        If FacingDiff < 4 Or FacingDiff > 28 Then
                            If (DanLeft(SpCt) >= LSt(Ssq) - JI And DanLeft(SpCt) <= LSt(Ssq) + JI) Then
                                If (DanTop(SpCt) >= BSt(Ssq) - JI And DanTop(SpCt) <= BSt(Ssq) + JI) Then
                                    If JI > 0 Then
                                        If Math.Abs(DanLeft(SpCt) - LSt(Ssq)) + Math.Abs(DanTop(SpCt) - BSt(Ssq)) > MaxOffset Then
                                            GoTo NextSpot
                                        End If
                                    End If
                                    ' Each matched dancer adds its own power of 2 (2, 4, 8 or 16),
                                    ' so the sum at SpotCheck is 30 only when all four dancers
                                    ' match.
                                    SpotIndex(SpCt) = CInt(2 ^ SpCt)
                                    OSpot(SpCt) = Ssq
                                    SpotTaken(Ssq) = True
                                    OppSpot = Ssq + 4
                                    If OppSpot > 8 Then OppSpot -= 8
                                    SpotTaken(OppSpot) = True
                                    ' Any nonzero facing difference marks the match as inexact, so
                                    ' the glide frames are built even on exact passes.
                                    If FacingDiff Then OrientTolerance = True
                                    GoTo SpotCheck
                                End If
                            End If
                        End If
                    End If
NextSpot:
                Next
                Next
                If SpotIndex(SpCt) = 0 Then GoTo NextFormation
SpotCheck:
            Next
            If SpotIndex(1) + SpotIndex(2) + SpotIndex(3) + SpotIndex(4) = 30 Then
                MatchRow = TryRow
                GoTo FoundOneMatch
            End If
NextFormation:
        Next
        Select Case SearchPass
            Case Is < 6
                SearchPass += 1
                GoTo NextSearch
            Case 6
                ' When all six passes fail for a chosen formation in combination mode, the search
                ' repeats once over all formations.
                If Combi And ChosenForm > 0 Then
                    ChosenForm = 0
                    GoTo NextGRoup
                End If
        End Select
        GoTo NoMatch
FoundOneMatch:
        WStr = ""
        ' WStr lists the matched spot for dancers 1-4. For example, "3412" means dancer 1 is on
        ' spot 3.
        For SpCt = 1 To 4
            WStr = WStr + CStr(OSpot(SpCt))
        Next
        If Not Combi Then Return WStr
        ' On exact passes each dancer is treated as standing on its own spot. With no facing
        ' tolerance either, no glide frames are added.
        If SearchRadius = 0 Then WStr = "0000"
        If OrientTolerance = False And CInt(WStr) = 0 Then GoTo FoundStuff
        Select Case CInt(WStr)
            Case 0
                For SpCt = 1 To 8
                    OSpot(SpCt) = SpCt
                Next
            Case Else
                ' Dancers 5-8 take the spots opposite dancers 1-4. For example, spot 3 gives spot
                ' 7.
                For SpCt = 1 To 4
                    OSpot(SpCt) = Mid(WStr, SpCt, 1)
                    OSpot(SpCt + 4) = OSpot(SpCt) + 4
                    If OSpot(SpCt + 4) > 8 Then OSpot(SpCt + 4) -= 8
                Next
        End Select

        ' The matched row is read again under the same flip as the pass that found it.
        For SpCt = 1 To 8
            SpotStr = Ds.Tables("Forms").Rows(MatchRow)(SpCt).ToString
            TSt(SpCt) = CInt(Mid(SpotStr, 9, 2))

            Select Case FlipPass
                Case 0
                    LSt(SpCt) = CInt(Mid(SpotStr, 1, 4))
                    BSt(SpCt) = CInt(Mid(SpotStr, 5, 4))
                Case 1
                    LSt(SpCt) = CInt(Mid(SpotStr, 5, 4))
                    BSt(SpCt) = 5000 - CInt(Mid(SpotStr, 1, 4)) - 600
                    TSt(SpCt) += 8
                    If TSt(SpCt) > 31 Then TSt(SpCt) -= 32
            End Select
        Next

        ' In custom mode the glide is also recorded in CustMoves: an M, then for each listed
        ' dancer a one-hot mask, a 20-digit start/end move via GetMacroZ, and a Z.
        If IsCustom = 1 Then CustMoves += "M"

        For SpCt = 1 To 8
            ExFrames(CLen + 4, SpCt, 0) = LSt(OSpot(SpCt))
            ExFrames(CLen + 4, SpCt, 1) = BSt(OSpot(SpCt))
            ExFrames(CLen + 4, SpCt, 2) = TSt(OSpot(SpCt))
            For JI = 1 To 3
                ExFrames(CLen + JI, SpCt, 2) = ExFrames(CLen, SpCt, 2)
                ' Frames CLen+1 to +3 step a quarter of the gap each, truncated, while facing
                ' holds. For example, 1000 to 1300 goes 1075, 1150, 1225, then reaches 1300 at
                ' CLen+4 with the new facing.
                ExFrames(CLen + JI, SpCt, 0) = ExFrames(CLen + JI - 1, SpCt, 0) + Fix((ExFrames(CLen + 4, SpCt, 0) - ExFrames(CLen, SpCt, 0)) / 4)
                ExFrames(CLen + JI, SpCt, 1) = ExFrames(CLen + JI - 1, SpCt, 1) + Fix((ExFrames(CLen + 4, SpCt, 1) - ExFrames(CLen, SpCt, 1)) / 4)
            Next
            If IsCustom = 1 Then
                B1 = "0000"
                For TmpI = 1 To 4
                    If ExDancer(SpCt) = CDancer(TmpI) Then
                        Mid(B1, TmpI, 1) = "1"
                        CustMoves += "Y" + B1 + "004"
                        MovesStr = Format(ExFrames(CLen, SpCt, 0), "0000") + Format(ExFrames(CLen, SpCt, 1), "0000") + Format(ExFrames(CLen, SpCt, 2), "00")
                        MovesStr += Format(LSt(OSpot(SpCt)), "0000") + Format(BSt(OSpot(SpCt)), "0000") + Format(TSt(OSpot(SpCt)), "00")
                        MovesStr = GetMacroZ(MovesStr, False)
                        If MovesStr = "" Then
                            CustMoves += "P004Z"
                        Else
                            CustMoves += MovesStr + "Z"
                        End If
                        Exit For
                    End If
                Next
            End If
        Next
        ' The call grows by the four glide frames.
        CallLen = CLen + 4
FoundStuff:
        FlipCode = FlipPass
        ' EndForm is stored negated and is returned as text only if GetFormation succeeds.
        ' Otherwise control falls into NoMatch.
        EndForm = FRes * -1
        If GetFormation() Then Return EndForm
NoMatch:
        ' Custom mode flags the failure silently, and other modes show a message.
        If IsCustom = 1 Then
            CustFailed = True
        Else
            Msg = "Could not find matching End Formation."
            CallMessage(1, 2, 2, "CMGetFormation", "")
        End If
        EndForm = 0
        Return ""
' Errors resume at the next line, so a bad row or missing column does not stop the search.
Err:
        Resume Next
    End Function
End Class
