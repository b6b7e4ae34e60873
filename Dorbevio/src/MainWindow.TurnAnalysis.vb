' Works out per-dancer turn codes for a formation and animates couples turning about their shared
' midpoint. AnalyzeTurnU and AnalyzeTurnCT read each dancer's position (VLeft, VTop) and facing,
' which is the last two digits of VTag, 0 to 31 and wrapping at 32. Each returns an
' eight-character string with one digit per dancer slot. TurnCpl reads a string of that shape,
' pairs dancers through CCPair, fills ExFrames with per-frame positions and facings for each
' turning couple and its mirror couple, and then calls ExComplete. All three use On Error Resume
' Next, so a failed conversion or lookup skips that statement and the old value stays.
Imports System.Math
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Speech.Synthesis.SpeechSynthesizer
Imports System.Windows.Threading
Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Builds eight codes for the pairs held in NameLab(5) and NameLab(6). With PT False, each pair
    ''' gets 3 or 4 from its relative position, and unset slots default to 3. With PT True, pairs
    ''' that face the same way or opposite ways within 600 units get 1 or 2, and all others get 0.
    ''' FormID and SelArr can then swap 1 with 2 and 3 with 4 throughout.
    ''' </summary>
    Private Function AnalyzeTurnU(PT As Boolean, FormID As Integer) As String

        'What PT is supposed to do is separate out the functionality such 
        'that it may be used to animate the dancers without executing the
        'End Drag.  Implementing vs. checking boundries in a given spot.

        Dim OnTrack As Boolean = True

        ' W and OtherI start as the facings of the pair's two dancers; OtherI is later reused as
        ' scratch space in the copy step.
        Dim W, X, Y, Z, OtherI, YDist, XDist As Integer
        Dim U As String

        ' Temp is indexed by dancer slot 1 to 8 and starts at zero, so a slot that no pair touches
        ' stays 0.
        Dim Temp(8) As Integer

        U = ""

        ' While this is in effect, a failing conversion such as Right() of a non-numeric VTag
        ' skips that statement and keeps the earlier value.
        On Error Resume Next

        For Z = 5 To 6
            If NameLab(Z) <> 0 Then
                ' NameLab holds a pair as a two-digit number, tens digit first slot and units
                ' digit second, so 37 gives X = 3 and Y = 7; a value of 0 means no pair.
                X = Int(NameLab(Z) / 10)
                Y = NameLab(Z) - (X * 10)

                ' The facing runs 0 to 31, with 8 units per quarter turn.
                W = Right(VTag(X), 2)
                OtherI = Right(VTag(Y), 2)

                If PT = True Then
                    ' In PT mode, a pair whose raw facings are neither equal nor exactly 16 apart
                    ' gets 0 for both dancers and their opposite slots, and skips the geometry. X
                    ' and Y are already advanced by 4 when NextZ runs, so the copy step there
                    ' brings them back and writes the zeros again.
                    If W <> OtherI Then
                        If Abs(W - OtherI) <> 16 Then
                            Temp(X) = 0
                            X = X + 4
                            If X > 8 Then
                                X = X - 8
                            End If
                            Temp(X) = 0
                            Temp(Y) = 0
                            Y = Y + 4
                            If Y > 8 Then
                                Y = Y - 8
                            End If
                            Temp(Y) = 0
                            GoTo NextZ
                        End If
                    End If
                End If


                ' Facings within two units of a cardinal direction snap onto it, so 31 becomes 0
                ' and 10 becomes 8; values such as 3 to 5 or 11 to 13 stay as they are and fall
                ' into their quarter below.
                Select Case W
                    Case 1 To 2, 30 To 31
                        W = 0
                    Case 6 To 7, 9 To 10
                        W = 8
                    Case 14 To 15, 17 To 18
                        W = 16
                    Case 22 To 23, 25 To 26
                        W = 24
                End Select

                Select Case OtherI
                    Case 1 To 2, 30 To 31
                        OtherI = 0
                    Case 6 To 7, 9 To 10
                        OtherI = 8
                    Case 14 To 15, 17 To 18
                        OtherI = 16
                    Case 22 To 23, 25 To 26
                        OtherI = 24
                End Select

                ' The offset between the two dancers is expressed in terms of the first dancer's
                ' facing quarter W, with axes and signs swapped per quarter, so the sign tests
                ' below work the same for all four directions.
                Select Case W
                    Case 0 To 7
                        YDist = VLeft(X) - VLeft(Y) 'Y from X to Y
                        XDist = VTop(X) - VTop(Y) 'X from X to Y
                    Case 8 To 15
                        YDist = VTop(Y) - VTop(X)
                        XDist = VLeft(X) - VLeft(Y)
                    Case 16 To 23
                        YDist = VLeft(Y) - VLeft(X)
                        XDist = VTop(Y) - VTop(X)
                    Case 24 To 31
                        YDist = VTop(X) - VTop(Y)
                        XDist = VLeft(Y) - VLeft(X)
                End Select
                ' The OnTrack case matches True, because OnTrack is still True at this point.
                Select Case PT
                    Case False
                        ' Same facing: the sign of YDist decides which dancer gets 4 and which
                        ' gets 3; a YDist of 0 leaves both at 0, which the final loop turns into
                        ' 3.
                        If OtherI = W Then
                            Select Case YDist
                                Case Is < 0
                                    Temp(X) = 4
                                    Temp(Y) = 3
                                Case Is > 0
                                    Temp(X) = 3
                                    Temp(Y) = 4
                            End Select
                        Else
                            ' Different facings: both dancers get the same code, 4 when YDist is
                            ' negative, otherwise 3.
                            Select Case YDist
                                Case Is < 0
                                    Temp(X) = 4
                                    Temp(Y) = 4
                                Case Is >= 0
                                    Temp(X) = 3
                                    Temp(Y) = 3
                            End Select
                        End If
                    Case OnTrack
                        If OtherI = W Then
                            ' Same facing in PT mode: a pair more than 600 apart on XDist gets 0;
                            ' otherwise the sign of YDist gives one dancer 2 and the other 1, and
                            ' a YDist of 0 leaves both at 0.
                            Select Case Abs(XDist)
                                Case Is > 600
                                    Temp(X) = 0
                                    Temp(Y) = 0
                                Case Else
                                    Select Case YDist
                                        Case Is < 0
                                            Temp(X) = 2
                                            Temp(Y) = 1
                                        Case Is > 0
                                            Temp(X) = 1
                                            Temp(Y) = 2
                                    End Select
                            End Select
                        Else
                            ' Opposite facings use the same 600 limit but give both dancers one
                            ' code, 2 when YDist is negative and 1 when it is positive.
                            If Abs(OtherI - W) = 16 Then
                                Select Case Abs(XDist)
                                    Case Is > 600
                                        Temp(X) = 0
                                        Temp(Y) = 0
                                    Case Else
                                        Select Case YDist
                                            Case Is < 0
                                                Temp(X) = 2
                                                Temp(Y) = 2
                                            Case Is > 0
                                                Temp(X) = 1
                                                Temp(Y) = 1
                                        End Select
                                End Select
                            Else
                                Temp(X) = 0
                                Temp(Y) = 0
                            End If
                        End If
                End Select
