' Turns compact macro command strings into per-step dancer placements in the shared ExFrames
' table, indexed by step, dancer and 0/1/2 for x, y and facing. Facings count 32 to a full turn
' and are wrapped back into 0..31. The macro routines start from the step passed in, advance the
' shared MacStep counter, write only dancers whose ShellAct flag is set, hand dancer 0's new
' placement to ExMacroCPlace, and return the last step written. GetMacroZ builds from two
' placements the string that ExMacroZ reads, and ExMacroGetCouples narrows the set to slot 0 at
' the midpoint of the pair named in CPair. Every routine uses an error handler that resumes at the
' next statement.
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Speech

Partial Module MainModule

    ''' <summary>
    ''' Rolls dancers round a circle. CmdStr holds the flag digit at char 2, the signed facing
    ''' change scf at chars 3-5, gencycls at 6-9, the radius at 10-13 and the total step budget in
    ''' the last three chars.
    ''' </summary>
    Function ExMacroR(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        ' If the flag digit fails to parse, the error handler skips the assignment, so all three
        ' flags stay off.
        Dim Rbits As String = "000"
        Dim UseWheel, UseOldWheel As Boolean
        Dim MaxStep As Integer
        Dim LStart As Boolean
        Dim angrad, angl As Single
        Dim gencycls As Integer
        Dim dcstring() As String
        Dim CentreX(), CentreY(), PSTD() As Single
        Dim StX(), StY(), StartFra(), VF() As Integer
        Dim StartStep, Lind, scf, CopyNum As Integer
        Dim udscn As Single
        Dim StartRad As Integer
        Dim tempcy As Single
        Dim SF, tx, ty As Integer

        ' Sized DcNum + 1 because dancer indices run from 0 to DcNum inclusive.
        ReDim StX(DcNum) : ReDim StY(DcNum) : ReDim StartFra(DcNum)
        ReDim VF(DcNum) : ReDim dcstring(DcNum) : ReDim CentreX(DcNum)
        ReDim CentreY(DcNum) : ReDim PSTD(DcNum)

        On Error GoTo bug
        MacStep = Stp

        Rbits = ExMacroGetRBits(CInt(Mid(CmdStr, 2, 1)))
        If Mid(Rbits, 1, 1) = "1" Then UseWheel = True
        If Mid(Rbits, 2, 1) = "1" Then LStart = True
        If Mid(Rbits, 3, 1) = "1" Then UseOldWheel = True
        If LStart = True Then angl = PI
        scf = CInt(Mid(CmdStr, 3, 3))
        gencycls = CInt(Mid(CmdStr, 6, 4))
        StartRad = CInt(Mid(CmdStr, 10, 4))
        MaxStep = CInt(Right(CmdStr, 3))
        If UseOldWheel = False And gencycls > 0 Then
            ' Whole hundreds of gencycls give the step count for a leading line leg: 350 gives 3,
            ' and 50 gives 0, which means no leg.
            Lind = Int(gencycls / 100)
            If Lind Then ExMacroLineLeg(gencycls, Lind, angl)
        End If
        'If not enough length for cycle on wheel do that first
        If UseWheel Then
            ' With UseWheel the step count depends only on the turn size, so scf = 8 gives 12
            ' steps.
            CopyNum = CInt(Abs(scf) * 1.5)
        Else
            ' Arc length in units of 100, counting scf as a share of 32 facings: radius 400 and
            ' scf 8 give 400*2*PI/100*8/32, about 6.28, so 6 steps.
            CopyNum = Abs(Int(StartRad * 2 * 3.141592653589793 / 100 * scf / 32))
        End If
        'if enough time left to copy whole cycle
        If UseOldWheel = False And Lind > 0 And CopyNum <> (MaxStep - Lind) Then
            'cycle on wheel
            CopyNum = MaxStep - Lind
        End If
        ' Angle per step, with 16 facing units equal to PI: scf 8 over 16 steps gives PI/32 a
        ' step, a quarter turn in all.
        angrad = Abs(scf) / 16 * PI / CopyNum
        ' Facing units per step, which may be a fraction; scf 8 over 16 steps gives 0.5.
        udscn = Abs(scf / CopyNum)
        ' Taken after any leading line leg, so the circle starts from whatever step MacStep then
        ' holds.
        StartStep = MacStep
        For ty = 0 To DcNum
            'Begin copying cycle
            If ShellAct(ty) Then
                ' The 300 offset is added here and removed again when each rotated frame is
                ' written.
                StX(ty) = ExFrames(StartStep, ty, 0) + 300
                StY(ty) = ExFrames(StartStep, ty, 1) + 300
                StartFra(ty) = ExFrames(StartStep, ty, 2)
                VF(ty) = StartFra(ty)
                dcstring(ty) = CStr(ExDancer(ty))
                ' Only StartFra is flipped by a half turn; VF keeps the unflipped facing, so the
                ' per-step turning below counts from the dancer's real facing.
                If LStart Then
                    StartFra(ty) = StartFra(ty) + 16
                    If StartFra(ty) > 31 Then StartFra(ty) = StartFra(ty) - 32
                End If
                ' The sign of scf sets which side of the dancer the centre lies on. When scf is 0
                ' neither case matches and PSTD stays 0.
                Select Case Sign(scf)
                    Case -1
                        PSTD(ty) = (StartFra(ty) / 16 * PI) * -1
                    Case 1
                        PSTD(ty) = ((StartFra(ty) - 16) / 16 * PI) * -1
                End Select
                ' The centre lies StartRad away from the start along angle PSTD. The rotation
                ' below subtracts the same vector, so the first position matches the start.
                CentreX(ty) = CSng(StX(ty) + Fix(Cos(PSTD(ty)) * StartRad))
                CentreY(ty) = CSng(StY(ty) + Fix(Sin(PSTD(ty)) * StartRad))
            End If
        Next
        SF = 1
        ' Starting half a step in spreads the facing changes evenly: with udscn 0.5 the running
        ' total reaches 1 at tx = 2, then 2 at tx = 4, giving one turn unit every two steps.
        tempcy = udscn / 2
        For tx = 1 To CopyNum
            'This shifts the center of rotation and copies the cycle
            MacStep = MacStep + 1
            tempcy = tempcy + udscn
            For ty = 0 To DcNum
                If ShellAct(ty) Then
                    ' Each frame rotates the dancer about the centre (CentreX, CentreY) by angrad*tx. At
                    ' tx = 0 the expression gives back the starting point, and the 300 added at
                    ' StX is taken off again here.
                    ExFrames(MacStep, ty, 0) = CentreX(ty) - Fix(StartRad * Cos(PSTD(ty) - (angrad * tx * Sign(scf)))) - 300
                    ExFrames(MacStep, ty, 1) = CentreY(ty) - Fix(StartRad * Sin(PSTD(ty) - (angrad * tx * Sign(scf)))) - 300
                    ' A facing unit is added only on steps where the running total has passed the
                    ' next whole number SF.
                    If tempcy >= SF Then
                        VF(ty) = VF(ty) + 1 * Sign(scf)
                        If VF(ty) < 0 Then VF(ty) = VF(ty) + 32
                        If VF(ty) > 31 Then VF(ty) = VF(ty) - 32
                        ExFrames(MacStep, ty, 2) = VF(ty)
                    Else
                        ' Otherwise the facing is carried over unchanged from the previous step.
                        ExFrames(MacStep, ty, 2) = ExFrames(MacStep - 1, ty, 2)
                    End If
                    If ty = 0 Then ExMacroCPlace(ExFrames(MacStep, 0, 0), ExFrames(MacStep, 0, 1), ExFrames(MacStep, 0, 2))
                End If
            Next
            ' SF moves on only after every dancer is done, so all dancers turn on the same steps.
            If tempcy >= SF Then SF = SF + 1
        Next
        For ty = 0 To DcNum
            'This rotates the frames to match original orientation
            If ShellAct(ty) Then
                ' The last step is set outright to the start facing plus scf, wrapped once, so the
                ' result does not depend on how the per-step turns rounded.
                VF(ty) = StartFra(ty) + scf
                If VF(ty) < 0 Then VF(ty) = VF(ty) + 32
                If VF(ty) > 31 Then VF(ty) = VF(ty) - 32
                ' Adding 16 again cancels the earlier LStart flip of StartFra, so the net result
                ' is the original facing plus scf.
                If LStart Then
                    VF(ty) = VF(ty) + 16
                    If VF(ty) > 31 Then VF(ty) = VF(ty) - 32
                End If
                ExFrames(MacStep, ty, 2) = VF(ty)
                If ty = 0 Then ExMacroCPlace(ExFrames(MacStep, 0, 0), ExFrames(MacStep, 0, 1), VF(0))
            End If
        Next
        'If we started on the wheel, then finish off on the wheel
        If UseOldWheel = True And gencycls > 0 Then
            Lind = CInt(gencycls / 100)
            ' The trailing line leg gets whatever steps remain of MaxStep after the circle, not
            ' the hundreds of gencycls.
            If Lind <> (MaxStep - CopyNum) Then Lind = (MaxStep - CopyNum)
            If Lind Then ExMacroLineLeg(gencycls, Lind, angl)
        End If
        For ty = 0 To DcNum
            If ShellAct(ty) Then
                'round off every frame placement for good measure
                '(just in case)
                ExFrames(MacStep, ty, 0) = CInt(ExFrames(MacStep, ty, 0) / 100) * 100
                ExFrames(MacStep, ty, 1) = CInt(ExFrames(MacStep, ty, 1) / 100) * 100
            End If
        Next
        Return MacStep

' Reached only through On Error. It skips the failing statement and carries on.
bug:    Resume Next

    End Function

    ''' <summary>
    ''' Spells the flag digit 1-7 as three binary characters: UseWheel, LStart, UseOldWheel. Any
    ''' other value gives all flags off.
    ''' </summary>
    Function ExMacroGetRBits(ByVal bits As Integer) As String

        On Error Resume Next
        Select Case bits

            Case 1
                Return "001"
            Case 2
                Return "010"
            Case 3
                Return "011"
            Case 4
                Return "100"
            Case 5
                Return "101"
            Case 6
                Return "110"
            Case 7
                Return "111"
            Case Else
                Return "000"

        End Select

    End Function

    ''' <summary>
    ''' Runs a line leg. CmdStr holds the distance at chars 2-5, a signed six-character angle at
    ''' 6-11 and the step count in the last three chars.
    ''' </summary>
    Function ExMacroL(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        On Error Resume Next

        MacStep = Stp
        Dim n As Integer
        Dim inpang As Single
        Dim cylreq, cl As Integer
        cylreq = CInt(Mid(CmdStr, 2, 4))
        inpang = CSng(Mid(CmdStr, 6, 6))
        n = CInt(Right(CmdStr, 3))
        ExMacroLineLeg(cylreq, n, inpang)
        For cl = 0 To DcNum
            If ShellAct(cl) Then
                ' After the leg, the final positions of active dancers are snapped to multiples of
                ' 100.
                ExFrames(MacStep, cl, 0) = CInt(ExFrames(MacStep, cl, 0) / 100) * 100
                ExFrames(MacStep, cl, 1) = CInt(ExFrames(MacStep, cl, 1) / 100) * 100
                ' ExMacroCCorrect is called once, and only when dancer 0 is active.
                If cl = 0 Then ExMacroCCorrect()
            End If
        Next
        Return MacStep

    End Function

    ''' <summary>
    ''' Turns dancers in place. The signed turn total is in chars 2-3 and the step count in the last
    ''' three chars; positions are copied forward unchanged.
    ''' </summary>
    Function ExMacroT(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        On Error Resume Next
        MacStep = Stp
        Dim loops, n, angupd, l, tempf, a As Integer
        loops = CInt(Mid(CmdStr, 2, 2))
        n = CInt(Right(CmdStr, 3))
        ' Int floors, so any remainder is lost and negative totals round down: 5 over 2 steps
        ' gives 2 a step, and -3 over 2 gives -2 a step. If n is 0 the conversion fails, angupd
        ' stays 0 and the loop adds no steps.
        angupd = CInt(Int(loops / n))
        For a = 1 To n
            MacStep = MacStep + 1
            For l = 0 To DcNum
                If ShellAct(l) Then
                    tempf = ExFrames(MacStep - 1, l, 2) + angupd
                    ' A single wrap holds the facing in 0..31 as long as each step turns by less
                    ' than 32.
                    If tempf > 31 Then tempf = tempf - 32
                    If tempf < 0 Then tempf = tempf + 32
                    ExFrames(MacStep, l, 2) = tempf
                    ExFrames(MacStep, l, 0) = ExFrames(MacStep - 1, l, 0)
                    ExFrames(MacStep, l, 1) = ExFrames(MacStep - 1, l, 1)
                    If l = 0 Then ExMacroCPlace(ExFrames(MacStep, l, 0), ExFrames(MacStep, l, 1), tempf)
                End If
            Next
        Next
        Return MacStep

    End Function

    Function ExMacroP(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        On Error Resume Next
        'Pause for N frames, splitting (getting new frame #'s for dancers)
        'if needed
        MacStep = Stp
        Dim n, a, l As Integer
        n = CInt(Right(CmdStr, 3))
        For a = 1 To n
            MacStep = MacStep + 1
            For l = 0 To DcNum
                If ShellAct(l) Then
                    ' Each pause step copies x, y and facing from the step before, so dancers hold
                    ' their placement.
                    ExFrames(MacStep, l, 0) = ExFrames(MacStep - 1, l, 0)
                    ExFrames(MacStep, l, 1) = ExFrames(MacStep - 1, l, 1)
                    ExFrames(MacStep, l, 2) = ExFrames(MacStep - 1, l, 2)
                    If l = 0 Then ExMacroCPlace(ExFrames(MacStep, 0, 0), ExFrames(MacStep, 0, 1), ExFrames(MacStep, 0, 2))
                End If
            Next
        Next
        Return MacStep

    End Function

    ''' <summary>
    ''' Turns dancers in place, with the direction chosen per dancer; it uses fixed indices 0-12
    ''' rather than DcNum.
    ''' </summary>
    Function HexExMacroT(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        Dim n, tempf, VFacing(12), VX(12), YP(12), atf As Integer
        Dim loops, tf, l, a, ty As Integer

        On Error Resume Next
        MacStep = Stp
        Select Case Mid(CmdStr, 2, 1)
            Case "+", "-"
                loops = CInt(Mid(CmdStr, 2, 2))
            Case "B"
                tf = 1
                loops = CInt(Mid(CmdStr, 3, 1))
            Case "G"
                tf = 2
                loops = CInt(Mid(CmdStr, 3, 1))
            Case "I"
                tf = 3
                loops = CInt(Mid(CmdStr, 3, 1)) * -1
            Case "O"
                tf = 3
                loops = CInt(Mid(CmdStr, 3, 1))
        End Select
        n = CInt(Right(CmdStr, 3))
        ' This common per-step amount is what tf 0 uses for every dancer.
        atf = CInt(Int(loops / n))
        If tf = 3 Then
            For l = 0 To 12
                ' Chars 3-4 of each tag hold the dancer's facing, which must be 0, 8, 16 or 24 for
                ' tf 3 to pick a direction.
                VFacing(l) = CInt(Mid(VTag(l), 3, 2))
            Next
        End If
        ' Positions are snapped from the starting step; since this macro never moves dancers, they
        ' hold for every step.
        For l = 0 To 12
            VX(l) = ExFrames(MacStep, l, 0) : YP(l) = ExFrames(MacStep, l, 1)
        Next
        For a = 1 To n
            MacStep = MacStep + 1
            For ty = 0 To 12
                If ShellAct(ty) Then
                    Select Case tf
                        Case 1
                            Select Case Mid(VTag(ty), 1, 1)
                                Case "1"
                                    ' Negating before Int floors the other way: 3 over 2 steps
                                    ' gives +1 one way and -2 the other.
                                    atf = CInt(Int(loops / n * -1))
                                Case "2"
                                    atf = CInt(Int(loops / n))
                            End Select
                        Case 2
                            Select Case Mid(VTag(ty), 1, 1)
                                Case "1"
                                    atf = CInt(Int(loops / n))
                                Case "2"
                                    atf = CInt(Int(loops / n * -1))
                            End Select
                        Case 3
                            Select Case VFacing(ty)
                                Case 0
                                    Select Case VX(ty)
                                        ' Dancers on either side of 3200 turn opposite ways, and
                                        ' one exactly on 3200 does not turn; VFacing decides which axis
                                        ' is compared.
                                        Case Is < 3200
                                            atf = CInt(Int(loops / n))
                                        Case Is > 3200
                                            atf = CInt(Int(loops / n * -1))
                                        Case Else
                                            atf = 0
                                    End Select
                                Case 8
                                    Select Case YP(ty)
                                        Case Is < 3200
                                            atf = CInt(Int(loops / n))
                                        Case Is > 3200
                                            atf = CInt(Int(loops / n * -1))
                                        Case Else
                                            atf = 0
                                    End Select
                                Case 16
                                    Select Case VX(ty)
                                        Case Is < 3200
                                            atf = CInt(Int(loops / n * -1))
                                        Case Is > 3200
                                            atf = CInt(Int(loops / n))
                                        Case Else
                                            atf = 0
                                    End Select
                                Case 24
                                    Select Case YP(ty)
                                        Case Is < 3200
                                            atf = CInt(Int(loops / n * -1))
                                        Case Is > 3200
                                            atf = CInt(Int(loops / n))
                                        Case Else
                                            atf = 0
                                    End Select
                            End Select
                    End Select
                    tempf = ExFrames(MacStep - 1, ty, 2) + atf
                    If tempf > 31 Then tempf = tempf - 32
                    If tempf < 0 Then tempf = tempf + 32
                    ExFrames(MacStep, ty, 2) = tempf
                    ExFrames(MacStep, ty, 0) = ExFrames(MacStep - 1, ty, 0)
                    ExFrames(MacStep, ty, 1) = ExFrames(MacStep - 1, ty, 1)
                    If ty = 0 Then ExMacroCPlace(ExFrames(MacStep, ty, 0), ExFrames(MacStep, ty, 1), tempf)
                End If
            Next
        Next
        ' Stores the mode used, 0 to 3, in the shared HexFindFlag.
        HexFindFlag = tf
        Return MacStep

    End Function

    ''' <summary>
    ''' Reads the string built by GetMacroZ: distance at chars 2-5, angle at 6-11, a sign at 12, and
    ''' a letter at 13 giving the counter-turn size. It always adds four steps.
    ''' </summary>
    Function ExMacroZ(ByVal CmdStr As String, ByVal Stp As Integer) As Integer

        'This should replace two beat forward/backward with counter body
        'rotation which finishes on the same beat as the LLL
        On Error GoTo bug
        Dim dpos, t, f1, n, fac As Integer
        Dim cylreq, ly, L As Integer
        Dim ln As Single
        MacStep = Stp
        cylreq = CInt(Mid(CmdStr, 2, 4))
        'for arcs of greater than Pi/2, assume semicircle only
        If cylreq > 90 And cylreq < 100 Then cylreq = 100
        ln = CSng(Mid(CmdStr, 6, 6))
        ' Letter a is 0, b is 1, and so on, matching the Chr(+97) encoding in GetMacroZ.
        dpos = Asc(Mid(CmdStr, 13, 1)) - 97
        If Mid(CmdStr, 12, 1) = "-" Then dpos = dpos * -1

        'dpos is how many frames you want to shift position counterwise
        If cylreq <= 90 Then
            ' Short or zero moves become four still frames, so the counter turn below still has
            ' four steps to spread over.
            For ly = 1 To 4
                MacStep = MacStep + 1
                For L = 0 To DcNum
                    If ShellAct(L) Then
                        ExFrames(MacStep, L, 0) = ExFrames(MacStep - 1, L, 0)
                        ExFrames(MacStep, L, 1) = ExFrames(MacStep - 1, L, 1)
                        ExFrames(MacStep, L, 2) = ExFrames(MacStep - 1, L, 2)
                        If L = 0 Then ExMacroCPlace(ExFrames(MacStep, L, 0), ExFrames(MacStep, L, 1), ExFrames(MacStep, L, 2))
                    End If
                Next
            Next
        Else
            ExMacroLineLeg(cylreq, 4, ln)
        End If

        ' t marks the last of the four new steps; t - 4 is the step before them, whose facing is
        ' the base.
        t = MacStep
        If dpos <> 0 Then
            For L = 0 To DcNum
                If ShellAct(L) Then
                    fac = 0
                    For n = t - 3 To t
                        fac = fac + 1
                        ' The turn grows over the four frames: dpos 2 gives +0, +1, +1, +2 and
                        ' dpos -2 gives -1, -1, -2, -2.
                        f1 = ExFrames(t - 4, L, 2) + CInt(Int(dpos * fac / 4))
                        If f1 > 31 Then f1 = f1 - 32
                        If f1 < 0 Then f1 = f1 + 32
                        ExFrames(n, L, 2) = f1
                        If L = 0 Then
                            ' MacStep is pointed at each rewritten step before ExMacroCPlace runs,
                            ' then reset to t afterwards.
                            MacStep = n
                            ExMacroCPlace(ExFrames(n, L, 0), ExFrames(n, L, 1), ExFrames(n, L, 2))
                        End If
                    Next
                End If
            Next
        End If
        MacStep = t
        For L = 0 To DcNum
            If ShellAct(L) Then
                'round off every frame placement for good measure
                'just in case
                ExFrames(MacStep, L, 0) = CInt(ExFrames(MacStep, L, 0) / 100) * 100
                ExFrames(MacStep, L, 1) = CInt(ExFrames(MacStep, L, 1) / 100) * 100
                If L = 0 Then ExMacroCCorrect()
            End If
        Next
        Return MacStep

bug:    Resume Next

    End Function

    ''' <summary>
    ''' Builds the counter-turn command for ExMacroZ from pos, which holds start x, y and a
    ''' two-digit facing, then the target x, y and facing, at fixed widths.
    ''' </summary>
    Function GetMacroZ(ByVal pos As String, ByVal Cpls As Boolean) As String

        Dim code As String
        Dim CoordOffset As Integer
        Dim cylreq As Integer
        Dim angrad, addangl As Single
        code = "" : Dim dstring As String = ""
        On Error GoTo tbug
        ' Couple coordinates are used as given; other positions get the same 300 offset as the
        ' frame table.
        If Cpls = False Then CoordOffset = 300
        Dim StartX, CX As Integer
        StartX = CInt(Mid(pos, 1, 4)) + CoordOffset
        Dim StartY, CY As Integer
        StartY = CInt(Mid(pos, 5, 4)) + CoordOffset
        Dim [OF], CF, dif As Integer
        [OF] = CInt(Mid(pos, 9, 2))
        CX = CInt(Mid(pos, 11, 4)) + CoordOffset
        CY = CInt(Mid(pos, 15, 4)) + CoordOffset
        CF = CInt(Mid(pos, 19, 2))
        ' Picks the shorter way round, held in -15..16: OF 30 to CF 2 gives +4, OF 2 to CF 30
        ' gives -4, and a half turn always comes out as +16.
        Select Case CF
            Case Is > [OF]
                dif = CF - [OF]
                If dif > 15 Then dif = dif - 32
            Case [OF]
                dif = 0
            Case Is < [OF]
                dif = ([OF] - CF) * -1
                If dif < -15 Then dif = dif + 32
        End Select
        If StartX = CX And StartY = CY Then
            ' No move and no turn produces no command. A turn alone gets a zero distance, which
            ' ExMacroZ runs as four still frames.
            If dif = 0 Then Return ""
            code = "I0000000000"
        Else
            ' Moves shorter than 100 count as no move.
            cylreq = Int(Sqrt((StartX - CX) ^ 2 + (StartY - CY) ^ 2))
            If cylreq < 100 Then cylreq = 0
            If cylreq = 0 And dif = 0 Then Return ""
            ' Facing 8 maps to 2*PI, facing 0 to 2.5*PI and facing 16 to 1.5*PI.
            angrad = PI * (2 - (([OF] - 8) / 16))
            Dim angl As Single
            If StartX - CX = 0 Then
                angl = 0
            Else
                ' Atan gives only -PI/2..PI/2; the quadrant is fixed up below from the signs of
                ' the offsets.
                angl = CSng(Atan((StartY - CY) / (StartX - CX)))
            End If
            If angl = 0 Then
                If CY = StartY And CX < StartX Then angl = 0
                If CX = StartX And CY < StartY Then angl = PI / 2
                If CY = StartY And CX > StartX Then angl = PI
                If CX = StartX And CY > StartY Then angl = 3 * (PI / 2)
            Else
                If CX >= StartX And CY < StartY Then angl = PI + angl
                If CX > StartX And CY >= StartY Then angl = PI + angl
                If CX <= StartX And CY > StartY Then angl = 2 * PI + angl
            End If
            ' The travel angle relative to the facing, written signed with three decimals, so
            ' values under 10 fill the six chars ExMacroZ reads.
            addangl = angl - angrad
            code = "I"
            code = code & Format(cylreq, "0000")

            If addangl < 0 Then
                dstring = "-"
            Else
                dstring = "+"
            End If
            dstring = dstring & Format(Abs(addangl), "0.000")
            code = code & dstring
        End If
        Select Case dif
            Case 0
                code = code & "+a004"
            Case Is < 0
                ' Turn size 1-16 is written as letters b-q.
                code = code & "-" & Chr(Abs(dif) + 97) & "004"
            Case Is > 0
                code = code & "+" & Chr(Abs(dif) + 97) & "004"
        End Select
        Dim br As Integer
        ' Format follows the current culture's decimal separator, so any comma is turned into a
        ' period.
        For br = 1 To Len(code)
            If Mid(code, br, 1) = "," Then
                Mid(code, br, 1) = "."
            End If
        Next
        Return code

tbug:   Resume Next
    End Function

    ''' <summary>
    ''' Leaves only slot 0 active and places it at the midpoint of the two dancers named in CPair at
    ''' step Stp. CPair uses one digit per dancer for 8 dancers and two digits for 12.
    ''' </summary>
    Public Sub ExMacroGetCouples(ByVal Stp As Integer)

        On Error GoTo bug

        Dim ld, rd, Orient, I, J, Left1, Top1, Left2, Top2, n As Integer
        For n = 1 To DcNum
            ShellAct(n) = False
        Next
        ShellAct(0) = True
        ' For a DcNum other than 8 or 12, ld and rd stay 0 and slot 0's own frame is read.
        Select Case DcNum
            Case 8
                ld = CInt(Mid(CPair, 1, 1))
                rd = CInt(Right(CPair, 1))
            Case 12
                ld = CInt(Mid(CPair, 1, 2))
                rd = CInt(Mid(CPair, 3, 2))
        End Select
        Left1 = ExFrames(Stp, ld, 0)
        Top1 = ExFrames(Stp, ld, 1)
        Left2 = ExFrames(Stp, rd, 0)
        Top2 = ExFrames(Stp, rd, 1)
        Orient = ExFrames(Stp, ld, 2)
        'This defines the orientation of the couples
        Select Case Orient
            ' The pair is ordered by the first dancer's facing quadrant; when the compare fails,
            ' CPair is swapped so later calls read the other dancer first. Positions here still
            ' use the order read in.
            Case 0 To 7
                If Left1 >= Left2 Then
                    Select Case DcNum
                        Case 8
                            CPair = CStr(rd) & CStr(ld)
                        Case 12
                            CPair = Mid(CPair, 3, 2) & Mid(CPair, 1, 2)
                    End Select
                End If
            Case 8 To 15
                If Top1 <= Top2 Then
                    Select Case DcNum
                        Case 8
                            CPair = CStr(rd) & CStr(ld)
                        Case 12
                            CPair = Mid(CPair, 3, 2) & Mid(CPair, 1, 2)
                    End Select
                End If
            Case 16 To 23
                If Left1 <= Left2 Then
                    Select Case DcNum
                        Case 8
                            CPair = CStr(rd) & CStr(ld)
                        Case 12
                            CPair = Mid(CPair, 3, 2) & Mid(CPair, 1, 2)
                    End Select
                End If
            Case 24 To 31
                If Top1 >= Top2 Then
                    Select Case DcNum
                        Case 8
                            CPair = CStr(rd) & CStr(ld)
                        Case 12
                            CPair = Mid(CPair, 3, 2) & Mid(CPair, 1, 2)
                    End Select
                End If
            ' A facing outside 0..31 always swaps the pair.
            Case Else
                Select Case DcNum
                    Case 8
                        CPair = CStr(rd) & CStr(ld)
                    Case 12
                        CPair = Mid(CPair, 3, 2) & Mid(CPair, 1, 2)
                End Select
        End Select
        I = CInt(0.5 * (Left2 + Left1))
        J = CInt(0.5 * (Top2 + Top1))
        ' CDist is half the distance between the two dancers, the radius about the midpoint.
        CDist = CInt(0.5 * Sqrt((Left2 - Left1) ^ 2 + (Top2 - Top1) ^ 2))
        VLeft(0) = I
        VTop(0) = J
        COrient = Orient
        ' Facing 8 gives 7308, whose third and fourth digits hold the facing, the chars that
        ' HexExMacroT reads from VTag.
        VTag(0) = 7300 + COrient

        Exit Sub
bug:    Resume Next

    End Sub

End Module
