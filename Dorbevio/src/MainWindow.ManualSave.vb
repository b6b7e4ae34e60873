' Stores manual calls for the main window. WSet takes a name and a beat count and tries to match
' the current dancer positions to a stored formation. It then rebuilds the dancer frames from that
' formation's database row, encodes the move through WSetCall, and writes it to the ManMoves table
' as a new row or over a row with the same name. Positions move between shared arrays: ExFrames
' slot 269 holds working positions (the file import writes there and WGetForm reads there), slot
' 273 is filled from slot 269 or from the formation row, and slot 0 is rebuilt from VLeft, VTop
' and VTag for drawing. A HexMode of -1 selects the four-frame branch with a 5000 sheet; any other
' value selects the six-frame branch with a 7000 sheet. Most routines trap errors with Resume
' Next, so a statement that fails is skipped and later steps use whatever values are already set.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Threading


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' FromCall True takes the name and beats from the boxes as they are and skips validation and
    ''' the duplicate check. A FormID of 0 asks for a search with no target formation.
    ''' </summary>
    Public Sub WSet(ByVal FormID As Integer, ByVal FromCall As Boolean)

        Dim OrigID, FoundID, FlipNow As Integer
        Dim FlipChk As String = ""
        Dim WCallStr As String = ""
        Dim FoundFormStr As String = ""
        Dim FoundFormNme As String = ""
        Dim SaveIt As Boolean = False
        Dim IsOverwrite As Boolean = False
        Dim IsSpecific As Boolean
        Dim NoForm As Boolean = False
        Dim WName As String = ""
        Dim IsHex As Boolean = False
        Dim IdNum As Integer
        Dim ReadNme As String = ""
        Dim WFlSht As Integer = 5000
        Dim WFrms As Integer = 4
        Dim CallSQL As String = ""
        Dim DupID As Integer = 0

        ' Any runtime error jumps to L22, which resumes at the statement after the one that
        ' failed. WSet therefore never stops on a bad parse or database error.
        On Error GoTo L22

        Select Case HexMode
            Case -1
                IsHex = False
            Case Else
                IsHex = True
        End Select

        If FromCall Then
            CrtName = WNameBox.Text
            CrtBeats = WBeatBox.Text
            If FormID = 0 Then
                NoForm = True
                GoTo L11
            Else
                ReadNme = GetFormName(FormID, IsHex)
                ' GetFormName returns two 20-character fields. Characters 1–20 and 21–40 are each
                ' trimmed and joined with one space, so padded "EIGHT CHAIN" and "THRU" become
                ' "EIGHT CHAIN THRU".
                ReadNme = Trim(Mid(ReadNme, 1, 20)) + " " + Trim(Mid(ReadNme, 21, 20))
                FoundID = FormID
            End If
        Else

            '* first validate name and beats

            WName = Trim(WNameBox.Text)
            Msg = ""
            ' Both checks add to Msg, so one message can report the name and the beats together.
            ' The caller stops only when CallMessage leaves MsgCode at 2; any other answer goes on
            ' with the entries as typed.
            If Trim(WName) = "" Or Len(Trim(WName)) < 3 Then Msg = "Check Name entry (min. 3 characters)" + vbCrLf + vbCrLf
            If Trim(WBeatBox.Text) = "" Or IsNumeric(WBeatBox.Text) = 0 Then Msg = Msg + "Check Beats entry"
            If Msg <> "" Then
                CallMessage(1, 18, 2, "WSet", "")
                If MsgCode = 2 Then Exit Sub
            End If

            If WBeatBox.Text = "" Then
                CrtBeats = 4
            Else
                CrtBeats = CInt(WBeatBox.Text)
            End If
            ' Both an empty box and a zero fall back to 4 beats. The box then shows two digits, so
            ' 7 is shown as "07".
            If CrtBeats = 0 Then CrtBeats = 4

            WBeatBox.Text = Format(CrtBeats, "00")

            If Trim(WName) = "" Then
                CrtName = "CALL"
            Else
                CrtName = UCase(Trim(WName))
                SaveIt = True
                ' The loop does not stop at the first match. If several list items have the same
                ' name, the answers to the later prompts decide the outcome, and DupID keeps the
                ' ID of the last item chosen for overwrite.
                For IdNum = 0 To WLstCalls.Items.Count - 1
                    If CType(WLstCalls.Items(IdNum), ListItem).ListItemNme = CrtName Then
                        Msg = "This call name already exists. Select how to proceed:"
                        CallMessage(2, 13, 4, "Duplicate Name", "")

                        Select Case MsgCode
                            Case 1
                                Exit Sub
                            Case 3
                                ' MsgCode 3 keeps the run going but turns off the database save at
                                ' L19; MsgCode 4 marks the save as an overwrite of the matched
                                ' row.
                                SaveIt = 0
                            Case 4
                                IsOverwrite = True
                                DupID = CType(WLstCalls.Items(IdNum), ListItem).ListItemID
                        End Select
                    End If
                Next
            End If

            WNameBox.Text = CrtName

            If FormID = 0 Then
                If Frm1.Visibility = Visibility.Visible Then
                    ' With no target given and Frm1 showing, the target is the formation ID kept
                    ' in the combo's Tag.
                    FormID = CInt(WComForm.Tag.ToString)
                End If
            End If

            ' Copies x, y and the third value of each dancer from slot 269 into slot 273. This
            ' happens before the search, so slot 273 and WSetCall work from the current positions.
            For ChkID = 1 To DcNum
                ExFrames(273, ChkID, 0) = ExFrames(269, ChkID, 0)
                ExFrames(273, ChkID, 1) = ExFrames(269, ChkID, 1)
                ExFrames(273, ChkID, 2) = ExFrames(269, ChkID, 2)
            Next

        End If

