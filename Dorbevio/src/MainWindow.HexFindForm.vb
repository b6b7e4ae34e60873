' Matches the twelve points held in ExFrames slot 273 against formations stored in the HexForms
' table, and drives the buttons and check boxes of the manual editing mode. HexFindForm makes six
' passes that alternate between the points as stored and a rotated copy. The first two passes look
' up candidates by a key built from sorted positions. The next four query by facings and group and
' allow a growing position tolerance. Keys and point orders built in passes one and two are reused
' later, so the pass order matters. ManOn switches manual mode on or off, and ManualButtons picks
' each button's action by its name and can leave the mode through ManOn.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns the three-digit FormID of the first matching form followed by the point pairings,
    ''' and sets FlipCode to 0 for a plain match, 1 for a rotated match or -1 for no match (with an
    ''' empty result). A positive EndID tests only that form first and then falls back to a full
    ''' search; a negative EndID is treated as its absolute value.
    ''' </summary>
    Public Function HexFindForm(StartID As Integer, IsRoll As Boolean, EndID As Integer, AsCpl As Boolean, TCode As Integer) As String
        Dim Xds As Integer
        Dim Ort As Boolean
        Dim i1 As Integer, DistanceLimit As Integer
        Dim fc As Integer, Done(12) As Boolean
        Dim Q As Integer, j As Integer, J1 As Integer
        Dim TargetX(12) As Integer, TargetY(12) As Integer
        Dim ClosePoint(12) As Integer
        Dim PlayerFndPos(12) As Integer
        Dim APoint As Integer
        Dim DType As Integer
        Dim inc0 As Integer, RankNo As Integer, TolFacGap As Integer, DcKey As String
        Dim inc2 As Integer, FndFrm As String
        Dim NewID As Integer, crt As New List(Of String), inc As Integer
        Dim KeepOrder As Boolean
        Dim LookPoint(12) As Integer, Sgroup As Integer, LookDone(12) As Boolean
        Dim Key2An As String = "", Key1n As String = "", Key1s As String = "", Key1r As String = ""
        Dim FacGap As Integer, Key2nT As String = ""
        Dim TargetFacing(12) As Integer, FormKey As String = "", Key0an As String
        Dim ds As New DataSet()
        ' A runtime error jumps to Err_, whose Resume Next continues after the failing statement;
        ' for example, an empty SGroup lookup leaves Sgroup at 0 instead of ending the search.
        On Error GoTo Err_
        ' The start form's SGroup narrows passes three to six; with no start form, or in CrtMode
        ' 11, it stays 0 and those passes query by Key2 alone.
        If StartID > 0 And CrtMode <> 11 Then
            Key0an = "SELECT SGroup FROM HexForms WHERE FormID = " & CStr(StartID) & ";"
            Dim da = New OleDbDataAdapter(Key0an, Connection)
            da.Fill(ds, "Forms")
            Sgroup = CInt(ds.Tables("Forms").Rows(0)(0))
        Else
            Sgroup = 0
        End If
        If EndID < 0 Then EndID = EndID * -1
