' Works out and plays a turn for the selected dancers relative to formation FormID. It first picks
' a turn code per dancer slot (1 or 2 is a quarter turn of 8 facing units either way, 3 or 4 a
' half turn of 16, on a 32-unit circle), then asks FindForm for an end formation. Before that it
' may answer from a stored Moves row, a roll code or RollData. On success it fills ExFrames with
' turn frames plus four travel frames and records the move, and it may build custom move text and
' flow arrows before ExStart runs it. It returns 0 on failure, 99 when a roll must be relocated,
' an MvID or signed formation number in create modes, and 1 otherwise; state is shared through
' class fields and On Error Resume Next.
Imports System.Math
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports SharpGL
Imports SharpGL.WPF

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' id 0 is a plain turn that goes straight to FindTurnX; ids 1 to 7 pick how DcrCode is chosen
    ''' in DefaultSearch, and 7 also uses the roll paths.
    ''' </summary>
    Private Function GetTurn(id As Integer, FormID As Integer) As Integer

        'id = source, lvl, col or special ID
        'FormId = relative formation

        Dim Turn As String = ""
        'Turn = LVL, U, or CT.  Turn = 1, 2, 1T, 2T, R, R'
        Dim i, j As Integer
        Dim UseWay As Boolean   'FALSE = Pt to Rt   TRUE = Rt to Pt
        Dim WayFlag As Boolean
        Dim DcrCode As String = ""
        Dim MvID As Integer
        Dim FormNo As Integer
        Dim LVLForm As Boolean
        Dim IsFlipped, IsRoll As Boolean
        ' Indexed 1 to 8 by dancer slot; ActTurn holds each slot's turn code and ExFace the raw
        ' VTag (dancer number times 100 plus facing).
        Dim ActTurn(8), ActFace(8), ExFace(8) As Integer
        ' TurnDir maps a slot to the formation column whose spot it takes; ExX and ExY hold those
        ' spots.
        Dim TurnDir(8), ExX(8), ExY(8) As Integer

        Dim NewForm As String = ""
        Dim FormCode As String = ""
        Dim SQL As String = ""
        Dim Ds As New DataSet
        Dim Adp As OleDbDataAdapter

        Dim EndApplied As Boolean = False
        Dim NewFace As Integer
        Dim ExDir As Integer
        Dim TBase As Integer
        Dim MagCode As String = ""
        Dim FormName As String = ""
        Dim DcrCheck As String = ""     'code of all dancers with U,C,P spec
        Dim RollCheck As String = ""
        Dim RollDcrs As String = ""
        Dim Arr, Flp, C As String
        Dim DC, NewTurn, FlowTurn As Integer
        Dim CalledDcrs, CalledFlow As String

        ' A failing statement, such as Rows(0) on an empty table, is skipped and the code goes on
        ' with whatever values the variables already hold.
        On Error Resume Next

        ' DcrCheck is the dancer code that stored Moves entries are matched against.
        If HexMode = -1 Then
            DcrCheck = ActCode
        Else
            DcrCheck = CTCode              'Dancers without U,C,P,A spec
        End If
        'Find Relative Turn
        If CMCall > 0 Then  'no-entry function for Combo Tool
        Else
            If ZMode > 0 And ZMode < 5 Then
                'not used.  SKIPPING No-entry in Halftimes
            End If

            ' Create mode 13 skips the stored-move lookup and the whole LVL, U and CT section,
            ' going directly to FindTurnX.
            If CrtMode = 13 Then            'when setting up new call
                'do not UseWay
            Else
                If id = 7 Then  'ROLL
                    ' Example: FormID 12, LastMove 345678 gives CInt(345.678) = 346, so MvID
                    ' 987012346.
                    MvID = 987000000 + FormID * 1000 + CInt(LastMove / 1000)
                Else
                    ' Example: id 2 and FormID 45 give MvID 982045.
                    MvID = 980000 + id * 1000 + FormID
                End If

                SQL = "SELECT * FROM Moves WHERE MvID = " & MvID & ";"
                Adp = New OleDbDataAdapter(SQL, Connection)
                Adp.Fill(Ds, "Moves")
                If Not Ds.Tables("Moves").Rows.Count() = 0 Then
                    Turn = ""
                    ' The fourth column holds a string of X-tagged dancer codes, scanned from its
                    ' fourth character.
                    Turn = Ds.Tables("Moves").Rows(0).Item(3).ToString
                    If Not Turn = "" Then
                        For i = 4 To Len(Turn)
                            If Mid(Turn, i, 1) = "X" Then
                                DcrCode = Mid(Turn, i + 1, 4)
                                ' With a leading "1", YBlock or ActCol(17) = 2, only the last
                                ' three characters must match DcrCheck; otherwise all four must.
                                If Mid(DcrCode, 1, 1) = "1" Or YBlock = True Or ActCol(17) = 2 Then
                                    'find match if CT is specified
                                    If Right(DcrCode, 3) = Right(DcrCheck, 3) Then
                                        WayFlag = True
                                    End If
                                Else
                                    If DcrCode = DcrCheck Then
                                        WayFlag = True
                                    End If
                                End If
                                ' Leaving the loop keeps i on the matched X, which the flip test
                                ' below reads.
                                If WayFlag = True Then Exit For
                            End If
                        Next
                        If WayFlag = True Then
                            If CrtMode = 11 Then
                                ' Low three digits of MvID: 982045 - 982 * 1000 = 45.
                                FormNo = MvID - CInt(Int(MvID / 1000)) * 1000
                                ' The character four places past the end of the dancer code marks
                                ' a flipped entry, returned as a negative number.
                                If Mid(Turn, i + 8, 1) = "1" Then
                                    Return FormNo * -1
                                Else
                                    Return FormNo
                                End If
                            Else
                                Return MvID
                            End If
                        End If
                    End If
                End If
                '--------------TURN FOR LVLU, CT, AND ROLLS --------------------
                IsFlipped = False
                For i = 1 To 8
                    ' Frame 273 is scratch space for the current square: VTag 314 gives dancer 3
                    ' and facing 14.
                    ExDancer(i) = Int(VTag(i) / 100)
                    ExFrames(273, i, 0) = VLeft(i)
                    ExFrames(273, i, 1) = VTop(i)
                    ExFrames(273, i, 2) = VTag(i) - Int(VTag(i) / 100) * 100
                    ExFace(i) = VTag(i)
                Next
                '---------dancers searched for
                If id = 0 Then      '0 indicates simple turn, no LVL, U, etc.
                    GoTo FindTurnX
                End If