LookAgain:

        Select Case HexMode
            Case -1
                ' An empty result means no match. Otherwise the first three characters are the
                ' formation ID and the rest is the flip string; "0122341" gives FoundID 12 and
                ' FlipChk "2341".
                FoundFormStr = FindForm(0, False, FormID, False, 0)
            Case Else
                FoundFormStr = HexFindForm(0, False, FormID, False, 0)
        End Select

        Select Case FoundFormStr
            Case ""
                If FormID <> 0 Then
                    Msg = "Target Formation has not been matched."
                    Msg = Msg + vbCrLf + vbCrLf + "Continue in Manual Mode?"
                    CallMessage(2, 28, 2, "Manual Formation", "")
                    Select Case MsgCode
                        Case 3
                            FoundID = 0
                            NoForm = True
                        Case 4
                            Exit Sub
                        ' MsgCode 5 clears the target and searches again for any matching
                        ' formation.
                        Case 5
                            FormID = 0
                            GoTo LookAgain
                    End Select
                End If
            Case Else
                FoundID = CType(Mid(FoundFormStr, 1, 3), Integer)
                FlipChk = Mid(FoundFormStr, 4)
        End Select

        If FoundID = 0 Then
            NoForm = True
        Else
            ' Keeps FlipCode as it stands after the search, because FlipCode is set to -1 further
            ' down, before GetFormation runs.
            FlipNow = FlipCode
            FoundFormNme = GetFormName(FoundID, IsHex)
            FoundFormNme = Trim(Mid(FoundFormNme, 1, 20)) + " " + Trim(Mid(FoundFormNme, 21, 20))
            Msg = "Found Formation:"
            Msg = Msg + vbCrLf + FoundFormNme
            Msg = Msg + vbCrLf + vbCrLf + "Use this formation?"
            CallMessage(2, 13, 4, "Found Formation", "")
            ' Immune stays True only while the group combo selection is changed and is cleared
            ' before the formation combo is set. Group item 0 is skipped by starting at 1.
            Immune = True
            For GrpID = 1 To WComGroup.Items.Count - 1
                If CType(WComGroup.Items(GrpID), ListItem).ListItemID = GetFGroup(FoundID, IsHex) Then WComGroup.SelectedIndex = GrpID
            Next
            Immune = False
            For FormIDX = 0 To WComForm.Items.Count - 1
                If CType(WComForm.Items(FormIDX), ListItem).ListItemID = FoundID Then WComForm.SelectedIndex = FormIDX
            Next

            ' The combos already show the found formation here, even when the answer is to exit
            ' (MsgCode 1) or to go on without it (MsgCode 3).
            Select Case MsgCode
                Case 1
                    Exit Sub
                Case 3
                    NoForm = True
            End Select
        End If

