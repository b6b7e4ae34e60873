Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Sub HexExCall()

        'Expands a given call string, expanding substitution macros (T-, S-, L-, C-, I-) within it.

        Dim yy As Integer, x As Integer, st As String = "", FS As String = "", MAction As String = ""
        Dim TS As String = "", Flags As String = "", LookAt As Integer
        Dim CK As Integer


        'This is the start of the loop to process the call string. Each ExpandedCall string is divided at its semi-
        'colons into actions for up to four dancers. The contents of each action string are examined and a flag string
        'is set up with numbers assigned for each defined procedure. Presence of a particular defined procedure in
        'the current string presets the expanded frames structure with the necessary data for that procedure which is
        'one of the stop or go, turn and file/reverse procedures. The pre-set routine for the current string is done
        'separately for up to four dancing positions. Subsequently a parse of the string is done and the sub carried
        'out for any defined macros (centre positions have displacement set to zero).

        On Error GoTo LastP

        'Clear off static (macro) frame structure data ready to expand call string.
        'Set start point.
        ExClear()
        For x = 0 To 12
            ExFrames(0, x, 0) = VLeft(x)
            ExFrames(0, x, 1) = VTop(x)
            ' VTag packs dancer number and facing as dancer*100 + facing, e.g. 1207 gives dancer
            ' 12 and facing 7; frame 0 of every slot starts from the current screen position.
            ExDancer(x) = CInt(Int(VTag(x) / 100))
            ExFrames(0, x, 2) = VTag(x) - (ExDancer(x) * 100)
        Next

        ' Shadow lead-in for the centre modes is prepared before any macro expands, so the macros
        ' build on it.
        If (HexMode > 1 And HexMode < 4) And CTShad <> 0 Then HexCTShadow()

        'Initialise CCPair string.
        CCPair = ""

        'For each expanded call string (one of four for each dancer).
        For yy = 1 To 6

            ' An empty action string adds no frames for that group.
            If CallAct(yy) <> "" Then

                'We need to know which dancer(s) are defined in each call string
                'so check the string for defined procedures and flag them
                'accordingly in the FlagStr array. If a P or a T is defined
                'then the ExDancer variable for that dancer will be set to
                'identify the user selected number. The resulting frame will be
                'exactly what is intended.

                'Clear number flags string.
                For x = 0 To 12 : ShellAct(x) = False : Next

                'CPair string contains a list of dancers to be moved in a
                'centre change.
                CPair = ""
                FS = ""

                'HexMode gives ct, ca and dm outputs.
                If HexMode > 1 Then

                    ' One digit per position 1-6; 0 means no action for that position.
                    FS = "000000"
                    For x = 1 To 4
                        MAction = Mid(CallAct(yy), x, 1)
                        ' An index above 6 means the partner slot is addressed, so actions 5 and 6
                        ' swap and the position comes from CTIndices(x + 4); an index of 0 drops
                        ' the action.
                        LookAt = CTIndices(x)
                        If LookAt > 6 Then
                            'If CTIndices(x) = 0 then the dancer is not defined in the call and
                            'another ExpandedCall string must contain the movement for that
                            'dancer.
                            Select Case MAction
                                Case "5"
                                    MAction = "6"
                                Case "6"
                                    MAction = "5"
                            End Select
                            LookAt = CTIndices(x + 4)
                        End If
                        If LookAt <> 0 Then Mid(FS, LookAt, 1) = MAction
                    Next
                    ' For actions above 4000, every position still 0 is filled with 4.
                    If Val(CallAct(yy)) > 4000 Then
                        For x = 1 To 6
                            If Mid(FS, x, 1) = "0" Then Mid(FS, x, 1) = "4"
                        Next
                    End If

                Else
                    ' Below mode 2 the action string is used directly as the flag string.
                    FS = CallAct(yy)
                End If

                ' A flag string above 400000, with first digit 4 or more, is a centre change; any
                ' other value only switches on plain forward progression.
                Select Case Val(FS)

                    ' 400000 => M*,0,0,0,0,M*
                    Case Is > 400000
                        For x = 1 To 6
                            If Mid(FS, x, 1) = "5" Then
                                ' CPair holds two-digit slot numbers: position 3 flagged 5 adds
                                ' "03", flagged 6 adds "09". CCPair collects the first two tag
                                ' characters of that position.
                                CPair = CPair & Format(x, "00")
                                CCPair = CCPair & Mid(VTag(x), 1, 2)
                            End If
                            If Mid(FS, x, 1) = "6" Then CPair = CPair & Format(x + 6, "00") : CCPair = CCPair & Mid(VTag(x + 6), 1, 2)
                        Next
                        ExMacroGetCouples(0)
                        ' Slot 0 start frame is read back from the screen after ExMacroGetCouples.
                        ExFrames(0, 0, 0) = VLeft(0)
                        ExFrames(0, 0, 1) = VTop(0)
                        ExFrames(0, 0, 2) = VTag(0) - (CInt(VTag(0) / 100) * 100)

                        'Else process each defined procedure where defined and
                        'use forward progression (1,0,0) where undefined macro.
                    Case Else
                        For x = 1 To 6
                            ' Flag 1 moves both the position and its partner six slots on.
                            If Mid(FS, x, 1) = "1" Then ShellAct(x) = True : ShellAct(x + 6) = True
                        Next

                End Select

                'Call each defined macro in the expanded call string CallStr
                CStep = 0
                ' Each macro letter consumes a fixed-width token: P 4, T 6, S 5, L 14, H 15, R 16,
                ' I 16, and C 6, or 17 when its fourth character is "*". The skip is one less than
                ' the width because Next adds one; any other character is passed over singly.
                For x = 1 To Len(CallStr(yy))
                    Select Case Mid(CallStr(yy), x, 1)
                        Case "P"
                            st = Mid(CallStr(yy), x, 4)
                            ' CStep is threaded through every macro so each one appends after the
                            ' previous.
                            CStep = ExMacroP(st, CStep)
                            x += 3
                        Case "T"
                            st = Mid(CallStr(yy), x, 6)
                            CStep = HexExMacroT(st, CStep)
                            x += 5
                        Case "L"
                            st = Mid(CallStr(yy), x, 14)
                            CStep = ExMacroL(st, CStep)
                            x += 13
                        Case "R"
                            st = Mid(CallStr(yy), x, 16)
                            CStep = ExMacroR(st, CStep)
                            x += 15
                        Case "S"
                            st = Mid(CallStr(yy), x, 5)
                            CStep = ExMacroS(st, CStep)
                            x += 4
                        Case "H"
                            st = Mid(CallStr(yy), x, 15)
                            CStep = ExMacroH(st, CStep)
                            x += 14
                        Case "C"
                            If Mid(CallStr(yy), x + 3, 1) = "*" Then
                                st = Mid(CallStr(yy), x, 17)
                            Else
                                st = Mid(CallStr(yy), x, 6)
                            End If
                            CStep = ExMacroC(st, CStep)
                            x += Len(st) - 1
                        Case "I"
                            st = Mid(CallStr(yy), x, 16)
                            CStep = ExMacroZ(st, CStep)
                            x += 15
                    End Select
                Next

            End If
        Next

        'Shadow - HexMode must be 2 or 3.
        'Adjust flags by transferring ct to da and thence to ex + 4.
        If CTShad <> 0 And HexMode > 1 And HexMode < 4 Then
            For yy = 1 To 8
                ' Copying from the last frame downwards moves every frame four places later
                ' without overwriting frames not yet copied.
                For x = CallLen To 0 Step -1
                    ExFrames(x + 4, CTIndices(yy), 2) = ExFrames(x, CTIndices(yy), 2)
                    ExFrames(x + 4, CTIndices(yy), 0) = ExFrames(x, CTIndices(yy), 0)
                    ExFrames(x + 4, CTIndices(yy), 1) = ExFrames(x, CTIndices(yy), 1)
                Next
            Next
            For yy = 1 To 8
                ' Frames 269-272 are copied into frames 0-3, then reset to tag -1 so they are
                ' empty for the next call.
                For x = 269 To 272
                    ExFrames(x - 269, CTIndices(yy), 2) = ExFrames(x, CTIndices(yy), 2)
                    ExFrames(x - 269, CTIndices(yy), 0) = ExFrames(x, CTIndices(yy), 0)
                    ExFrames(x - 269, CTIndices(yy), 1) = ExFrames(x, CTIndices(yy), 1)
                Next
            Next
            For yy = 1 To 8
                For x = 269 To 272
                    ExFrames(x, CTIndices(yy), 2) = -1
                    ExFrames(x, CTIndices(yy), 0) = 0
                    ExFrames(x, CTIndices(yy), 1) = 0
                Next
            Next
            'Increment call length by four for ca's and make slot for final move
            CallLen += 4
        End If
        'Shadow - end

        ' This is the closing actions for the new 4-move call string.
        If HexMode < 2 And HexShad <> 0 Then HexShadow()
        ExComplete(12)
        Select Case HexMode
            Case 2, 3
                HexCTAdjust()
            Case 4, 5
                ' Only dancers that moved between two frames are tested; one bad frame beeps and
                ' leaves before ExStart, so the call is not run.
                For CK = 1 To CallLen
                    For x = 1 To 6
                        If (ExFrames(CK, x, 0) <> ExFrames(CK - 1, x, 0)) Or (ExFrames(CK, x, 1) <> ExFrames(CK - 1, x, 1)) Then
                            Select Case HexMode
                                Case 4
                                    ' Mode 4 rejects a move into the square between 2900 and 3500
                                    ' on both axes.
                                    If ExFrames(CK, x, 0) > 2900 And ExFrames(CK, x, 0) < 3500 Then
                                        If ExFrames(CK, x, 1) > 2900 And ExFrames(CK, x, 1) < 3500 Then VBeep(1) : Exit Sub
                                    End If
                                Case 5
                                    ' Mode 5 rejects a move outside 1500-5500 on either axis.
                                    If ExFrames(CK, x, 0) < 1500 Or ExFrames(CK, x, 0) > 5500 Then VBeep(1) : Exit Sub
                                    If ExFrames(CK, x, 1) < 1500 Or ExFrames(CK, x, 1) > 5500 Then VBeep(1) : Exit Sub
                            End Select
                        End If
                    Next
                Next
        End Select
        ' The second If sits inside the first, so the reset to 0 only happens when FlipCode was
        ' added and the sum is exactly 4.
        If HexMode < 2 And FlipCode > 0 Then Flipped += FlipCode : If Flipped = 4 Then Flipped = 0
        If HexMode > 3 Then

        End If
        ' Step counter and orientation tolerance are reset before frames are played.
        CStep = 0
        OrientTolerance = False
        ExStart()

        Exit Sub