LVLUcode:      'START OF LVL, CT, U SECTION
                IsRoll = False

                FormNo = 0
                ' A "1" in the fourth place of DcrCheck switches to pair turning through TurnCpl,
                ' which needs CCPair.
                If Mid(DcrCheck, 4, 1) = "1" Then           'if SET ID MODE, do pairing on Calls
                    UseWay = True
                    If Not IsNothing(CCPair) And Not CCPair = "" Then

                    Else
                        CPair = ""
                        CCPair = ""
                        DcrCode = GetActiveDcrs("1111")
                        DcrCode = DcrCode + DcrCode      'list dancers twice to use all IDs
                        For i = 5 To 6                      ' 1st=Rt, 2nd = Pt
                            For j = 1 To 8
                                If Mid(DcrCode, j, 1) = "1" Then
                                    ' For NameLab(5) and then NameLab(6), the first active slot
                                    ' equal to either of its two digits adds both named dancers'
                                    ' ExDancer numbers to CCPair.
                                    If CInt(Mid(NameLab(i), 1, 1)) = j Or CInt(Mid(NameLab(i), 2, 1)) = j Then
                                        CCPair = CCPair & ExDancer(CInt(Mid(NameLab(i), 1, 1)))
                                        CCPair = CCPair & ExDancer(CInt(Mid(NameLab(i), 2, 1)))
                                        Exit For
                                    End If
                                End If
                            Next
                        Next

                        ' With no pair found there is nothing to turn, so the call fails.
                        If Val(CCPair) = 0 Then GoTo EndFormDirect
                    End If
                End If
                If id = 7 And Mid(RollCode, 1, 1) = "Z" Then
                    Msg = "Cannot find ROLL after mirror or split formation has normalized."
                    Msg = Msg + vbCrLf + vbCrLf + "Please return to the previous call and perform it INDIVIDUALLY in each half of the Square, adding the ROLL."
                    CallMessage(1, 2, 2, "Get Turn", "")
                    Return 0
                End If
                ' Roll data is looked up only for a positive LastMove below 980000.
                If id = 7 And LastMove > 0 And LastMove < 980000 Then
                    'get ROLL for lvlU by:
                    'GetRoll() gets not latest roll, but by DcrCode in Roll Window
                    If GrdRoll.Visibility = Visibility.Visible Then
                        If ActChanged = False Then
                            RollCheck = TxtRollCode.Text
                            If RollCheck = "TEST" Then GoTo DefaultSearch
                            If Len(RollCheck) = 13 Then
                                Turn = RollCheck
                                DcrCode = Mid(Turn, 6, 4)
                                DcrCode = DcrCode + DcrCode
                                FormNo = Mid(Turn, 10, 3)
                                If FormNo > 0 Then LVLForm = True
                                IsRoll = True
                                ' Jumps past DefaultSearch because DcrCode and FormNo are already
                                ' set.
                                GoTo X10
                            End If
                        Else
                            ' Once the active dancers change, the typed box is ignored; a beep
                            ' sounds and the stored roll data is used.
                            VBeep(6)
                        End If
                    End If
                    RollCheck = RollData(LastMove, "X" + LastCode, "")
                    If RollCheck = "" Or RollCheck = "0" Then GoTo DefaultSearch
                    If ActChanged = True Then GoTo DefaultSearch    'new ROLL always has Active Dancers selected

                    If RollCheck = "X" Or Len(RollCheck) = 5 Then 'must relocate roll in next step
                        If TestOn = True And GrdRoll.Visibility = Visibility.Visible Then         'if continuing sequence
                            MoveTimer.Start()

                        End If
                        Return 99
                    Else
                        Turn = RollCheck
                        DcrCode = Mid(Turn, 6, 4)
                        DcrCode = DcrCode + DcrCode
                        FormNo = Mid(Turn, 10, 3)
                        If FormNo > 0 Then LVLForm = True
                        IsRoll = True
                    End If
                    GoTo X10
                End If