L11:

        ' Each mode sets the sheet size used to mirror y coordinates and the number of frames
        ' mapped below, then resets the actions and writes the routine before either branch runs.
        Select Case HexMode
            Case -1
                WFlSht = 5000
                WFrms = 4
                LastForm = SquForm
                SetActsFromCode("0000")
                WriteRoutine(LastForm, "")
            Case Else
                WFlSht = 7000
                WFrms = 6
                LastForm = HexForm
                HexSetActsFromCmd(1100)
                HexWriteRoutine(LastForm, "")
        End Select

        If NoForm Then
            ' With no formation, the call string is encoded only when WSet was not called with
            ' FromCall.
            If FromCall = False Then WCallStr = WSetCall()
            FoundID = 0
        Else
            Select Case HexMode
                Case -1
                    MState = SetRoutine(0, 3)
                    CrtName = "XXX" + FoundFormNme
                    WriteRoutine(LastForm, "")
                    CallSQL = "SELECT * FROM Formations WHERE FormID = " & FoundID & ";"
                Case Else
                    MState = HexSetRoutine(0, 3)
                    CrtName = "XXX" + FoundFormNme
                    HexWriteRoutine(LastForm, "")
                    CallSQL = "SELECT * FROM HexForms WHERE FormID = " & FoundID & ";"
            End Select
            ' An empty or zero flip string falls back to the identity order: "1234" in the square
            ' branch and "010203040506" in the hex branch.
            If Val(FlipChk) = 0 Then
                Select Case IsHex
                    Case False
                        FlipChk = "1234"
                    Case True
                        FlipChk = "010203040506"
                End Select
            End If
            Dim CallSet As New DataSet
            Dim AdpForm As OleDbDataAdapter

            AdpForm = New OleDbDataAdapter(CallSQL, Connection)
            AdpForm.Fill(CallSet, "Forms")

            Dim MapIt(12) As Integer

            ' Builds a column map. Each of the first WFrms entries comes from one digit (square)
            ' or two digits (hex) of FlipChk, and entry IdNum+WFrms is that value plus WFrms,
            ' wrapped by DcNum. With FlipChk "2341" and DcNum 8, MapIt(1)=2 and MapIt(5)=6.
            For IdNum = 1 To WFrms
                Select Case HexMode
                    Case -1
                        MapIt(IdNum) = CInt(Mid(FlipChk, IdNum, 1))
                    Case Else
                        MapIt(IdNum) = CInt(Mid(FlipChk, (IdNum * 2) - 1, 2))
                End Select
                MapIt(IdNum + WFrms) = MapIt(IdNum) + WFrms
                If MapIt(IdNum + WFrms) > DcNum Then MapIt(IdNum + WFrms) = MapIt(IdNum + WFrms) - DcNum
            Next

            For IdNum = 1 To DcNum
                ' Reads row 0 of the formation at the mapped column. The first four characters and
                ' the next four are coordinates. FlipNow 1 swaps them and mirrors the new y:
                ' "12000800" with WFlSht 5000 gives x 800 and y 5000-600-1200 = 3200. Any other
                ' FlipNow leaves slot 273 unchanged.
                FoundFormStr = CallSet.Tables("Forms").Rows(0).Item(MapIt(IdNum)).ToString
                Select Case FlipNow
                    Case 0
                        ExFrames(273, IdNum, 0) = CType(Mid(FoundFormStr, 1, 4), Integer)
                        ExFrames(273, IdNum, 1) = CType(Mid(FoundFormStr, 5, 4), Integer)
                    Case 1
                        ExFrames(273, IdNum, 0) = CType(Mid(FoundFormStr, 5, 4), Integer)
                        ExFrames(273, IdNum, 1) = WFlSht - 600 - CType(Mid(FoundFormStr, 1, 4), Integer)
                End Select
            Next
            ' The call is encoded after slot 273 holds the formation coordinates. CallLen 273 and
            ' FlipCode -1 are set before GetFormation reads them.
            WCallStr = WSetCall()
            EndForm = FoundID
            FlipCode = -1
            CallLen = 273

            Select Case HexMode
                Case -1
                    OKBool = GetFormation()
                    If OKBool = False Then
                        VBeep(0)
                        WRestore()
                    End If
                Case Else
                    Msg = "ManualMode"
                    HexGetFormation()
            End Select

            ManOn(False)
            GrdManual.Visibility = Visibility.Hidden
            ExClear()
            ' Rebuilds frame 0 from the V arrays. VTag holds the dancer number in the hundreds and
            ' the third value below it, so 307 gives dancer 3 and value 7.
            For ChkID = 1 To DcNum
                ExFrames(0, ChkID, 0) = VLeft(ChkID)
                ExFrames(0, ChkID, 1) = VTop(ChkID)
                ExDancer(ChkID) = Int(VTag(ChkID) / 100)
                ExFrames(0, ChkID, 2) = VTag(ChkID) - ExDancer(ChkID) * 100
            Next
            CStep = 0
            DrawSquare()
            OrigID = FoundID
            ' Jumps past the reset below, which clears the name and beats boxes only on the
            ' no-formation path.
            GoTo L19
        End If

        Select Case HexMode
            Case -1
                MState = SetRoutine(0, 3)
            Case Else
                MState = HexSetRoutine(0, 3)
        End Select

        WNameBox.Text = ""
        WBeatBox.Text = ""

