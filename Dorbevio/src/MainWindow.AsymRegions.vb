' Works with 8-bit codes built from eight positions, where position 1 weighs 128 and position 8
' weighs 1. The 70 codes with four bits set are numbered 1 to 70 in one order, which is shared by
' the nested loops in YRegCt and YBridgeSet and by the CombIx table in YRegNme. YGet reads a
' formation row and the dancers' tags to build a code. YRegNme sorts the code into group 0, 1 or 2
' and writes it and its index into YRegLab, and YCode then folds YRegLab and the highlighted
' YActLab into SymCode. YRegCt uses YRegLab.Tag as the shared current index when stepping within
' the highlighted group, the remaining helpers convert codes to bit strings or permutation
' strings, and InitCustomCall replays a custom call string segment by segment before compiling it.
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Data.OleDb
Imports System.Windows.Markup
Imports System.Security.AccessControl
Imports SharpGL.Version
Imports System.Data
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports SharpGL
Imports SharpGL.Enumerations


Partial Public Class MainWindow
  Inherits Window
#Region "Asym Static"

    ''' <summary>
    ''' Walks all 70 four-of-eight combinations and computes two values for each: CombVal, with c(1)
    ''' weighing 128 and c(8) weighing 1, and SymCt, the same value after Mode swaps two pairs of
    ''' positions. Every YBLab1 to YBLab12 whose Tag equals SymCt gets CombVal as Content and the
    ''' combination's 1-based index as Uid. Returns the number of the last such label that was
    ''' already highlighted with GetColor(2), or 0 if there is none.
    ''' </summary>
    Private Function YBridgeSet(Mode As Integer) As Integer

        '* show sector lay at asym

        Dim Lab As Label
        Dim i0, i1, i2, i3, i4, in1, in0, im1, Y As Integer
        Dim c(8), SymCt, in2, CombVal, VSetND, MarkedLab As Integer
        Dim ccme(8) As Integer
        On Error Resume Next
        im1 = 1
        ' The nested loops keep im1 < in0 < in1 < in2, so each pass sets exactly four 1s in c.
        ' Combinations come in the same order as in YRegCt.
        While im1 < 6
            c(im1) = 1
            in0 = im1 + 1
            While in0 < 7
                c(in0) = 1
                in1 = in0 + 1
                While in1 < 8
                    c(in1) = 1
                    in2 = in1 + 1
                    While in2 < 9
                        c(in2) = 1
                        CombVal = 0
                        ' Y runs from 8 down to 1 while the weight doubles, so c(1) weighs 128;
                        ' for the first combination (positions 1 to 4) CombVal is 128+64+32+16 =
                        ' 240.
                        Y = 8
                        Do
                            Select Case Y
                                Case 8
                                    VSetND = 1
                                Case Else
                                    VSetND = VSetND * 2
                            End Select
                            CombVal = CombVal + c(Y) * VSetND
                            Y -= 1
                        Loop Until Y < 1
                        ' ccme starts as a copy of c so that positions the Mode does not swap keep
                        ' their value; a Mode outside 1 to 8 leaves SymCt equal to CombVal.
                        Y = 1
                        Do
                            ccme(Y) = c(Y)
                            Y += 1
                        Loop Until Y > 8
                        ' Each Mode exchanges two fixed pairs of positions. For example, Mode 4 on
                        ' the first combination gives ccme(8)=1, ccme(1)=0, ccme(5)=1 and
                        ' ccme(4)=0, so the set positions are 2, 3, 5 and 8 and SymCt = 64+32+8+1
                        ' = 105; the label tagged 105 would then show 240.
                        Select Case Mode
                            Case 1
                                ccme(1) = c(2) : ccme(2) = c(1) : ccme(5) = c(6) : ccme(6) = c(5)
                            Case 2
                                ccme(2) = c(3) : ccme(3) = c(2) : ccme(6) = c(7) : ccme(7) = c(6)
                            Case 3
                                ccme(3) = c(4) : ccme(4) = c(3) : ccme(7) = c(8) : ccme(8) = c(7)
                            Case 4
                                ccme(8) = c(1) : ccme(1) = c(8) : ccme(4) = c(5) : ccme(5) = c(4)
                            Case 5
                                ccme(1) = c(3) : ccme(3) = c(1) : ccme(5) = c(7) : ccme(7) = c(5)
                            Case 6
                                ccme(2) = c(4) : ccme(4) = c(2) : ccme(6) = c(8) : ccme(8) = c(6)
                            Case 7
                                ccme(1) = c(7) : ccme(7) = c(1) : ccme(5) = c(3) : ccme(3) = c(5)
                            Case 8
                                ccme(4) = c(6) : ccme(6) = c(4) : ccme(8) = c(2) : ccme(2) = c(8)
                        End Select
                        SymCt = 0
                        Y = 8
                        Do
                            Select Case Y
                                Case 8
                                    VSetND = 1
                                Case Else
                                    VSetND = VSetND * 2
                            End Select
                            SymCt += ccme(Y) * VSetND
                            Y -= 1
                        Loop Until Y < 1
                        ' Clearing the innermost bit before the label scan prepares c for the next
                        ' in2; CombVal and SymCt have already been computed at this point.
                        c(in2) = 0
                        ' i0 counts combinations, so it equals the CombIx index used by YRegNme
                        ' and YRegCt.
                        i0 += 1
                        VSetND = 0
                        Y = 1
                        Do
                            ' Each Mode only permutes positions, so distinct combinations give
                            ' distinct SymCt values and a label is filled by at most one
                            ' combination; a Tag outside the 70 values never matches.
                            Lab = GrdAsym.FindName("YBLab" & Y)
                            If SymCt = CInt(Lab.Tag.ToString) Then
                                ' Is compares object references, so a label counts as marked only
                                ' if its Background is the very brush object that GetColor(2)
                                ' returns.
                                If Lab.Background Is GetColor(2) Then
                                    MarkedLab = Y
                                End If
                                Lab.Content = CStr(CombVal)
                                Lab.Uid = i0
                            End If
                            Y += 1
                        Loop Until Y > 12
                        in2 += 1
                    End While
                    c(in1) = 0
                    in1 += 1
                End While
                c(in0) = 0
                in0 += 1
            End While
            c(im1) = 0
            im1 += 1
        End While
        YBridgeSet = MarkedLab
    End Function

    ''' <summary>
    ''' Converts an eight-character tag of 1s and 2s into a code in which the first character weighs
    ''' 128 and the last weighs 1, each character adding (digit - 1) times its weight; "22221111"
    ''' gives 128+64+32+16 = 240. The return variable starts at 0 and is accumulated directly. A
    ''' character that Val reads as 0, including a missing one in a short tag, subtracts its weight.
    ''' </summary>
    Private Function YRegNum(tag As String) As Integer
        Dim ct As Integer
        Dim nd As Integer
        On Error Resume Next
        nd = 8
        Do
            Select Case nd
                Case 8
                    ct = 1
                Case Else
                    ct = ct * 2
            End Select
            YRegNum += CInt((Val(Mid(tag, nd, 1)) - 1) * ct)
            nd -= 1
        Loop Until nd < 1
    End Function

    ''' <summary>
    ''' Sets SymCode to 1000, plus ten times the number in YRegLab, plus the number of the first
    ''' highlighted YActLab1 to YActLab8. For Content "240" with YActLab3 highlighted the result is
    ''' 1000 + 2400 + 3 = 3403. With no highlighted label only the first two terms remain, and an
    ''' empty YRegLab counts as 0.
    ''' </summary>
    Private Sub YCode()
        Dim i As Integer
        Dim Lab As Label
        On Error Resume Next
        If YRegLab.Content.ToString = "" Then
            SymCode = 1000
        Else
            SymCode = 1000 + CInt(YRegLab.Content.ToString) * 10
        End If
        i = 1
        Do
            Lab = GrdAsym.FindName("YActLab" & i)
            ' The first highlighted label wins because the loop exits there.
            If Lab.Background Is GetColor(2) Then
                SymCode = SymCode + i
                Exit Do
            End If
            i += 1
        Loop Until i > 8
    End Sub

    ''' <summary>
    ''' Returns the eight-character bit string, c(1) leftmost, of the combination at position ind in
    ''' the shared enumeration order. It also records the combination's value in MsgCode and
    ''' YRegLab.Content and stores ind in YRegLab.Tag. An ind of 0 or -1 instead means stepping to
    ''' the next or previous index in the highlighted group, starting from the index held in
    ''' YRegLab.Tag.
    ''' </summary>
    Private Function YRegCt(ind As Integer) As String
        Dim i, j, k, L, n, Ct, Wt, HiGrp, Cnt As Integer
        Dim s As String
        Dim c(8) As Integer
        s = ""
        On Error Resume Next
        ' MsgCode is cleared first so that a call returning an empty string leaves it at 0.
        MsgCode = 0
        If ind <= 0 Then
            ' Wt first holds the current index, and it is reused below as the bit weight.
            Wt = YRegLab.Tag.ToString
            ' The last highlighted RegionLabel decides HiGrp; with none highlighted, or with group
            ' 0 highlighted, no step is taken.
            If RegionLabel0.Background Is GetColor(2) Then HiGrp = 0
            If RegionLabel1.Background Is GetColor(2) Then HiGrp = 1
            If RegionLabel2.Background Is GetColor(2) Then HiGrp = 2
            ' Each Case list holds the indexes of one group together with the gap to that group's
            ' next index (ind 0) or previous index (ind -1) in the enumeration. For example, in
            ' group 1 index 4 (code 226) jumps by 2 to index 6 (code 216), skipping index 5 (code
            ' 225), which belongs to group 2; this matches the CombIx table in YRegNme.
            Select Case HiGrp
                Case 1
                    Select Case ind
                        Case 0
                            Select Case Wt
                                Case 2, 3, 6, 11, 12, 13, 18, 19, 22, 25, 26, 30, 31, 32, 33
                                    ind = Wt + 1
                                Case 37, 38, 39, 40, 44, 45, 48, 51, 52, 57, 58, 59, 64, 67, 68
                                    ind = Wt + 1
                                Case 4, 7, 9, 14, 16, 20, 23, 46, 49, 53, 55, 60, 62, 65
                                    ind = Wt + 2
                                Case 27, 34, 41
                                    ind = Wt + 3
                            End Select
                        Case -1
                            Select Case Wt
                                Case 38, 39, 40, 41, 45, 46, 49, 52, 53, 58, 59, 60, 65, 68, 69
                                    ind = Wt - 1
                                Case 3, 4, 7, 12, 13, 14, 19, 20, 23, 26, 27, 31, 32, 33, 34
                                    ind = Wt - 1
                                Case 6, 9, 11, 16, 18, 22, 25, 48, 51, 55, 57, 62, 64, 67
                                    ind = Wt - 2
                                Case 30, 37, 44
                                    ind = Wt - 3
                            End Select
                    End Select
                ' From index 1 (code 240) the next group-2 index is 5 (code 225). The first and
                ' last index of each group have no entry in the direction that would leave the
                ' group.
                Case 2
                    Select Case ind
                        Case 0
                            Select Case Wt
                                Case 35
                                    ind = Wt + 1
                                Case 15, 54
                                    ind = Wt + 2
                                Case 5, 63
                                    ind = Wt + 3
                                Case 1, 66
                                    ind = Wt + 4
                                Case 24, 42
                                    ind = Wt + 5
                                Case 29, 36
                                    ind = Wt + 6
                                Case 8, 17, 47, 56
                                    ind = Wt + 7
                            End Select
                        Case -1
                            Select Case Wt
                                Case 36
                                    ind = Wt - 1
                                Case 17, 56
                                    ind = Wt - 2
                                Case 8, 66
                                    ind = Wt - 3
                                Case 5, 70
                                    ind = Wt - 4
                                Case 29, 47
                                    ind = Wt - 5
                                Case 35, 42
                                    ind = Wt - 6
                                Case 15, 24, 54, 63
                                    ind = Wt - 7
                            End Select
                    End Select
            End Select
            ' Reached when ind was below -1, when the group is 0, or when Wt is at the group's end
            ' or outside that group's lists; YRegLab is then left unchanged.
            If ind < 1 Then Return ""
        End If
        ' Uses the same nested order as YBridgeSet, so Cnt counts from 1 to 70; index 1 has c(1)
        ' to c(4) set, giving s "11110000" and Ct 240.
        k = 1
        While k < 6
            c(k) = 1
            L = k + 1
            While L < 7
                c(L) = 1
                n = L + 1
                While n < 8
                    c(n) = 1
                    i = n + 1
                    While i < 9
                        c(i) = 1
                        s = ""
                        Ct = 0
                        j = 8
                        ' Prepending each c(j) while j falls from 8 to 1 leaves c(1) as the
                        ' leftmost character.
                        Do
                            Select Case j
                                Case 8
                                    Wt = 1
                                Case Else
                                    Wt = Wt * 2
                            End Select
                            Ct += c(j) * Wt : s = c(j) & s
                            j -= 1
                        Loop Until j < 1
                        c(i) = 0 : Cnt += 1
                        ' Ct and s were computed before c(i) was cleared, so the jump carries the
                        ' values of combination ind. If ind exceeds 70 the loops finish and the
                        ' 70th combination's values (15 and "00001111") are used, while Tag still
                        ' receives ind.
                        If Cnt = ind Then GoTo LL
                        i += 1
                    End While
                    c(n) = 0 : n += 1
                End While
                c(L) = 0 : L += 1
            End While
            c(k) = 0 : k += 1
        End While