NextZ:
                'Swap commands
                OtherI = Temp(X)
                X = X + 4

                If X > 8 Then
                    X = X - 8
                End If

                Temp(X) = OtherI

                W = Temp(Y)
                Y = Y + 4

                If Y > 8 Then
                    Y = Y - 8
                End If

                Temp(Y) = W

            End If
        Next Z
        ' FormID values 6, 47, 54 and 84 enable the reversal below; OnTrack is reused as that
        ' flag.
        Select Case FormID
            Case 6, 47, 54, 84
                OnTrack = True
            Case Else
                OnTrack = False
        End Select

        If OnTrack = True Then
            ' With SelArr 2, 5 or 6, the codes are mirrored: 1 and 2 swap, 3 and 4 swap, and 0
            ' stays, so "12340000" becomes "21430000".
            Select Case SelArr
                Case 2, 5, 6
                    For X = 1 To 8
                        Select Case Temp(X)
                            Case 1
                                Temp(X) = 2
                            Case 2
                                Temp(X) = 1
                            Case 3
                                Temp(X) = 4
                            Case 4
                                Temp(X) = 3
                        End Select
                    Next X
            End Select
        End If

        U = ""
        ' Slots 1 to 8 are joined into one digit per character; in non-PT mode a 0 becomes 3, so
        ' that result holds no zeros.
        For Z = 1 To 8
            If PT = False And Temp(Z) = 0 Then
                Temp(Z) = 3
            End If
            U = U & Temp(Z)
        Next Z

        Return U


    End Function

    ''' <summary>
    ''' Gives each of dancers 1 to 4 a code of 1, 2 or 0 from where it stands relative to the floor
    ''' centre (2500, 2500) and which way it faces, then repeats the four codes for slots 5 to 8;
    ''' Out reverses the choice.
    ''' </summary>
    Private Function AnalyzeTurnCT(Out As Boolean) As String


        Dim X, Y, Z, W As Integer
        Dim X2 As Single
        Dim ST As Single
        Dim Temp(4) As Integer
        Dim Angle, Angle1, Angle2 As Single

        Dim U As String

        U = ""

        On Error Resume Next
        For Z = 1 To 4
            ' Characters 3 and 4 of VTag are the facing, 0 to 31.
            W = CInt(Mid(VTag(Z), 3, 2))
            Select Case W
                Case 0
                    ' Cardinal facings use the dancer's centre (left or top plus 300) on one axis.
                    ' A centre below 2300 and one above 2800 get opposite codes, and the band
                    ' between leaves 0. For example, facing 0 with VLeft 1800 gives 2100, so code
                    ' 2.
                    X2 = VLeft(Z) + 300
                    Select Case X2
                        Case Is < 2300
                            Temp(Z) = 2
                        Case Is > 2800
                            Temp(Z) = 1
                    End Select
                Case 8
                    X2 = VTop(Z) + 300
                    Select Case X2
                        Case Is < 2300
                            Temp(Z) = 1
                        Case Is > 2800
                            Temp(Z) = 2
                    End Select
                Case 16
                    X2 = VLeft(Z) + 300
                    Select Case X2
                        Case Is < 2300
                            Temp(Z) = 1
                        Case Is > 2800
                            Temp(Z) = 2
                    End Select
                Case 24
                    X2 = VTop(Z) + 300
                    Select Case X2
                        Case Is < 2300
                            Temp(Z) = 2
                        Case Is > 2800
                            Temp(Z) = 1
                    End Select
                Case Else

                    ' Other facings take the angle of the dancer's centre about the floor centre;
                    ' the quadrant fixes below bring Atan's result into 0 to 2π.
                    X = VLeft(Z) + 300
                    Y = VTop(Z) + 300

                    Angle = Atan((Y - 2500) / (X - 2500)) 'Get angle regardless of segment


                    Select Case Angle
                        Case Is < 0
                            Select Case Y
                                Case Is < 2500
                                    Angle = (PI * 2) + Angle
                                Case Is > 2500
                                    Angle = PI + Angle
                            End Select

                        Case Is >= 0
                            Select Case X
                                Case Is < 2500
                                    Angle = PI + Angle
                                Case Is > 2500
                                    Angle = Angle
                            End Select
                    End Select
                    'Add the offset for dancer orientation

                    Y = CInt(Mid(VTag(Z), 3, 2))

                    ' Maps a facing to an angle: 8 becomes 2π, 16 becomes 1.5π and 24 becomes π,
                    ' while 0 gives 2.5π, which the next line wraps to 0.5π.
                    Angle1 = PI * (2 - ((Y - 8) / 16))

                    If Angle1 > PI * 2 Then Angle1 = Angle1 - (PI * 2)

                    ' Angle2 is the angle between the facing line and the line to the centre,
                    ' folded into 0 to π/2 so that either end of the facing line counts the same.
                    Angle2 = Abs(Angle1 - Angle)
                    If Angle2 > PI Then Angle2 = (PI * 2) - Angle2

                    If Angle2 > PI / 2 Then Angle2 = PI - Angle2

                    'Below is the same setup as above, but angle values are 1 to the other side

                    Y = CInt(Mid(VTag(Z), 3, 2)) + 8

                    ' ST repeats the measure for the facing a quarter turn one way (facing + 8,
                    ' wrapped) and is kept within 0 to π.
                    If Y > 31 Then Y = Y - 32

                    Angle1 = PI * (2 - ((Y - 8) / 16))

                    If Angle1 > PI * 2 Then Angle1 = Angle1 - (PI * 2)

                    ST = Abs(Angle1 - Angle)
                    If ST > PI Then ST = (PI * 2) - ST

                    'Determine in or out

                    Y = Val(Mid(VTag(Z), 3, 2)) - 8


                    ' X2 does the same for the quarter turn the other way (facing − 8, wrapped).
                    If Y < 0 Then Y = Y + 32

                    Angle1 = PI * (2 - ((Y - 8) / 16))

                    If Angle1 > PI * 2 Then Angle1 = Angle1 - (PI * 2)

                    X2 = Abs(Angle1 - Angle)
                    If X2 > PI Then X2 = (PI * 2) - X2

                    ' Out False picks the quarter turn that points closest to the centre angle: 1
                    ' if ST is strictly smallest, 2 if X2 is. Out True picks the farthest instead.
                    ' Ties leave 0.
                    Select Case Out
                        Case False
                            If Abs(ST) < Abs(Angle2) And Abs(ST) < Abs(X2) Then
                                Temp(Z) = 1
                            End If
                            If Abs(X2) < Abs(Angle2) And Abs(X2) < Abs(ST) Then
                                Temp(Z) = 2
                            End If
                        Case True
                            If Abs(ST) > Abs(Angle2) And Abs(ST) > Abs(X2) Then
                                Temp(Z) = 1
                            End If
                            If Abs(X2) > Abs(Angle2) And Abs(X2) > Abs(ST) Then
                                Temp(Z) = 2
                            End If
                    End Select

            End Select
        Next
        ' For cardinal facings, the Out reversal is applied here by swapping 1 and 2, because the
        ' position test above ignores Out.
        For Z = 1 To 4
            Select Case Val(Mid(VTag(Z), 3, 2))
                Case 0, 8, 16, 24
                    If Out = True Then
                        Select Case Temp(Z)
                            Case 1
                                Temp(Z) = 2
                            Case 2
                                Temp(Z) = 1
                        End Select
                    End If
            End Select

            U &= Temp(Z)
        Next
        ' Doubling the string gives slots 5 to 8 the codes of slots 1 to 4, so "1200" becomes
        ' "12001200".
        U += U

        Return U

    End Function

    ''' <summary>
    ''' Turns each selected couple about its midpoint by a quarter turn, or a half turn when any
    ''' code is 3 or 4, and moves the couple HalfCount slots away as its point mirror across the
    ''' floor centre. Frame 0 holds the start, frames 1 to FrameCount hold the steps, and index 273
    ''' holds a copy of the last step.
    ''' </summary>
    Private Sub TurnCpl(ActStr As String, Hex As Boolean)
        '---------------------------------------------
        'U turns
        Dim R, RUT, L, DL, DR, W, Z, AX, BMod, ZMod, XMod, FrameCount As Integer
        Dim tstr As String
        Dim ExTemp(12) As Integer
        Dim EX(6) As Integer
        Dim DOut As Integer
        Dim M, N, DancerCount, HalfCount As Integer
        Dim Rad As Single

        tstr = ""
        ' HalfCount is half of DancerCount. Hex switches from 8 dancers to 12.
        DancerCount = 8
        HalfCount = 4
        DOut = 1

        On Error Resume Next

        If Hex = True Then
            DancerCount = 12
            HalfCount = 6
            DOut = 2
        End If

        ' ActStr holds one code per slot; a character that does not convert leaves 0 through the
        ' error handler.
        For RUT = 1 To DancerCount
            ExTemp(RUT) = CInt(Mid(ActStr, RUT, 1))
        Next RUT
        L = 0
        ' CCPair is read two characters at a time, and each dancer number is looked up in
        ' ExDancer, with its slot stored in EX. EX(1) and EX(2) form the first couple, EX(3) and
        ' EX(4) the next, and a number with no match leaves its EX entry at 0.
        For R = 1 To Len(CCPair) - 1 Step 2
            L = L + 1
            For RUT = 1 To DancerCount
                If ExDancer(RUT) = CInt(Mid(CCPair, R, 2)) Then
                    EX(L) = RUT
                    GoTo NextR
                End If
            Next RUT
NextR:
        Next R
        CCPair = ""
        RollCode = ""

        ExClear()

        ' Frame 0 keeps each dancer's position and its facing, which is VTag modulo 100.
        For RUT = 1 To 8
            ExFrames(0, RUT, 0) = VLeft(RUT)
            ExFrames(0, RUT, 1) = VTop(RUT)
            ExFrames(0, RUT, 2) = VTag(RUT) - (Int(VTag(RUT) / 100) * 100)
        Next RUT
        '---Backup the entire formation BEFORE we apply the alterations--

        FrameCount = 8
        '-------------------------------------------
        For RUT = 1 To Len(ActStr)
            ' One quarter turn is 8 facing units and each frame moves one unit, so 8 frames turn
            ' 90 degrees; a 3 or 4 anywhere doubles this to 180 degrees for every couple.
            If Mid(ActStr, RUT, 1) = "3" Or Mid(ActStr, RUT, 1) = "4" Then
                FrameCount = 16
            End If
        Next RUT
        '----------------
        For L = 0 To HalfCount - 2 Step 2
            ' L visits couples EX(1)/EX(2), EX(3)/EX(4) and, with Hex, EX(5)/EX(6). A couple is
            ' skipped if its first code is 0 or the two codes differ. An EX entry of 0 reads
            ' ExTemp(0), which is never set, so unmatched couples are skipped too.
            If ExTemp(EX(1 + L)) = 0 Or ExTemp(EX(1 + L)) <> ExTemp(EX(2 + L)) Then
                GoTo NextL
            End If
            '-----------------------------------
            tstr = EX(1 + L).ToString("00") & EX(2 + L).ToString("00")

            ' DR, RUT, DL and Z hold the two dancers' left and top here and are reused for other
            ' values further down.
            DR = VLeft(EX(1 + L))
            RUT = VTop(EX(1 + L))
            DL = VLeft(EX(2 + L))
            Z = VTop(EX(2 + L))
            BMod = Right(VTag(EX(1 + L)), 2)

            ' The couple is ordered so that the first slot in tstr is the dancer the rotation
            ' formulas place at angle 0 for this facing quarter; for facings 0 to 7 that is the
            ' dancer further left.
            Select Case BMod
                Case 0 To 7
                    If DR < DL Then GoTo KeepOrder
                Case 8 To 15
                    If RUT > Z Then GoTo KeepOrder
                Case 16 To 23
                    If DR > DL Then GoTo KeepOrder
                Case 24 To 31
                    If RUT < Z Then GoTo KeepOrder
            End Select
            tstr = EX(2 + L).ToString("00") & EX(1 + L).ToString("00")
KeepOrder:

            '-----------------------------------

            M = 0.5 * (DL + DR)
            N = 0.5 * (Z + RUT)
            W = 0.5 * Math.Sqrt(((DL - DR) ^ 2) + (Z - RUT) ^ 2)
            '------------------------
            '-----------------------
            AX = Mid(tstr, 1, 2)
            XMod = Mid(tstr, 3, 2)
            ' ZMod and R are the opposite dancers, HalfCount slots ahead with wrap. For example,
            ' with 8 dancers, slot 7 maps to 3.
            ZMod = AX + HalfCount
            If ZMod > DancerCount Then ZMod = ZMod - DancerCount
            R = XMod + HalfCount
            If R > DancerCount Then R = R - DancerCount
            '-------------------------------------
            For RUT = 1 To DancerCount
                ' ExDancer is refilled with each slot's dancer number, which is the part of VTag
                ' above the last two digits.
                ExDancer(RUT) = Int(VTag(RUT) / 100)
            Next
            '----------------------------------
            For DL = 1 To FrameCount
                ' DL now counts frames. Each frame moves BMod, the couple's facing, by one unit:
                ' up for codes 1 and 3, down for 2 and 4, wrapping within 0 to 31.
                If DL > 0 Then
                    Select Case ExTemp(EX(1 + L))
                        Case 1, 3
                            BMod += 1
                            If BMod > 31 Then BMod = BMod - 32

                        Case 2, 4
                            BMod -= 1
                            If BMod < 0 Then BMod = BMod + 32
                    End Select

                End If
                '------------------------------------
                DR = BMod + 16
                If DR > 31 Then DR = DR - 32
                '------------------------------------
                ExFrames(DL, AX, 2) = BMod
                ExFrames(DL, XMod, 2) = BMod
                If DL = FrameCount Then ExFrames(273, AX, 2) = BMod
                If DL = FrameCount Then ExFrames(273, XMod, 2) = BMod
                '-------------------------------------
                Select Case BMod
                    Case 0 To 7
                        Rad = (PI / 2) * BMod / 8

                        ExFrames(DL, AX, 0) = M - Fix(W * Cos(Rad))
                        ExFrames(DL, AX, 1) = N + Fix(W * Sin(Rad))
                        ExFrames(DL, XMod, 0) = M + Fix(W * Cos(Rad))
                        ExFrames(DL, XMod, 1) = N - Fix(W * Sin(Rad))
                        If DL = FrameCount Then
                            ExFrames(273, AX, 0) = M - Fix(W * Cos(Rad))
                            ExFrames(273, AX, 1) = N + Fix(W * Sin(Rad))
                            ExFrames(273, XMod, 0) = M + Fix(W * Cos(Rad))
                            ExFrames(273, XMod, 1) = N - Fix(W * Sin(Rad))
                        End If
                    Case 8 To 15
                        Rad = (PI / 2) * (BMod - 8) / 8

                        ExFrames(DL, AX, 0) = M + Fix(W * Sin(Rad))
                        ExFrames(DL, AX, 1) = N + Fix(W * Cos(Rad))
                        ExFrames(DL, XMod, 0) = M - Fix(W * Sin(Rad))
                        ExFrames(DL, XMod, 1) = N - Fix(W * Cos(Rad))
                        If DL = FrameCount Then
                            ExFrames(273, AX, 0) = M + Fix(W * Sin(Rad))
                            ExFrames(273, AX, 1) = N + Fix(W * Cos(Rad))
                            ExFrames(273, XMod, 0) = M - Fix(W * Sin(Rad))
                            ExFrames(273, XMod, 1) = N - Fix(W * Cos(Rad))
                        End If
                    Case 16 To 23
                        Rad = (PI / 2) * (BMod - 16) / 8

                        ExFrames(DL, AX, 0) = M + Fix(W * Cos(Rad))
                        ExFrames(DL, AX, 1) = N - Fix(W * Sin(Rad))
                        ExFrames(DL, XMod, 0) = M - Fix(W * Cos(Rad))
                        ExFrames(DL, XMod, 1) = N + Fix(W * Sin(Rad))
                        If DL = FrameCount Then
                            ExFrames(273, AX, 0) = M + Fix(W * Cos(Rad))
                            ExFrames(273, AX, 1) = N - Fix(W * Sin(Rad))
                            ExFrames(273, XMod, 0) = M - Fix(W * Cos(Rad))
                            ExFrames(273, XMod, 1) = N + Fix(W * Sin(Rad))
                        End If
                    Case 24 To 31
                        Rad = (PI / 2) * (BMod - 24) / 8

                        ExFrames(DL, AX, 0) = M - Fix(W * Sin(Rad))
                        ExFrames(DL, AX, 1) = N - Fix(W * Cos(Rad))
                        ExFrames(DL, XMod, 0) = M + Fix(W * Sin(Rad))
                        ExFrames(DL, XMod, 1) = N + Fix(W * Cos(Rad))
                        If DL = FrameCount Then
                            ExFrames(273, AX, 0) = M - Fix(W * Sin(Rad))
                            ExFrames(273, AX, 1) = N - Fix(W * Cos(Rad))
                            ExFrames(273, XMod, 0) = M + Fix(W * Sin(Rad))
                            ExFrames(273, XMod, 1) = N + Fix(W * Cos(Rad))
                        End If
                End Select
                '------------------------------------
                ExFrames(DL, ZMod, 0) = 5000 - ExFrames(DL, AX, 0) - 600
                ExFrames(DL, ZMod, 1) = 5000 - ExFrames(DL, AX, 1) - 600

                ExFrames(DL, R, 0) = 5000 - ExFrames(DL, XMod, 0) - 600
                ExFrames(DL, R, 1) = 5000 - ExFrames(DL, XMod, 1) - 600

                ExFrames(DL, ZMod, 2) = DR
                ExFrames(DL, R, 2) = DR
                ' The final copy at 273 is mirrored the same way, using the final positions just
                ' written.
                If DL = FrameCount Then ExFrames(273, ZMod, 0) = 5000 - ExFrames(273, AX, 0) - 600
                If DL = FrameCount Then ExFrames(273, ZMod, 1) = 5000 - ExFrames(273, AX, 1) - 600
                If DL = FrameCount Then ExFrames(273, R, 0) = 5000 - ExFrames(273, XMod, 0) - 600
                If DL = FrameCount Then ExFrames(273, R, 1) = 5000 - ExFrames(273, XMod, 1) - 600
                If DL = FrameCount Then ExFrames(273, ZMod, 2) = DR
                If DL = FrameCount Then ExFrames(273, R, 2) = DR


            Next DL
NextL:
        Next L
        ' ExComplete receives the number of frames that were written.
        ExComplete(FrameCount)

    End Sub

End Class
