' Loads a stored twelve-dancer formation from the HexForms table into the screen state, and turns
' a coded call string into the call lists that HexExCall runs. HexShowState reads one form row,
' rotates each position by the Flipped setting, and stores the results in VLeft, VTop, VTag and
' frame 0 of ExFrames. It then rebuilds the actives, the routine list and the drawing. HexGetCall
' and HexCTGetCall find the entry in a call string whose code matches ActCode or CTCode, fill
' CallAct, CallInd and CallStr, and start HexExCall. HexTest prints the positions as text.
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reset 1 or 3 reapplies the arrangement through FasrClick, and 2 or 3 clears the active
    ''' selection; in ActStr, a "1" or "3" at character n+1 makes slot n active.
    ''' </summary>
    Private Sub HexShowState(ByVal ActStr As String, ByVal Reset As Integer)

        Dim WkStr As String
        Dim NList, PairPart, PairCode, ActOrg As String
        Dim DSet As DataSet
        Dim ShownForm, DcNo As Integer
        Dim DcIx, WkFace As Integer
        Dim DcCnt, DcLine As Integer
        Dim DcNew(12) As Integer
        Dim ActList As String
        Dim RecStr, SeqList, SeqInd, ActChar As String

        NList = ""
        PairCode = ""
        ActOrg = ""
        PairPart = ""
        WkStr = ""
        ActList = ""
        SeqList = ""
        SeqInd = ""
        ActChar = ""
        DSet = New DataSet

        ' Rts resumes at the statement after a failing one, so if the form row is missing, each
        ' statement that reads it is skipped and the method still runs to the end.
        On Error GoTo Rts

        If IsLoad = True Then Return
        CLabGen7.Background = GetColor(1)
        ShownForm = HexForm

        WkStr = "SELECT * FROM HexForms WHERE FormID = " & CStr(ShownForm) & ";"
        Dim CmFind As New OleDbDataAdapter(WkStr, Connection)

        CmFind.Fill(DSet, "Forms")
        ' Items 1 to 12 hold the dancer positions; item 32 is the group and item 36 the CT form,
        ' which is taken only when it is above zero.
        CrtGroup = DSet.Tables("Forms").Rows(0).Item(32)
        ActOrg = DSet.Tables("Forms").Rows(0).Item(26).ToString

        SelArr = 1

        GrdCTActives.Visibility = Visibility.Hidden
        HexMode = 0
        CTForm = 0
        CTShad = 0

        If CInt(DSet.Tables("Forms").Rows(0).Item(36)) > 0 Then CTForm = DSet.Tables("Forms").Rows(0).Item(36)

        Immune = True
        If Reset = 1 Or Reset = 3 Then FasrClick("R", NormArr, True)
        Immune = False

        ' The first six characters give each dancer's group digit and are doubled to cover twelve
        ' slots; the rest gives dancer digits, with characters 1-6 for group 1 and 7-12 for group
        ' 2.
        RecStr = HexGetSequence()

        SeqList = Mid(RecStr, 1, 6)
        SeqList = SeqList & SeqList
        SeqInd = Mid(RecStr, 7)

        DcLine = 0
        DcCnt = 0

        ' Each group keeps its own counter, so with "121212" the first slot reads SeqInd character
        ' 1, the second reads character 7, and the third reads character 2; only the first three
        ' dancers of each group get a NameLab.
        For DcIx = 1 To 12
            NList = Mid(SeqList, DcIx, 1)
            If NList = "1" Then
                DcLine = DcLine + 1
                DcNew(DcIx) = CInt(Mid(SeqInd, DcLine, 1))
                If DcLine < 4 Then NameLab(DcIx) = 1
            End If
            If NList = "2" Then
                DcCnt = DcCnt + 1
                DcNew(DcIx) = CInt(Mid(SeqInd, DcCnt + 6, 1))
                If DcCnt < 4 Then NameLab(DcIx) = 2
            End If
        Next DcIx

        MvInOut = 0
        PairPart = DSet.Tables("Forms").Rows(0).Item(5).ToString
        PairCode = DSet.Tables("Forms").Rows(0).Item(6).ToString

        ' MvInOut is 1 when items 5 and 6 share a left value above 4400 and the first top minus
        ' the second is under 1300; for example, tops 3000 and 2000 give 1000. A negative
        ' difference also passes.
        If Val(Mid(PairPart, 1, 4)) = Val(Mid(PairCode, 1, 4)) Then
            If Val(Mid(PairPart, 1, 4)) > 4400 Then
                If Val(Mid(PairPart, 5, 4)) - Val(Mid(PairCode, 5, 4)) < 1300 Then MvInOut = 1
            End If
        End If

        For DcIx = 1 To 12

            ExDancer(DcIx) = 0
            ' Each position field holds the left value in characters 1-4, the top in 5-8, and the
            ' facing as a step from 0 to 31 in 9-10.
            PairPart = DSet.Tables("Forms").Rows(0).Item(DcIx).ToString
            WkFace = CInt(Mid(PairPart, 9, 2))

            ' Flipped rotates the floor in quarter turns on a 6400 grid, adding 8 facing steps per
            ' turn and wrapping at 32; with Flipped 2, "1000200005" becomes left 5400, top 4400
            ' and facing 21.
            Select Case Flipped
                Case 0
                    VLeft(DcIx) = CInt(Mid(PairPart, 1, 4))
                    VTop(DcIx) = CInt(Mid(PairPart, 5, 4))
                Case 1
                    VLeft(DcIx) = CInt(Mid(PairPart, 5, 4))
                    VTop(DcIx) = 6400 - CInt(Mid(PairPart, 1, 4))
                    WkFace = WkFace + 8
                    If WkFace > 31 Then WkFace = WkFace - 32
                Case 2
                    VLeft(DcIx) = 6400 - CInt(Mid(PairPart, 1, 4))
                    VTop(DcIx) = 6400 - CInt(Mid(PairPart, 5, 4))
                    WkFace = WkFace + 16
                    If WkFace > 31 Then WkFace = WkFace - 32
                Case 3
                    VLeft(DcIx) = 6400 - CInt(Mid(PairPart, 5, 4))
                    VTop(DcIx) = CInt(Mid(PairPart, 1, 4))
                    WkFace = WkFace + 24
                    If WkFace > 31 Then WkFace = WkFace - 32
            End Select

            ' A digit outside 1 to 6 leaves DcNo at the previous dancer's value.
            Select Case DcNew(DcIx)
                ' The stored digit maps to the dancer number through a fixed reorder: 1→1, 2→5,
                ' 3→2, 4→3, 5→6, 6→4.
                Case 1
                    DcNo = 1
                Case 2
                    DcNo = 5
                Case 3
                    DcNo = 2
                Case 4
                    DcNo = 3
                Case 5
                    DcNo = 6
                Case 6
                    DcNo = 4
            End Select

            ' Group 2 with DcNo 5 gives ExDancer 25, and with facing 6 that gives VTag 2506.
            ExDancer(DcIx) = CInt(Mid(SeqList, DcIx, 1)) * 10 + DcNo
            VTag(DcIx) = ExDancer(DcIx) * 100 + WkFace

            ' Frame 0 of ExFrames holds the starting left, top and facing that later frames and
            ' HexTest read.
            ExFrames(0, DcIx, 0) = VLeft(DcIx)
            ExFrames(0, DcIx, 1) = VTop(DcIx)
            ExFrames(0, DcIx, 2) = WkFace

        Next DcIx

        ' The display routines run only after all twelve positions are filled, and HexGetActives
        ' needs the form ID read above.
        HexZOn(0)
        GrdCTActives.Visibility = Visibility.Hidden
        HexZStart()
        HexGetActives(ShownForm)
        If Reset = 2 Or Reset = 3 Then
            HexActClick(0, False)
            HexMode = 0
        End If

        ' Every nonzero HexACol is reset to 1 before the chosen slots are raised to 2; with an
        ' empty ActStr, only slot 0 is chosen.
        For DcIx = 0 To 15
            If HexACol(DcIx) <> 0 Then HexACol(DcIx) = 1
        Next DcIx

        If StrComp(ActStr, "") <> 0 Then
            For DcIx = 0 To 15
                ActChar = Mid(ActStr, DcIx + 1, 1)
                Select Case ActChar
                    Case "1", "3"
                        HexACol(DcIx) = 2
                End Select
            Next DcIx
        Else
            HexACol(0) = 2
        End If

        HexSyncLabs("A")
        ' ActCode is read after HexSyncLabs, so it reflects the active slots just set; HexGetCall
        ' matches against it.
        ActCode = HexGetActCode()
        HexSetActMark()
        DrawScroll.Value = 0
        DrawScroll.IsEnabled = False
        ' When no load or run is in progress, the routine list restarts with a form and group
        ' header, followed by an arrangement line tagged with the state from HexSetRoutine.
        If MLoad = False And MRun = False And RMode <> 1 Then
            RoutReset()
            ActList = ComForms.SelectedItem.ToString & Space(1) & ComFGroups.SelectedItem.ToString
            LstRoutine.Items.Add(New ListItem(0, "", ActList))
            MState = HexSetRoutine(ShownForm, 0)
            ActList = Space(3) & GetArrName(SelArr) & "  ARR."
            LstRoutine.Items.Add(New ListItem(0, MState, ActList))
        End If
        ' While a routine runs, or in RMode 1, the method stops here and does not redraw or reset
        ' the step counters.
        If MRun = True Or RMode = 1 Then Exit Sub
        Exec = 0
        OrientTolerance = False
        CStep = 0
        DrawSquare()
        ' The view timer restarts only when floor mode 2 or 3 shows the 3D window, ticking every
        ' 50 ms.
        If FloorMode = 2 Or FloorMode = 3 Then
            If DDDWindow.Visibility = Visibility.Visible Then
                ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                ViewTimer.Start()
            End If
        End If
        Exit Sub