' Reached again only after a failed EndID-only run, with Ort, fc and the facing keys reset so the
' full six-pass search starts clean.
RetryAll:
        ' Ort starts False and flips before every later pass, so odd passes use the stored points
        ' and even passes use the rotated copy.
        For i1 = 1 To 6
            If i1 > 1 Then
                Select Case Ort
                Case False
                    Ort = True
                Case True
                    Ort = False
                End Select
            End If
            ' Passes one and two leave fc at 0, which selects the exact-position test; passes
            ' three and four allow 300 per axis and 600 combined, and passes five and six allow
            ' twice that.
            Select Case i1
                Case 3, 4
                    fc = 300
                    DistanceLimit = 600
                Case 5, 6
                    fc = 600
                    DistanceLimit = 1200
            End Select
            Select Case i1
                Case 1, 2
                    crt.Clear()
                    For inc = 1 To 12
                        If Ort = True Then
                            ' The rotated copy lowers facing by 8 modulo 32, takes x as 6400 minus
                            ' y, and takes y as the old x. For example, x=1200, y=3400, facing 10
                            ' at index 5 gives "30120205", against "12341005" unrotated.
                            Xds = ExFrames(273, inc, 2) - 8
                            If Xds < 0 Then Xds += 32
                            DcKey = Format(Int((6400 - ExFrames(273, inc, 1)) / 100), "00") & Format(Int(ExFrames(273, inc, 0) / 100), "00") & Format(Xds, "00")
                        Else
                            DcKey = Format(Int(ExFrames(273, inc, 0) / 100), "00") & Format(Int(ExFrames(273, inc, 1) / 100), "00") & Format(Int(ExFrames(273, inc, 2)), "00")
                        End If
                        crt.Add(DcKey & Format(inc, "00"))
                    Next
                    Key1n = ""
                    ' Sorting the eight-character entries orders points by x, then y, then facing,
                    ' and the last two digits keep each point's index.
                    crt.Sort()
                    For j = 0 To 11
                        ' Key2An gathers the sorted indices: 24 characters from pass one, then 24
                        ' from pass two. The tolerance step reads one half as the player's rank
                        ' order.
                        Key2An += Mid(crt(j), 7, 2)
                        If j < 6 Then
                            ' For each of the first six sorted points, Key1n appends x+y+facing as
                            ' three digits; for example, "123410" gives 12+34+10 = "056", so the
                            ' key has 18 characters.
                            Xds = CInt(Mid(crt(j), 1, 2)) + CInt(Mid(crt(j), 3, 2)) + CInt(Mid(crt(j), 5, 2))
                            Key1n &= Format(Xds, "000")
                            Select Case Ort
                                ' Key1s and Key1r keep the facings of those six points for each
                                ' orientation; passes three to six use them as the Key2 value.
                                Case False : Key1s &= Mid(crt(j), 5, 2)
                                Case True : Key1r &= Mid(crt(j), 5, 2)
                            End Select
                        End If
                    Next
                    ' A named EndID replaces the key lookup, so only that one form is tested.
                    If EndID > 0 Then 'specified formid
                        Key0an = "SELECT * FROM HexForms WHERE FormID = " & CStr(EndID) & ";"
                        Exit Select
                    End If
                    ' AsCpl restricts candidates to FGroup 1, 3, 6, 7 or 16.
                    If AsCpl = True Then
                        Key0an = "SELECT * FROM HexForms WHERE Key1='" & Key1n & "' AND (FGroup=1 OR FGroup=3 OR FGroup=6 OR FGroup=7 OR FGroup=16);"
                    Else
                        Key0an = "SELECT * FROM HexForms WHERE Key1='" & Key1n & "';"
                    End If
                Case Else
                    If EndID > 0 Then 'specified formid
                        Key0an = "SELECT * FROM HexForms WHERE FormID = " & CStr(EndID) & ";"
                        Exit Select
                    End If
                    Select Case Ort
                        Case False : Key1n = Key1s
                        Case True : Key1n = Key1r
                    End Select
                    If AsCpl = True Then
                        Key2nT = "FGroup=1 OR FGroup=3 OR FGroup=6 OR FGroup=7 OR FGroup=16;"
                    Else
                        ' SGroups 2 and 10 match on group alone and ignore facings; other nonzero
                        ' groups need both the group and the facings.
                        Select Case Sgroup
                            Case 0
                                Key2nT = "Key2 = '" & Key1n & "';"
                            Case 2, 10
                                Key2nT = "SGroup='" & CStr(Sgroup) & "';"
                            Case Else
                                Key2nT = "SGroup='" & CStr(Sgroup) & "' AND Key2 = '" & Key1n & "';"
                        End Select
                    End If
                    Key0an = "SELECT * FROM HexForms WHERE " & Key2nT
            End Select
            ' A new DataSet is made per pass because filling an existing table would add this
            ' query's rows to the previous ones.
            ds = New DataSet()
            Dim da = New OleDbDataAdapter(Key0an, Connection)
            da.Fill(ds, "Forms")
            If ds.Tables("Forms").Rows.Count = 0 Then GoTo NextI1
            For Q = 0 To ds.Tables("Forms").Rows.Count - 1
                NewID = CInt(ds.Tables("Forms").Rows(Q)(0))
                ' Rows whose column 32 exceeds 48 are never matched. In passes one and two, or for
                ' a named EndID, such a row abandons the whole pass instead of just the row.
                If CInt(ds.Tables("Forms").Rows(Q)(32)) > 48 Then
                    If i1 < 3 Then GoTo NextI1
                    If EndID > 0 Then GoTo NextI1
                    GoTo NextQ
                Else
                    ' The start form itself is never returned.
                    If NewID = StartID Then
                        If EndID > 0 Then GoTo NextI1
                        GoTo NextQ
                    Else
                        ' With TCode set and no named form, start forms 26, 27, 317 and 318 only
                        ' lead to forms whose column-32 type is 7, 8, 11 or 15 when TCode is 1.
                        ' For any other TCode they never lead to another member of that group.
                        If EndID = 0 And TCode > 0 Then
                            DType = CInt(ds.Tables("Forms").Rows(Q)(32))
                            Select Case StartID
                                Case 26, 27, 317, 318
                                    If TCode = 1 Then
                                        Select Case DType
                                            Case 7, 8, 11, 15
                                            Case Else
                                                GoTo NextQ
                                        End Select
                                    Else
                                        If NewID = 26 Or NewID = 27 Or NewID = 317 Or NewID = 318 Then GoTo NextQ
                                    End If
                            End Select
                            ' During a roll, start forms 26, 28 and 318 may not lead to forms 27,
                            ' 29 or 317.
                            If IsRoll = True Then
                                If StartID = 26 Or StartID = 28 Or StartID = 318 Then
                                    If NewID = 27 Or NewID = 29 Or NewID = 317 Then GoTo NextQ
                                End If
                            End If
                        End If
                    End If
                End If
                crt.Clear()
                ' Each of columns 1 to 12 holds a target as four x digits, four y digits and two
                ' facing digits. When rotated, the target gets the inverse turn (facing plus 8, x
                ' from the stored y, y as 6400 minus the stored x), so it compares directly with
                ' the unrotated ExFrames values.
                For inc0 = 1 To 12
                    Key0an = ds.Tables("Forms").Rows(Q)(inc0).ToString
                    Select Case Ort
                        Case False
                            TargetFacing(inc0) = CInt(Mid(Key0an, 9, 2))
                            TargetX(inc0) = CInt(Mid(Key0an, 1, 4))
                            TargetY(inc0) = CInt(Mid(Key0an, 5, 4))
                            ' In both orientations FormKey works out to the stored x and y, since
                            ' 6400 minus TargetY gives back the stored x. LookPoint therefore
                            ' always lists targets in stored-position order; the index is appended
                            ' unpadded.
                            FormKey = Format(TargetX(inc0) / 100, "00") & Format(TargetY(inc0) / 100, "00")
                        Case True
                            TargetFacing(inc0) = CInt(Mid(Key0an, 9, 2)) + 8
                            If TargetFacing(inc0) > 31 Then TargetFacing(inc0) -= 32
                            TargetX(inc0) = CInt(Mid(Key0an, 5, 4))
                            TargetY(inc0) = 6400 - CInt(Mid(Key0an, 1, 4))
                            FormKey = Format((6400 - TargetY(inc0)) / 100, "00") & Format(TargetX(inc0) / 100, "00")
                    End Select
                    crt.Add(FormKey & CStr(inc0))
                Next  'inc0
                crt.Sort()
                For inc0 = 0 To 11
                    ' LookPoint(r) is the target index at sorted rank r, taken from the fifth
                    ' character on.
                    LookPoint(inc0 + 1) = CInt(Mid(crt(inc0), 5))
                Next
                If fc > 0 Then GoTo StartTolerance
                OrientTolerance = False
                For inc0 = 1 To 12
                    Done(inc0) = False
                    ClosePoint(inc0) = 0
                    LookDone(inc0) = False
                Next inc0
                ' Each of player points 1 to 6 needs a free target at exactly the same x and y,
                ' with facing within 3 steps on the 32-step circle (a gap of 3 or less, or 29 or
                ' more). Claiming target j also blocks j+6, wrapping past 12, so claiming 9 blocks
                ' 3. Any unmatched point abandons the whole pass, not just this row.
                For inc0 = 1 To 6
                    For j = 1 To 12
                        If LookDone(j) = True Then GoTo CntLook
                        FacGap = Math.Abs(ExFrames(273, inc0, 2) - TargetFacing(j))
                        If FacGap > 3 And FacGap < 29 Then GoTo CntLook
                        If ExFrames(273, inc0, 0) = TargetX(j) Then
                            If ExFrames(273, inc0, 1) = TargetY(j) Then
                                Done(inc0) = True
                                ClosePoint(inc0) = j
                                LookDone(j) = True
                                APoint = j + 6
                                If APoint > 12 Then APoint -= 12
                                LookDone(APoint) = True
                                ' A facing gap that is nonzero but still accepted raises
                                ' OrientTolerance.
                                If FacGap <> 0 Then OrientTolerance = True
                                GoTo NextPoint
                            End If
                        End If