DefaultSearch:
                ' DcrCode gets eight digits, one turn code per slot.
                Select Case id      'select dancers to search for (result will be AG dancers)
                    Case 1          'LVL U   --  DEFAULT  -- active dcrs ending in 3, or all dancers
                        If UseWay = True Then 'if SET ID MODE, do pairing on Calls
                            DcrCode = "33333333"
                        Else
                            DcrCode = ""
                            Turn = GetRoll
                            RollDcrs = GetActiveDcrs("1111")
                            For i = 1 To 4
                                ' Turn is dropped if any of the first four active slots has a zero
                                ' turn digit in it.
                                If CInt(Mid(RollDcrs, i, 1)) > 0 And CInt(Mid(Turn, i, 1)) = 0 Then
                                    Turn = ""
                                    Exit For
                                End If
                            Next
                            If Len(Turn) = 8 Then
                                For i = 1 To 8               'if partial ROLL for DEFAULT, check for 3s or 4s
                                    ' The first 1 or 2 found sets every slot to 3 or 4; example
                                    ' "00100000" gives "33333333".
                                    Select Case Mid(Turn, i, 1)
                                        Case "1"
                                            DcrCode = "33333333"
                                            GoTo NotActT
                                        Case "2"
                                            DcrCode = "44444444"
                                            GoTo NotActT
                                    End Select
                                Next
                            End If
