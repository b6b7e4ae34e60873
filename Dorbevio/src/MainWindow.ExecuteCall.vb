' Builds the position frames for the current set of calls and then hands them to AutoCall or
' ExStart. ExCall seeds frame 0 from the current slot positions, or calls ExRelocateFromNormal
' when a split code names a form other than SquForm; that function reseeds frame 0 itself and
' returns the split form's four active slots. ExCall then filters each CallAct entry to those
' slots and decides which slots act. It feeds every CallStr token to its ExMacro handler, chaining
' the returned step counter, then pads partial-move frames, runs ExComplete and updates the flow
' bookkeeping. Both routines work on shared window state such as ExFrames, ExDancer, ShellAct,
' CPair and CallLen.
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Sub ExCall()
        Dim xm As Integer
        Dim FirstCall As Boolean = True
        Dim c1 As Integer
        Dim q As Boolean = False
        Dim c As String
        Dim RedP As Integer
        Dim RedD As Integer
        Dim RedL As Integer
        Dim h As Integer
        Dim r As String = ""
        Dim m As String
        Dim ShadowForm As String = ""
        Dim xa As Boolean
        Dim FormID As Integer
        ' Snapshot of ShellAct taken by a J token and restored by K; it lives outside the call
        ' loop, so a K can restore a snapshot taken during an earlier call.
        Dim prevAct(8) As Boolean
        c = ""
        m = ""

        ' FlowOverOff is run through Dispatcher.Invoke so it executes on the window's UI thread
        ' before any frames are built.
        If FlowOn = 1 Then
            FlowCtOver("", 0)
            Dispatcher.Invoke(New ExDelegate(AddressOf FlowOverOff))
        End If

        ' Any runtime error below jumps to ErrorHandler, which resumes after the failing
        ' statement, so a bad CInt or Mid conversion leaves its variable unchanged and the build
        ' carries on.
        On Error GoTo ErrorHandler

        ' MsgCode 6666 switches to per-slot activation (up to eight flags in CallAct), 9999 sets
        ' FormID to -1 so the split block is bypassed; MsgCode is consumed by resetting it to 0.
        Select Case MsgCode
            Case 6666 : q = True
            Case 9999 : FormID = -1
        End Select

        MsgCode = 0
        CallBlock = True
        m = ""

        ' The second character of ActCode picks the start (3) or end (4) split code. A 7-character
        ' code holds four active-slot digits then a 3-digit form id; a longer one holds the form
        ' id first and slot digits at 11, 14, 17 and 20. Any other length leaves m empty and
        ' FormID 0.
        If FormID <> -1 Then
            If SplitCodeStart <> "" Or SPLEnds <> "" Then
                Select Case Mid(ActCode, 2, 1)
                    Case "3"
                        Select Case Len(SplitCodeStart)
                            Case 7
                                m = Mid(SplitCodeStart, 1, 4)
                                FormID = Mid(SplitCodeStart, 5, 3)
                            Case Is > 7
                                m = Mid(SplitCodeStart, 11, 1) & Mid(SplitCodeStart, 14, 1) & Mid(SplitCodeStart, 17, 1) & Mid(SplitCodeStart, 20, 1)
                                FormID = Mid(SplitCodeStart, 1, 3)
                        End Select
                    Case "4"
                        Select Case Len(SPLEnds)
                            Case 7
                                m = Mid(SPLEnds, 1, 4)
                                FormID = Mid(SPLEnds, 5, 3)
                            Case Is > 7
                                m = Mid(SPLEnds, 11, 1) & Mid(SPLEnds, 14, 1) & Mid(SPLEnds, 17, 1) & Mid(SPLEnds, 20, 1)
                                FormID = Mid(SPLEnds, 1, 3)
                        End Select
                End Select

                ' ExRelocateFromNormal clears and reseeds frame 0 itself and returns the
                ' active-slot string, so the normal seeding below must be skipped.
                If SPLMode = False And FormID <> SquForm Then
                    m = ExRelocateFromNormal(SquForm, FormID)
                    GoTo SkipInit
                End If
            End If
        End If

        ' Only ZModes 0 and 5 start from cleared frames; other modes keep the frames already
        ' built.
        If ZMode = 0 Or ZMode = 5 Then
            ExClear()
            Select Case SPLMode
                Case False
                    ' A tag packs a code in its hundreds and a value in its low two digits: 1203
                    ' gives ExDancer 12 and frame value 3.
                    For h = 0 To 8
                        ExFrames(0, h, 0) = VLeft(h)
                        ExFrames(0, h, 1) = VTop(h)
                        ExDancer(h) = Int(VTag(h) / 100)
                        ExFrames(0, h, 2) = VTag(h) - (ExDancer(h) * 100)
                    Next h
                Case True
                    For h = 0 To 8
                        ExFrames(0, h, 0) = PLeft(h)
                        ExFrames(0, h, 1) = PTop(h)
                        ExDancer(h) = Int(PTag(h) / 100)
                        ExFrames(0, h, 2) = PTag(h) - (ExDancer(h) * 100)
                    Next
            End Select
        End If