CntLook:
                    Next
                    If Done(inc0) = False Then GoTo NextI1
NextPoint:
                Next
                APoint = 0
                For inc0 = 1 To 12
                    If Done(inc0) = True Then APoint += 1
                Next
                If APoint = 6 Then GoTo CheckIsolation
                If i1 < 3 Then GoTo NextI1
StartTolerance:
                ' KeepOrder first pairs each player point only with the target of the same sorted
                ' rank. If that leaves a point unmatched, the retry lets each point take any
                ' unclaimed target.
                KeepOrder = True
RetryTolerance:
                OrientTolerance = False
                For inc0 = 1 To 12
                    Done(inc0) = False
                    ClosePoint(inc0) = 0
                    LookDone(inc0) = False
                Next inc0
                Select Case Ort
                    Case False
                        For inc0 = 1 To 12
                            ' Ort False reads Key2An from its first character and Ort True from
                            ' character 25, so PlayerFndPos gives the player order for the current
                            ' orientation.
                            PlayerFndPos(inc0) = CInt(Mid(Key2An, inc0 * 2 - 1, 2))
                        Next
                    Case True
                        For inc0 = 1 To 12
                            PlayerFndPos(inc0) = CInt(Mid(Key2An, inc0 * 2 + 23, 2))
                        Next
                End Select
                For RankNo = 1 To 12
                    j = PlayerFndPos(RankNo)
                    ' The box widens by 100 up to fc (100, 200, 300 in passes three and four), so
                    ' a target fitting a narrow box is taken before one that needs a wider box.
                    For inc0 = fc - 200 To fc Step 100
                        For inc2 = 1 To 12
                            If (KeepOrder = True) Then
                                J1 = LookPoint(RankNo)
                                ' Setting inc2 to 12 makes the inner loop run once, so KeepOrder
                                ' checks only the same-rank target and ignores LookDone.
                                inc2 = 12
                            Else
                                J1 = LookPoint(inc2)
                                If LookDone(J1) Then GoTo CntTol
                            End If
                            TolFacGap = Math.Abs(ExFrames(273, j, 2) - TargetFacing(J1))
                            If TolFacGap > 3 And TolFacGap < 29 Then GoTo CntTol
                            If ExFrames(273, j, 0) >= TargetX(J1) - inc0 And ExFrames(273, j, 0) <= TargetX(J1) + inc0 Then
                                If ExFrames(273, j, 1) >= TargetY(J1) - inc0 And ExFrames(273, j, 1) <= TargetY(J1) + inc0 Then
                                    If inc0 > 0 Then
                                        ' Besides the box, the summed x and y distance must not
                                        ' exceed DistanceLimit.
                                        If Math.Abs(ExFrames(273, j, 0) - TargetX(J1)) + Math.Abs(ExFrames(273, j, 1) - TargetY(J1)) > DistanceLimit Then GoTo CntTol
                                    End If
                                    Done(j) = True
                                    ClosePoint(j) = J1
                                    LookDone(J1) = True
                                    If TolFacGap <> 0 Then
                                        OrientTolerance = True
                                    End If
                                    GoTo NextCloseDot
                                End If
                            End If