L19:

        ' WName is tested rather than the box, which may already have been cleared. FromCall runs
        ' never set WName, so they never save.
        If SaveIt = True And WName <> "" Then
            Msg = "Saving " + UCase(WName)
            Msg = Msg + vbCrLf + "Is this a gender specific call?"
            Msg = Msg + vbCrLf + vbCrLf + "(moving boys and girls differently, as in 'Star Thru')"
            CallMessage(2, 13, 3, "Save Manual", "")

            ' MsgCode 1 skips the save but still runs the L20 cleanup.
            Select Case MsgCode
                Case 1
                    GoTo L20
                Case 3
                    IsSpecific = False
                Case 4
                    IsSpecific = True
            End Select

            '* update table code

            Dim CallPick As New DataSet
            Dim AdpCall As OleDbDataAdapter
            Dim cb As OleDbCommandBuilder
            Dim CRow As DataRow
            Dim NeRow As DataRow

            ' An overwrite loads only the row whose ID is the one taken from the duplicate list
            ' item. A new entry loads the whole table, so the adapter has a schema for NewRow.
            If IsOverwrite Then
                ' This takes the ID of the list item where the duplicate name was found.
                CallSQL = "SELECT * FROM ManMoves WHERE ID = " & DupID & ";"
            Else
                CallSQL = "SELECT * FROM ManMoves;"
            End If

            AdpCall = New OleDbDataAdapter(CallSQL, Connection)

            AdpCall.Fill(CallPick, "Manual")
            ' The command builder supplies the insert and update commands that AdpCall.Update
            ' needs for this single-table select.
            cb = New OleDbCommandBuilder(AdpCall)

            ' The duplicate-overwrite path edits the first row returned for the duplicate list
            ' item. Otherwise a new row is appended.
            If IsOverwrite Then
                CRow = CallPick.Tables("Manual").Rows(0)
            Else
                NeRow = CallPick.Tables("Manual").NewRow
                CRow = NeRow
            End If

            ' Columns 1 to 7 are filled by position: the mode flag, the matched formation ID (0
            ' when none), 1 or 0 for the gender-specific answer, the name box Tag, the name, the
            ' beats, and the encoded call. Column 0 is not set.
            CRow(1) = IsHex
            CRow(2) = OrigID
            If IsSpecific = True Then
                CRow(3) = 1
            Else
                CRow(3) = 0
            End If
            CRow(4) = WNameBox.Tag.ToString
            CRow(5) = UCase(WName)
            CRow(6) = CrtBeats
            CRow(7) = WCallStr

            If IsOverwrite = False Then
                CallPick.Tables("Manual").Rows.Add(CRow)
            End If

            ' On an overwrite, the row was edited in place and is sent as an update; otherwise the
            ' added row is sent as an insert.
            AdpCall.Update(CallPick, "Manual")

        End If

