' Steps the automatic mode through its four stages and decides whether a call may be used and
' where its move ends when the standard option is checked. AutoCallCheck reads the call's Standard
' string and hands each '+' or '#' segment to AutoStandardCode. AutoFormCheck instead replays the
' move through AutoSilentCall. AutoSilentCall parses the macro from GetMove and drives the ExMacro
' routines over the Ex frame buffers, starting from the current VLeft, VTop and VTag values. It
' then matches the final frame against a Formations row. AutoSilentCall overwrites class-level
' state such as CallStr, CallAct, CallInd, CallLen, CPair, CCPair, ShellAct and ShapeIds, so
' callers cannot count on those values surviving a check.
Imports System.IO
Imports System.Media
Imports System.Windows
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Media.SoundPlayer
Imports Microsoft.Win32
Imports System.Speech.Synthesis
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Advances AutoMode one stage when that stage is enabled (AutoOptOnly or the stage's own box)
    ''' and its AutoMod step succeeds, relabelling through MarkLab. A stage whose box is unchecked
    ''' falls out of the Select and returns 0. Stages 3 and 4 return 1 on success without changing
    ''' AutoMode.
    ''' </summary>
    Private Function AutoSwitch() As Integer
        ' 0 = Failure - do Nothing, 1 = Success in Switching
        On Error Resume Next
' Re-entered only from stage 3, after AutoMode has been set to 4, so one call can return the
' stage-4 result.
AutoSwitchStart:
        Select Case AutoMode
            Case 1
                If (AutoOptOnly.IsChecked = True) Or (AutoModOp.IsChecked = True) Then
                    ' VB's And does not short-circuit, so AutoMod(6) runs even when SquForm is not
                    ' 2; only the combined result decides the switch.
                    If SquForm = 2 And AutoMod(6) Then
                        AutoMode = 2
                        MarkLab(AutoMode)
                        Return 1
                    End If
                    ' Only a refused stage-1 switch beeps; the other stages fail silently.
                    VBeep(5)
                    Return 0
                End If
            Case 2
                If (AutoOptOnly.IsChecked = True) Or (AutoModUp.IsChecked = True) Then
                    If SquForm = 2 And AutoMod(1) Then
                        AutoMode = 3
                        MarkLab(AutoMode)
                        Return 1
                    End If
                    Return 0
                End If
            Case 3
                If (AutoOptOnly.IsChecked = True) Or (AutoModGo.IsChecked = True) Then
                    If (Autos < 1) And (AutoEndLess = False) Then
                        AutoMode = 4
                        MarkLab(AutoMode)
                        GoTo AutoSwitchStart
                    End If
                    ' While Autos remain or AutoEndLess is set, stage 3 stays active and only
                    ' reports whether AutoMod(24) succeeded.
                    If AutoMod(24) Then Return 1
                    Return 0
                End If
            Case 4
                If (AutoOptOnly.IsChecked = True) Or (AutoModOut.IsChecked = True) Then
                    If AutoMod(5) Then Return 1
                    Return 0
                End If
        End Select
        Return 0
    End Function
    ''' <summary>
    ''' Decides whether a move ending in formation EndID is acceptable. When CallGroups' second
    ''' character is "0", groups 13, 14 and 18 are refused outright. Under the standard option,
    ''' FStandardList(EndID) lists allowed arrangement positions as digits: "0" refuses, "123456"
    ''' accepts without replaying, and otherwise the position returned by AutoSilentCall must appear
    ''' in the list.
    ''' </summary>
    Private Function AutoFormCheck(ByVal MvID As Integer, ByVal Acts As String, ByVal EndID As Integer, ByVal EndArr As Integer) As Boolean
        Dim i As Integer, j As Integer, GrID As Integer
        Dim Temp As String = ""
        On Error Resume Next
        GrID = FGroupList(EndID)
        If Mid(CallGroups, 2, 1) = "0" Then
            'Don't Standardize Breaks Unless We Allow Them
            Select Case GrID
                Case 13, 14, 18
                    Return False
            End Select
        End If
        If AutoOptStandard.IsChecked Then
            Temp = FStandardList(EndID)
            Select Case Temp
                Case "0"
                    Return False
                Case "123456"
                    Return True
            End Select

            i = AutoSilentCall(MvID, Acts, 1)
            ' Example: list "135" with a replay reaching position 3 accepts; a replay returning -1
            ' matches no digit and refuses.
            For j = 1 To Len(Temp)
                If CInt(Mid(Temp, j, 1)) = i Then Return True
            Next j
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns -1 when no entry matches Acts, the entry lacks a terminator, no rotation of the
    ''' target formation fits, or no arrangement tag matches. Otherwise it returns the position j in
    ''' the formation's column-22 digit string whose digit names the matched tag. Only Mode 1
    ''' returns that position; other modes run through to -1.
    ''' </summary>
    Private Function AutoSilentCall(ByVal MvID As Integer, ByVal Acts As String, ByVal Mode As Integer) As Integer
        ' Expand Call # MvID into Standard File
        ' ActForm - Action at Start of Move - Integer String to Compare to 4000 List
        ' Mode 0 - Return Completion of Form Formations Matching Formation GrID
        ' Mode 1 - Return Position of First Matching Formation in Array
        'MVID Is MvID and Acts is ActForm
        Dim i As Integer
        Dim SubID As Integer
        Dim j As Integer, ID As Integer, VarID As Integer, CallNum As Integer
        'For Polymorphic Form Data
        Dim TmpSt As String, TmpMacro As String, SqlSt As String
        Dim Temp As String
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim FrForm As Integer, ArrID As Integer, FrAdd As Integer
        Dim SpotX() As Integer, SpotY() As Integer
        Dim Ans As String
        Dim ArrDancer() As Integer, ArrFacing() As Integer
        Dim CallWorked() As Boolean
        Dim LastID As Integer, PairID As Integer, OppID As Integer
        Dim Temp1 As String, DS As DataSet
        'Figure out Form ID Associated with This Call
        SubID = CInt(MvID / 1000) : ID = MvID - SubID * 1000
        TmpMacro = GetMove(MvID)
        'We Want to Find First Formation Matchiung the Needs....
        'Remember - The Situation Part of the Array Hasn't been transposed yet so we have to
        'RotationalTranspose (AutoTempCo....
        On Error GoTo AutoSilentCallErr
        ' CallNum is a fresh local starting at 0, so segments fill CallAct, CallInd and CallStr
        ' from index 1.
        CallLen = 0 : CCPair = ""
        ' An entry is X, four action characters compared with Acts, a three-digit formation ID and
        ' a one-digit rotation, then segments up to the next X or #. Each segment is Y, four
        ' action characters, a three-digit frame index and move text up to Z; e.g. "Y1010004...Z"
        ' gives action 1010 and index 4.
        For i = 4 To Len(TmpMacro)
            If Mid(TmpMacro, i, 1) = "X" Then
                If Mid(TmpMacro, i + 1, 4) = Acts Then
                    FrForm = CInt(Mid(TmpMacro, i + 5, 3))
                    ArrID = CInt(Mid(TmpMacro, i + 8, 1))
                    For j = 1 To 8
                        CallStr(j) = "" : CallAct(j) = "" : CallInd(j) = 0
                    Next j
                    For j = i + 9 To Len(TmpMacro)
                        If Mid(TmpMacro, j, 1) = "X" Or Mid(TmpMacro, j, 1) = "#" Then Exit For
                        If Mid(TmpMacro, j, 1) = "Y" Then
                            For SubID = j + 1 To Len(TmpMacro)
                                If Mid(TmpMacro, SubID, 1) = "Z" Then
                                    CallNum += 1
                                    CallAct(CallNum) = Mid(TmpMacro, j + 1, 4)
                                    CallInd(CallNum) = CInt(Mid(TmpMacro, j + 5, 3))
                                    CallStr(CallNum) = Mid(TmpMacro, j + 8, SubID - j - 8)
                                    ' This puts j on the Z (j + 8 + text length = SubID), so Next
                                    ' j resumes just past it.
                                    j = j + Len(CallStr(CallNum)) + 8
                                    Exit For
                                End If
                            Next SubID
                        End If
                    Next j
                    ' Running off the end without an X or # terminator rejects the entry.
                    If j > Len(TmpMacro) Then Return -1
                    Exit For
                End If
            End If
        Next i
        ' No entry matched Acts.
        If i > Len(TmpMacro) Then Return -1
        'We Are Ok, Thus We Have Found The Correct Entry in TmpMacro.
        'Get Call Length
        For j = 1 To 4
            ' CallLen, the frame later matched against the formation, is the largest index among
            ' the first four segments.
            If CallLen < CallInd(j) Then CallLen = CallInd(j)
        Next j
        ReDim CallWorked(8)

        'We have to read and save the data before we start over Messing with the DancSpr...
        TmpSt = ""
        ExClear()

        'Save Initial Dancer Positions - Update Holders
        For j = 0 To 8
            ExFrames(0, j, 0) = VLeft(j) : ExFrames(0, j, 1) = VTop(j)
            ' VTag packs dancer*100 + facing; e.g. 1207 gives dancer 12 and facing 7.
            ExDancer(j) = CInt(Int(VTag(j) / 100))
            ExFrames(0, j, 2) = VTag(j) - ExDancer(j) * 100
        Next j
        For VarID = 1 To 8
            If CallAct(VarID) <> "" Then
                For j = 0 To 8
                    ShellAct(j) = False
                Next j
                CPair = "" : CMBlock = ""
                ' Actions above 4000 pick a couple: digit 5 at position p adds slot p and 6 adds p
                ' + 4, so "5600" gives CPair "16". CCPair keeps accumulating the matching dancer
                ' IDs across segments.
                Select Case CInt(CallAct(VarID))
                    Case Is > 4000
                        For j = 1 To 4
                            If Mid(CallAct(VarID), j, 1) = "5" Then
                                CPair += CStr(j)
                                CCPair += CStr(ExDancer(j))
                            End If
                            'Correct for Offset
                            If Mid(CallAct(VarID), j, 1) = "6" Then
                                CPair += CStr(j + 4)
                                CCPair += CStr(ExDancer(j + 4))
                            End If
                        Next j
                        'We Have to do This Now because it Hasn't been Done Yet
                        If ZMode = 5 Or ZMode = 6 Then
                            ID = CInt(Mid(CPair, 1, 1))
                            LastID = CInt(Right(CPair, 1))
                            If ZMode = 5 Or ZMode = 6 Then
                                If CInt(Mid(CMActs, ID, 1)) <> ZMode Then CMBlock += CStr(ID)
                                If CInt(Mid(CMActs, LastID, 1)) <> ZMode Then CMBlock += CStr(LastID)
                            End If
                        End If
                        ExMacroGetCouples(0)
                        ExFrames(0, 0, 0) = VLeft(0)
                        ExFrames(0, 0, 1) = VTop(0)
                        ExFrames(0, 0, 2) = VTag(0) - CInt(Int(VTag(0) / 100)) * 100
                        ExDancer(0) = CInt(Int(VTag(0) / 100))
                    Case Else
                        'SplitaChain
                        For j = 1 To 4
                            ' Other actions mark shell slots: digit 1 at position p enables p and
                            ' p + 4, so "1010" enables 1, 5, 3 and 7.
                            If Mid(CallAct(VarID), j, 1) = "1" Then
                                ShellAct(j) = True : ShellAct(j + 4) = True
                            End If
                        Next j
                End Select
                ' The segment text is a run of fixed-width tokens keyed by their letter. CStep is
                ' threaded through each ExMacro call and restarts at 0 for every segment.
                ' Unrecognised characters advance one place.
                CStep = 0
                For j = 1 To Len(CallStr(VarID))
                    Select Case Mid(CallStr(VarID), j, 1)
                        Case "P"
                            TmpSt = Mid(CallStr(VarID), j, 4)
                            CStep = ExMacroP(TmpSt, CStep)
                            j += 3
                        Case "T"
                            TmpSt = Mid(CallStr(VarID), j, 6)
                            CStep = ExMacroT(TmpSt, CStep)
                            j += 5
                        Case "L"
                            TmpSt = Mid(CallStr(VarID), j, 14)
                            CStep = ExMacroL(TmpSt, CStep)
                            j += 13
                        Case "R"
                            TmpSt = Mid(CallStr(VarID), j, 16)
                            CStep = ExMacroR(TmpSt, CStep)
                            j += 15
                        Case "S"
                            TmpSt = Mid(CallStr(VarID), j, 5)
                            CStep = ExMacroS(TmpSt, CStep)
                            j += 4
                        Case "H"
                            TmpSt = Mid(CallStr(VarID), j, 15)
                            CStep = ExMacroH(TmpSt, CStep)
                            j += 14
                        Case "C"
                            ' A C token is 6 characters, or 17 when its fourth character is '*'.
                            If Mid(CallStr(VarID), j + 3, 1) <> "*" Then
                                TmpSt = Mid(CallStr(VarID), j, 6)
                            Else
                                TmpSt = Mid(CallStr(VarID), j, 17)
                            End If
                            CStep = ExMacroC(TmpSt, CStep)
                            j += Len(TmpSt) - 1
                        Case "I"
                            TmpSt = Mid(CallStr(VarID), j, 16)
                            CStep = ExMacroZ(TmpSt, CStep)
                            j += 15
                        Case "J"   ' ShellAct - for The Current Blob which we want to Save
                            ' J saves the shell mask for a later K, then reads a two-digit pair
                            ' and a two-digit offset scaled by 10; the token spans eight
                            ' characters, the last three unread.
                            For ID = 0 To 8
                                CallWorked(ID) = ShellAct(ID)
                            Next ID
                            CPair = Mid(CallStr(VarID), j + 1, 2)
                            FrAdd = CInt(Mid(CallStr(VarID), j + 3, 2)) * 10
                            CustBlock = ""
                            For ID = 1 To 2
                                PairID = CInt(Mid(CPair, ID, 1))
                                If PairID > 4 Then
                                    OppID = PairID - 4
                                Else
                                    OppID = PairID + 4
                                End If
                                If PairID = VarID Or OppID = VarID Then
                                    If OppID = VarID Then
                                        Mid(CPair, ID, 1) = CStr(OppID)
                                    End If
                                    ' 3 - ID*2 gives +1 for the first pair digit and -1 for the
                                    ' second. Example: VarID 2, pair "26", offset "03": slot 2
                                    ' matches and gets SetCPair(2, 30); slot 6's opposite is 2, so
                                    ' CPair becomes "22" and SetCPair(2, -30) follows.
                                    SetCPair(VarID, FrAdd * (3 - ID * 2))
                                Else
                                    ' A pair slot unrelated to this segment is stored with its
                                    ' opposite, e.g. 3 gives "37"; a second such slot overwrites
                                    ' the first.
                                    CustBlock = CStr(PairID) & CStr(OppID)
                                End If
                            Next ID
                            j += 7
                        ' K restores the mask saved by the last J and clears the pair and block.
                        Case "K"
                            CPair = "" : CustBlock = ""
                            For ID = 0 To 8
                                ShellAct(ID) = CallWorked(ID)
                            Next ID
                    End Select
                Next j
            End If
        Next VarID
        ExComplete(8)
        Temp = ""  ' Breaks - Specifically The Expanded Call
        Temp1 = ""
        'Convert Up to the Requested
        ReDim SpotX(8), SpotY(8)
        Dim SpotFacing(8) As Integer
        ReDim ArrDancer(8), ArrFacing(8)
        Dim Arr0X(8) As Integer, Arr0Y(8) As Integer, Arr2ID(8) As String, Arr0A(8) As Integer
        Dim FmTag(8) As Integer, ArrTags(8) As String
        Dim n As Integer
        'SuperFormation
        Ans = ""
        Dim ErrorCount As Integer
        DS = New DataSet()
        On Error GoTo AutoSilentCallErr
        SqlSt = "SELECT * FROM Formations WHERE FormID = " & FrForm & ";"
        da = New OleDbDataAdapter(SqlSt, Connection)
        da.Fill(DS, "Forms")
        ExRound(CallLen, 8)
RetryRotation:
        For n = 1 To 8
            Arr0X(n) = ExFrames(CallLen, n, 0)
            Arr0Y(n) = ExFrames(CallLen, n, 1)
            Arr0A(n) = ExFrames(CallLen, n, 2)
            Arr2ID(n) = CStr(ExDancer(n))
        Next n
        For i = 1 To 8
            ' Each of the first eight columns packs X (characters 1-4), Y (5-8) and facing (9-10)
            ' for one spot.
            Temp = DS.Tables("Forms").Rows(0).Item(i).ToString
            SpotFacing(i) = CInt(Mid(Temp, 9, 2))
            'Code for Different Rotations = CC , RR, SS
            Select Case ArrID
                Case 0
                    SpotX(i) = CInt(Mid(Temp, 1, 4))
                    SpotY(i) = CInt(Mid(Temp, 5, 4))
                Case 1
                    SpotX(i) = CInt(Mid(Temp, 5, 4))
                    SpotY(i) = 5000 - CInt(Mid(Temp, 1, 4)) - 600
                    SpotFacing(i) += 8
                    If SpotFacing(i) > 31 Then SpotFacing(i) -= 32
                Case 2
                    SpotX(i) = 5000 - CInt(Mid(Temp, 1, 4)) - 600
                    SpotY(i) = 5000 - CInt(Mid(Temp, 5, 4)) - 600
                    SpotFacing(i) += 16
                    If SpotFacing(i) > 31 Then SpotFacing(i) -= 32
                Case 3
                    SpotX(i) = 5000 - CInt(Mid(Temp, 5, 4)) - 600
                    SpotY(i) = CInt(Mid(Temp, 1, 4))
                    SpotFacing(i) += 24
                    If SpotFacing(i) > 31 Then SpotFacing(i) -= 32
            End Select
            FmTag(i) = 0
            For n = 1 To 8
                ' A spot matches a dancer only when both coordinates are exactly equal. A match
                ' records the spot in ShapeIds and the dancer ID divided by 10 as its tag, e.g.
                ' dancer 23 gives "2".
                If SpotX(i) = Arr0X(n) And SpotX(i) = Arr0X(n) Then
                    If SpotY(i) = Arr0Y(n) And SpotY(i) = Arr0Y(n) Then
                        FmTag(i) = n
                        ShapeIds(n) = i
                        ArrDancer(i) = CInt(Arr2ID(n))
                        ArrFacing(i) = SpotFacing(i)
                        ArrTags(i) = CStr(Int(ArrDancer(i) / 10))
                        Exit For
                    End If
                End If
            Next n
        Next i
        For i = 1 To 8
            If FmTag(i) = 0 Then
                If ErrorCount < 3 Then
                    ' Any unmatched spot restarts matching with the next rotation; three retries
                    ' cover all four rotations, and then -1 is returned.
                    ErrorCount += 1 : ArrID = (ArrID + 1) Mod 4 : GoTo RetryRotation
                Else
                    Return -1
                End If
            End If
        Next i
        For i = 1 To 8
            ' The eight tags are joined in spot order and compared with the six tags from
            ' GetArrTag.
            ArrTags(0) &= ArrTags(i)
        Next i
        Temp1 = DS.Tables("Forms").Rows(0).Item(22).ToString
        For i = 1 To 6
            Ans = GetArrTag(i)
            If ArrTags(0) = Ans Then
                For j = 1 To 6
                    ' Example: a match with arrangement 1 and a column-22 value of "213456"
                    ' returns 2.
                    If CInt(Mid(Temp1, j, 1)) = i Then
                        If Mode = 1 Then Return j
                    End If
                Next j
            End If
        Next i
        Return -1

' Any error after the handler is set skips the failing statement and continues with the next one.
AutoSilentCallErr:  'Wild Thing.....
        Resume Next
    End Function
    ''' <summary>
    ''' Under the standard option, checks the call's Standard string. Anything other than the fixed
    ''' cases is split into segments, each starting at '+' or '#' and running to just before the
    ''' next marker. The segments go in order to AutoStandardCode until one returns 1 (accept) or 7
    ''' (refuse); if none decides, the call is refused.
    ''' </summary>
    Private Function AutoCallCheck(ByVal CallID As Integer, ByVal FormID As Integer, ByVal Acts As String) As Boolean
        'Acts is The DancerID/Action
        'Start by Getting the Rotational Transposes - Set Shell
        'Set Up Macro Follows Listing For Key Functions
        Dim Temp As String = ""
        Dim Temp2 As String = ""
        Dim TmpMacro As String
        Dim i As Integer, j As Integer, GrID As Integer
        TmpMacro = ""
        On Error Resume Next
        If AutoOptStandard.IsChecked = False Then Return True
        GrID = FGroupList(FormID)
        Temp = CallArray(CallID).Standard

        ' A three-digit numeric Standard points to another call whose Standard is used instead. Only one
        ' level is followed.
        If Len(Temp) = 3 And IsNumeric(Mid(Temp, 1, 3)) Then
            Temp = CallArray(CInt(Temp)).Standard
        End If

        Select Case Temp
            Case "#"
                Return False
            Case "+", "", "0"
                Return True
            Case Else
                Select Case Mid(Temp, 1, 2)
                    Case "+X"
                        ' +X requires RotB + RotG to equal 2 and +Y requires AutoStandardParallel
                        ' on 57000 + FormID; either prefix is stripped before segmenting.
                        If (RotB + RotG) <> 2 Then Return False
                        Temp = Mid(Temp, 3)
                        ' Note: If the Check Fails, we've killed Everything
                    Case "+Y"
                        If AutoStandardParallel(57000 + FormID, Acts) = False Then Return False
                        Temp = Mid(Temp, 3)
                End Select
                For j = 1 To Len(Temp)
                    Temp2 = Mid(Temp, j, 1)
                    Select Case Temp2
                        Case "+", "#"
                            ' Example: "+12#34" yields "+12" and then "#34"; characters between
                            ' markers do nothing in the outer loop.
                            For i = j To Len(Temp)
                                Temp2 = Mid(Temp, i + 1, 1)
                                If Temp2 = "+" Or Temp2 = "#" Or i = Len(Temp) Then
                                    TmpMacro = Mid(Temp, j, i - j + 1)
                                    Select Case AutoStandardCode(TmpMacro, CallID, FormID, GrID, Acts)
                                        Case 1
                                            Return True
                                        Case 7
                                            Return False
                                        Case Else
                                            Exit For
                                    End Select
                                End If
                            Next i
                    End Select
                Next j
        End Select
        Return False
    End Function

End Class