CntTol:
                        Next  'inc2 Look point loop
                    Next 'Tolerance Loop
                    ' Only in the free retry does a single unmatched point reject the form; under
                    ' KeepOrder the count below decides.
                    If KeepOrder = False Then
                        If Done(j) = False Then
                            If EndID > 0 Then GoTo NextI1
                            GoTo NextQ
                        End If
                    End If
NextCloseDot:
                Next 'RankNo
                APoint = 0
                For inc0 = 1 To 12
                    If Done(inc0) = True Then
                        APoint += 1
                    End If
                Next
                ' Twelve matches accept the form. A KeepOrder shortfall gets the free retry;
                ' otherwise the search moves to the next row or, for a named EndID, to the next
                ' pass.
                If APoint = 12 Then GoTo CheckIsolation
                If KeepOrder = True Then
                    KeepOrder = False
                    GoTo RetryTolerance
                End If
                If EndID > 0 Then GoTo NextI1
NextQ:
            Next Q
NextI1:
        Next i1
        ' When the named form failed all six passes, EndID is cleared and the search restarts over
        ' the whole table.
        If EndID > 0 Then
            EndID = 0
            Key1s = ""
            Key1r = ""
            Ort = False
            fc = 0
            DistanceLimit = 600
            GoTo RetryAll
        End If
        FlipCode = -1
        Return ""