SkipInit:
        ' CCPair and CMBlock accumulate over all eight calls, so they are cleared once here;
        ' CustMoves survives only in ZMode 6.
        LastDcrs = GetActiveDcrs("")
        CCPair = ""
        CMBlock = ""
        If ZMode <> 6 Then CustMoves = ""

        For xm = 1 To 8
            If CallAct(xm) <> "" Then

                ' Each CallAct digit other than 0 or 4 is zeroed unless m holds its position or
                ' position plus 4. For m = 1256 and CallAct 1111, positions 3 and 4 find neither
                ' 3/7 nor 4/8, giving 1100. A call reduced to 0000 jumps to NextCall, skipping the
                ' flow update too.
                If m <> "" Then
                    For RedP = 1 To 4
                        If Mid(CallAct(xm), RedP, 1) <> "0" And Mid(CallAct(xm), RedP, 1) <> "4" Then
                            For RedD = 1 To 4
                                If CInt(Mid(m, RedD, 1)) = RedP Or CInt(Mid(m, RedD, 1)) = RedP + 4 Then GoTo ClearL
                            Next RedD
                            Mid(CallAct(xm), RedP, 1) = "0"
                            If CallAct(xm) = "0000" Then GoTo NextCall
                        End If
ClearL:
                    Next RedP
                End If

                ' xa records whether a token already reported this call to FlowCtOver; ShellAct is
                ' rebuilt for every call.
                xa = False
                For RedP = 0 To 8
                    ShellAct(RedP) = False
                Next
                Select Case q
                    Case False
                        CPair = ""
                        CMBlock = ""
                        ' Above 4000 the call is paired: digit 5 at position p adds slot p, digit
                        ' 6 adds slot p+4 to CPair, with their ExDancer codes going to CCPair.
                        ' Otherwise digit 1 at p activates slots p and p+4, so 1010 activates 1,
                        ' 5, 3 and 7.
                        Select Case CInt(CallAct(xm))
                            Case Is > 4000
                                For RedP = 1 To 4
                                    If Mid(CallAct(xm), RedP, 1) = "5" Then CPair = CPair & RedP : CCPair = CCPair & ExDancer(RedP)
                                    If Mid(CallAct(xm), RedP, 1) = "6" Then CPair = CPair & RedP + 4 : CCPair = CCPair & ExDancer(RedP + 4)
                                Next RedP
                                ' The first and last slot of CPair are added to CMBlock when their
                                ' CMActs digit names a different mode.
                                If ZMode = 5 Or ZMode = 6 Then
                                    RedD = Mid(CPair, 1, 1)
                                    FormID = Right(CPair, 1)
                                    If ZMode = 5 Or ZMode = 6 Then
                                        If CInt(Mid(CMActs, RedD, 1)) <> ZMode Then CMBlock = CMBlock & RedD
                                        If CInt(Mid(CMActs, FormID, 1)) <> ZMode Then CMBlock = CMBlock & FormID
                                    End If
                                End If
                                ExMacroGetCouples(0)
                                ExFrames(0, 0, 0) = VLeft(0)
                                ExFrames(0, 0, 1) = VTop(0)
                                ExFrames(0, 0, 2) = VTag(0) - (CInt(VTag(0) / 100) * 100)
                                ExDancer(0) = CInt(VTag(0) / 100)
                            Case Else
                                For RedP = 1 To 4
                                    If Mid(CallAct(xm), RedP, 1) = "1" Then ShellAct(RedP) = True : ShellAct(RedP + 4) = True
                                Next RedP
                        End Select
                    Case True
                        ' In 6666 mode each CallAct character maps straight to its own slot, and
                        ' CPair stays empty.
                        CPair = ""
                        For RedP = 1 To 8
                            If Mid(CallAct(xm), RedP, 1) = "1" Then ShellAct(RedP) = True
                        Next RedP
                End Select

                ' Partial-move modes drop every slot whose CMActs digit names another mode,
                ' overriding both branches above.
                If ZMode = 5 Or ZMode = 6 Then
                    For RedP = 1 To 8
                        If CInt(Mid(CMActs, RedP, 1)) <> ZMode Then ShellAct(RedP) = False
                    Next RedP
                End If

                If IsCustom = 1 Then SetCustomMoves(xm)

                CStep = 0
                For h = 1 To Len(CallStr(xm))
                    Select Case Mid(CallStr(xm), h, 1)
                        Case "P"
                            c = Mid(CallStr(xm), h, 4)
                            CStep = ExMacroP(c, CStep)
                            ' In flow mode P reports only when its 3-digit field exceeds 8 and L
                            ' only above 900, while T and R always report, passing their numeric
                            ' field negated.
                            If FlowOn = 1 And CInt(Mid(c, 2, 3)) > 8 Then xa = True : FlowCtOver(CallAct(xm), 0)
                            h = h + 3
                        Case "T"
                            c = Mid(CallStr(xm), h, 6)
                            CStep = ExMacroT(c, CStep)
                            If FlowOn = 1 Then xa = True : FlowCtOver(CallAct(xm), CInt(Mid(c, 2, 2)) * -1)
                            h = h + 5
                        Case "L"
                            c = Mid(CallStr(xm), h, 14)
                            CStep = ExMacroL(c, CStep)
                            If FlowOn = 1 And CInt(Mid(c, 2, 4)) > 900 Then xa = True : FlowCtOver(CallAct(xm), 0)
                            h = h + 13
                        Case "R"
                            c = Mid(CallStr(xm), h, 16)
                            CStep = ExMacroR(c, CStep)
                            If FlowOn = 1 Then xa = True : FlowCtOver(CallAct(xm), CInt(Mid(c, 3, 3)) * -1)
                            h = h + 15
                        Case "S"
                            c = Mid(CallStr(xm), h, 5)
                            CStep = ExMacroS(c, CStep)
                            h = h + 4
                        Case "H"
                            c = Mid(CallStr(xm), h, 15)
                            CStep = ExMacroH(c, CStep)
                            ' The 6-character field from position 7 compared with 1.5707964 gives
                            ' -8 or +8 times the digit at position 2. An exactly equal value
                            ' reports nothing and leaves xa False, so the call is reported after
                            ' the loop.
                            If FlowOn = 1 Then
                                Select Case CSng(Mid(c, 7, 6))
                                    Case Is < 1.5707964F
                                        xa = True : FlowCtOver(CallAct(xm), CInt(Mid(c, 2, 1)) * -8)
                                    Case Is > 1.5707964F
                                        xa = True : FlowCtOver(CallAct(xm), CInt(Mid(c, 2, 1)) * 8)
                                End Select
                            End If
                            h = h + 14
                        Case "C"
                            ' A C token is 17 characters when its fourth is * and 6 otherwise; h
                            ' advances by the length actually read.
                            If Mid(CallStr(xm), h + 3, 1) = "*" Then c = Mid(CallStr(xm), h, 17) Else c = Mid(CallStr(xm), h, 6)
                            CStep = ExMacroC(c, CStep)
                            h = h + Len(c) - 1
                        Case "I"
                            c = Mid(CallStr(xm), h, 16)
                            CStep = ExMacroZ(c, CStep)
                            h = h + 15
                        ' J saves ShellAct, reads two slot digits and a 2-digit amount times 10,
                        ' then calls SetCPair for each digit that is xm or its partner (digit ±4),
                        ' with +amount first and -amount second. For xm 2 and J2605, CPair 26
                        ' gives SetCPair(2, 50), then 6's partner 2 rewrites CPair to 22 and gives
                        ' SetCPair(2, -50). An unrelated digit sets CustBlock to it and its
                        ' partner.
                        Case "J"
                            For RedP = 0 To 8 : prevAct(RedP) = ShellAct(RedP) : Next RedP
                            CPair = Mid(CallStr(xm), h + 1, 2)
                            RedD = CInt(Mid(CallStr(xm), h + 3, 2)) * 10
                            CustBlock = ""
                            For RedP = 1 To 2
                                c1 = Mid(CPair, RedP, 1)
                                If c1 > 4 Then RedL = c1 - 4 Else RedL = c1 + 4
                                If c1 = xm Or RedL = xm Then
                                    If RedL = xm Then Mid(CPair, RedP, 1) = RedL
                                    SetCPair(xm, RedD * (3 - (RedP * 2)))
                                Else
                                    CustBlock = c1 & RedL
                                End If
                            Next RedP
                            h = h + 7
                        ' K ends a J section: pairing and block are cleared and ShellAct returns
                        ' to the last J snapshot.
                        Case "K"
                            CPair = "" : CustBlock = ""
                            For RedP = 0 To 8 : ShellAct(RedP) = prevAct(RedP) : Next RedP
                    End Select
                Next
            End If

            ' A call that no token reported still goes to FlowCtOver with 0; this line lies
            ' outside the non-empty check, so it repeats that test.
            If FlowOn = 1 And Not xa And CallAct(xm) <> "" Then FlowCtOver(CallAct(xm), 0)