LastP:
        Resume Next
    End Sub

    Sub HexShadow()

        Dim x As Integer, y As Integer
        Dim BDA As OleDbDataAdapter, BDAp As OleDbDataAdapter
        Dim BDSet As DataSet, BDTab As DataSet
        Dim SXX(12) As Integer, SCT As Integer
        Dim x1(12) As Integer, x2(12) As Integer, SYY(12) As Integer
        Dim SQLCom As String = "", SForm As String
        BDSet = New DataSet
        BDTab = New DataSet

        On Error GoTo LastP

        ' Each of columns 1-12 holds a slot position as four X digits then four Y digits.
        SQLCom = "SELECT FormID, CTText FROM HexForms WHERE FormID = " & HexShad & ";"
        BDAp = New OleDbDataAdapter(SQLCom, Connection)
        BDAp.Fill(BDTab, "HexShad")
        SCT = BDTab.Tables("HexShad").Rows(0).Item(1)
        SQLCom = "SELECT * FROM HexForms WHERE FormID = " & HexShad & ";"
        BDA = New OleDbDataAdapter(SQLCom, Connection)
        BDA.Fill(BDSet, "Forms")
        For x = 1 To 12
            SForm = BDSet.Tables("Forms").Rows(0).Item(x).ToString
            Select Case Flipped
                Case 0
                    ' Each Flipped value is one more quarter turn of the 6400-unit floor: with
                    ' Flipped 1, (1000,2000) becomes (2000,5400).
                    SXX(x) = Mid(SForm, 1, 4)
                    SYY(x) = Mid(SForm, 5, 4)
                Case 1
                    SXX(x) = Mid(SForm, 5, 4)
                    SYY(x) = 6400 - CInt(Mid(SForm, 1, 4))
                Case 2
                    SXX(x) = 6400 - CInt(Mid(SForm, 1, 4))
                    SYY(x) = 6400 - CInt(Mid(SForm, 5, 4))
                Case 3
                    SXX(x) = 6400 - CInt(Mid(SForm, 5, 4))
                    SYY(x) = Mid(SForm, 1, 4)
            End Select
            ' Offset from the current position to the shadow position.
            x1(x) = SXX(x) - ExFrames(0, x, 0)
            x2(x) = SYY(x) - ExFrames(0, x, 1)
        Next
        CallLen += 4
        For y = 1 To 12
            ' Existing frames are moved four later and shifted by the offset, so the call runs
            ' from the shadow position.
            For x = CallLen - 4 To 1 Step -1
                ExFrames(x + 4, y, 2) = ExFrames(x, y, 2)
                ExFrames(x + 4, y, 0) = ExFrames(x, y, 0) + x1(y)
                ExFrames(x + 4, y, 1) = ExFrames(x, y, 1) + x2(y)
            Next
            For x = 1 To 4
                ExFrames(x, y, 2) = ExFrames(0, y, 2)
                ' Frames 1-4 walk to the shadow position in quarter steps; Fix truncates, so an
                ' offset of 1003 reaches only 1000 at frame 4 and jumps 3 at frame 5.
                ExFrames(x, y, 0) = ExFrames(x - 1, y, 0) + Fix(x1(y) / 4)
                ExFrames(x, y, 1) = ExFrames(x - 1, y, 1) + Fix(x2(y) / 4)
            Next
        Next

        Exit Sub