Rts:    Resume Next
    End Sub
    Private Function HexGetCall(ByVal ClStr As String, ByVal MvID As Integer) As Integer

        Dim WkPos As String
        Dim MvIdClass As Integer
        Dim Ix, CallNum, EndNum, CallCnt, SubIdx As Integer
        Dim GetOK As Boolean
        Dim InClass As Boolean = False

        On Error GoTo Rts
        ' MvID values from 901000 to 919999 give a class between 901 and 919; such moves match on
        ' the last three code characters alone.
        MvIdClass = Int(MvID / 1000)
        CallLen = 0
        CPair = ""
        CCPair = ""
        If MvIdClass > 900 And MvIdClass < 920 Then InClass = True

        ' An entry starts with "X", followed by a 4-character code, a 3-digit end form and a
        ' 1-digit flip code; the scan stops after the first matching entry.
        For Ix = 4 To Len(ClStr)
            If StrComp(Mid(ClStr, Ix, 1), "X") = 0 Then
                WkPos = Mid(ClStr, Ix + 1, 4)
                ' Codes starting with "1", or a HexArkLab0 whose background is the same object as
                ' GetColor(2), compare only the last three characters with ActCode. Any other code
                ' must match all four.
                If StrComp(Mid(WkPos, 1, 1), "1") = 0 Or HexArkLab0.Background Is GetColor(2) Or InClass = True Then
                    If StrComp(Microsoft.VisualBasic.Right(WkPos, 3), Microsoft.VisualBasic.Right(ActCode, 3)) = 0 Then GetOK = True
                Else
                    If StrComp(WkPos, ActCode) = 0 Then GetOK = True
                End If
                If GetOK = True Then
                    LastMove = MvID
                    LastCode = WkPos
                    ActChanged = False
                    EndForm = CInt(Mid(ClStr, Ix + 5, 3))

                    FlipCode = CInt(Mid(ClStr, Ix + 8, 1))
                    ' An end form of 999 still loads the calls, but gives a distinct beep first.
                    If EndForm = 999 Then VBeep(2)
                Else
                    Continue For
                End If
                ' All eight call slots are cleared so that no call from an earlier match is left
                ' behind.
                For CallNum = 1 To 8
                    CallStr(CallNum) = ""
                    CallAct(CallNum) = ""
                    CallInd(CallNum) = 0
                Next CallNum

                For EndNum = Ix + 9 To Len(ClStr)
                    If StrComp(Mid(ClStr, EndNum, 1), "X") = 0 Then Exit For

                    ' A "Y" segment is a 6-character act, a 3-digit index and a call text up to
                    ' the next "Z"; EndNum is moved onto that "Z" so the scan goes on after it,
                    ' and it stops at the next "X".
                    If StrComp(Mid(ClStr, EndNum, 1), "Y") = 0 Then

                        For CallCnt = EndNum + 1 To Len(ClStr)

                            If StrComp(Mid(ClStr, CallCnt, 1), "Z") = 0 Then

                                SubIdx = SubIdx + 1
                                CallAct(SubIdx) = Mid(ClStr, EndNum + 1, 6)
                                CallInd(SubIdx) = CInt(Mid(ClStr, EndNum + 7, 3))
                                CallStr(SubIdx) = Mid(ClStr, EndNum + 10, CallCnt - EndNum - 10)
                                EndNum = EndNum + Len(CallStr(SubIdx)) + 10
                                Exit For
                            End If

                        Next CallCnt
                    End If
                Next EndNum
                Exit For
            End If
        Next Ix

        If GetOK = False Then
            VBeep(1)
            Return 0
        End If

        ' CallLen is the largest index among the first six calls; if all are 0, the call is
        ' refused, just like a code that matched nothing.
        For Ix = 1 To 6
            If CallLen < CallInd(Ix) Then CallLen = CallInd(Ix)
        Next Ix

        If CallLen = 0 Then
            VBeep(1)
            Return 0
        End If

        HexFindFlag = 0
        If Exec <> 12 And RevSilent = False Then Exec = 1
        ExIterate = 0
        ' Iteration mode 2 applies only at DSpeed below 151, with the box checked and floor mode 0
        ' or 2.
        If DSpeed < 151 Then
            If ChkIterate.IsChecked = True Then If FloorMode = 0 Or FloorMode = 2 Then ExIterate = 2
        End If
        ' In RMode 1, Exec 12 or MAppIns 1, the call runs on this thread with no iteration.
        ' Otherwise it runs on a new thread that uses the invariant culture.
        If RMode = 1 Or Exec = 12 Or MAppIns = 1 Then
            ExIterate = 0
            MsgID = 0
            HexExCall()
        Else
            ExThread = New System.Threading.Thread(AddressOf HexExCall)
            ExThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
            ExThread.Start()
        End If
        Return 1