NextCall:
        Next xm

        ' The partial length is CallLen times a two-digit twelfths field of CMActs, truncated:
        ' CallLen 48 with field 06 gives 24. Frames 25 to 48 of this mode's slots then copy the
        ' previous frame, holding those slots still. ZMode 6 finally takes the longer partial
        ' length as CallLen.
        If ZMode = 5 Or ZMode = 6 Then
            Select Case ZMode
                Case 5
                    CMLen(1) = Int((CallLen * CInt(Mid(CMActs, 9, 2))) / 12)
                Case 6
                    CMLen(2) = Int((CallLen * CInt(Mid(CMActs, 11, 2))) / 12)
            End Select
            If CMLen(ZMode - 4) <> CallLen Then
                For RedP = CMLen(ZMode - 4) + 1 To CallLen
                    For RedD = 1 To 8
                        If CInt(Mid(CMActs, RedD, 1)) = ZMode Then
                            ExFrames(RedP, RedD, 0) = ExFrames(RedP - 1, RedD, 0)
                            ExFrames(RedP, RedD, 1) = ExFrames(RedP - 1, RedD, 1)
                            ExFrames(RedP, RedD, 2) = ExFrames(RedP - 1, RedD, 2)
                        End If
                    Next RedD
                Next RedP
            End If
            If ZMode = 6 Then
                If CMLen(1) > CMLen(2) Then
                    CallLen = CMLen(1)
                Else
                    CallLen = CMLen(2)
                End If
            End If
        End If

        If ZMode <> 5 Then
            ExComplete(8)
        End If

        ' Slots 1 to 4 whose final frame matches frame 0 in position and value clear the FlowOver
        ' entry their ExDancer code selects; other codes change nothing.
        If FlowOn = 1 Then
            For RedP = 1 To 4
                If ExFrames(0, RedP, 2) = ExFrames(CallLen, RedP, 2) Then
                    If ExFrames(0, RedP, 0) = ExFrames(CallLen, RedP, 0) And ExFrames(0, RedP, 1) = ExFrames(CallLen, RedP, 1) Then
                        Select Case ExDancer(RedP)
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
            Next RedP
        End If

        ' Exec 12 only rebuilds the formation from the finished frames, and ZModes 1 to 5 return
        ' without starting anything.
        If Exec = 12 Then
            GetFormation()
            Exit Sub
        End If

        Select Case ZMode
            Case 1 To 5 : Exit Sub
        End Select

        If HexMode = -1 And FlowOn > 0 Then FlowSetCalls("")

        ' FlowCheck hands control to AutoCall with Exec reset; otherwise ExStart takes the built
        ' frames.
        If FlowCheck = True Then
            Exec = 0
            AutoCall()
        Else
            ExStart()
        End If

        Exit Sub