LastP:
        Resume Next
    End Sub

    Sub HexGetFormation()

        Dim SQLCom As String, BDA As OleDbDataAdapter
        Dim x As Integer, y As Integer, Q As Integer
        Dim XCood(12) As Integer
        Dim YCood(12) As Integer
        Dim Divid(12) As String
        Dim VChk As String = "", Done2 As Boolean, d As String = "", FFA As Boolean
        Dim FRecall(12) As Integer, CKRecall(12) As Integer
        Dim TKRecall(12) As Integer
        Dim NumRecall(12) As String
        Dim Col(12) As Integer
        Dim FormFacing(12) As Integer
        Dim TSC As New DataSet
        SQLCom = ""

        On Error GoTo LastP

        ' Manual mode compares against frame 273 instead of the screen positions.
        If Msg = "ManualMode" Then FFA = True : Msg = ""
        If RMode > 0 Then Exit Sub
        If HexFindFlag > 0 Then EndForm = Math.Abs(HexGetTurn(0, 0))
        SQLCom = "SELECT * FROM HexForms WHERE FormID = " & EndForm & ";"
        BDA = New OleDbDataAdapter(SQLCom, Connection)
        BDA.Fill(TSC, "Forms")

        MvInOut = 0
        VChk = TSC.Tables("Forms").Rows(0).Item(5).ToString
        d = TSC.Tables("Forms").Rows(0).Item(6).ToString
        ' MvInOut becomes 1 only when columns 5 and 6 share an X above 4400 and column 5's Y minus
        ' column 6's Y is less than 1300.
        If CInt(Mid(VChk, 1, 4)) = CInt(Mid(d, 1, 4)) Then
            If CInt(Mid(VChk, 1, 4)) > 4400 Then
                If (CInt(Mid(VChk, 5, 4)) - CInt(Mid(d, 5, 4))) < 1300 Then MvInOut = 1
            End If
        End If

        If Flipped = -1 Then Flipped = 0
        y = Flipped
        ' Orientations from Flipped up to 3 are tried until all twelve slots match.
        Do
            For x = 1 To 12
                VChk = TSC.Tables("Forms").Rows(0).Item(x).ToString
                FormFacing(x) = Mid(VChk, 9, 2)
                Select Case y
                    Case 0
                        XCood(x) = Mid(VChk, 1, 4)
                        YCood(x) = Mid(VChk, 5, 4)
                    Case 1
                        XCood(x) = Mid(VChk, 5, 4)
                        YCood(x) = 6400 - CInt(Mid(VChk, 1, 4))
                        ' Facing counts run 0-31, eight per quarter turn, wrapped: 28 turned once
                        ' gives 36, then 4.
                        FormFacing(x) = FormFacing(x) + 8
                        If FormFacing(x) > 31 Then FormFacing(x) = FormFacing(x) - 32
                    Case 2
                        XCood(x) = 6400 - CInt(Mid(VChk, 1, 4))
                        YCood(x) = 6400 - CInt(Mid(VChk, 5, 4))
                        FormFacing(x) = FormFacing(x) + 16
                        If FormFacing(x) > 31 Then FormFacing(x) = FormFacing(x) - 32
                    Case 3
                        XCood(x) = 6400 - CInt(Mid(VChk, 5, 4))
                        YCood(x) = Mid(VChk, 1, 4)
                        FormFacing(x) = FormFacing(x) + 24
                        If FormFacing(x) > 31 Then FormFacing(x) = FormFacing(x) - 32
                End Select
            Next

            If FFA = True Then
                For x = 1 To 12
                    FRecall(x) = ExFrames(273, x, 0)
                    CKRecall(x) = ExFrames(273, x, 1)
                    TKRecall(x) = ExFrames(273, x, 2)
                    NumRecall(x) = ExDancer(x)
                    Col(x) = 0
                    ShapeIds(x) = 0
                Next
            Else
                For x = 1 To 12
                    FRecall(x) = VLeft(x)
                    CKRecall(x) = VTop(x)
                    TKRecall(x) = Mid(VTag(x), 3, 2) : NumRecall(x) = Mid(VTag(x), 1, 2) : Col(x) = 0
                    ShapeIds(x) = 0
                Next
            End If
            For x = 1 To 12
                For Q = 1 To 12
                    ' A slot matches on equal facing and both coordinates within 100; the first
                    ' match wins.
                    If FormFacing(x) = TKRecall(Q) Then
                        If (XCood(x)) >= (FRecall(Q) - 100) And (XCood(x)) <= FRecall(Q) + 100 Then
                            If (YCood(x)) >= (CKRecall(Q) - 100) And (YCood(x)) <= CKRecall(Q) + 100 Then
                                Col(x) = Q : ShapeIds(Q) = x
                                ' The new tag is the matched dancer number plus the two-digit
                                ' facing, e.g. "07" and 12 give "0712".
                                Divid(x) = NumRecall(Q) & Format$(FormFacing(x), "00")
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next
            'Main tool for sorting out whether the current formation is valid ie a permutation of the known
            'start formation or head repeats or sides repeat etc.

            HexState = ""
            For x = 1 To 12
                ' Done2 is set only when no slot is left unmatched.
                If Col(x) = 0 Then Exit For Else If x = 12 Then Done2 = True
            Next

            If Done2 = True Then Exit Do
            y += 1
            If y > 3 Then
                ' The message is suppressed while HexMRun is set.
                If HexMRun = False Then VBeep(2) : Msg = "Could not identify end formation." : CallMessage(1, 2, 2, "HexGetFormation", "")
                Exit Sub
            End If
        Loop
        For x = 1 To 12
            VLeft(x) = XCood(x)
            VTop(x) = YCood(x)
            VTag(x) = Divid(x)
            ' HexState gets one rotation code for each of the first six slots.
            If x < 7 Then HexState = HexState & HexGetRotNum(Mid(Divid(x), 1, 2))
        Next
        HexSetFasrLabs("F")
        HexSetRotState(TSC.Tables("Forms").Rows(0).Item(26).ToString)

        HexForm = EndForm
        HexMode = 0
        HexCTSet()
        HexZStart()
        GrdZActives.Visibility = Windows.Visibility.Hidden
        If HexCCol(16) = 2 Then HexCCol(16) = 1
        SelectForm(HexForm)
        HexGetActives(HexForm)
        HexSyncLabs("")
        ActCode = HexGetActCode()
        ListCalls(HexForm)
        CheckOuts(HexForm)
        CallBlock = False
        MState = HexSetRoutine(HexForm, 0)

        Exit Sub

