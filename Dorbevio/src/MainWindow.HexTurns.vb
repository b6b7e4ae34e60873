' Restores the arrangement and rotation selectors from a stored sequence string. It also builds
' and starts animated turn calls that end in a looked-up formation. HexSetRotState splits the
' place, B and G codes out of HexGetSequence and drives FasrClick while Immune is raised.
' HexGetTurn picks a per-dancer turn code string by call id and narrows it through HexGetTurnActs.
' It turns facings on a 32-step circle, asks HexFindForm for a target form, then fills ExFrames
' with turn frames plus four glide frames before ExStart. Each routine here resumes at the next
' statement on any runtime error.
Imports System.Data.OleDb
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports SharpGL
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Partial Public Class MainWindow
    Inherits System.Windows.Window
    ''' <summary>
    ''' Set True only for call id 7 and passed to HexFindForm.
    ''' </summary>
    Private _hexIsRoll As Boolean
    Private Sub HexSetRotState(ByVal ArrCode As String)
        Dim EndsInA As Boolean
        Dim PlaceStr As String, BRotStr As String, GRotStr As String, X As Integer, Y As Integer
        Dim Z As Integer
        Dim UTag As String = ""
        On Error GoTo TryAgain
        ' With a trailing "A", arrangement indices 9 and 10 are shifted down by two before being
        ' matched against the eight digits of ArrCode.
        If Right(ArrCode, 1) = "A" Then EndsInA = True
        UTag = HexGetSequence()
        ' The sequence holds three six-character fields: characters 1-6 place, 7-12 B rotation,
        ' 13-18 G rotation.
        PlaceStr = Mid(UTag, 1, 6) : BRotStr = Mid(UTag, 7, 6) : GRotStr = Mid(UTag, 13, 6)
        ' Stays 0 when no arrangement tag matches, and 0 is then passed to FasrClick.
        SelArr = 0
        For Y = 1 To 6
            NameLab(Y) = Mid(PlaceStr, Y, 1)
        Next
        For Y = 1 To 10
            X = Y
            If PlaceStr = HexGetArrTag(Y) Then
                ' Example: a match at Y = 10 with a trailing "A" gives X = 8, so SelArr becomes
                ' the first position in ArrCode holding the digit 8.
                If EndsInA And X > 8 Then X -= 2
                For Z = 1 To 8
                    If Val(Mid(ArrCode, Z, 1)) = X Then SelArr = Z : Exit For
                Next
                Exit For
            End If
        Next
        ' Immune stays True across every FasrClick below and is cleared only after HexSetFasrLabs.
        Immune = True
        FasrClick("R", SelArr, False)
        ' Doubling lets each cyclic shift be read as a window; "001010" gives "001010", "010100",
        ' "101000" and so on, and window 7 repeats window 1.
        BRotStr = BRotStr & BRotStr
        For Y = 1 To 7
            UTag = Mid(BRotStr, Y, 6)
            For Z = 1 To 8
                ' The GoTo leaves both loops on the first match; with no match the combo keeps its
                ' previous selection.
                If UTag = CType(ComHexBRot.Items(Z - 1), ListItem).ListItemTag Then ComHexBRot.SelectedIndex = Z - 1 : GoTo HaveBRot
            Next
        Next
HaveBRot:
        ' Clicks B at the position of the first "1" in the original six characters, and clicks
        ' nothing if there is none.
        For Z = 1 To 6
            If Mid(BRotStr, Z, 1) = "1" Then FasrClick("B", Z, False) : Exit For
        Next
        GRotStr = GRotStr & GRotStr
        For Y = 1 To 7
            UTag = Mid(GRotStr, Y, 6)
            For Z = 1 To 8
                If UTag = CType(ComHexGRot.Items(Z - 1), ListItem).ListItemTag Then ComHexGRot.SelectedIndex = Z - 1 : GoTo HaveGRot
            Next
        Next
HaveGRot:
        For Z = 1 To 6
            If Mid(GRotStr, Z, 1) = "1" Then FasrClick("G", Z, False) : Exit For
        Next
        HexSetFasrLabs("") : Immune = False
        Exit Sub
TryAgain:
        ' Any error skips the failing statement and carries on.
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns 1 once a call is started and 0 on failure. For id 0 it only looks up the form,
    ''' returning its number (negative if mirrored) with the slot data left in Msg.
    ''' </summary>
    Private Function HexGetTurn(ByVal id As Integer, ByVal FormID As Integer) As Integer
        Dim CanMirror As Boolean, HForm As Integer = 0
        Dim IsMirrored As Boolean = False
        Dim HexRollStr As String, XFormData As String = "", TestStr As String = "", CmdPri(12) As Integer, HData As System.Data.OleDb.OleDbDataAdapter
        Dim DData As System.Data.DataSet, ActCols(12) As Integer, RotCts(12) As Integer
        Dim FEnd1(12) As Integer, DPtr(12) As Integer, TempStr As String, NR As Integer
        Dim X As Integer, Y As Integer, Z As Integer
        On Error GoTo TurnError
        Dim J As Integer, K As Integer, L As Integer
        If id = 0 Then
            ' Id 0 loads slot 273, the slot the other ids fill with the turned start state before
            ' HexFindForm, from the last frame of the previous call.
            For Z = 1 To 12 : ExFrames(273, Z, 0) = ExFrames(CallLen, Z, 0) : ExFrames(273, Z, 1) = ExFrames(CallLen, Z, 1) : ExFrames(273, Z, 2) = ExFrames(CallLen, Z, 2) : Next
        Else
            _hexIsRoll = False : HForm = 0
            If Mid(ActCode, 4, 1) = "1" Then
                CanMirror = True
                If Not IsNothing(CCPair) And CCPair <> "" Then
                Else
                    ' Rebuilds CCPair from NameLab(7) to NameLab(9); the active-dancer string is
                    ' doubled so positions 7-12 repeat 1-6.
                    CPair = "" : CCPair = "" : TestStr = GetActiveDcrs("111111")
                    TestStr = TestStr & TestStr
                    For X = 7 To 9
                        For Y = 1 To 12
                            If Mid(TestStr, Y, 1) = "1" Then
                                ' Characters 2-3 and 4-5 of NameLab hold two dancer numbers; both
                                ' ExDancer values are appended once either is found active.
                                If CInt(Mid(NameLab(X), 2, 2)) = Y Or CInt(Mid(NameLab(X), 4, 2)) = Y Then
                                    CCPair = CCPair & ExDancer(CInt(Mid(NameLab(X), 2, 2))) : CCPair = CCPair & ExDancer(CInt(Mid(NameLab(X), 4, 2)))
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                    ' An empty or zero pair string ends at NoForm.
                    If Val(CCPair) = 0 Then GoTo NoForm
                End If
            End If
            Select Case id
                Case 1
                    If CanMirror Then
                        TestStr = "333333333333"
                    Else
                        TestStr = HexAnalyzeTurnU(False) : If Val(TestStr) = 0 Then TestStr = "333333333333"
                    End If
                Case 2 : TestStr = HexAnalyzeTurnU(True)
                Case 3 : TestStr = "222222222222"
                Case 4 : TestStr = "111111111111"
                Case 5 : TestStr = HexAnalyzeTurnCT(False)
                Case 6 : TestStr = HexAnalyzeTurnCT(True)
                Case 7 : _hexIsRoll = True : TestStr = GetRoll()
            End Select
            ' A zero string means no dancer turns, so the call is refused with a beep.
            If TestStr = "" Or Val(TestStr) = 0 Then VBeep(3) : Return 0
            Select Case id
                Case 7
                    Select Case ActChanged
                        ' An unchanged roll skips filtering and doubling and uses GetRoll's string
                        ' directly.
                        Case False : GoTo HaveActs
                        Case True : HForm = 0 : IsMirrored = False
                    End Select
            End Select
            TestStr = HexGetTurnActs(TestStr)
            If TestStr = "" Then VBeep(3) : Return 0
            ' Doubled so dancer X+6 takes the same code as dancer X.
            TestStr = TestStr & TestStr
HaveActs:
            For X = 1 To 12 : CmdPri(X) = CInt(Mid(TestStr, X, 1)) : Next
            If CanMirror Then
                TurnCpl(TestStr, False)
            Else
                For X = 1 To 12
                    ExFrames(273, X, 0) = VLeft(X) : ExFrames(273, X, 1) = VTop(X) : ExFrames(273, X, 2) = CInt(Mid(VTag(X), 3, 2))
                Next
                For X = 1 To 12
                    If CmdPri(X) > 0 Then
                        J = ExFrames(273, X, 2)
                        ' Facings use 32 steps per circle: codes 1 and 2 are quarter turns, 3 and
                        ' 4 half turns. Example: 28 with code 1 gives 36, wrapped to 4.
                        Select Case Val(Mid(TestStr, X, 1))
                            Case 1 : J += 8
                            Case 2 : J -= 8
                            Case 3 : J += 16
                            Case 4 : J -= 16
                        End Select
                        If J > 31 Then J -= 32
                        If J < 0 Then J += 32
                        ExFrames(273, X, 2) = J
                    End If
                Next
            End If
        End If
        OrientTolerance = False : FlipCode = -1
        ' The reply's first three characters are the form number and the rest is slot data. The
        ' form is used only if FlipCode has moved off the -1 set here.
        XFormData = HexFindForm(FormID, _hexIsRoll, HForm, CanMirror, id)
        If XFormData <> "" Then
            HForm = Mid(XFormData, 1, 3) : XFormData = Mid(XFormData, 4)
            If FlipCode > -1 Then
                If FlipCode = 1 Then IsMirrored = True
                If HForm <> 0 And XFormData <> "" Then GoTo HaveForm
            End If
        End If
NoForm:
        ' Failure beeps unless CrtMode is 13, with a second beep on the mirror path.
        If CrtMode <> 13 Then VBeep(1)
        If CanMirror Then VBeep(1)
        Return 0
HaveForm:
        If id = 0 Then
            ' Mirroring is reported to id-0 callers by negating the form number.
            If IsMirrored Then HForm = HForm * -1
            Msg = XFormData
            Return HForm
        End If
        ' Four frames normally; any half-turn code (3 or 4) among the first six dancers makes it
        ' eight.
        CallLen = 4 : CrtBeats = 2
        For X = 1 To 6
            If CmdPri(X) > 2 Then CallLen = 8 : CrtBeats = 4 : Exit For
        Next
        ' The mirror path doubles the length, and its turn frames are not built here.
        If CanMirror Then CallLen *= 2
        If Not CanMirror Then
            ExClear()
            For X = 1 To 12
                ' Frame 0 is the current board: dancer number from VTag characters 1-2, facing
                ' from characters 3-4.
                ExDancer(X) = CInt(Mid(VTag(X), 1, 2)) : ExFrames(0, X, 0) = VLeft(X) : ExFrames(0, X, 1) = VTop(X) : ExFrames(0, X, 2) = CInt(Mid(VTag(X), 3, 2))
            Next
            For Z = 1 To CallLen
                For Y = 1 To 12
                    If CmdPri(Y) > 0 Then
                        Select Case CmdPri(Y)
                            ' A half-turn dancer turns 2 of the 32 facing steps each frame, so eight
                            ' frames make a half turn (16). A quarter turn (8) is spread over the call.
                            Case 1 : K = ExFrames(Z - 1, Y, 2) + 8 \ CallLen
                            Case 3 : K = ExFrames(Z - 1, Y, 2) + 2
                            ' 8 \ CallLen is evaluated before the addition, so a quarter turn
                            ' takes 2 per frame over 4 frames or 1 per frame over 8, totalling 8
                            ' either way.
                            Case 2 : K = ExFrames(Z - 1, Y, 2) - 8 \ CallLen
                            Case 4 : K = ExFrames(Z - 1, Y, 2) - 2
                        End Select
                        If K > 31 Then K -= 32
                        If K < 0 Then K += 32
                        ExFrames(Z, Y, 2) = K : ExFrames(Z, Y, 0) = ExFrames(Z - 1, Y, 0) : ExFrames(Z, Y, 1) = ExFrames(Z - 1, Y, 1)
                    End If
                Next
            Next
        End If
        ExComplete(12)
        Select Case IsMirrored
            ' Unmirrored steps 1 to 2 and 3 to 4; mirrored steps 0 to 1 and 2 to 3; 4 then wraps
            ' to 0.
            Case False : If Flipped = 1 Or Flipped = 3 Then Flipped += 1
            Case True : If Flipped = 0 Or Flipped = 2 Then Flipped += 1
        End Select
        If Flipped = 4 Then Flipped = 0
        HexSetFasrLabs("F")
        DData = New System.Data.DataSet : TempStr = ""
        ' The form number is bound as a parameter rather than joined into the SQL text.
        TempStr = "SELECT * FROM HexForms WHERE FormID = ?;"
        HData = New System.Data.OleDb.OleDbDataAdapter(TempStr, Connection)
        HData.SelectCommand.Parameters.AddWithValue("@FormID", HForm)
        HData.Fill(DData, "Forms")
        If Val(XFormData) = 0 Then
        Else
            For X = 1 To 12
                ' Columns 1-12 each hold two four-digit coordinates followed by a two-digit
                ' facing.
                HexRollStr = DData.Tables("Forms").Rows(0)(X).ToString()
                ActCols(X) = CInt(Mid(HexRollStr, 9, 2))
                Select Case IsMirrored
                    Case False : RotCts(X) = CInt(Mid(HexRollStr, 1, 4)) : FEnd1(X) = CInt(Mid(HexRollStr, 5, 4))
                    ' Mirroring swaps the coordinates and reflects the first against 6400, turning
                    ' facing a quarter. Example: "0800320012" gives 3200, 5600 and facing 20.
                    Case True : RotCts(X) = CInt(Mid(HexRollStr, 5, 4)) : FEnd1(X) = 6400 - CInt(Mid(HexRollStr, 1, 4)) : ActCols(X) += 8 : If ActCols(X) > 31 Then ActCols(X) -= 32
                End Select
            Next
            For X = 1 To 6
                ' Each two-digit slot picks a form column, and its partner six along wraps within
                ' 1-12. Example: "09" gives 9 and 15, and 15 wraps to 3.
                DPtr(X) = CInt(Mid(XFormData, X * 2 - 1, 2)) : DPtr(X + 6) = DPtr(X) + 6 : If DPtr(X + 6) > 12 Then DPtr(X + 6) -= 12
            Next
            For X = 1 To 12
                ExFrames(CallLen + 4, X, 0) = RotCts(DPtr(X)) : ExFrames(CallLen + 4, X, 1) = FEnd1(DPtr(X)) : ExFrames(CallLen + 4, X, 2) = ExFrames(CallLen, X, 2)
                For L = CallLen + 1 To CallLen + 3
                    ' Each glide frame adds a quarter of the gap, rounded by CInt. Example: 1000
                    ' to 2000 gives 1250, 1500, 1750 and then exactly 2000 at CallLen+4.
                    ExFrames(L, X, 2) = ExFrames(CallLen, X, 2) : ExFrames(L, X, 0) = ExFrames(L - 1, X, 0) + CInt(Fix(ExFrames(CallLen + 4, X, 0) - ExFrames(CallLen, X, 0)) / 4)
                    ExFrames(L, X, 1) = ExFrames(L - 1, X, 1) + CInt(Fix(ExFrames(CallLen + 4, X, 1) - ExFrames(CallLen, X, 1)) / 4)
                Next
            Next
        End If
        ' The four glide frames count only when slot data was nonzero.
        If Val(XFormData) > 0 Then CallLen += 4
        If Not OrientTolerance Then
        Else
            For X = 1 To 12
                HexRollStr = DData.Tables("Forms").Rows(0)(X).ToString()
                ActCols(X) = CInt(Mid(HexRollStr, 9, 2))
                Select Case IsMirrored
                    Case False : RotCts(1) = CInt(Mid(HexRollStr, 1, 4)) : FEnd1(1) = CInt(Mid(HexRollStr, 5, 4))
                    Case True : RotCts(1) = CInt(Mid(HexRollStr, 5, 4)) : FEnd1(1) = 6400 - CInt(Mid(HexRollStr, 1, 4)) : ActCols(X) += 8 : If ActCols(X) > 31 Then ActCols(X) -= 32
                End Select
                ' CallLen already includes the glide, so this overwrites the last frame's facing
                ' with the form's facing for the dancer's slot.
                ExFrames(CallLen, X, 2) = ActCols(DPtr(X))
            Next
            ExComplete(12)
        End If
        With CType(GrdMain.FindName("CLabGen" & id), Label) : CrtName = .ToolTip.ToString() : End With : LastForm = HexForm
        ' Example: id 3 with FormID 42 writes routine 993042.
        If Not MLoad And RMode <> 1 Then NR = 990000 + (id * 1000) + FormID : HexWriteRoutine(NR, "")
        ' Flipped ends as 1 for a mirrored form and 0 otherwise, whatever the earlier step
        ' produced.
        If IsMirrored Then Flipped = 1 Else Flipped = 0
        EndForm = HForm : CStep = 0 : Exec = 1 : ExStart() : Return 1
TurnError:
        Resume Next
    End Function
    ''' <summary>
    ''' Builds a six-character code string keeping codes only for dancers named in tags whose
    ''' HexACol is 2. It returns "" when no such tag exists.
    ''' </summary>
    Private Function HexGetTurnActs(ByVal CmdStr As String) As String
        Dim Cts(12) As Integer, A As Integer, CCts As String = "", B As Integer, C As Integer, D As Integer
        On Error GoTo NoActs
        ' HexACol(0) = 2 takes all six codes unfiltered.
        If HexACol(0) = 2 Then
            For A = 1 To 6
                Cts(A) = Mid(CmdStr, A, 1)
            Next
        Else
            For A = 1 To 6
                If HexACol(A) = 2 Then
                    For B = 1 To Len(HexATag(A))
                        C = Mid(HexATag(A), B, 1)
                        ' Tag digits above 6 fold onto positions 1-6.
                        If C > 6 Then C -= 6
                        Cts(C) = Mid(CmdStr, C, 1)
                    Next
                    For D = 7 To 12
                        If HexACol(D) = 2 Then
                            For B = 1 To Len(HexATag(D))
                                C = Mid(HexATag(D), B, 1)
                                If C > 6 Then C -= 6
                                Cts(C + 6) = Mid(CmdStr, C, 1)
                            Next
                            For B = 1 To 6
                                ' Keeps only positions set alike by both tags. Example: tags "13"
                                ' and "3" leave only position 3's code, and position 1 becomes 0
                                ' unless its code was 0.
                                If Cts(B) <> Cts(B + 6) Then Cts(B) = 0
                            Next
                            GoTo HaveCts
                        End If
                    Next
                    GoTo HaveCts
                End If
            Next
            ' Used only when no tag from 1 to 6 qualified.
            For A = 7 To 12
                If HexACol(A) = 2 Then
                    For B = 1 To Len(HexATag(A))
                        C = Mid(HexATag(A), B, 1)
                        If C > 6 Then C -= 6
                        Cts(C) = Mid(CmdStr, C, 1)
                    Next
                    GoTo HaveCts
                End If
            Next
            Return ""
        End If
HaveCts:
        For A = 1 To 6
            ' Unset positions stay integer 0, so they appear as "0".
            CCts = CCts & Cts(A)
        Next
        Return CCts
NoActs:
        Resume Next
    End Function
End Class