ErrorHandler:

        Resume Next
    End Sub

    ''' <summary>
    ''' FormID is the current form and DefID the split form, as ExCall passes them. The returned
    ''' string holds the split form's active slots, which ExCall uses to filter CallAct.
    ''' </summary>
    Private Function ExRelocateFromNormal(FormID As Integer, DefID As Integer) As String
        Dim h, RedP, RedL As Integer
        Dim TForm As String = ""
        Dim TForm2 As String = ""
        Dim c As String = ""
        Dim pos As String = ""
        Dim pl() As Integer = New Integer(8) {}
        Dim pt() As Integer = New Integer(8) {}
        Dim pd() As Integer = New Integer(8) {}
        Dim pv() As Integer = New Integer(8) {}
        Dim BCode As Integer

        ' Errors are skipped statement by statement, so an unreadable GetFormData result leaves a
        ' slot unplaced instead of aborting.
        On Error Resume Next

        Select Case Mid(ActCode, 2, 1)
            Case "3" : BCode = 11
            Case "4" : BCode = 12
        End Select

        ' The first two digits of the split form's BCode entry are extended by their partners,
        ' adding 4 and wrapping past 8, so 12 becomes 1256.
        TForm = GetFormData(DefID, BCode)
        For h = 1 To 2
            RedL = CInt(Mid(TForm, h, 1)) + 4
            If RedL > 8 Then RedL -= 8
            TForm &= RedL
        Next h

        TForm2 = GetFormData(FormID, BCode)
        For h = 1 To 2
            RedP = CInt(Mid(TForm2, h, 1)) + 4
            If RedP > 8 Then RedP -= 8
            TForm2 &= RedP
        Next h

        ' Positions are captured before ExClear wipes the frames.
        For h = 1 To 8
            pl(h) = VLeft(h)
            pt(h) = VTop(h)
            pd(h) = CInt(VTag(h) / 100)
            pv(h) = VTag(h) - (pd(h) * 100)
        Next h

        ExClear()

        ' Each current slot h is matched through its GetFormData entry against the split form's
        ' entries for the active slots. The first match moves h's position, code and value there,
        ' and pv(h) = -1 marks h as placed.
        For h = 1 To 8
            pos = GetFormData(FormID, h)
            For RedP = 1 To 4
                RedL = CInt(Mid(TForm, RedP, 1))
                c = GetFormData(DefID, RedL)
                If pos = c Then
                    ExFrames(0, RedL, 0) = pl(h)
                    ExFrames(0, RedL, 1) = pt(h)
                    ExDancer(RedL) = pd(h)
                    ExFrames(0, RedL, 2) = pv(h)
                    pv(h) = -1
                    Exit For
                End If
            Next RedP
        Next h

        ' TForm2 becomes the slots absent from TForm in ascending order, so 1256 leaves 3478.
        TForm2 = ""
        For RedP = 1 To 8
            For RedL = 1 To 4
                If CInt(Mid(TForm, RedL, 1)) = RedP Then GoTo Skip1
            Next RedL
            TForm2 &= RedP
Skip1:
        Next RedP

        ' Unplaced slots fill the first four of those remaining slots in order, each taken slot
        ' being set to 0.
        For h = 1 To 8
            If pv(h) <> -1 Then
                For RedP = 1 To 4
                    RedL = CInt(Mid(TForm2, RedP, 1))
                    If RedL <> 0 Then
                        ExFrames(0, RedL, 0) = pl(h)
                        ExFrames(0, RedL, 1) = pt(h)
                        ExDancer(RedL) = pd(h)
                        ExFrames(0, RedL, 2) = pv(h)
                        pv(h) = -1
                        Mid(TForm2, RedP, 1) = "0"
                        Exit For
                    End If
                Next RedP
            End If
        Next h

        Return TForm

    End Function

End Class