NotActT:
                            If DcrCode = "" Then    'analyze Relative Turn only if no ROLL is defined yet - not defined for CT
                                DcrCode = AnalyzeTurnU(False, FormID)
                                ' A zero result from AnalyzeTurnU falls back to all 3s.
                                If Val(DcrCode) = 0 Then DcrCode = "33333333"
                            End If
                        End If
                    Case 2          'Active U
                        DcrCode = AnalyzeTurnU(True, FormID)
                    Case 3          'Passive U
                        DcrCode = "22222222"
                    Case 4          'Counter U
                        DcrCode = "11111111"
                    Case 5          'CT
                        DcrCode = AnalyzeTurnCT(False)   'AnalyzeTurn checks #8 column
                    Case 6          'ACT CT
                        DcrCode = AnalyzeTurnCT(True)
                    Case 7          'ROLL  (Active)   Default = active 3s or All dancers
                        IsRoll = True
                        DcrCode = GetRoll
                End Select
                If DcrCode = "" Or Val(DcrCode) = 0 Then GoTo EndFormDirect
X10:
                Select Case id

                    Case 7  'ROLL is needed
                        ' An unchanged roll goes straight to X11 with its own code as Turn,
                        ' skipping active-dancer filtering; a changed one drops FormNo unless the
                        ' roll named a formation.
                        If ActChanged = True Then
                            If LVLForm = False Then FormNo = 0
                            IsFlipped = False
                        Else
                            Turn = DcrCode
                            GoTo X11
                        End If
                        'turn = dcrcode for lvl or CT
                End Select
                'set up restriction list for recorded calls
                If CPMode = True Then
                    ' In CPMode only formations rated 1 or 2 by CPIsForm go on, each marking a
                    ' different ActCol entry with 2.
                    Select Case CPIsForm(FormID)
                        Case 1
                            ActCol(1) = 2
                        Case 2
                            ActCol(3) = 2
                        Case Else
                            GoTo EndFormDirect
                    End Select
                End If
                'Look for given dancers that match Relative Turn
                Turn = GetActiveDcrs(DcrCode)
                ' GetActiveDcrs keeps codes only for the dancers it selects; doubling lets
                ' positions 1 to 8 be read.
                If Val(Turn) = 0 Then GoTo EndFormDirect
                Turn = Turn + Turn
X11:
                If ZMode = 5 Or ZMode = 6 Then       'All moves in C mode (create mov list)
                    For i = 1 To 8
                        ' In ZMode 5 and 6 only slots whose CMActs digit equals ZMode keep their
                        ' code.
                        If Not CInt(Mid(CMActs, i, 1)) = ZMode Then
                            Mid(Turn, i, 1) = "0"
                        End If
                    Next
                End If
                For i = 1 To 4
                    ' Slots 5 to 8 copy slots 1 to 4, so each slot and the one four places on
                    ' share a turn code.
                    ActTurn(i) = Mid(Turn, i, 1)
                    ActTurn(i + 4) = ActTurn(i)
                Next
                If UseWay = True Then
                    ' TurnCpl turns the pairs, and the per-dancer facing update below is skipped.
                    TurnCpl(Turn, False)
                    GoTo Ex42
                End If
                For i = 1 To 8
                    If ActTurn(i) > 0 Then              'if active
                        NewFace = ExFrames(273, i, 2)
                        ' The direction comes from DcrCode's digit for the slot, and the result
                        ' wraps into 0 to 31; facing 28 with code 1 gives 36, stored as 4.
                        Select Case Val(Mid(DcrCode, i, 1))
                            Case 1 : NewFace = NewFace + 8
                            Case 2 : NewFace = NewFace - 8
                            Case 3 : NewFace = NewFace + 16
                            Case 4 : NewFace = NewFace - 16
                        End Select
                        If NewFace > 31 Then NewFace = NewFace - 32
                        If NewFace < 0 Then NewFace = NewFace + 32
                        ExFrames(273, i, 2) = NewFace
                    End If
                Next
                If ZMode = 5 Or ZMode = 6 Then
                    ' ZMode 5 and 6 only gather the move list, returning the turn codes in Msg
                    ' without a formation.
                    Msg = Turn
                    Return 1
                End If
