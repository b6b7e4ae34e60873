' Matches the dancers shown in a zone view against a stored formation, and records the
' arrangement, orientation and dancer order they form. HexZInitMode reads the position, facing and
' tag (VLeft, VTop, VTag) of each dancer named in a zone label. It adds each dancer's opposite
' partner by point reflection, then compares the set with the eight position strings in the
' Formations row for the label's form id. A match sets CTArr, CTFlip, CTIndices and CTNameLab and
' writes a coded Tag on the zone label; when the other zone view is also in use, that view is
' matched first, so HexMode's view sets the final values. A mismatch or runtime error beeps, sets
' HexMode to 0 and hides both zone grids, and HexZGetFormation sets the form id before calling
' HexZInitMode.
Imports System.Windows
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Sub HexZInitMode()
        Dim ptA As Integer
        Dim tagAL As String, i As Integer, tagAO As String
        Dim DA17 As OleDbDataAdapter, DS17 As DataSet
        Dim ptb As Integer
        Dim PtFLoc() As Integer
        Dim PtNewTop(8) As Integer
        Dim PtFacing(12) As Integer
        Dim ViewType As Integer, viI As Integer
        Dim HexNumTmp() As Integer
        Dim wCTArr As Integer, wPt As Integer, wPtA As Integer, wLeftOff As Integer, wTopOff As Integer
        Dim FFName As String
        Dim HexStr() As String
        Dim wOffset As Integer
        Dim wCTName As String
        Dim wcs As String
        Dim wFlip As Integer
        Dim wSQ As String
        Dim HexM5Line As Integer
        Dim wFound2 As Boolean
        Dim wFormStr As String
        Dim wSQL As String, wHexNums As String
        Dim wPtF As Integer, wPtR As Integer, wPtFOffset As Integer
        Dim strHexLabs As String
        Dim basFormStr() As String

        ReDim HexStr(8)
        ReDim HexNumTmp(8)
        ReDim PtFLoc(8)
        wFormStr = ""
        wcs = ""
        ReDim basFormStr(8)
        tagAO = ""
        tagAL = ""
        wHexNums = ""
        wCTName = ""
        strHexLabs = ""
        FFName = ""
        DS17 = New DataSet
        wSQL = ""

        ' Any runtime error here (no row returned, a non-numeric field given to CInt, an index out
        ' of range) jumps to FinishZ, which beeps, leaves zoom mode and hides the view, as the
        ' no-match cases below do.
        On Error GoTo FinishZ

        For i = 0 To 8
            HexStr(i) = ""
        Next i

        HexZLabelX.Tag = ""
        ' Chooses which view is matched first. When the other view's column is 0, that view's
        ' label Tag is blanked to spaces, HexZLabelX.Tag records which view was blanked, and only
        ' HexMode's view is matched. Otherwise the other view (5 for mode 4, 4 for mode 5) goes
        ' first and the end of the loop switches to HexMode.
        If HexMode = 4 And HexSCol(5) = 0 Then
            HexSLab5.Tag = Space(21)
            HexZLabelX.Tag = "5"
            ViewType = HexMode
        ElseIf HexMode = 5 And HexSCol(4) = 0 Then
            HexSLab4.Tag = Space(21)
            HexZLabelX.Tag = "4"
            ViewType = HexMode
        Else
            Select Case HexMode
                Case Is = 4
                    ViewType = 5
                Case Is = 5
                    ViewType = 4
            End Select
        End If

        ' Runs once per view. The second pass overwrites the globals set by the first (CTArr,
        ' CTFlip, CTIndices, ActMark), so only the first view's label Content and Tag keep its
        ' result.
        Do

            For ptA = 1 To 6
                ActMark(ptA) = 0
            Next ptA
            MarkAsActive(False)

            wLeftOff = 0
            wTopOff = 0
            Select Case ViewType
                Case Is = 4
                    CTForm = HexSLab4.Uid.ToString
                    strHexLabs = HexSLab4.Tag.ToString
                Case Is = 5
                    CTForm = HexSLab5.Uid.ToString
                    strHexLabs = HexSLab5.Tag.ToString
            End Select

            If ViewType = 4 Then
                ' For example, a Tag ending in "03" gives wOffset 300; the first character is the
                ' flip flag.
                wOffset = CInt(Right(GrdHexZForm.Tag.ToString, 2)) * 100
                wFlip = CInt(Mid(GrdHexZForm.Tag.ToString, 1, 1))
                ' Flipped and the flip flag together decide whether the offset is taken off the
                ' left or the top coordinate, and with which sign. Exactly one of wLeftOff and
                ' wTopOff gets it.
                Select Case Flipped
                    Case Is = 0
                        Select Case wFlip
                            Case Is = 0
                                wLeftOff = wOffset
                                wTopOff = 0
                            Case Is = 1
                                wLeftOff = 0
                                wTopOff = wOffset * -1
                        End Select
                    Case Is = 1
                        Select Case wFlip
                            Case Is = 0
                                wLeftOff = 0
                                wTopOff = wOffset * -1
                            Case Is = 1
                                wLeftOff = wOffset * -1
                                wTopOff = 0
                        End Select
                    Case Is = 2
                        Select Case wFlip
                            Case Is = 0
                                wLeftOff = wOffset * -1
                                wTopOff = 0
                            Case Is = 1
                                wLeftOff = 0
                                wTopOff = wOffset
                        End Select
                    Case Is = 3
                        Select Case wFlip
                            Case Is = 0
                                wLeftOff = 0
                                wTopOff = wOffset
                            Case Is = 1
                                wLeftOff = wOffset
                                wTopOff = 0
                        End Select
                End Select
            End If

            ' Covers 4 dancers for view 4 and 2 for view 5. Each dancer's opposite goes in slot
            ' ptA+4, so view 4 fills slots 1 to 8, while view 5 fills 1, 2, 5 and 6 and leaves the
            ' rest as "", which matching skips.
            For ptA = 1 To (6 - ViewType) * 2
                ' A non-digit, such as a space from a blanked Tag, counts as point 10. Points p
                ' and p+6 share ActMark(p).
                If IsNumeric(Mid(strHexLabs, ptA, 1)) Then
                    ptb = CInt(Mid(strHexLabs, ptA, 1))
                Else
                    ptb = 10
                End If

                If ptb < 7 Then
                    ActMark(ptb) = 1
                Else
                    ActMark(ptb - 6) = 1
                End If

                'Get Point Number from Primary Hemisphere
                PtFLoc(ptA) = VLeft(ptb) - wLeftOff
                PtNewTop(ptA) = VTop(ptb) - wTopOff

                'Get Hex Number from Primary Hemisphere
                PtFacing(ptA) = CInt(Right(VTag(ptb), 2))

                HexStr(ptA) = VTag(ptb)

                HexNumTmp(ptA) = ptb

                ' Partner index wraps over 12, e.g. 9 gives 15 and then 3.
                ptb = ptb + 6

                'Get Point Number from Opposite Hemisphere
                If ptb > 12 Then ptb = ptb - 12
                ' Reflects through the centre 3200,3200, so 4100 becomes 2300. Adding 16 to the
                ' facing gives a half turn on a 32-step circle, e.g. 20 becomes 36 and then 4.
                PtFLoc(ptA + 4) = 6400 - PtFLoc(ptA)
                PtNewTop(ptA + 4) = 6400 - PtNewTop(ptA)
                PtFacing(ptA + 4) = PtFacing(ptA) + 16
                If PtFacing(ptA + 4) > 31 Then
                    PtFacing(ptA + 4) = PtFacing(ptA + 4) - 32
                End If

                'Get Hex Number from Opposite Hemisphere
                HexNumTmp(ptA + 4) = ptb

                HexStr(ptA + 4) = VTag(ptb)
            Next ptA

            DS17 = New DataSet
            wSQL = "SELECT * FROM Formations " & "WHERE FormID = " & CTForm & ";"

            DA17 = New OleDbDataAdapter(wSQL, Connection)
            DA17.Fill(DS17, "Forms")

            ' Column 22 maps arrangement numbers to CTArr below; column 38 is passed to
            ' HexZGetFName.
            wFormStr = DS17.Tables("Forms").Rows(0)(22).ToString
            wcs = DS17.Tables("Forms").Rows(0)(38).ToString
            viI = Flipped
            ' Tries orientation viI = Flipped and, only if the match count is wrong, the next one
            ' (3 wraps to 0), then stops.
            Do
                wPt = 0

                wHexNums = ""
                For HexM5Line = 1 To 8
                    basFormStr(HexM5Line) = ""
                    wFound2 = False
                    CTIndices(HexM5Line) = 0
                    ' Columns 1 to 8 each hold two four-digit coordinates and a two-digit facing.
                    ' For viI 1 or 3 the coordinates swap, the first is subtracted from 4400 and
                    ' the facing turns 8 steps: "1200300016" gives wPtR 3000, wPtFOffset 3200,
                    ' wPtF 24.
                    wSQ = DS17.Tables("Forms").Rows(0)(HexM5Line).ToString
                    wPtF = CInt(Mid(wSQ, 9, 2))
                    Select Case viI
                        Case Is = 0, 2
                            wPtR = CInt(Mid(wSQ, 1, 4))
                            wPtFOffset = CInt(Mid(wSQ, 5, 4))
                        Case Is = 1, 3
                            wPtR = CInt(Mid(wSQ, 5, 4))
                            wPtFOffset = 4400 - CInt(Mid(wSQ, 1, 4))
                            wPtF = wPtF + 8
                            If wPtF > 31 Then
                                wPtF = wPtF - 32
                            End If
                    End Select
                    For ptA = 1 To 8
                        If HexStr(ptA) = "" Then
                            Continue For
                        Else
                            ' Dancer coordinates sit 1000 above the stored ones. The first slot in
                            ' order that matches both position and facing claims the line.
                            If PtFLoc(ptA) - 1000 = wPtR And PtNewTop(ptA) - 1000 = wPtFOffset Then
                                If PtFacing(ptA) = wPtF Then
                                    wFound2 = True
                                    wPt = wPt + 1
                                    ' basFormStr keeps the first character of the dancer's tag for
                                    ' each line. wHexNums gains that dancer's character from
                                    ' HexNums plus the HexGetRotNum result, and is read later in
                                    ' steps of two.
                                    basFormStr(HexM5Line) = Mid(HexStr(ptA), 1, 1)
                                    wHexNums = wHexNums & Mid(HexNums, HexNumTmp(ptA), 1)
                                    wHexNums = wHexNums & HexGetRotNum(Mid(HexStr(ptA), 1, 2))
                                    Exit For
                                End If
                            End If
                        End If
                    Next ptA
                    ' In view 5, unmatched lines add "00" so that wHexNums keeps one pair per
                    ' line; view 4 adds nothing.
                    If ViewType = 5 And wFound2 = False Then
                        wHexNums = wHexNums & "00"
                    End If
                Next HexM5Line

                If viI = Flipped Then
                    ' The expected count is 8 for view 4 and 4 for view 5.
                    If wPt <> (6 - ViewType) * 4 Then
                        viI = viI + 1
                        If viI > 3 Then viI = 0
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            ' Leaves without calling HexCTGetActives or ListCalls.
            If wPt <> (6 - ViewType) * 4 Then
                VBeep(1)
                HexMode = 0
                GrdZActives.Visibility = Visibility.Hidden
                GrdHexZForm.Visibility = Visibility.Hidden
                Exit Sub
            End If

            CTFlip = viI
            tagAL = ""
            wCTArr = 0

            ' Arrangement i matches where the per-line characters equal those of its tag. View 4
            ' takes the first i with all 8 equal; view 5 collects every i with 4, since its
            ' unmatched lines hold "".
            For i = 1 To 6
                tagAO = GetArrTag(i)
                wPt = 0

                For ptA = 1 To 8
                    If basFormStr(ptA) = Mid(tagAO, ptA, 1) Then wPt = wPt + 1
                Next ptA

                Select Case ViewType
                    Case Is = 4
                        If wPt = 8 Then
                            wCTArr = i
                            Exit For
                        End If
                    Case Is = 5
                        If wPt = 4 Then
                            tagAL = tagAL & i
                        End If
                End Select
            Next i

            If ViewType = 5 And tagAL <> "" Then
                ' Takes the smaller of the first two candidates, e.g. "52" gives 2; any later
                ' candidates are ignored.
                If Len(tagAL) = 1 OrElse CInt(Mid(tagAL, 1, 1)) < CInt(Mid(tagAL, 2, 1)) Then
                    wCTArr = CInt(Mid(tagAL, 1, 1))
                Else
                    wCTArr = CInt(Mid(tagAL, 2, 1))
                End If

            End If

            If wCTArr = 0 Then
                VBeep(1)
                HexMode = 0
                GrdZActives.Visibility = Visibility.Hidden
                GrdHexZForm.Visibility = Visibility.Hidden
                Exit Sub
            End If

            ' CTArr is the position of wCTArr's digit in the first six characters of wFormStr,
            ' e.g. 3 for "314265" with wCTArr 4. If the digit is absent, CTArr keeps its old
            ' value; a non-digit raises an error and jumps to FinishZ.
            For wPt = 1 To 6
                If CInt(Mid(wFormStr, wPt, 1)) = wCTArr Then
                    CTArr = wPt
                    Exit For
                End If
            Next wPt

            wCTName = ""

            ' Only the first four lines feed the name.
            For i = 1 To 4
                If IsNumeric(basFormStr(i)) Then
                    CTNameLab(i) = CInt(basFormStr(i))
                    wCTName = wCTName & basFormStr(i)
                Else
                    CTNameLab(i) = 0
                End If
            Next i

            Select Case ViewType
                Case Is = 4
                    FFName = GetFormName(CTForm, False)

                    ' The stored name is two 20-character halves, trimmed and joined with a space.
                    HexZFormLab4.Content = Trim(Mid(FFName, 1, 20)) & " " & Trim(Mid(FFName, 21, 20))
                Case Is = 5
                    HexZFormLab5.Content = HexZGetFName(wcs, 1)
            End Select

            ' Pair k starts at character 2k-1. Its first character's position within the first 12
            ' of HexNums goes to CTIndices(k), e.g. wPtA 5 fills index 3; if not found, the entry
            ' keeps the 0 set above.
            For wPtA = 1 To Len(wHexNums) Step 2
                For wPt = 1 To 12
                    If Mid(wHexNums, wPtA, 1) = Mid(HexNums, wPt, 1) Then
                        CTIndices(CInt((wPtA + 1) / 2)) = wPt
                        Exit For
                    End If
                Next wPt
            Next wPtA

            Select Case ViewType
                Case Is = 4
                    ' The Tag starts with the three-digit form id, which HexZGetFormation's 3333
                    ' check compares, followed by CTArr, CTFlip, wHexNums and wCTName.
                    HexZFormLab4.Tag = Format(CTForm, "000") & CTArr & CTFlip & wHexNums & wCTName
                Case Is = 5
                    HexZFormLab5.Tag = Format(CTForm, "000") & CTArr & CTFlip & wHexNums & wCTName
            End Select

            If ViewType = 4 Then
                ' Encodes the offset as "00000000" when there is none, otherwise as axis L or T,
                ' sign, offset in hundreds and HexForm in three digits, e.g. wTopOff -300 gives
                ' "0T-03" plus HexForm. Skipped when view 4 was blanked.
                If HexZLabelX.Tag.ToString <> "4" Then
                    If wLeftOff = 0 And wTopOff = 0 Then
                        HexZLabelX.Tag = "00000000"
                    End If
                    If wLeftOff <> 0 Then
                        If wLeftOff > 0 Then
                            HexZLabelX.Tag = "0L+" & Format(Math.Abs(wLeftOff) / 100, "00") & Format(HexForm, "000")
                        Else
                            HexZLabelX.Tag = "0L-" & Format(Math.Abs(wLeftOff) / 100, "00") & Format(HexForm, "000")
                        End If
                    End If
                    If wTopOff <> 0 Then
                        If wTopOff > 0 Then
                            HexZLabelX.Tag = "0T+" & Format(Math.Abs(wTopOff) / 100, "00") & Format(HexForm, "000")
                        Else
                            HexZLabelX.Tag = "0T-" & Format(Math.Abs(wTopOff) / 100, "00") & Format(HexForm, "000")
                        End If
                    End If
                End If
            End If

            ' Clears the slots before the HexMode pass so that view-4 entries left in slots 3, 4,
            ' 7 and 8 cannot match during a view-5 pass.
            If ViewType <> HexMode Then
                ViewType = HexMode
                For wPtA = 1 To 8
                    HexStr(wPtA) = ""
                    HexNumTmp(wPtA) = 0
                Next wPtA
            Else
                Exit Do
            End If
        Loop

        HexCTGetActives()
        Select Case HexMode
            Case Is = 4
                ' For example, CTArr 2 gives "3000" in mode 4 and "3300" in mode 5.
                CTCode = CStr((CTArr + 1) * 1000)
            Case Is = 5
                CTCode = CStr(((CTArr + 1) * 1000) + 300)
        End Select
        ListCalls(0)

        Exit Sub