LastP:
        Resume Next
    End Sub

    Public Function HexGetRotName(ByVal Num As String) As String

        'This takes the number of a tool rotation (expressed as a string) and returns the name
        'of the rotation eg "1516" (tool 3). Reverse of the GetRotNum function.

        On Error Resume Next
        ' Accepts both the letter and the two-digit form for 10-12; anything else gives "".
        Select Case Num
            Case Is = "1" : Return ("1113")
            Case Is = "2" : Return ("2123")
            Case Is = "3" : Return ("1516")
            Case Is = "4" : Return ("2526")
            Case Is = "5" : Return ("1214")
            Case Is = "6" : Return ("2224")
            Case Is = "7" : Return ("1311")
            Case Is = "8" : Return ("2321")
            Case Is = "9" : Return ("1615")
            Case Is = "A", Is = "10" : Return ("2625")
            Case Is = "B", Is = "11" : Return ("1412")
            Case Is = "C", Is = "12" : Return ("2422")
            Case Else : Return ("")
        End Select
    End Function

    Function HexGetDancer(ByVal txt As String) As Integer

        On Error Resume Next

        ' Letters map as A = 10, B = 11, C = 12, matching the codes of HexGetRotNum. An empty
        ' string makes Asc fail, and Resume Next leaves the result 0.
        If Not IsNumeric(txt) Then
            HexGetDancer = Asc(txt) - 55
        Else
            HexGetDancer = CInt(txt)
        End If

    End Function

    Function HexGetRotNum(ByVal Num As String) As String

        'This takes the first two digits of a tool rotation name (expressed as a string) and returns the number of the
        'rotation as a single character string. Reverse of the function GetRotName.

        On Error Resume Next

        ' Returns 1-9 or A-C, so every rotation fits in one character of HexState.
        Select Case Num
            Case Is = "11" : Return ("1")
            Case Is = "21" : Return ("2")
            Case Is = "15" : Return ("3")
            Case Is = "25" : Return ("4")
            Case Is = "12" : Return ("5")
            Case Is = "22" : Return ("6")
            Case Is = "13" : Return ("7")
            Case Is = "23" : Return ("8")
            Case Is = "16" : Return ("9")
            Case Is = "26" : Return ("A")
            Case Is = "14" : Return ("B")
            Case Is = "24" : Return ("C")
            Case Else : Return ("")
        End Select
    End Function

End Class