L20:

        WNameBox.Tag = ""
        WBeatBox.Tag = ""

        ' Copies slot 273 back into slot 269 on FromCall runs, so the working positions now hold
        ' the formation-based coordinates.
        If FromCall Then
            For IdNum = 1 To DcNum
                ExFrames(269, IdNum, 0) = ExFrames(273, IdNum, 0)
                ExFrames(269, IdNum, 1) = ExFrames(273, IdNum, 1)
                ExFrames(269, IdNum, 2) = ExFrames(273, IdNum, 2)
            Next
        End If

        If FoundID = 0 Then WLoad()
        Exit Sub

L22:

        Resume Next

    End Sub

    Private Function WSetCall() As String

        ' Builds the call string with 13 characters per dancer, in dancer order.
        Dim DnAt, DnPt, DnFc, DnAf, DnTo, DnIx As Integer
        Dim ReadMe, AfterMe, CallMe, LstStr As String

        WSetCall = ""
        ReadMe = ""
        AfterMe = ""
        CallMe = ""
        LstStr = ""

        On Error GoTo L4

        ' The name box Tag holds 7 characters per dancer, of which the first 6 are read as three
        ' two-digit numbers. The beats box Tag holds 2 characters per dancer, read as a target
        ' dancer number.
        ReadMe = WNameBox.Tag.ToString
        AfterMe = WBeatBox.Tag.ToString

        For DnAt = 1 To DcNum
            ' For dancer 1 these read characters 1–2, 3–4 and 5–6; character 7 is skipped.
            ' "120305" gives the prefix "1200" + "0300" + "05".
            DnFc = CType(Mid(ReadMe, DnAt * 7 - 6, 2), Integer)
            DnPt = CType(Mid(ReadMe, DnAt * 7 - 4, 2), Integer)
            DnAf = CType(Mid(ReadMe, DnAt * 7 - 2, 2), Integer)
            LstStr = Format(DnFc * 100, "0000") _
                   + Format(DnPt * 100, "0000") _
                   + Format(DnAf, "00")
            DnTo = CType(Mid(AfterMe, DnAt * 2 - 1, 2), Integer)
            ' Appends the slot 273 x, y and third value of the first dancer whose number equals
            ' DnTo. If none matches, LstStr keeps only its 10-character prefix.
            For DnIx = 1 To DcNum
                If ExDancer(DnIx) = DnTo Then
                    LstStr = LstStr + Format(ExFrames(273, DnIx, 0), "0000") _
                                    + Format(ExFrames(273, DnIx, 1), "0000") _
                                    + Format(ExFrames(273, DnIx, 2), "00")
                    Exit For
                End If
            Next

            CallMe = GetMacroZ(LstStr, False)
            ' An empty result from GetMacroZ becomes a fixed "X" string, so every dancer still
            ' adds exactly 13 characters.
            If CallMe = "" Then CallMe = "X000000000000000"
            WSetCall = WSetCall + Mid(CallMe, 1, 13)

        Next

        Exit Function

L4:

        Resume Next

    End Function

    Private Function WGetForm(ByVal Flip As Integer) As String

        Dim RetStr, TmpStr As String
        Dim DnChk, RowChk, ColChk As Integer
        Dim WMax As Integer

        RetStr = ""
        TmpStr = ""

        On Error GoTo L0

        ' The grid bound follows the sheet size: coordinates are divided by 100, so 50 cells in
        ' the square branch and 70 in the hex branch.
        If HexMode = -1 Then WMax = 50 Else WMax = 70

        RetStr = ""

        ' Scans cells row by row, then column by column, so entries come out in reading order.
        ' Only the first dancer found in a cell is recorded.
        For RowChk = 0 To WMax
            For ColChk = 0 To WMax
                For DnChk = 1 To DcNum
                    If CInt(Int(ExFrames(269, DnChk, 1) / 100)) = RowChk And CInt(Int(ExFrames(269, DnChk, 0) / 100)) = ColChk Then
                        ' Each entry is 7 characters: column, row and the third value, two digits
                        ' each, then the first digit of the dancer number. A dancer 3 at x 1200, y
                        ' 800 with value 5 gives "1208053".
                        RetStr = RetStr + Format(ColChk, "00") _
                                        + Format(RowChk, "00") _
                                        + Format(ExFrames(269, DnChk, 2), "00") _
                                        + Mid(ExDancer(DnChk), 1, 1)
                        TmpStr = TmpStr + Format(ExDancer(DnChk), "00")
                        Exit For
                    End If
                Next
            Next
        Next

        ' The two-digit dancer numbers, in the same scan order, come before the position entries.
        WGetForm = TmpStr + RetStr
        Exit Function