Rts:    Resume Next
    End Function
    ''' <summary>
    ''' Works like HexGetCall, but matches CTCode, stores CTEnd, has no class exception, and reads
    ''' 4-character acts.
    ''' </summary>
    Private Function HexCTGetCall(ByVal ClStr As String, ByVal MvID As Integer) As Integer

        Dim WkPos As String
        Dim Ix, CallNum, EndNum, CallCnt, SubIdx As Integer
        Dim GetOK As Boolean

        On Error GoTo Rts

        GetOK = False
        CallLen = 0
        CPair = ""
        CCPair = ""

        For Ix = 4 To Len(ClStr)
            If StrComp(Mid(ClStr, Ix, 1), "X") = 0 Then
                WkPos = Mid(ClStr, Ix + 1, 4)
                If StrComp(Mid(WkPos, 1, 1), "1") = 0 Or HexArkLab0.Background Is GetColor(2) Then
                    If StrComp(Microsoft.VisualBasic.Right(WkPos, 3), Microsoft.VisualBasic.Right(CTCode, 3)) = 0 Then GetOK = True
                Else
                    If StrComp(WkPos, CTCode) = 0 Then GetOK = True
                End If

                If GetOK = True Then
                    LastMove = MvID
                    LastCode = WkPos
                    ActChanged = False
                    CTEnd = CInt(Mid(ClStr, Ix + 5, 3))

                    FlipCode = CInt(Mid(ClStr, Ix + 8, 1))
                    If CTEnd = 999 Then
                        VBeep(2)
                    End If

                    For CallNum = 1 To 8
                        CallStr(CallNum) = ""
                        CallAct(CallNum) = ""
                        CallInd(CallNum) = 0
                    Next CallNum

                    For EndNum = Ix + 9 To Len(ClStr)

                        If StrComp(Mid(ClStr, EndNum, 1), "X") = 0 Then Exit For

                        If StrComp(Mid(ClStr, EndNum, 1), "Y") = 0 Then

                            For CallCnt = EndNum + 1 To Len(ClStr)

                                If StrComp(Mid(ClStr, CallCnt, 1), "Z") = 0 Then

                                    SubIdx = SubIdx + 1
                                    CallAct(SubIdx) = Mid(ClStr, EndNum + 1, 4)
                                    CallInd(SubIdx) = CInt(Mid(ClStr, EndNum + 5, 3))
                                    CallStr(SubIdx) = Mid(ClStr, EndNum + 8, CallCnt - EndNum - 8)

                                    ' For move classes 28 and 29, the first or second call is
                                    ' replaced by "C-8025" when RollCode is all ones or
                                    ' alternates.
                                    If SubIdx = 1 And Int(MvID / 1000) = 28 Then
                                        If StrComp(RollCode, "11111111") = 0 Or StrComp(RollCode, "10101010") = 0 Or StrComp(RollCode, "01010101") = 0 Then
                                            CallStr(SubIdx) = "C-8025"
                                        End If
                                    End If

                                    If SubIdx = 2 And Int(MvID / 1000) = 29 Then
                                        If StrComp(RollCode, "11111111") = 0 Or StrComp(RollCode, "10101010") = 0 Or StrComp(RollCode, "01010101") = 0 Then
                                            CallStr(SubIdx) = "C-8025"
                                        End If
                                    End If

                                    ' EndNum jumps to the "Z" that ends this call, so the next
                                    ' pass starts with the character after it.
                                    EndNum = CallCnt
                                    Exit For
                                End If

                            Next CallCnt

                        End If
                    Next EndNum

                    Exit For
                End If
            End If
        Next Ix

        If GetOK = False Then
            VBeep(1)
            Return 0
        End If

        ' Only the first four indexes count toward CallLen here.
        For Ix = 1 To 4
            If CallLen < CallInd(Ix) Then CallLen = CallInd(Ix)
        Next Ix

        If CallLen = 0 Then
            VBeep(1)
            Return 0
        End If
        If Exec <> 12 And RevSilent = False Then Exec = 1
        ExIterate = 0
        ' Both branches call HexExCall on the current thread, so this function returns only after
        ' the call has run.
        If RMode = 1 Or Exec = 12 Or MAppIns = 1 Then
            HexExCall()
        Else
            HexExCall()
        End If
        Return 1