Ex42:

            End If
FindTurnX:        'START OF SIMPLE TURN  - - - - - - - - - - - - - -

            OrientTolerance = False
            ' Both are reset before FindForm; if FlipCode is still -1 afterwards, the jump to
            ' EndFormGood is skipped.
            FlipCode = -1
            NewForm = FindForm(FormID, IsRoll, FormNo, UseWay, id)
            If NewForm = "" Then GoTo EndFormDirect

            FormNo = Mid(NewForm, 1, 3)
            If id = 7 Then      'id 7 = ROLL path
                If GrdRoll.Visibility = Visibility.Visible Then
                    If NewForm = "" Then
                        RollDcrs = "X" + LastCode + Mid(Turn, 1, 4) + "0000"
                    Else
                        ' The new roll code is X, LastCode, four turn digits, a three-digit
                        ' formation and "0", tagged with LastMove so it can be saved.
                        RollDcrs = "X" + LastCode + Mid(Turn, 1, 4) + Format(FormNo, "000") + "0"
                    End If
                    TxtRollCode.Text = RollDcrs
                    TxtRollCode.Tag = LastMove         'MvID to be used if value is to be saved
                    ' The user is asked only when the found code differs from the one loaded from
                    ' RollData.
                    If NewForm = "" Or Not RollDcrs = RollCheck Then
                        If NewForm = "" Then
                            RollDcrs = Mid(RollDcrs, 1, 5)
                            Msg = "Mark Roll as not available?"
                            VBeep(0)
                            CallMessage(4, 12, 4, "GetTurn", "")

                        Else
                            Msg = "Save " & RollDcrs & vbCrLf + vbCrLf + "as new Roll Code?"
                            FormName = GetFormName(FormNo, 0)
                            ' The name is stored as two 20-character halves, trimmed and joined by
                            ' a space.
                            FormName = Trim(Mid(FormName, 1, 20)) & " " & Trim(Mid(FormName, 21, 20))
                            Msg = Msg & vbCrLf & vbCrLf & FormName
                            VBeep(4)
                            CallMessage(2, 12, 4, "GetTurn", "")
                        End If
                        ' Answer code 4 saves the roll code; any other answer ends the test run
                        ' and colours the start button red.
                        If MsgCode = 4 Then
                            RollData(TxtRollCode.Tag.ToString, "", RollDcrs)
                        Else
                            TestOn = False
                            BtRollStart.Foreground = Brushes.Red
                        End If
                    End If
                End If
            End If
            ' MyFormsList has one flag per formation number; a "0" hides that formation unless
            ' OptMyShow allows it with a warning beep.
            If ChkMyForms.IsChecked And Len(MyFormsList) = 301 Then       'DISABLE FOR HIDDEN EXPORTED FORMATIONS
                If Abs(FormNo) < 301 And Mid(MyFormsList, Abs(FormNo), 1) = "0" Then
                    If OptMyShow.IsChecked = True Then
                        VBeep(6)
                    Else
                        GoTo EndFormDirect     'If Form is not in My Forms list, don't use
                    End If
                End If

            End If

            NewForm = Mid(NewForm, 4)
            ' Only a set FlipCode with a nonzero FormNo and a nonempty mapping reaches
            ' EndFormGood; everything else falls through to failure.
            If FlipCode > -1 Then
                If FlipCode = 1 Then IsFlipped = True
                If Not FormNo = 0 And Not NewForm = "" Then GoTo EndFormGood
            End If

        End If
EndFormDirect:
        If GrdRoll.Visibility = Visibility.Visible Then
            ' Leaves at least X plus LastCode in the roll box so the next save has a prefix.
            If TxtRollCode.Text = "" Then TxtRollCode.Text = "X" + LastCode
        End If
        Select Case CrtMode     'if you don't want a warning beep, end with a null command
            Case 11, 13
            Case Else
                VBeep(1)        'error beep
        End Select
        Return 0