L0:

        Resume Next

    End Function

    Private Sub WRemove()

        Dim WID, ID As Integer
        Dim CallSQL As String = ""

        On Error Resume Next

        WID = WLstCalls.SelectedIndex
        ' With nothing selected, or with an empty list, the routine stops before asking anything.
        If WID = -1 Or WLstCalls.Items.Count = 0 Then Exit Sub

        Msg = "Do you want to permanently delete manual call"
        Msg = Msg + vbCrLf & CType(WLstCalls.Items(WLstCalls.SelectedIndex), ListItem).ListItemNme
        Msg = Msg & "from this manual formation?"
        CallMessage(2, 12, 3, "Delete Manual Call", "")
        ' Answer 3 cancels; every other answer deletes.
        If MsgCode = 3 Then Exit Sub

        ID = CType(WLstCalls.Items(WLstCalls.SelectedIndex), ListItem).ListItemID
        ' A negative list ID is made positive before the lookup. An ID of 0 skips the database
        ' step, so only the list item is removed.
        If ID < 0 Then ID = ID * -1
        If ID > 0 Then

            '* delete from database code

            Dim CallPick As New DataSet
            Dim AdpCall As OleDbDataAdapter
            Dim cb As OleDbCommandBuilder

            CallSQL = "SELECT * FROM ManMoves WHERE ID = " & ID & ";"

            AdpCall = New OleDbDataAdapter(CallSQL, Connection)

            AdpCall.Fill(CallPick, "Manual")
            cb = New OleDbCommandBuilder(AdpCall)
            ' The loaded row is only marked as deleted; AdpCall.Update sends the delete through
            ' the builder's command.
            CallPick.Tables("Manual").Rows(0).Delete()

            AdpCall.Update(CallPick, "Manual")

        End If

        WLstCalls.Items.RemoveAt(WID)

    End Sub

    Private Sub WGetAfterFlash()

        On Error Resume Next

        ' The timer's Tag must hold a position string; without one, the dancers are not redrawn.
        If IsNothing(ExTimer.Tag) Then Exit Sub

        WSetDancersFromWStr(ExTimer.Tag.ToString)

        ExClear()
        For X = 1 To DcNum
            ExFrames(0, X, 0) = VLeft(X)
            ExFrames(0, X, 1) = VTop(X)
            ' Takes characters 3–4 of VTag's text as the third value, so a VTag of 1205 gives 5.
            ExFrames(0, X, 2) = CType(Mid(VTag(X), 3, 2), Integer)
        Next
        CStep = 0
        DrawSquare()
        Beeper.Visibility = Visibility.Hidden

    End Sub

    Private Sub WSetDancersFromWStr(ByVal WStr As String)

        Dim WNum, JNum As Integer
        Dim WTStr As String = ""
        Dim JStr As String = ""

        On Error GoTo L0

        ' Decodes only the first half of the dancers from WStr; each partner is then set by
        ' mirroring.
        For WNum = 1 To Int(DcNum / 2)
            Select Case HexMode
                Case -1
                    ' Takes four selector characters (1–3 and 5) in the square branch. The one at
                    ' position WNum picks a pair name through GetRotName, whose first two digits
                    ' number this dancer and whose last two digits number its partner.
                    WTStr = Mid(WStr, 1, 3) + Mid(WStr, 5, 1)
                    JStr = GetRotName(Mid(WTStr, WNum, 1))
                    ExDancer(WNum) = CType(Mid(JStr, 1, 2), Integer)
                    ' Each dancer's six-character group starts at WNum*6: two digits of x and two
                    ' of y, each times 100, then a two-digit value. For WNum 1, x comes from
                    ' characters 6–7.
                    VLeft(WNum) = CType(Mid(WStr, WNum * 6, 2), Integer) * 100
                    VTop(WNum) = CType(Mid(WStr, WNum * 6 + 2, 2), Integer) * 100
                    VTag(WNum) = CType(Mid(JStr, 1, 2) & Mid(WStr, WNum * 6 + 4, 2), Integer)
                    ' The partner faces the opposite way: 16 is added to the value and the result
                    ' wraps below 32, so 20 becomes 4. Its position mirrors through 4400, so x
                    ' 1200 becomes 3200.
                    JNum = CType(Mid(WStr, WNum * 6 + 4, 2), Integer) + 16
                    If JNum > 31 Then JNum = JNum - 32
                    ExDancer(WNum + 4) = CType(Right(JStr, 2), Integer)
                    VLeft(WNum + 4) = 4400 - VLeft(WNum)
                    VTop(WNum + 4) = 4400 - VTop(WNum)
                    VTag(WNum + 4) = CType(Right(JStr, 2) & Format(JNum, "00"), Integer)
                Case Else
                    ' The hex branch uses selectors 1–3 and 5–7, reads each group two characters
                    ' later, mirrors through 6400 and places partners six indexes up.
                    WTStr = Mid(WStr, 1, 3) + Mid(WStr, 5, 3)
                    JStr = HexGetRotName(Mid(WTStr, WNum, 1))
                    ExDancer(WNum) = CType(Mid(JStr, 1, 2), Integer)
                    VLeft(WNum) = CType(Mid(WStr, WNum * 6 + 2, 2), Integer) * 100
                    VTop(WNum) = CType(Mid(WStr, WNum * 6 + 4, 2), Integer) * 100
                    VTag(WNum) = CType(Mid(JStr, 1, 2) & Mid(WStr, WNum * 6 + 6, 2), Integer)
                    JNum = CType(Mid(WStr, WNum * 6 + 6, 2), Integer) + 16
                    If JNum > 31 Then JNum = JNum - 32
                    ExDancer(WNum + 6) = CType(Right(JStr, 2), Integer)
                    VLeft(WNum + 6) = 6400 - VLeft(WNum)
                    VTop(WNum + 6) = 6400 - VTop(WNum)
                    VTag(WNum + 6) = CType(Right(JStr, 2) & Format(JNum, "00"), Integer)
            End Select
        Next

        Exit Sub