Rts:    Resume Next

    End Function
    ''' <summary>
    ''' With stp -1, each dancer prints as "NN:" plus a 4-digit left, top and VTag; dancer 3 at
    ''' 1000, 2000 with tag 2506 gives "03:100020002506 ".
    ''' </summary>
    Public Function HexTest(ByVal stp As Integer) As String

        Dim DcIdx As Integer
        Dim RetStr As String
        RetStr = ""
        On Error Resume Next
        For DcIdx = 1 To DcNum
            RetStr = RetStr & Format(DcIdx, "00") & ":" & Format(VLeft(DcIdx), "0000") & Format(VTop(DcIdx), "0000") & Format(VTag(DcIdx), "0000") & Space(1)
        Next DcIdx
        If stp = -1 Then Return RetStr
        RetStr = ""
        For DcIdx = 1 To DcNum
            ' For a frame, ExDancer is appended without padding, and a facing of -1 prints
            ' literally rather than as two digits.
            RetStr = RetStr & Format(DcIdx, "00") & ":" & Format(ExFrames(stp, DcIdx, 0), "0000") & Format(ExFrames(stp, DcIdx, 1), "0000") & ExDancer(DcIdx)
            If ExFrames(stp, DcIdx, 2) = -1 Then
                RetStr = RetStr & "-1" & Space(1)
            Else
                RetStr = RetStr & Format(ExFrames(stp, DcIdx, 2), "00") & Space(1)
            End If
        Next DcIdx
        Return RetStr
    End Function

End Class