EndFormGood:
        ' Create modes return the signed formation number and pass the mapping in Msg without
        ' building frames.
        If CrtMode = 13 Or CrtMode = 11 Then
            If IsFlipped = True Then FormNo = FormNo * -1
            Msg = NewForm
            Return FormNo
        End If

        ZMode = 0
        ' A half turn (16) takes 2 units a frame over 8 frames, so codes 3 and 4 need the longer
        ' call. A quarter turn (8) is spread over the call.
        CallLen = 4
        CrtBeats = 2        'used for recorded calls (grid displays 2 beats)
        For i = 1 To 4
            ' A code above 2 is a half turn, which needs the eight-frame call.
            If ActTurn(i) > 2 Then
                CallLen = 8
                CrtBeats = 4
                Exit For
            End If
        Next
        ' Pair turns run twice as long.
        If UseWay = True Then CallLen = CallLen * 2

        If FormNo = 0 Then
        Else
        End If

        If UseWay = False Then
            ExClear()
            ' Frame 0 is rebuilt from the current square, starting at index 0.
            For i = 0 To 8

                ExDancer(i) = Int(VTag(i) / 100)
                ExFrames(0, i, 0) = VLeft(i)
                ExFrames(0, i, 1) = VTop(i)
                ExFrames(0, i, 2) = VTag(i) - (ExDancer(i) * 100)
            Next
            For TBase = 1 To CallLen
                For i = 1 To 8
                    If ActTurn(i) > 0 Then
                        Select Case ActTurn(i)
                            Case 1
                                ' Backslash binds before plus, so 8 \ CallLen is added each frame:
                                ' CallLen 4 gives 2 per frame, 8 over the call; CallLen 8 gives 1
                                ' per frame, still 8.
                                NewFace = ExFrames(TBase - 1, i, 2) + 8 \ CallLen
                            Case 3
                                ' Code 3 or 4 only occurs together with CallLen 8, so 2 per frame
                                ' adds up to 16.
                                NewFace = ExFrames(TBase - 1, i, 2) + 2
                            Case 2
                                NewFace = ExFrames(TBase - 1, i, 2) - 8 \ CallLen
                            Case 4
                                NewFace = ExFrames(TBase - 1, i, 2) - 2
                        End Select
                        If NewFace > 31 Then NewFace = NewFace - 32
                        If NewFace < 0 Then NewFace = NewFace + 32
                        ExFrames(TBase, i, 2) = NewFace
                        ExFrames(TBase, i, 0) = ExFrames(TBase - 1, i, 0)
                        ExFrames(TBase, i, 1) = ExFrames(TBase - 1, i, 1)
                    End If
                Next
            Next
        End If
        ExComplete(8)

        '-------------   Include NewForm
        SQL = "SELECT * FROM Formations WHERE FormID = " & FormNo & ";"
        Ds = New DataSet
        Adp = New OleDbDataAdapter(SQL, Connection)
        Adp.Fill(Ds, "Forms")
        If Val(NewForm) = 0 Then GoTo SetOrients

        For i = 1 To 8
            ' Formation columns 1 to 8 hold X in characters 1 to 4, Y in 5 to 8 and facing in 9
            ' and 10.
            FormCode = Ds.Tables("Forms").Rows(0).Item(i).ToString
            ActFace(i) = Mid(FormCode, 9, 2)

            Select Case IsFlipped          'false if midline, wave, line call
                Case False
                    ExX(i) = Mid(FormCode, 1, 4)
                    ExY(i) = Mid(FormCode, 5, 4)
                Case True
                    ExX(i) = Mid(FormCode, 5, 4)      'swap X and Y
                    ' Example: X 2000 and Y 3000 become X 3000 and Y 5000 - 2000 - 600 = 2400,
                    ' with the facing turned 8 units.
                    ExY(i) = 5000 - CInt(Mid(FormCode, 1, 4)) - 600       'if center is 2500,2600
                    ActFace(i) = ActFace(i) + 8
                    If ActFace(i) > 31 Then ActFace(i) = ActFace(i) - 32
            End Select
        Next
        For i = 1 To 4
            TurnDir(i) = Mid(NewForm, i, 1)
            ' The opposite slot is four away: digit 6 gives 2, digit 3 gives 7.
            If TurnDir(i) + 4 > 8 Then TurnDir(i + 4) = TurnDir(i) - 4 Else TurnDir(i + 4) = TurnDir(i) + 4
        Next
        For i = 1 To 8      'portion with turn
            ' Frame CallLen + 4 puts each dancer on its formation spot with the facing held from
            ' the end of the turn.
            ExFrames(CallLen + 4, i, 0) = ExX(TurnDir(i))
            ExFrames(CallLen + 4, i, 1) = ExY(TurnDir(i))
            ExFrames(CallLen + 4, i, 2) = ExFrames(CallLen, i, 2)
            For j = CallLen + 1 To CallLen + 3
                ExFrames(j, i, 2) = ExFrames(CallLen, i, 2)
                ' Each of the three frames in between adds a quarter of the distance; CallLen 4
                ' and X from 1000 to 2000 give 1250, 1500 and 1750, then 2000 in frame 8.
                ExFrames(j, i, 0) = ExFrames(j - 1, i, 0) + CInt(Fix(ExFrames(CallLen + 4, i, 0) - ExFrames(CallLen, i, 0)) / 4)
                ExFrames(j, i, 1) = ExFrames(j - 1, i, 1) + CInt(Fix(ExFrames(CallLen + 4, i, 1) - ExFrames(CallLen, i, 1)) / 4)
            Next
        Next