' Only errors reach this label, because Exit Sub comes before it.
FinishZ:
        VBeep(1)
        HexMode = 0
        GrdZActives.Visibility = Visibility.Hidden
        GrdHexZForm.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The Z-mode twin of HexGetFormation and HexCTGetFormation. The dancers at frame CallLen are
    ''' identified by HexZInitMode against the zone's formation (HexSLab4 or HexSLab5 by HexMode),
    ''' which a nonzero CTEnd (the call's end form, or minus the target form) replaces. With
    ''' MsgCode 3333 nothing changes and the reply is 4444 when the zone already stands in it.
    ''' </summary>
    Public Sub HexZGetFormation()
        Dim Lab As System.Windows.Controls.Label, ZLab As System.Windows.Controls.Label

        ' Errors, such as a label not being found, are skipped. In the 3333 branch, a failing
        ' comparison still reaches Exit Sub.
        On Error Resume Next
        Lab = GrdMain.FindName("HexSLab" & HexMode)
        ZLab = GrdMain.FindName("HexZFormLab" & HexMode)
        If MsgCode = 3333 Then
            ' Val ignores leading zeros, so "005" from the Tag equals a Uid of "5".
            If Val(Mid(ZLab.Tag.ToString, 1, 3)) = Val(Lab.Uid.ToString) Then MsgCode = 4444
            Exit Sub
        End If
        UpdateVTags()
        ' Abs makes a negative target form give the same id, and it is padded to three digits: -42
        ' becomes "042". HexZInitMode reads this Uid as the FormID it queries.
        If CTEnd <> 0 Then Lab.Uid = Format(Math.Abs(CTEnd), "000")
        HexZInitMode()
        ' HexZInitMode leaves the Z modes when the floor does not match.
        If HexMode > 3 Then HexZStarted = True
    End Sub

    REM ---------------------------------------------------------------------------------

End Class