' Storing ind in YRegLab.Tag lets the next stepping call start from this index.
LL:     MsgCode = Ct
        YRegLab.Content = CStr(Ct)
        YRegLab.Tag = CStr(ind)
        YRegCt = s
    End Function

    ''' <summary>
    ''' Builds the code of a formation. Unless Mode is 3, it reads column 21 of the Formations row
    ''' for FormID and takes one character per position, from VTag when ZMode is 0 or from ArrStr
    ''' when ZMode is 1 to 4. It reorders those characters when the column holds a five-character
    ''' number, then weighs each digit minus 1 with position 1 as 128, as YRegNum does. Mode 0 only
    ''' returns the code; any other Mode also shows it through YRegNme(..., 2) and refreshes SymCode
    ''' with YCode. Mode 3 skips the query, so xVal stays 0.
    ''' </summary>
    Function YGet(FormID As Integer, ArrStr As String, Mode As Integer) As Integer
        Dim i As Integer
        Dim DA As OleDbDataAdapter
        Dim DS As New DataSet
        Dim d(8) As Integer, s(8) As String, xp, Wt, xVal As Integer
        Dim TestReg As String
        Dim NewLeft As Integer
        Dim SQL As String
        On Error Resume Next
        If Mode <> 3 Then
            SQL = "SELECT * FROM Formations WHERE FormID=" & FormID & ";"
            DA = New OleDbDataAdapter(SQL, Connection)
            DA.Fill(DS, "Forms")
            ' Only the first returned row is used, and the column is read by its position, 21.
            TestReg = DS.Tables("Forms").Rows(0).Item(21).ToString
            Select Case ZMode
                Case 0
                    For i = 1 To 8
                        s(i) = VTag(i)
                    Next
                Case 1, 2, 3, 4
                    For i = 1 To 8
                        s(i) = Mid(ArrStr, i, 1)
                    Next
            End Select
            ' If Val reads the column value as 0, or the value is not five characters long, the
            ' positions keep their own order and d(i) is the first character of s(i).
            If Conversion.Val(TestReg) = 0 Or Len(TestReg) <> 5 Then
                For i = 1 To 8
                    d(i) = CInt(Mid(s(i), 1, 1))
                Next
            Else
                ' Characters 2 to 5 of the column give the source positions for d(1) to d(4), and
                ' the position four further on, wrapping past 8, fills d(i+4). With "3412" the
                ' result is d(1)=s(3), d(5)=s(7), d(2)=s(4), d(6)=s(8), d(3)=s(1), d(7)=s(5),
                ' d(4)=s(2) and d(8)=s(6); a digit 6 would pair with position 2.
                For i = 1 To 4
                    NewLeft = Mid(TestReg, i + 1, 1)
                    d(i) = CInt(Mid(s(NewLeft), 1, 1))
                    NewLeft = NewLeft + 4
                    If NewLeft > 8 Then NewLeft = NewLeft - 8
                    d(i + 4) = CInt(Mid(s(NewLeft), 1, 1))
                Next
            End If
            ' Uses the same weighting as YRegNum: with d(1) to d(4) equal to 2 and the rest equal
            ' to 1, xVal is 240.
            xVal = 0
            xp = 8
            Do
                Select Case xp
                    Case 8
                        Wt = 1
                    Case Else
                        Wt = Wt * 2
                End Select
                xVal = xVal + (d(xp) - 1) * Wt
                xp -= 1
            Loop Until xp < 1
        End If
        If Mode = 0 Then
            YGet = xVal
        Else
            ' Mode 2 of YRegNme writes the code and its index into YRegLab, which must happen
            ' before YCode reads that label.
            YRegNme(xVal, 2)
            YGet = xVal
            YCode()
        End If
    End Function

    ''' <summary>
    ''' Looks up an 8-bit code in a fixed table that gives its group (0, 1 or 2), its CombIx
    ''' position in the enumeration shared with YRegCt and YBridgeSet, and for group 0 a region
    ''' number yreg. Mode 2 writes the code and CombIx into YRegLab and calls YOpen with the group
    ''' plus one. Mode 3 returns a label text for groups 1 and 2, and for group 0 puts yreg in
    ''' MsgCode. Codes missing from the table fall back to group 0, yreg 0 and CombIx 0.
    ''' </summary>
    Public Function YRegNme(RegNum As Integer, Mode As Integer) As String
        Dim Lab As Label
        Dim i0, xp As Integer
        Dim ygrp, yreg, ix0, CombIx As Integer
        YRegNme = ""
        Dim ReadN As String = ""
        On Error Resume Next
        ' Leading zeros in these Case values are ignored, so 085 is decimal 85 (01010101 with
        ' position 1 as 128). Group 0 holds 0 and the six codes 85, 170, 51, 204, 102 and 153,
        ' each with its own yreg.
        Select Case RegNum
            Case 000
                ygrp = 0
                yreg = 0
                CombIx = 0
            Case 085
                ygrp = 0
                yreg = 1
                CombIx = 50
            Case 170
                ygrp = 0
                yreg = 2
                CombIx = 21
            Case 051
                ygrp = 0
                yreg = 5
                CombIx = 61
            Case 204
                ygrp = 0
                yreg = 6
                CombIx = 10
            Case 102
                ygrp = 0
                yreg = 3
                CombIx = 43
            Case 153
                ygrp = 0
                yreg = 4
                CombIx = 28
            Case 149
                ygrp = 1
                CombIx = 30
            Case 101
                ygrp = 1
                CombIx = 44
            Case 089
                ygrp = 1
                CombIx = 48
            Case 086
                ygrp = 1
                CombIx = 49
            Case 169
                ygrp = 1
                CombIx = 22
            Case 106
                ygrp = 1
                CombIx = 41
            Case 154
                ygrp = 1
                CombIx = 27
            Case 166
                ygrp = 1
                CombIx = 23
            Case 165
                ygrp = 2
                CombIx = 24
            Case 105
                ygrp = 2
                CombIx = 42
            Case 090
                ygrp = 2
                CombIx = 47
            Case 150
                ygrp = 2
                CombIx = 29
            Case 232
                ygrp = 1
                CombIx = 2
            Case 228
                ygrp = 1
                CombIx = 3
            Case 226
                ygrp = 1
                CombIx = 4
            Case 216
                ygrp = 1
                CombIx = 6
            Case 212
                ygrp = 1
                CombIx = 7
            Case 209
                ygrp = 1
                CombIx = 9
            Case 202
                ygrp = 1
                CombIx = 11
            Case 201
                ygrp = 1
                CombIx = 12
            Case 198
                ygrp = 1
                CombIx = 13
            Case 197
                ygrp = 1
                CombIx = 14
            Case 184
                ygrp = 1
                CombIx = 16
            Case 178
                ygrp = 1
                CombIx = 18
            Case 177
                ygrp = 1
                CombIx = 19
            Case 172
                ygrp = 1
                CombIx = 20
            Case 163
                ygrp = 1
                CombIx = 25
            Case 156
                ygrp = 1
                CombIx = 26
            Case 147
                ygrp = 1
                CombIx = 31
            Case 142
                ygrp = 1
                CombIx = 32
            Case 141
                ygrp = 1
                CombIx = 33
            Case 139
                ygrp = 1
                CombIx = 34
            Case 116
                ygrp = 1
                CombIx = 37
            Case 114
                ygrp = 1
                CombIx = 38
            Case 113
                ygrp = 1
                CombIx = 39
            Case 108
                ygrp = 1
                CombIx = 40
            Case 099
                ygrp = 1
                CombIx = 45
            Case 092
                ygrp = 1
                CombIx = 46
            Case 083
                ygrp = 1
                CombIx = 51
            Case 078
                ygrp = 1
                CombIx = 52
            Case 077
                ygrp = 1
                CombIx = 53
            Case 071
                ygrp = 1
                CombIx = 55
            Case 058
                ygrp = 1
                CombIx = 57
            Case 057
                ygrp = 1
                CombIx = 58
            Case 054
                ygrp = 1
                CombIx = 59
            Case 053
                ygrp = 1
                CombIx = 60
            Case 046
                ygrp = 1
                CombIx = 62
            Case 043
                ygrp = 1
                CombIx = 64
            Case 039
                ygrp = 1
                CombIx = 65
            Case 029
                ygrp = 1
                CombIx = 67
            Case 027
                ygrp = 1
                CombIx = 68
            Case 023
                ygrp = 1
                CombIx = 69
            Case 240
                ygrp = 2
                CombIx = 1
            Case 225
                ygrp = 2
                CombIx = 5
            Case 210
                ygrp = 2
                CombIx = 8
            Case 195
                ygrp = 2
                CombIx = 15
            Case 180
                ygrp = 2
                CombIx = 17
            Case 135
                ygrp = 2
                CombIx = 35
            Case 120
                ygrp = 2
                CombIx = 36
            Case 75
                ygrp = 2
                CombIx = 54
            Case 60
                ygrp = 2
                CombIx = 56
            Case 45
                ygrp = 2
                CombIx = 63
            Case 30
                ygrp = 2
                CombIx = 66
            Case 15
                ygrp = 2
                CombIx = 70
        End Select
        ' Any Mode other than 2 or 3 changes nothing and returns an empty string.
        Select Case Mode
            Case 2
                YRegLab.Content = CStr(RegNum)
                ' Storing CombIx in Tag lets a following YRegCt(0) or YRegCt(-1) step onward from
                ' this code.
                YRegLab.Tag = CStr(CombIx)
                YOpen(ygrp + 1)
                Select Case ygrp
                    Case 0
                    Case 1, 2
                        If yreg > 0 Then
                            Lab = GrdAsym.FindName("YBLab" & yreg)
                            Lab.Background = GetColor(2)
                        End If
                End Select
            ' For example, RegNum 232 is in group 1, so the result is "ASYM REG.I 232" and MsgCode
            ' is 0.
            Case 3
                Select Case ygrp
                    Case 0
                        MsgCode = yreg
                        YRegNme = ""
                    Case 1
                        MsgCode = 0
                        YRegNme = "ASYM REG.I " & RegNum
                    Case 2
                        MsgCode = 0
                        YRegNme = "ASYM REG.II " & RegNum
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Splits RegNum into bits, with c(8) holding weight 128 and c(1) holding weight 1, then builds
    ''' the string from c(8) down to c(1), so the most significant bit is leftmost: 240 gives
    ''' "11110000". If the number of set bits is not exactly four, it calls VBeep(1) and returns an
    ''' empty string; a negative RegNum sets no bit and so also beeps.
    ''' </summary>
    Private Function YBGSet(RegNum As Integer) As String
        Dim xp, nd As Integer
        Dim c(8) As Integer
        Dim ReadN As String = ""
        On Error Resume Next
        If RegNum >= 128 Then
            c(8) = 1
            RegNum = RegNum - 128
        End If
        If RegNum >= 64 Then
            c(7) = 1
            RegNum = RegNum - 64
        End If
        If RegNum >= 32 Then
            c(6) = 1
            RegNum = RegNum - 32
        End If
        If RegNum >= 16 Then
            c(5) = 1
            RegNum = RegNum - 16
        End If
        If RegNum >= 8 Then
            c(4) = 1
            RegNum = RegNum - 8
        End If
        If RegNum >= 4 Then
            c(3) = 1
            RegNum = RegNum - 4
        End If
        If RegNum >= 2 Then
            c(2) = 1
            RegNum = RegNum - 2
        End If
        If RegNum >= 1 Then
            c(1) = 1
        End If
        nd = 0
        For xp = 1 To 8
            nd += c(xp)
            ' Prepending puts c(8) first, which is the reverse of the order YMask uses.
            ReadN = c(xp) & ReadN
        Next
        If nd <> 4 Then
            VBeep(1)
            YBGSet = ""
            Exit Function
        End If
        YBGSet = ReadN
    End Function

    ''' <summary>
    ''' Maps 1 to 24 to the permutations of 1234 in ascending order. YWriteN is the inverse, so
    ''' YWriteN(YReadN(10)) is "10" and YWriteN(YReadN(3)) is "03". Any other code returns an empty
    ''' string.
    ''' </summary>
    Private Function YReadN(code As Integer) As String
        On Error Resume Next
        Select Case code
            Case 1
                YReadN = "1234"
            Case 2
                YReadN = "1243"
            Case 3
                YReadN = "1324"
            Case 4
                YReadN = "1342"
            Case 5
                YReadN = "1423"
            Case 6
                YReadN = "1432"
            Case 7
                YReadN = "2134"
            Case 8
                YReadN = "2143"
            Case 9
                YReadN = "2314"
            Case 10
                YReadN = "2341"
            Case 11
                YReadN = "2413"
            Case 12
                YReadN = "2431"
            Case 13
                YReadN = "3124"
            Case 14
                YReadN = "3142"
            Case 15
                YReadN = "3214"
            Case 16
                YReadN = "3241"
            Case 17
                YReadN = "3412"
            Case 18
                YReadN = "3421"
            Case 19
                YReadN = "4123"
            Case 20
                YReadN = "4132"
            Case 21
                YReadN = "4213"
            Case 22
                YReadN = "4231"
            Case 23
                YReadN = "4312"
            Case 24
                YReadN = "4321"
            Case Else
                YReadN = ""
        End Select
    End Function

    ''' <summary>
    ''' Inverse of YReadN with a two-digit, zero-padded result, such as "05" for "1423"; any other
    ''' string, including one with repeated digits, returns an empty string.
    ''' </summary>
    Private Function YWriteN(code As String) As String
        On Error Resume Next
        Select Case code
            Case "1234"
                YWriteN = "01"
            Case "1243"
                YWriteN = "02"
            Case "1324"
                YWriteN = "03"
            Case "1342"
                YWriteN = "04"
            Case "1423"
                YWriteN = "05"
            Case "1432"
                YWriteN = "06"
            Case "2134"
                YWriteN = "07"
            Case "2143"
                YWriteN = "08"
            Case "2314"
                YWriteN = "09"
            Case "2341"
                YWriteN = "10"
            Case "2413"
                YWriteN = "11"
            Case "2431"
                YWriteN = "12"
            Case "3124"
                YWriteN = "13"
            Case "3142"
                YWriteN = "14"
            Case "3214"
                YWriteN = "15"
            Case "3241"
                YWriteN = "16"
            Case "3412"
                YWriteN = "17"
            Case "3421"
                YWriteN = "18"
            Case "4123"
                YWriteN = "19"
            Case "4132"
                YWriteN = "20"
            Case "4213"
                YWriteN = "21"
            Case "4231"
                YWriteN = "22"
            Case "4312"
                YWriteN = "23"
            Case "4321"
                YWriteN = "24"
            Case Else
                YWriteN = ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the eight binary digits of Code with the least significant bit first, because c(1)
    ''' holds weight 1 and is written first: 240 gives "00001111" and 1 gives "10000000". Code 0 or
    ''' any Code above 255 returns an empty string, while a negative Code passes the guard and
    ''' yields "00000000".
    ''' </summary>
    Private Function YMask(Code As Integer) As String
        Dim i, xp As Integer
        Dim c(8) As Integer
        YMask = ""
        On Error Resume Next
        If Code = 0 Or Code > 255 Then Exit Function
        If Code - 128 >= 0 Then
            c(8) = 1
            Code = Code - 128
        End If
        If Code - 64 >= 0 Then
            c(7) = 1
            Code = Code - 64
        End If
        If Code - 32 >= 0 Then
            c(6) = 1
            Code = Code - 32
        End If
        If Code - 16 >= 0 Then
            c(5) = 1
            Code = Code - 16
        End If
        If Code - 8 >= 0 Then
            c(4) = 1
            Code = Code - 8
        End If
        If Code - 4 >= 0 Then
            c(3) = 1
            Code = Code - 4
        End If
        If Code - 2 >= 0 Then
            c(2) = 1
            Code = Code - 2
        End If
        If Code - 1 >= 0 Then
            c(1) = 1
        End If
        YMask = ""
        For i = 1 To 8
            YMask &= c(i)
        Next
    End Function

    ''' <summary>
    ''' Replays a custom call string. It saves the dancer positions, runs each eight-character
    ''' segment from character 14 onward as a move or a combination, and collects the symbols and
    ''' lengths each segment leaves in CustMoves and CallLen. These are passed with the first 13
    ''' characters to CallEditor.CompileMove, whose result is returned. It returns an empty string
    ''' on an unknown marker, a failed combination, a refused turn, a missing move row or a GetCall
    ''' result of 0.
    ''' </summary>
    Function InitCustomCall(CustStr As String) As String
        Dim Zat As String
        Dim zp As Integer
        Dim Msk As Integer
        Dim TotLen As Integer
        Dim Tst As Integer
        Dim MvId As Integer
        Dim MoveNo As Integer
        Dim SetupCode As String
        Dim OMask As String = ""
        Dim MString As String = ""
        Dim AnzS As Integer
        Dim SymString As String = ""
        Dim cStrat As String = ""
        Dim DS As New DataSet
        Dim DA As OleDbDataAdapter
        Dim VName As String
        Dim ij As Integer
        Dim AnzR As Integer
        Dim i As Integer
        Dim StrID As Integer
        Dim SQL As String = ""
        Dim Sstrat As String
        SetupCode = ""
        ' Any runtime error jumps to L1, which resumes at the statement after the failing one, so
        ' a bad segment does not by itself stop the loop.
        On Error GoTo L1
        ' The V arrays are copied into the P arrays here and copied back after the loop, so a call
        ' that completes ends with VLeft, VTop and VTag as they were on entry. CDancer is the tag
        ' divided by 100 and truncated, so 203 gives 2.
        For i = 1 To 8
            PLeft(i) = VLeft(i)
            PTop(i) = VTop(i)
            PTag(i) = VTag(i)
            CDancer(i) = Int(VTag(i) / 100)
        Next
        AnzS = SquForm
        OMask = ActCode
        IsCustom = 1
        CallBlock = True
        ' The loop bound stops before any segment shorter than eight characters, and zp may be
        ' advanced inside the loop as well as by Step 8.
        For zp = 14 To Len(CustStr) - 7 Step 8
            Select Case Mid(CustStr, zp, 1)
                ' A combination uses the 34 characters after its marker, so adding 27 here plus 8
                ' from Step moves zp 35 characters on to the next marker.
                Case "#"
                    InitCustomCombi(Mid(CustStr, zp + 1, 34), zp)
                    zp += 27
                    If CustFailed Then Return ""
                Case "%"
                    ' The first move takes its four-character setup code from characters 5 to 8.
                    ' Later moves keep the first character of the current ActCode and take three
                    ' characters from the segment, and characters 6 to 8 of the segment are the
                    ' move number.
                    If zp = 14 Then
                        SetupCode = Mid(CustStr, 5, 4)
                    Else
                        SetupCode = Mid(ActCode, 1, 1) & Mid(CustStr, zp + 2, 3)
                    End If
                    MoveNo = Mid(CustStr, zp + 5, 3)
                    ActCode = SetupCode
                    ' Move numbers 991 to 997 are turns, and GetTurn receives MoveNo minus 990. A
                    ' result of 0 aborts, a result below 10 skips the database move, and any other
                    ' result divided by 1000 and truncated becomes the move number.
                    If MoveNo > 990 And MoveNo < 998 Then
                        SetActsFromCode(ActCode)
                        OkCode = GetTurn(MoveNo - 990, SquForm)
                        Select Case OkCode
                            Case 0
                                Return ""
                            Case Is < 10
                                GoTo SkipMove
                            Case Else
                                MoveNo = Int(OkCode / 1000)
                        End Select
                    End If
                    ' MvID packs the move and the formation together: move 12 in formation 3 gives
                    ' 12003.
                    MvId = MoveNo * 1000 + SquForm
                    SQL = "SELECT Move FROM Moves WHERE MvID=" & MvId & ";"
                    DS = New DataSet
                    DA = New OleDbDataAdapter(SQL, Connection)
                    DA.Fill(DS, "Move")
                    If DS.Tables("Move").Rows.Count = 0 Then Return ""
                    MString = DS.Tables("Move").Rows(0).Item(0).ToString
                    OkCode = GetCall(MString, MvId)
                    If OkCode = 0 Then Return ""
                Case Else
                    Return ""
            End Select
' Every segment that did not return reaches this point, including skipped turns, so each one
' appends an M with CustMoves and adds its CallLen.
SkipMove:
            SymString = SymString & "M" & CustMoves
            TotLen += CallLen
        Next
        For i = 1 To 8
            VLeft(i) = PLeft(i)
            VTop(i) = PTop(i)
            VTag(i) = PTag(i)
            ExDancer(i) = CDancer(i)
        Next
        MString = Mid(CustStr, 1, 13) & SymString
        ' CompileMove receives the collected symbols, their summed length and the first 13
        ' characters of the custom string.
        MString = CallEditor.CompileMove(SymString, TotLen, Mid(CustStr, 1, 13))
        InitCustomCall = MString
        Exit Function
L1:
        Resume Next
    End Function

#End Region

End Class