SetOrients:
        If Val(NewForm) > 0 Then
            ' Counts the four travel frames only when an end formation was applied; EndApplied
            ' later adds the matching flip macro.
            CallLen = CallLen + 4
            EndApplied = True
        End If
        '--------------End formation
        If OrientTolerance = False Then GoTo Ex18    'if end formation no ortho
        For i = 1 To 8                      'includes dancers starting at Arowd
            ' After the four frames were added, CallLen indexes the last frame, which gets the
            ' facing of column TurnDir(i).
            FormCode = Ds.Tables("Forms").Rows(0).Item(TurnDir(i)).ToString
            ExDir = Mid(FormCode, 9, 2)
            If IsFlipped = True Then       'flipped form is 8 units different
                ExDir = ExDir + 8
                If ExDir > 31 Then ExDir = ExDir - 32
            End If
            ExFrames(CallLen, i, 2) = ExDir
        Next
Ex18:

        ' Runs again so the facing changes above are taken into account.
        ExComplete(8)

        ' The label for this id supplies the call name through its tooltip.
        Dim lb As Label = GrdMain.FindName("CLabGen" & id)
        CrtName = lb.ToolTip.ToString
        LastForm = SquForm

        If HexMode = -1 And MLoad = False And Not RMode = 1 And Not CrtMode = 111 Then
            ' Recorded under 99xxxx, distinct from the 98xxxx lookup IDs; id 1 with FormID 45
            ' gives 991045.
            MvID = 990000 + id * 1000 + FormID
            WriteRoutine(MvID, "")
        End If