L0:

        Resume Next

    End Sub

    Private Sub WFromCheckers()

        Dim SNum, JNum As Integer
        Dim WStr As String = ""

        On Error Resume Next

        WStr = BaseFile.ReadBaseFile(crtdir & "FromCheckers.txt")
        ' Fewer than 115 characters means no positions follow the header.
        If Len(WStr) < 115 Then
            Msg = "Nothing to import."
            Msg = Msg + vbCrLf + vbCrLf + "Available only after dancer positions have been transferred to Checkers Mover and changed there."
            CallMessage(1, 2, 2, "Import Checkers", "")
            Exit Sub
        End If

        ' Drops the first 114 characters and keeps the records after them.
        WStr = Mid(WStr, 115)

        ' Each record is 12 characters: x and y (four digits each), the dancer number and the
        ' third value (two digits each). Ending at Len-11 reads only whole records, so 96
        ' characters give 8 dancers.
        For JNum = 1 To Len(WStr) - 11 Step 12
            SNum = SNum + 1
            ExFrames(269, SNum, 0) = CType(Mid(WStr, JNum, 4), Integer)
            ExFrames(269, SNum, 1) = CType(Mid(WStr, JNum + 4, 4), Integer)
            ExDancer(SNum) = CType(Mid(WStr, JNum + 8, 2), Integer)
            ExFrames(269, SNum, 2) = CType(Mid(WStr, JNum + 10, 2), Integer)
        Next

        WChanged = True
        ' Marks the positions as changed and draws slot 269, where the imported positions were
        ' written.
        CStep = 269
        DrawSquare()

    End Sub

End Class
