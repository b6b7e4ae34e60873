' Filters candidate calls and finds formations that match the dancers' current positions, using
' OleDb queries on MainModule.Connection and state shared through MainModule and class fields.
' SPLListCalls reads the Moves rows for one formation and drops calls using CallArray, CallGroups,
' KeyList and the my-calls and my-forms options. It then scans each row's flag string for
' formation records whose code matches ActCode and returns a string of six-digit codes.
' SPLGetFormation takes positions either from ExFrames at CallLen or from VLeft, VTop and VTag,
' and searches Formations for a row whose needed frames line up, also trying a rotated copy. As it
' finds each side it writes SplitCodeStart or SPLEnds. Both methods resume after runtime errors
' instead of stopping.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Mode selects the side (1 N/S, 2 E/W), and FormID is compared with DefID only to skip
    ''' self-references. The result joins one six-digit code per accepted move, MoveID * 1000 +
    ''' DefID, so MoveID 12 with DefID 45 adds "012045". An empty string means nothing qualified.
    ''' </summary>
    Private Function SPLListCalls(ByVal DefID As Integer, ByVal FormID As Integer, ByVal Mode As Integer) As String
        Dim MoveID As Integer, CallLIst As String, MvID As Integer
        Dim ForFlags As String, StrCount As Integer, StrPos As Integer, CTIDL As String
        Dim Idx As Integer, Idc As Integer, NeedFrame As Boolean
        Dim PosID As Integer, NStr As String
        Dim CtidFlag As Boolean, FParts As String, MoveGroup As Integer
        Dim FStart As String, FType As Integer
        Dim ChkForms As Nullable(Of Boolean), ChkCalls As Nullable(Of Boolean), MySetting As Nullable(Of Boolean)
        FStart = "" : NStr = "" : CTIDL = "" : CallLIst = ""
        ForFlags = "" : FParts = "" : CtidFlag = False
        Dim vds As New DataSet : Dim SQL As String = "" : On Error GoTo Err
        PosID = GetFGroup(DefID, False)
        Select Case Mode
            ' FStart holds two frame digits for the chosen side, taken from field 39 at offset 4
            ' or 10. The Key "9" check below converts them to numbers; any other Mode leaves
            ' FStart empty.
            Case 1 : FStart = Mid(GetFormData(DefID, 39), 4, 2) 'N/S
            Case 2 : FStart = Mid(GetFormData(DefID, 39), 10, 2) 'E/W
        End Select
        ' Column 1 of each row is read as the move ID and column 3 as its flag string.
        SQL = "SELECT * FROM Moves WHERE FormID = " & DefID & " ORDER BY CallID ASC;"
        Dim VA1 As New OleDb.OleDbDataAdapter(SQL, MainModule.Connection) : VA1.Fill(vds, "Moves")
        For Idx = 0 To vds.Tables("Moves").Rows.Count - 1
            MoveID = CInt(vds.Tables("Moves").Rows(Idx)(1))
            If CallArray(MoveID).Program = -1 Then GoTo SkipMoveRow
            Select Case MoveID 'Skip some touch calls
                Case 7, 8, 168, 171, 190, 465 : GoTo SkipMoveRow
            End Select
            Select Case CallArray(MoveID).Key 'Is call allowed for the selected mode?
                Case "0" : GoTo SkipMoveRow
                Case "1" : If Not Mode = 2 Then GoTo SkipMoveRow 'E/W Only
                Case "2" : If Not Mode = 1 Then GoTo SkipMoveRow 'N/S Only
            End Select
            MoveGroup = CallArray(MoveID).CGroup
            ' CallGroups holds one flag character per group number, and a group counts as enabled
            ' only when its character is "1".
            If Mid(MainModule.CallGroups, MoveGroup, 1) <> "1" Then GoTo SkipMoveRow 'Skip if group not allowed
' A call whose short name already matches the first 12 characters of a KeyList entry is skipped.
' For moves 981 to 986 the entry is removed instead and the scan restarts from index 0, because
' removal shifts the later indexes. The move then goes on if no other entry matches.
A1:         For Idc = 0 To KeyList.Count - 1
                If UCase(Trim(Mid(KeyList.Item(Idc), 1, 12))) = CallArray(MoveID).ShortName Then
                    If MoveID > 980 And MoveID < 987 Then KeyList.RemoveAt(Idc) : GoTo A1
                    GoTo SkipMoveRow
                End If
            Next
            MvID = MoveID * 1000 + DefID
            ForFlags = vds.Tables("Moves").Rows(Idx)(3).ToString : CtidFlag = False : NeedFrame = False
            ' NeedFrame is set for the listed moves whenever any of groups 2 to 4 is enabled. It
            ' later loosens the code match to the last three characters.
            For Idc = 2 To 4
                If Mid(MainModule.CallGroups, Idc, 1) = "1" Then
                    Select Case MoveID
                        Case 35, 38, 42, 122 To 129, 180, 372, 517, 550 : NeedFrame = True 'Try to filter out some unusable calls
                        Case 14, 15, 178, 440, 445 : NeedFrame = True
                    End Select
                End If
            Next
            ' Each "X" starts a record laid out as follows. Four code characters sit at X+1 to
            ' X+4, and the second of them is 4 for N/S or 3 for E/W. A three-digit end formation
            ' follows at X+5 to X+7, and for Key "9" calls a "Y" section may appear before the
            ' next "X".
            For Idc = 4 To Len(ForFlags) 'Form Loop
                If Mid(ForFlags, Idc, 1) = "X" Then
                    Select Case Mode
                        Case 1 'N/S
                            If Mid(ForFlags, Idc + 2, 1) <> "4" Then GoTo NextForm
                        Case 2 'E/W
                            If Mid(ForFlags, Idc + 2, 1) <> "3" Then GoTo NextForm
                    End Select
                    If Not IsNumeric(Mid(ForFlags, Idc + 1, 4)) Or Not IsNumeric(Mid(ForFlags, Idc + 5, 3)) Then GoTo NextForm
                    MainModule.EndForm = CInt(Mid(ForFlags, Idc + 5, 3))
                    ' EndForm is a shared field and keeps the last record examined. When DefID
                    ' equals FormID, a record whose end formation lies in 1 to 998 is skipped.
                    If DefID = FormID And MainModule.EndForm > 0 And MainModule.EndForm < 999 Then GoTo NextForm 'Skip our self
                    ' MyFlag is a field not declared here and is reset for each record. The
                    ' my-calls option sets it, and with OptMyHide checked the record is dropped
                    ' instead.
                    MyFlag = False
                    ' Calls with InMyCalls set ignore the user's own-calls setting.
                    ChkCalls = ChkMyCalls.IsChecked : If CallArray(MoveID).InMyCalls = True Then MySetting = False Else MySetting = ChkCalls
                    If MySetting = True Then
                        MyFlag = True
                        If OptMyHide.IsChecked = True Then GoTo NextForm
                    End If
                    ChkForms = ChkMyForms.IsChecked
                    ' With the my-forms option checked, MyFlag is also set when MyFormsList has
                    ' exactly 301 characters and one of two tests holds. Either the digit at X+6
                    ' exceeds its last character, or the character at position EndForm is "0"; for
                    ' example, EndForm 45 checks character 45.
                    If ChkForms = True Then
                        FType = CInt(Mid(ForFlags, Idc + 6, 1))
                        If Len(MyFormsList) = 301 Then
                            If FType > CInt(Mid(MyFormsList, 301, 1)) Then MyFlag = True
                            If Mid(MyFormsList, MainModule.EndForm, 1) = "0" Then MyFlag = True
                        End If
                    End If
                    If CallArray(MoveID).Key = "9" Then
                        For StrPos = Idc + 10 To Len(ForFlags)
                            Select Case Mid(ForFlags, StrPos, 1)
                                Case "X" : GoTo A4
                                Case "Y"
                                    NStr = Mid(ForFlags, StrPos + 1, 4) 'Needed Frames
                                    For PosID = 1 To 4
                                        FParts = Mid(NStr, PosID, 1)
                                        If Not FParts = "0" And Not FParts = "4" Then
                                            If Not PosID = CInt(Mid(FStart, 1, 1)) And Not PosID = CInt(Mid(FStart, 2, 1)) Then
                                                For StrCount = StrPos + 5 To Len(ForFlags)
                                                    Select Case Mid(ForFlags, StrCount, 1)
                                                        Case "Z" : GoTo NextPos
                                                        Case "T", "R", "S", "H", "C", "I" : GoTo NextForm
                                                    End Select
                                                Next
                                            End If
                                        End If
NextPos:                            Next
                            End Select
                        Next
                    End If
' If the code starts with "1", or YBlock, IsArky or NeedFrame holds, only its last three
' characters must equal ActCode's last three. Otherwise both are compared as numbers. So "1203"
' matches ActCode "0203", while "0203" needs ActCode to equal 203.
A4:                 CTIDL = Mid(ForFlags, Idc + 1, 4)
                    If Mid(CTIDL, 1, 1) = "1" Or MainModule.YBlock = True Or IsArky = True Or NeedFrame = True Then
                        If Right(CTIDL, 3) = Right(MainModule.ActCode, 3) Then CtidFlag = True
                    Else
                        If CInt(CTIDL) = CInt(MainModule.ActCode) Then CtidFlag = True
                    End If
                End If
NextForm:   Next
            ' CtidFlag stays true once any record matches, so each move row adds at most one code.
            If CtidFlag = True Then CallLIst = CallLIst & Format(MvID, "000000")
SkipMoveRow: Next

        Return CallLIst
' Any runtime error resumes at the statement after the failing one instead of ending the function.
Err:
        Resume Next
    End Function

    ''' <summary>
    ''' Sides equal to Mode are not searched: Mode 1 searches E/W, Mode 2 searches N/S and Mode 0
    ''' searches both. With ReturnID set, the first matched formation ID is returned. Otherwise the
    ''' needed side codes are built, and the result is 0 if SPLShowState(False, False) is True and
    ''' -1 if not.
    ''' </summary>
    Private Function SPLGetFormation(ByVal Mode As Integer, ByVal UseExFrames As Boolean, ByVal ReturnID As Boolean) As Integer
        Dim CheckSide As Integer, DefID As Integer, DancerCol As String = "", Idc As Integer, Ids As Integer
        Dim NeedFrameNS(4) As Integer, NeedFrameEW(4) As Integer, FgIDX As Integer, FType As Integer
        Dim FBuf As String = "", StayX(8) As Integer, StayY(8) As Integer, BaseBuf As String = ""
        Dim StayBase(8) As Integer, DclFrames(8) As String, ChkX(8) As Integer, ChkY(8) As Integer, ChkBase(8) As Integer
        Dim Formation(8) As String, OutX(8) As String, PosX(8) As String, BaseFormation As String = "", vds As New DataSet
        ' Any failing statement is skipped and the search continues with the next one.
        Dim SQL As String = "", Idx As Integer, Idy As Integer : On Error Resume Next
        MainModule.ExRound(MainModule.CallLen, 8) 'Sanity check
        If UseExFrames = True Then 'Collect active frame void
            For Idc = 1 To 8
                StayX(Idc) = MainModule.ExFrames(MainModule.CallLen, Idc, 0) : StayY(Idc) = MainModule.ExFrames(MainModule.CallLen, Idc, 1) : StayBase(Idc) = MainModule.ExFrames(MainModule.CallLen, Idc, 2) : DclFrames(Idc) = MainModule.ExDancer(Idc)
            Next
        Else
            For Idc = 1 To 8
                ' VTag packs frame * 100 + base, so 1207 gives frame "12" and base 7. The frame is
                ' kept as text so its first character can be taken below.
                StayX(Idc) = MainModule.VLeft(Idc) : StayY(Idc) = MainModule.VTop(Idc) : DclFrames(Idc) = CInt(MainModule.VTag(Idc) / 100) : StayBase(Idc) = MainModule.VTag(Idc) - (CInt(DclFrames(Idc)) * 100)
            Next
        End If
        ' Column 0 is the formation ID, columns 1 to 8 hold dancer slots, column 22 the base
        ' layout and column 39 the frame codes.
        SQL = "SELECT * FROM Formations WHERE NOT FGroup = 50 ORDER BY FormID ASC;"
        Dim FF1 As New OleDb.OleDbDataAdapter(SQL, MainModule.Connection) : FF1.Fill(vds, "Form")
        For Idx = 0 To vds.Tables("Form").Rows.Count - 1
            FBuf = vds.Tables("Form").Rows(Idx)(39).ToString : If FBuf = "" Then GoTo DontUse
            FType = 0
' Element 0 of each NeedFrame array carries state across rows and retries. A positive value is the
' formation already found for that side, and -1 marks a side under test; here it is cut back to 0.
RetryInverted: For Idc = 1 To 4 'Setup Restricted Frames
                NeedFrameNS(Idc) = 0 : NeedFrameEW(Idc) = 0
            Next
            If NeedFrameNS(0) <= 0 Then NeedFrameNS(0) = 0
            If NeedFrameEW(0) <= 0 Then NeedFrameEW(0) = 0
            For Idc = 1 To 8 : PosX(Idc) = "" : OutX(Idc) = "" : Formation(Idc) = "" : Next
            DefID = CInt(vds.Tables("Form").Rows(Idx)(0))
            For CheckSide = 1 To 2
                If Not CheckSide = Mode Then
                    Select Case CheckSide
                        Case 1 'Check N/S
                            If NeedFrameNS(0) > 0 Then GoTo NextSide
                            If Not Mid(FBuf, 4, 2) = "00" Then
                                If NeedFrameNS(0) <= 0 Then
                                    ' Each digit also yields the frame four ahead, wrapping past
                                    ' 8. "12" gives frames 1, 2, 5 and 6, while "37" gives 3, 7, 7
                                    ' and 3.
                                    NeedFrameNS(0) = -1 : NeedFrameNS(1) = CInt(Mid(FBuf, 4, 1)) : NeedFrameNS(3) = NeedFrameNS(1) + 4 : If NeedFrameNS(3) > 8 Then NeedFrameNS(3) = NeedFrameNS(3) - 8
                                    NeedFrameNS(2) = CInt(Mid(FBuf, 5, 1)) : NeedFrameNS(4) = NeedFrameNS(2) + 4 : If NeedFrameNS(4) > 8 Then NeedFrameNS(4) = NeedFrameNS(4) - 8
                                End If
                            End If
                            If Not NeedFrameNS(0) = -1 Then GoTo NextSide
                        Case 2 'EW
                            If NeedFrameEW(0) > 0 Then GoTo NextSide
                            If Not Mid(FBuf, 10, 2) = "00" Then
                                If NeedFrameEW(0) <= 0 Then
                                    NeedFrameEW(0) = -1 : NeedFrameEW(1) = CInt(Mid(FBuf, 10, 1)) : NeedFrameEW(3) = NeedFrameEW(1) + 4 : If NeedFrameEW(3) > 8 Then NeedFrameEW(3) = NeedFrameEW(3) - 8
                                    NeedFrameEW(2) = CInt(Mid(FBuf, 11, 1)) : NeedFrameEW(4) = NeedFrameEW(2) + 4 : If NeedFrameEW(4) > 8 Then NeedFrameEW(4) = NeedFrameEW(4) - 8
                                End If
                            End If
                            ' A "00" pair on N/S moves on to E/W, but a "00" pair on E/W drops the
                            ' whole row.
                            If Not NeedFrameEW(0) = -1 Then GoTo DontUse
                    End Select
                    Idy = 0 'Scan for valid dancers
                    For Idc = 1 To 8
                        ChkX(Idc) = 0 : ChkY(Idc) = 0 : ChkBase(Idc) = -1
                    Next
                    ' Only the needed slots are loaded, and ChkBase stays -1 elsewhere so matching
                    ' ignores those slots.
                    For Idc = 1 To 8
                        Select Case CheckSide
                            Case 1 'N/S
                                Select Case Idc 'Only check needed frames
                                    Case NeedFrameNS(1), NeedFrameNS(2), NeedFrameNS(3), NeedFrameNS(4)
                                    Case Else : GoTo NextSlot
                                End Select
                            Case 2 'EW
                                Select Case Idc 'Only check needed frames
                                    Case NeedFrameEW(1), NeedFrameEW(2), NeedFrameEW(3), NeedFrameEW(4)
                                    Case Else : GoTo NextSlot
                                End Select
                        End Select
                        ' A slot packs X in characters 1-4, Y in 5-8 and base in 9-10. The
                        ' inverted copy sets X to the old Y, Y to 4400 minus the old X, and moves
                        ' base by 8 modulo 32. So "0800120005" gives 800, 1200, 5 normally and
                        ' 1200, 3600, 13 inverted.
                        DancerCol = vds.Tables("Form").Rows(Idx)(Idc).ToString
                        ChkBase(Idc) = CInt(Mid(DancerCol, 9, 2))
                        Select Case FType
                            Case 0
                                ChkX(Idc) = CInt(Mid(DancerCol, 1, 4))
                                ChkY(Idc) = CInt(Mid(DancerCol, 5, 4))
                            Case 1 'Invert
                                ChkX(Idc) = CInt(Mid(DancerCol, 5, 4))
                                ChkY(Idc) = 5000 - CInt(Mid(DancerCol, 1, 4)) - 600
                                ChkBase(Idc) = ChkBase(Idc) + 8 : If ChkBase(Idc) > 31 Then ChkBase(Idc) = ChkBase(Idc) - 32
                        End Select

NextSlot:           Next
                    ' Each dancer pairs with the first loaded slot whose X, Y and base all equal
                    ' its own. The slot then stores its number followed by the dancer's frame text
                    ' in PosX or OutX.
                    For Idc = 1 To 8 'Match Frames
                        For Ids = 1 To 8
                            If Not ChkBase(Ids) = -1 Then
                                If StayX(Idc) = ChkX(Ids) And StayY(Idc) = ChkY(Ids) And StayBase(Idc) = ChkBase(Ids) Then
                                    Idy = Idy + 1
                                    Formation(Ids) = Mid(DclFrames(Idc), 1, 1)
                                    Select Case CheckSide
                                        Case 1 'N/S
                                            PosX(Ids) = CInt(Ids) & DclFrames(Idc)
                                        Case 2 'E/W
                                            OutX(Ids) = CInt(Ids) & DclFrames(Idc)
                                    End Select
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                    ' Four pairings accept the row. Formation(0) becomes an eight-character mask
                    ' of first frame characters, with "0" for empty slots.
                    If Idy = 4 Then 'Got all our frames?
                        FgIDX = CInt(DefID)
                        Formation(0) = "00000000"
                        For Ids = 1 To 8
                            If Not Formation(Ids) = "" Then Mid$(Formation(0), Ids, 1) = Formation(Ids)
                        Next
                        BaseFormation = vds.Tables("Form").Rows(Idx)(22).ToString
                        ' The first arrangement tag that agrees at every non-zero mask character,
                        ' and whose number appears in column 22, sets BaseBuf to that position. If
                        ' none qualifies, BaseBuf is "0".
                        For Idc = 1 To 6 'Setup our base formation
                            BaseBuf = GetArrTag(Idc)
                            For Ids = 1 To 8
                                If Not (Mid(Formation(0), Ids, 1) = "0") And Not (Mid(Formation(0), Ids, 1) = Mid(BaseBuf, Ids, 1)) Then GoTo NextArrTag
                            Next
                            For Ids = 1 To 6 'Match user formation to default map id
                                If CInt(Mid(BaseFormation, Ids, 1)) = Idc Then BaseBuf = CInt(Ids) : GoTo BaseFound
                            Next
NextArrTag:             Next
                        BaseBuf = "0" 'Not sure if this ever pops
BaseFound:              If ReturnID = True Then Return FgIDX 'Just Return the found formation id
                        Select Case CheckSide
                            Case 1 'N/S
                                ' The code is built from the three-digit ID, BaseBuf + 1, "000",
                                ' FType and "00", followed by the slot entries in slot order. With
                                ' ID 45, BaseBuf "2", FType 1 and PosX(3) = "312", it reads
                                ' "0453000100312".
                                NeedFrameNS(0) = FgIDX : SplitCodeStart = Format(FgIDX, "000") & CInt(BaseBuf) + 1 & "000" & FType & "00"
                                For Ids = 1 To 8
                                    If Not PosX(Ids) = "" Then SplitCodeStart = SplitCodeStart & PosX(Ids)
                                Next
                            Case 2 'E/W
                                NeedFrameEW(0) = FgIDX : SPLEnds = Format(FgIDX, "000") & CInt(BaseBuf) + 1 & "000" & FType & "00"
                                For Ids = 1 To 8
                                    If Not OutX(Ids) = "" Then SPLEnds = SPLEnds & OutX(Ids)
                                Next
                        End Select
                        ' Mode 0 waits for both sides, Mode 1 for E/W and Mode 2 for N/S.
                        Select Case Mode 'Exit if we have found our formations
                            Case 0 : If NeedFrameNS(0) > 0 And NeedFrameEW(0) > 0 Then GoTo DROut
                            Case 1 : If NeedFrameEW(0) > 0 Then GoTo DROut
                            Case 2 : If NeedFrameNS(0) > 0 Then GoTo DROut
                        End Select
                    End If
                    Select Case CheckSide
                        ' An unmatched side with FType 0 restarts the row at RetryInverted with
                        ' FType 1. In Mode 0 the N/S side defers to the E/W pass, which covers
                        ' either side missing, so each row is rotated at most once.
                        Case 1 : If NeedFrameNS(0) <= 0 And FType = 0 And Not (Mode = 0 And NeedFrameEW(0) <= 0) Then FType = 1 : GoTo RetryInverted
                        Case 2 : If (NeedFrameEW(0) <= 0 Or NeedFrameNS(0) <= 0) And FType = 0 Then FType = 1 : GoTo RetryInverted
                    End Select
                End If
NextSide:   Next
DontUse: Next
        ' Running out of rows returns -1 even when one side was found, and SplitCodeStart or
        ' SPLEnds may already hold that side's code.
        Return -1 'FormID not found
DROut:  If SPLShowState(False, False) = True Then Return 0 Else Return -1
    End Function

End Class