EndFormGood2:
        ' Outside HexMode -1, only FlipCode and the formation number are returned; no custom text,
        ' flow or execution follows.
        If Not HexMode = -1 Then
            If IsFlipped = True Then FlipCode = 1 Else FlipCode = 0
            Return FormNo
        End If
        If IsFlipped = True Then Flipped = 1 Else Flipped = 0
        EndForm = FormNo

        If IsCustom = 1 Then
            Arr = ""
            Flp = ""
            C = ""
            CustMoves = ""          'okay to initiate here

            For j = 1 To 4
                C = "0000"
                For i = 1 To 8
                    ' Finds the CDancer index of the slot's dancer number, folded to 1 to 4 for
                    ' the four-character mask.
                    If CInt(Int(ExFace(j) / 100)) = CDancer(i) Then
                        DC = i
                        If DC > 4 Then DC = DC - 4
                        Arr = ""
                        ' Each segment is Y, the mask and CallLen as three digits, then a turn or
                        ' a pause, an optional flip macro and Z; example: index 6, code 1, CallLen
                        ' 8 gives "Y0100008T+8004".
                        Select Case Mid(Turn, j, 1)
                            Case "1" : Arr = "T+8004" : NewTurn = 4
                            Case "2" : Arr = "T-8004" : NewTurn = 4
                            Case "3" : Arr = "T+8004T+8004" : NewTurn = 8
                            Case "4" : Arr = "T-8004T-8004" : NewTurn = 8
                        End Select

                        Mid(C, DC, 1) = "1"
                        CustMoves = CustMoves + "Y" + C + Format(CallLen, "000")
                        If Arr = "" Then
                            ' A slot with code 0 gets a pause of NewTurn, which keeps its value
                            ' from an earlier slot (0 if none came before).
                            CustMoves = CustMoves + "P" + Format(NewTurn, "000")
                        Else
                            CustMoves = CustMoves + Arr
                        End If
                        If EndApplied = True Then
                            ' Twenty digits give the frame before travel and the last frame; when
                            ' GetMacroZ finds no macro, a four-count pause is used instead.
                            Flp = Format(ExFrames(CallLen - 4, j, 0), "0000") + Format(ExFrames(CallLen - 4, j, 1), "0000") + Format(ExFrames(CallLen - 4, j, 2), "00")
                            Flp = Flp + Format(ExFrames(CallLen, j, 0), "0000") + Format(ExFrames(CallLen, j, 1), "0000") + Format(ExFrames(CallLen, j, 2), "00")
                            Flp = GetMacroZ(Flp, False)
                            If Flp = "" Then CustMoves = CustMoves + "P004" Else CustMoves = CustMoves + Flp
                        End If
                        CustMoves = CustMoves + "Z"
                        Exit For
                    End If
                Next
            Next
        End If

        If CrtMode = 111 Then           'Get turn only and return value
            Return 1
        End If

        If HexMode = -1 And FlowOn > 0 Then
            CalledDcrs = "00000000"
            CalledFlow = ""

            For j = 1 To 4
                CalledFlow = "0000"
                ' Each slot fills two characters of CalledDcrs, and FlowTurn has the opposite sign
                ' to the turn: code 1 gives -8, code 4 gives +16.
                Select Case Mid(Turn, j, 1)
                    Case "0" : Mid(CalledDcrs, j * 2 - 1, 2) = "NA"
                    Case "1"
                        Mid(CalledDcrs, j * 2 - 1, 2) = "F+"
                        FlowTurn = -8
                        Mid(CalledFlow, j, 1) = "1"
                    Case "3"
                        Mid(CalledDcrs, j * 2 - 1, 2) = "F+"
                        FlowTurn = -16
                        Mid(CalledFlow, j, 1) = "1"
                    Case "2"
                        Mid(CalledDcrs, j * 2 - 1, 2) = "F-"
                        FlowTurn = 8
                        Mid(CalledFlow, j, 1) = "1"
                    Case "4"
                        Mid(CalledDcrs, j * 2 - 1, 2) = "F-"
                        FlowTurn = 16
                        Mid(CalledFlow, j, 1) = "1"
                    Case Else : Mid(CalledDcrs, j * 2 - 1, 2) = "**"
                End Select
                ' Runs for every slot; for code 0, CalledFlow stays "0000" and FlowTurn keeps its
                ' earlier value.
                FlowCtOver(CalledFlow, FlowTurn)
            Next
            FlowSetCalls(CalledDcrs)         'set arrows only, no flow over

        End If
        CStep = 0           'Exclude ExecFunc from StartExec in ExStart
        Exec = 2
        ExStart()           'Exec = 2 for exit after all calls 
        ' Reached only after execution has been started, reporting success.
        Return 1

    End Function

End Class
