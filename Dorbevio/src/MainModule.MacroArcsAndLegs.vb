' Builds motion frame by frame in the shared ExFrames table, indexed by step, element, and slot (0
' = x, 1 = y, 2 = heading on a 32-unit circle, π/16 per unit), for the elements flagged in
' ShellAct. Each macro parses a fixed-width command string and reads every active element's state
' at its start step. It then writes one new step per frame through the shared MacStep counter and
' returns the last step written, so the caller can start the next macro there. ExMacroC and
' ExMacroH sweep elements along arcs, ExMacroLineLeg moves them in a straight line, and ExMacroS
' only adjusts CDist. Element 0's frames are passed to ExMacroCPlace as they are produced. ExRound
' and ExComplete adjust frames that already exist.
Option Strict Off
Option Explicit On

Partial Module MainModule

    ''' <summary>
    ''' Snaps x and y of elements 1 through dcrs at step stp to a multiple of 100; element 0 and the
    ''' heading are untouched. CInt rounds halves to even, so 1250 becomes 1200 while 1350 becomes
    ''' 1400.
    ''' </summary>
    Public Sub ExRound(stp As Integer, dcrs As Integer)
        Dim i As Integer

        On Error Resume Next

        For i = 1 To dcrs
            ExFrames(stp, i, 0) = CInt(ExFrames(stp, i, 0) / 100) * 100
            ExFrames(stp, i, 1) = CInt(ExFrames(stp, i, 1) / 100) * 100
        Next

    End Sub

    ''' <summary>
    ''' Any entry at steps 1 to CallLen whose heading is -1 takes x, y and heading from the same
    ''' element one step earlier. Steps go in ascending order, so a run of -1 entries is filled from
    ''' the last real entry; step 0 is never filled, so a -1 there is carried forward.
    ''' </summary>
    Public Sub ExComplete(Dcrs As Integer)
        Dim i As Integer
        Dim j As Integer

        For i = 1 To CallLen
            For j = 1 To Dcrs
                If ExFrames(i, j, 2) = -1 Then
                    ExFrames(i, j, 0) = ExFrames(i - 1, j, 0)
                    ExFrames(i, j, 1) = ExFrames(i - 1, j, 1)
                    ExFrames(i, j, 2) = ExFrames(i - 1, j, 2)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Arc macro: rotates every active element about a centre by dvecx heading units over CmdLen
    ''' frames after step Stp, turning headings along the way. Characters 2-3 hold the signed turn
    ''' and the last three hold the frame count. A 17-character command also gives a radius (5-8)
    ''' and an angle (9-14) that place a separate centre for each element; any other length uses the
    ''' shared centre chosen by DcNum.
    ''' </summary>
    Public Function ExMacroC(CmdStr As String, Stp As Integer) As Integer

        Dim OwnCentre As Boolean
        Dim FromX As Integer, FromY As Integer, Step1Rad As Single
        Dim Step2 As Single
        Dim i As Integer, j As Integer, dvecx As Integer
        Dim sx() As Integer, sy() As Integer
        Dim sypos() As Single, tst() As Integer
        Dim Rad As Single, ddx As Integer, ddy As Integer
        Dim dvec() As Integer, RadSpc() As Single
        Dim StepJump As Single, OldDir As Single
        Dim jumph As Integer, Step0 As Integer

        ReDim dvec(DcNum)
        ReDim sx(DcNum)
        ReDim sy(DcNum)
        ReDim RadSpc(DcNum)
        ReDim tst(DcNum)
        ReDim sypos(DcNum)

        On Error Resume Next
        ' MacStep and CmdLen are module state; under On Error Resume Next a failed parse skips the
        ' assignment, so CmdLen keeps the value left by the previous macro.
        MacStep = Stp
        dvecx = Mid(CmdStr, 2, 2)
        CmdLen = Right(CmdStr, 3)
        ' Heading units per frame; dvecx 8 over 16 frames gives 0.5.
        StepJump = Math.Abs(dvecx) / CmdLen
        Select Case Len(CmdStr)
            Case 6
                OwnCentre = False
            Case 17
                OwnCentre = True
        End Select

        Step0 = MacStep

        For i = 0 To DcNum
            If ShellAct(i) = True Then
                FromX = ExFrames(Step0, i, 0)
                FromY = ExFrames(Step0, i, 1)
                tst(i) = ExFrames(Step0, i, 2)

                ' All four quadrant branches equal centre = element + RadSpc·(−sin θ, −cos θ) with
                ' θ = tst·π/16 − Step1Rad, the same vector ExMacroLineLeg uses. Centres carry a
                ' +300 offset that is removed whenever a position is derived from them. A heading
                ' outside 0..31 matches no branch and leaves the centre at 0.
                If OwnCentre = True Then
                    RadSpc(i) = Mid(CmdStr, 5, 4)
                    Step1Rad = Mid(CmdStr, 9, 6)
                    Select Case tst(i)
                        Case 0 To 7
                            Rad = tst(i) / 16 * Math.PI - Step1Rad
                            sx(i) = CInt(Int(FromX + RadSpc(i) * Math.Sin(Rad) * -1)) + 300
                            sy(i) = CInt(Int(FromY + RadSpc(i) * Math.Cos(Rad) * -1)) + 300
                        Case 8 To 15
                            Rad = (tst(i) - 8) / 16 * Math.PI - Step1Rad
                            sx(i) = CInt(Int(FromX + RadSpc(i) * Math.Cos(Rad) * -1)) + 300
                            sy(i) = CInt(Int(FromY + RadSpc(i) * Math.Sin(Rad))) + 300
                        Case 16 To 23
                            Rad = (tst(i) - 16) / 16 * Math.PI - Step1Rad
                            sx(i) = CInt(Int(FromX + RadSpc(i) * Math.Sin(Rad))) + 300
                            sy(i) = CInt(Int(FromY + RadSpc(i) * Math.Cos(Rad))) + 300
                        Case 24 To 31
                            Rad = (tst(i) - 24) / 16 * Math.PI - Step1Rad
                            sx(i) = CInt(Int(FromX + RadSpc(i) * Math.Cos(Rad))) + 300
                            sy(i) = CInt(Int(FromY + RadSpc(i) * Math.Sin(Rad) * -1)) + 300
                    End Select
                Else
                    ' The shared centre is set only for DcNum 8 or 12; other values leave it at 0.
                    Select Case DcNum
                        Case 8
                            sx(i) = 2500
                            sy(i) = 2500
                        Case 12
                            sx(i) = 3500
                            sy(i) = 3500
                    End Select
                End If

                dvec(i) = tst(i)

                ddx = sx(i) - FromX - 300
                ddy = sy(i) - FromY - 300

                ' The parsed radius is replaced by each element's actual distance to the centre,
                ' so each element keeps its own radius.
                RadSpc(i) = Math.Sqrt((ddx ^ 2) + (ddy ^ 2))

                ' sypos is the angle of the element-to-centre vector, folded into [0, 2π) by
                ' quadrant. Frames are written as centre minus (cos, sin)·radius, so angle sypos
                ' reproduces the start point. An element sitting on the centre matches no branch
                ' and keeps sypos 0 with radius 0, so it stays put.
                Select Case ddy
                    Case 0
                        Select Case ddx
                            Case Is > 0
                                sypos(i) = 0
                            Case Is < 0
                                sypos(i) = Math.PI
                        End Select
                    Case Is > 0
                        Select Case ddx
                            Case 0
                                sypos(i) = Math.PI / 2
                            Case Is > 0
                                sypos(i) = Math.Atan(ddy / ddx)
                            Case Is < 0
                                sypos(i) = Math.PI + Math.Atan(ddy / ddx)
                        End Select
                    Case Is < 0
                        Select Case ddx
                            Case 0
                                sypos(i) = Math.PI * 1.5
                            Case Is > 0
                                sypos(i) = (Math.PI * 2) + Math.Atan(ddy / ddx)
                            Case Is < 0
                                sypos(i) = Math.PI + Math.Atan(ddy / ddx)
                        End Select
                End Select
            End If
        Next

        ' OldDir starts at half a step and gains StepJump each frame; each time it reaches the
        ' next whole number jumph, the heading moves one unit. With StepJump 0.5 the totals are
        ' 0.75, 1.25, 1.75, 2.25…, so the heading turns on frames 2, 4, 6 and so on, 8 times in 16
        ' frames. It turns at most once per frame because jumph rises by one at most.
        jumph = 1
        OldDir = StepJump / 2
        For i = 1 To CmdLen
            MacStep = MacStep + 1
            OldDir = OldDir + StepJump
            For j = 0 To DcNum
                If ShellAct(j) = True Then
                    ' The angle runs from sypos to sypos + dvecx·π/16 at the last frame. A
                    ' positive dvecx raises the angle while lowering the heading number.
                    Step2 = sypos(j) + (Math.PI * i / CmdLen / 2) * dvecx / 8

                    ' Position is the centre minus the truncated radius vector, with the +300
                    ' offset removed.
                    ExFrames(MacStep, j, 0) = Int(sx(j) - Fix(Math.Cos(Step2) * RadSpc(j))) - 300
                    ExFrames(MacStep, j, 1) = Int(sy(j) - Fix(Math.Sin(Step2) * RadSpc(j))) - 300

                    If OldDir < jumph Then
                        ExFrames(MacStep, j, 2) = ExFrames(MacStep - 1, j, 2)
                    Else
                        ' A single ±32 wraps the heading back into 0..31.
                        dvec(j) = dvec(j) - (1 * Math.Sign(dvecx))
                        If dvec(j) > 31 Then dvec(j) = dvec(j) - 32
                        If dvec(j) < 0 Then dvec(j) = dvec(j) + 32

                        ExFrames(MacStep, j, 2) = dvec(j)
                    End If

                    If j = 0 Then ExMacroCPlace(ExFrames(MacStep, j, 0), ExFrames(MacStep, j, 1), ExFrames(MacStep, j, 2))
                End If
            Next
            ' This is tested after all elements, so every element turns on the same frames.
            If OldDir >= jumph Then jumph = jumph + 1
        Next

        ' The last frame is snapped to multiples of 100, and its heading is set exactly to start
        ' heading minus dvecx (3 − 8 = −5 → 27), overriding the per-frame count. With CmdLen 0 the
        ' loop is skipped and this block rewrites step Stp itself.
        For j = 0 To DcNum
            If ShellAct(j) = True Then
                ExFrames(MacStep, j, 0) = CInt(ExFrames(MacStep, j, 0) / 100) * 100
                ExFrames(MacStep, j, 1) = CInt(ExFrames(MacStep, j, 1) / 100) * 100
                dvec(j) = tst(j) - dvecx

                If dvec(j) < 0 Then
                    dvec(j) = dvec(j) + 32
                End If
                If dvec(j) > 31 Then
                    dvec(j) = dvec(j) - 32
                End If
                ExFrames(MacStep, j, 2) = dvec(j)
                If j = 0 Then ExMacroCPlace(ExFrames(MacStep, j, 0), ExFrames(MacStep, j, 1), ExFrames(MacStep, j, 2))
            End If
        Next

        Return MacStep

    End Function

    ''' <summary>
    ''' For step1 and then step2, stores the midpoint of elements c1 and c2 in c1's entry of rows
    ''' 271 and 272. c1 and c2 are single-digit indices taken from cpr. The coordinates carry the
    ''' +300 offset used for centres in ExMacroC.
    ''' </summary>
    Public Sub ExMacroCCenter(cpr As String, step1 As Integer, step2 As Integer)
        Dim stp As Integer, c1 As Integer, c2 As Integer
        Dim dx1 As Integer, dy1 As Integer, dx2 As Integer, dy2 As Integer
        Dim p1 As Integer, p2 As Integer, np As Integer

        On Error Resume Next
        c1 = Mid(cpr, 1, 1)
        c2 = Mid(cpr, 2, 1)

        For stp = 0 To 1
            If stp = 0 Then np = step1 Else np = step2
            dx1 = ExFrames(np, c1, 0)
            dy1 = ExFrames(np, c1, 1)
            dx2 = ExFrames(np, c2, 0)
            dy2 = ExFrames(np, c2, 1)
            p1 = ExFrames(np, c1, 2)
            If stp = 1 Then
                p2 = ExFrames(np, c2, 2)
                ' Averages on the 32-unit circle: when headings are more than 15 apart, the short
                ' way round crosses 0, so the plain average is turned half a circle (2 and 20 give
                ' 11 − 16 = −5, then 27). Otherwise the Integer assignment rounds halves to even,
                ' so 4 and 5 give 4. Row 271 keeps c1's own heading.
                If Math.Abs(p2 - p1) > 15 Then
                    p1 = CInt((p1 + p2) / 2) - 16
                    If p1 < 0 Then p1 = p1 + 32
                Else
                    p1 = (p1 + p2) / 2
                End If
            End If

            Dim dc1x As Integer, dc1y As Integer
            ' The midpoint is the larger coordinate minus half the gap, truncated: 1000 and 1500
            ' give 1500 − 250 + 300 = 1550.
            dc1x = Int(Math.Abs((dx2 - dx1) * 0.5))
            dc1y = Int(Math.Abs((dy2 - dy1) * 0.5))
            If dx2 > dx1 Then
                ExFrames(271 + stp, c1, 0) = dx2 - dc1x + 300
            Else
                ExFrames(271 + stp, c1, 0) = dx1 - dc1x + 300
            End If
            If dy2 > dy1 Then
                ExFrames(271 + stp, c1, 1) = dy2 - dc1y + 300
            Else
                ExFrames(271 + stp, c1, 1) = dy1 - dc1y + 300
            End If

            ExFrames(271 + stp, c1, 2) = p1

        Next

    End Sub

    ''' <summary>
    ''' Moves every active element LineVec units along its heading turned by DRad, split evenly over
    ''' Steps frames, with headings unchanged, and returns the last step written. It starts from the
    ''' current MacStep, not from a passed step.
    ''' </summary>
    Public Function ExMacroLineLeg(LineVec As Integer, Steps As Integer, DRad As Single) As Integer

        Dim Step0 As Integer
        Dim DistX() As Integer, DistY() As Integer, Tst() As Integer, Rad As Single
        Dim i As Integer, j As Integer, Influx() As Single, Inflys() As Single

        ReDim DistX(DcNum)
        ReDim DistY(DcNum)
        ReDim Tst(DcNum)
        ReDim Influx(DcNum)
        ReDim Inflys(DcNum)

        ' The ExMacroOver label is reached only through an error, since Return exits first; its
        ' Resume Next continues after the failing statement.
        On Error GoTo ExMacroOver
        Step0 = MacStep
        For i = 0 To DcNum
            If ShellAct(i) = True Then
                Tst(i) = ExFrames(Step0, i, 2)
                ' All four branches give the per-frame vector (LineVec/Steps)·(−sin θ, −cos θ)
                ' with θ = Tst·π/16 − DRad. Heading 0, DRad 0, LineVec 1000 and Steps 4 give (0,
                ' −250). A heading outside 0..31 leaves the vector 0.
                Select Case Tst(i)
                    Case 0 To 7
                        Rad = Tst(i) / 16 * Math.PI - DRad
                        Influx(i) = LineVec * Math.Sin(Rad) * -1 / Steps
                        Inflys(i) = LineVec * Math.Cos(Rad) * -1 / Steps
                    Case 8 To 15
                        Rad = (Tst(i) - 8) / 16 * Math.PI - DRad
                        Influx(i) = LineVec * Math.Cos(Rad) * -1 / Steps
                        Inflys(i) = LineVec * Math.Sin(Rad) / Steps
                    Case 16 To 23
                        Rad = (Tst(i) - 16) / 16 * Math.PI - DRad
                        Influx(i) = LineVec * Math.Sin(Rad) / Steps
                        Inflys(i) = LineVec * Math.Cos(Rad) / Steps
                    Case 24 To 31
                        Rad = (Tst(i) - 24) / 16 * Math.PI - DRad
                        Influx(i) = LineVec * Math.Cos(Rad) / Steps
                        Inflys(i) = LineVec * Math.Sin(Rad) * -1 / Steps
                End Select
            End If
        Next
        For j = 1 To Steps
            MacStep = MacStep + 1
            For i = 0 To DcNum
                If ShellAct(i) = True Then
                    ' Each frame is the start step plus the increment times j, not the previous
                    ' frame plus the increment, so rounding does not build up; Int floors toward
                    ' negative infinity.
                    ExFrames(MacStep, i, 0) = ExFrames(Step0, i, 0) + CInt(Int(Influx(i) * j))
                    ExFrames(MacStep, i, 1) = ExFrames(Step0, i, 1) + CInt(Int(Inflys(i) * j))
                    ExFrames(MacStep, i, 2) = ExFrames(Step0, i, 2)
                    If i = 0 Then ExMacroCPlace(ExFrames(MacStep, i, 0), ExFrames(MacStep, i, 1), ExFrames(MacStep, i, 2))
                End If
            Next
        Next

        Return MacStep

ExMacroOver:
        Resume Next

    End Function

    ''' <summary>
    ''' Curved macro: turns each active element by StepJump heading units over CmdLen frames around
    ''' its own centre, which lies Cradius away at its heading angle plus Step1Dir. The radius is
    ''' drawn in by up to a tenth along the way, and the function returns the last step written.
    ''' Character 2 sets StepJump (a lower-case letter counts from 'a' = 0, a digit counts eights),
    ''' 3-6 the radius, 7-12 the angle and the last three the frame count.
    ''' </summary>
    Public Function ExMacroH(CmdStr As String, Stp As Integer) As Integer

        Dim DistX() As Single, DistY() As Single, DistW() As Single
        Dim DirDir As Integer, StepJump As Integer
        Dim Dist As Single, TstA As Single, Step1Dir As Single
        Dim Step0 As Integer, FromY As Integer
        Dim Step2B As Single, Step2A As Single, Cradius As Integer, i As Integer, j As Integer
        Dim OldDir() As Integer, dvec() As Integer, FromX As Integer
        Dim dd As Integer, tst As Single

        ReDim OldDir(DcNum)
        ReDim dvec(DcNum)
        ReDim DistX(DcNum)
        ReDim DistY(DcNum)
        ReDim DistW(DcNum)

        On Error Resume Next
        MacStep = Stp
        If IsNumeric(Mid(CmdStr, 2, 1)) = False Then
            StepJump = Asc(Mid(CmdStr, 2, 1)) - 97
        Else
            StepJump = Int(Mid(CmdStr, 2, 1)) * 8
        End If
        CmdLen = Right(CmdStr, 3)
        Step2A = StepJump / CmdLen
        Cradius = Mid(CmdStr, 3, 4)
        Step1Dir = Mid(CmdStr, 7, 6)
        ' Exactly π/2, or a failed parse, matches neither case and leaves DirDir 0: no rotation
        ' and no heading change.
        Select Case Step1Dir
            Case Is < Math.PI * 0.5
                DirDir = -1
            Case Is > Math.PI * 0.5
                DirDir = 1
        End Select

        Step0 = MacStep
        For i = 0 To DcNum
            If ShellAct(i) = True Then
                FromX = ExFrames(Step0, i, 0)
                FromY = ExFrames(Step0, i, 1)
                OldDir(i) = ExFrames(Step0, i, 2)
                dvec(i) = OldDir(i)
                ' Heading to angle: π·(2 − h/16), so heading 0 gives 2π, folded to 0, and heading
                ' 8 gives 1.5π.
                TstA = Math.PI * (2 - (OldDir(i) / 16))
                If TstA >= 2 * Math.PI Then TstA = TstA - (2 * Math.PI)
                DistW(i) = TstA + Step1Dir
                If DistW(i) >= 2 * Math.PI Then DistW(i) = DistW(i) - (2 * Math.PI)
                Select Case DistW(i)
                    Case 0
                        DistX(i) = FromX - Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY + 300
                    ' In the open ranges the centre is element − (cos, sin)·Cradius plus the +300
                    ' offset. The frame loop adds (cos, sin)·radius back, so the sweep starts on
                    ' the element.
                    Case Is < Math.PI * 0.5
                        DistX(i) = FromX - Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY - Math.Sin(DistW(i)) * Cradius + 300
                    Case Math.PI * 0.5
                        DistX(i) = FromX + 300
                        DistY(i) = FromY - Math.Sin(DistW(i)) * Cradius + 300
                    Case Is < Math.PI
                        DistX(i) = FromX - Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY - Math.Sin(DistW(i)) * Cradius + 300
                    Case Math.PI
                        DistX(i) = FromX + Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY + 300
                    Case Is < Math.PI * 1.5
                        DistX(i) = FromX - Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY - Math.Sin(DistW(i)) * Cradius + 300
                    Case Math.PI * 1.5
                        DistX(i) = FromX + 300
                        DistY(i) = FromY + Math.Sin(DistW(i)) * Cradius + 300
                    Case Is < 2 * Math.PI
                        DistX(i) = FromX - Math.Cos(DistW(i)) * Cradius + 300
                        DistY(i) = FromY - Math.Sin(DistW(i)) * Cradius + 300
                End Select
            End If
        Next

        dd = 1
        Dist = Step2A / 2

        For j = 1 To CmdLen
            MacStep = MacStep + 1
            Dist = Dist + Step2A
            For i = 0 To DcNum
                If ShellAct(i) = True Then
                    ' The angle sweeps StepJump·π/16 in total, in the direction of DirDir.
                    Step2B = DistW(i) + (Math.PI * j / CmdLen / 16) * StepJump * DirDir
                    ' The radius shrinks by |sin(π·j·StepJump/(8·CmdLen))|·Cradius/10. For
                    ' StepJump 8 this rises from 0 to a tenth half-way and returns to 0, so
                    ' Cradius 1000 gives 900 at mid-arc.
                    tst = Math.Abs(Math.Sin(Math.PI * j / CmdLen * StepJump / 8) * Cradius * 0.1)
                    ExFrames(MacStep, i, 0) = DistX(i) + Fix(Math.Cos(Step2B) * (Cradius - tst)) - 300
                    ExFrames(MacStep, i, 1) = DistY(i) + Fix(Math.Sin(Step2B) * (Cradius - tst)) - 300
                    ' Headings turn as in ExMacroC: Dist starts at half of Step2A and gains Step2A
                    ' per frame, and each crossing of the whole number dd moves the heading one
                    ' unit against DirDir.
                    If Dist < dd Then
                        ExFrames(MacStep, i, 2) = ExFrames(MacStep - 1, i, 2)
                    Else
                        dvec(i) = dvec(i) - (1 * DirDir)
                        If dvec(i) > 31 Then dvec(i) = dvec(i) - 32
                        If dvec(i) < 0 Then dvec(i) = dvec(i) + 32
                        ExFrames(MacStep, i, 2) = dvec(i)
                    End If

                    If i = 0 Then ExMacroCPlace(ExFrames(MacStep, i, 0), ExFrames(MacStep, i, 1), ExFrames(MacStep, i, 2))
                End If
            Next
            If Dist >= dd Then
                dd = dd + 1
            End If
        Next

        ' Final frame: positions are snapped to multiples of 100 and the heading is set to start
        ' minus StepJump·DirDir, with one ±32 wrap.
        For i = 0 To DcNum
            If ShellAct(i) = True Then
                dvec(i) = OldDir(i) - (StepJump * DirDir)
                If dvec(i) < 0 Then
                    dvec(i) = dvec(i) + 32
                End If
                If dvec(i) > 31 Then
                    dvec(i) = dvec(i) - 32
                End If
                ExFrames(MacStep, i, 0) = CInt(ExFrames(MacStep, i, 0) / 100) * 100
                ExFrames(MacStep, i, 1) = CInt(ExFrames(MacStep, i, 1) / 100) * 100
                ExFrames(MacStep, i, 2) = dvec(i)
                If i = 0 Then ExMacroCPlace(ExFrames(MacStep, i, 0), ExFrames(MacStep, i, 1), ExFrames(MacStep, i, 2))
            End If
        Next

        Return MacStep

    End Function

    ''' <summary>
    ''' A '+' or '−' in character 2 changes the shared CDist by 100, only if the result stays within
    ''' 300..900, so 900 with '+' stays 900; any other character leaves it. Appends one frame where
    ''' element 0 repeats its previous position and heading; other elements' entries for that step
    ''' are not written here.
    ''' </summary>
    Public Function ExMacroS(CmdStr As String, Stp As Integer) As Integer

        Dim Dist As Integer, DistChanger As Integer, DestStep As Integer
        Dim OldDir As Integer

        On Error Resume Next
        MacStep = Stp
        Dist = Right(CmdStr, 3)
        DestStep = MacStep
        OldDir = ExFrames(MacStep, 0, 2)
        Select Case Mid(CmdStr, 2, 1)
            Case "+"
                DistChanger = 100
            Case "-"
                DistChanger = -100
        End Select
        MacStep = MacStep + 1
        If CDist + DistChanger >= 300 And CDist + DistChanger <= 900 Then CDist = CDist + DistChanger
        ExFrames(MacStep, 0, 0) = ExFrames(MacStep - 1, 0, 0)
        ExFrames(MacStep, 0, 1) = ExFrames(MacStep - 1, 0, 1)
        ExFrames(MacStep, 0, 2) = OldDir

        ExMacroCPlace(ExFrames(MacStep, 0, 0), ExFrames(MacStep, 0, 1), OldDir)
        Return MacStep

    End Function

End Module