CheckIsolation:
        ' An exact match outside CrtModes 11 and 13 reports eight zeros. Tolerant matches, and
        ' exact matches in those modes, report the target paired with each of player points 1 to
        ' 6.
        If fc = 0 And CrtMode <> 11 And CrtMode <> 13 Then
            FndFrm = "00000000"
        End If
        If fc <> 0 Or CrtMode = 11 Or CrtMode = 13 Then
            For inc0 = 1 To 6
                FndFrm &= Format(ClosePoint(inc0), "00")
            Next
        End If
        ' For example, form 45 after an exact match returns "04500000000", while a tolerant match
        ' pairing targets 3,4,9,10,1,2 returns "045030409100102".
        FndFrm = Format(NewID, "000") & FndFrm
        Select Case Ort
            Case False
                FlipCode = 0
            Case True
                FlipCode = 1
        End Select
        Return FndFrm
Err_:
        Resume Next
    End Function ' END MOD CHECK FORM
    ''' <summary>
    ''' Mode False leaves manual mode: it restores the floor view, hides the manual grid and guide
    ''' lines, clears frames and shadows, and trims the checkers text. Mode True enters the mode
    ''' unless BlockedInMode refuses, resetting the mode and the change flag before WStart.
    ''' </summary>
    Private Sub ManOn(ByVal Mode As Boolean)
        Dim CheckersText As String
        On Error Resume Next
        Select Case Mode
            Case False
                CrtMode = 0
                WLine0.Visibility = Visibility.Hidden
                WLine1.Visibility = Visibility.Hidden
                GrdFloorTop.Visibility = Visibility.Visible
                If FloorMode = 1 Or FloorMode = 3 Then
                    View1.Visibility = Visibility.Visible
                End If
                DrawScroll.Visibility = Visibility.Visible
                GrdManual.Visibility = Visibility.Hidden
                WShowFrms(False, 0)
                GetShadows("")
                If Checkers = True Then
                    CheckersText = BaseFile.ReadBaseFile(crtdir & "FromCheckers.txt")
                    ' Only the first 114 characters of FromCheckers.txt are passed to
                    ' ChangeBaseFile; text of 114 characters or fewer is left alone.
                    If Len(CheckersText) > 114 Then
                        BaseFile.ChangeBaseFile((Mid(CheckersText, 1, 114)))
                    End If
                End If
                If CPMode = True Then GrdCPMode.Visibility = Visibility.Visible
                TxtKey.Focus()
            Case True
                If BlockedInMode("ManOn") = True Then Exit Sub
                ModeReset(True)
                WChanged = False
                WStart()
        End Select
    End Sub
    Private Sub WLstCalls_PreviewMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WLstCalls.PreviewMouseDoubleClick
        On Error Resume Next
        ' Marking the event handled stops the double-click from reaching parent elements; the
        ' footprints are then applied as with Apply.
        e.Handled = True 'bubble disable
        WSetFootPrints(False)
    End Sub

    ''' <summary>
    ''' Shared click handler for the manual-mode buttons. The button name without its first three
    ''' characters picks the action, so renaming a button changes what it does.
    ''' </summary>
    Private Sub ManualButtons(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim BtN As Button
        Dim PosList As String = ""
        Dim inc0 As Integer, CmdStr As String
        Dim LNumb As Integer
        On Error Resume Next
        BtN = sender
        CmdStr = Mid(BtN.Name, 4)
        Select Case CmdStr
            Case "OK"
                ' The snapshot packs each of the DcNum points in ExFrames slot 269 as x/100, y/100
                ' and facing, two digits each; for example, 1200, 3400, 10 gives "123410".
                ' Equality with GrdManual.Tag means no point moved.
                For inc0 = 1 To DcNum
                    PosList &= Format(Int(ExFrames(269, inc0, 0) / 100), "00") & Format(Int(ExFrames(269, inc0, 1) / 100), "00") & Format(ExFrames(269, inc0, 2), "00")
                Next inc0
                If PosList = GrdManual.Tag.ToString Then
                    Msg = "Nothing changed."
                    Msg &= vbNewLine & vbNewLine & "Do you want to confirm as a manual call?"
                    CallMessage(2, 12, 4, "Manual Mode", "")
                    ' A MsgCode of 3 from the dialog cancels; any other answer goes on to WSet.
                    If MsgCode = 3 Then Exit Sub
                End If
                WSet(0, False)
            Case "Cancel"
                LNumb = LstRoutine.SelectedIndex
                ' Cancel asks for confirmation and restores through RoutRestore only when all of
                ' these hold: the entry before the selected one is a manual step, something
                ' changed, and the positions differ from the snapshot. Otherwise it takes the
                ' plain exit below.
                If LNumb > 2 Then
                    CmdStr = CType(LstRoutine.Items(LNumb - 1), ListItem).ListItemNme
                    If Mid(CmdStr, 1, 2) = "MN" Then
                        If WChanged = True Then
                            For inc0 = 1 To DcNum
                                PosList &= Format(Int(ExFrames(269, inc0, 0) / 100), "00") & Format(Int(ExFrames(269, inc0, 1) / 100), "00") & Format(ExFrames(269, inc0, 2), "00")
                            Next inc0
                            If PosList <> GrdManual.Tag.ToString Then
                                Msg = "Cancel Manual Mode and restore routine as it was before this step?"
                                CallMessage(2, 12, 3, "Manual Mode", "")
                                If MsgCode = 3 Then Exit Sub
                                ManOn(False)
                                RoutRestore()
                                Exit Sub
                            End If
                        End If
                    End If
                End If
                ManOn(False)
                ' After leaving manual mode, a selected "[TO]" entry finishes the routine if it is
                ' the last item, or else moves the selection to the next one.
                If LNumb > 1 Then
                    If Mid(CType(LstRoutine.Items(LNumb), ListItem).ListItemNme, 1, 7) = "  [TO] " Then
                        If LstRoutine.Items.Count = LNumb + 1 Then
                            RoutFinish()
                        Else
                            LstRoutine.SelectedIndex = LNumb + 1
                        End If
                    End If
                End If
            Case "Apply"
                WSetFootPrints(False)
            Case "Remove"
                WRemove()
            Case "Undo" : WRestore()
            Case "Preview" : WSetFootPrints(True)
            Case "Import"
                ' Import works only with Checkers on; otherwise it beeps.
                If Checkers = True Then
                    WFromCheckers()
                Else
                    VBeep(5)
                End If
        End Select
    End Sub

    Private Sub WChkTarget_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles WChkTarget.Click
        On Error Resume Next
        ' Index 0 of WComGroup draws nothing. Any other selection shows the frames and the
        ' formation, and unchecking hides the frames.
        If WChkTarget.IsChecked = True Then
            If WComGroup.SelectedIndex > 0 Then
                WShowFrms(True, 0)
                WShowFormation(0, -1)
            End If
        Else
            WShowFrms(False, 0)
        End If
    End Sub
    Private Sub WChkFlip_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles WChkFlip.Click
        On Error Resume Next
        ' The current formation is redrawn only when a group is selected.
        If WComGroup.SelectedIndex > 0 Then WShowFormation(0, -1)
    End Sub

End Class
