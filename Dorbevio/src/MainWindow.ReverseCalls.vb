' Works backwards from the formation currently on the floor to the calls that could have led to
' it. RevLoad scans every Moves record for nine-character segments that start with "X" and end in
' that formation and arrangement, then fills LstRevCalls with them, grouped by call name.
' Selecting a row draws that call's starting formation through RevFormation; double-clicking it
' runs RevCallExe, which searches dancer setups until replaying the call reproduces the snapshot,
' then rewrites LstRoutine. A list-item ID packs the call number times 1000 plus the start
' formation, and its tag carries the option, action code and flip characters. IsLoad mutes the
' selection handlers while lists are refilled.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Reverse Looking"
#Region "Reverse Call Identification"

    ''' <summary>
    ''' Builds the reverse-call list for SquForm and the arrangement in SelArr. It needs a formation
    ''' and a routine row past the header; otherwise it returns without touching the list.
    ''' </summary>
    Private Sub RevLoad()

        Dim Acode, k, SQ, Cde, Opt, Code, MvForm, lk As Integer
        Dim Ky As String
        Ky = ""
        Dim Ky1 As String
        Dim Rtn As String = ""
        Dim sMove As String = ""
        Dim sAct As String = ""
        Dim HldNme As String = ""
        Dim ListArr As New List(Of String)
        Dim ds As New DataSet()
        Dim SQL As String
        'Ignores any errors
        On Error Resume Next
        SQ = SquForm
        If SQ = 0 Or LstRoutine.SelectedIndex < 1 Then
            Exit Sub
        End If
        PrgOn(True)
        ' Only calls numbered below 900 are searched, and ordering by MvID keeps the scan
        ' deterministic before the sort below.
        SQL = "SELECT * FROM Moves WHERE CallID < 900 ORDER BY MvID;"
        Dim adp As New OleDbDataAdapter(SQL, Connection)
        adp.Fill(ds, "Moves")

        'need to search each record in Moves table

        For k = 0 To ds.Tables("Moves").Rows.Count - 1
            ' Column 3 holds a run of segments, each being "X", an option digit, a three-character
            ' action code, a three-digit formation and a flip character; a "#" ends the usable
            ' part.
            Ky1 = ds.Tables("Moves").Rows(k).Item(3).ToString

            For lk = 1 To Len(Ky1)
                If Mid(Ky1, lk, 1) = "#" Then
                    Exit For
                ElseIf Mid(Ky1, lk, 1) = "X" Then
                    ' The three characters at lk+5 are the segment's formation. For example, with
                    ' "X10450123" at lk, they are "012", which matches when SQ is 12.
                    If Val(Mid(Ky1, lk + 5, 3)) = SQ Then
                        Opt = Mid(Ky1, lk + 1, 1)
                        ' Option 1 matches any arrangement; any other option must equal SelArr
                        ' plus one.
                        If Opt = 1 Or Opt - 1 = SelArr Then

                            'found our form
                            Acode = ds.Tables("Moves").Rows(k).Item(1)
                            Cde = CallArray(Acode).CGroup
                            ' CallGroups holds one character per call group; a "0" there leaves
                            ' the whole group out of the list.
                            If Mid(CallGroups, Cde, 1) = "0" Then GoTo SkipCall
                            Code = ds.Tables("Moves").Rows(k).Item(0)
                            MvForm = ds.Tables("Moves").Rows(k).Item(2)
                            HldNme = CallArray(Acode).FullName.PadRight(20)
                            sAct = GetActNameFromCode(Mid(Ky1, lk + 2, 3), MvForm, False)
                            Rtn = GetFormName(MvForm, False)
                            sMove = Trim(Mid(Rtn, 1, 20)) & " " & Trim(Mid(Rtn, 21, 20))
                            ' Fixed-width record: the name padded to 20, a six-digit MvID, the
                            ' option and action code, then the flip character. The display loop
                            ' below slices it back at 1, 21, 27 and 32, so these widths must stay
                            ' in step with it.
                            ListArr.Add(HldNme & Format(Code, "000000") & Mid(Ky1, lk + 1, 4) & Mid(Ky1, lk + 8, 1) & sAct & " from " & sMove)
                            Msg = ListArr.Item(0)
                        End If
                    End If
SkipCall:
                    ' Jumps past the eight characters that follow "X"; with the loop's own step,
                    ' scanning resumes right after the segment whether or not it matched.
                    lk += 8
                End If
            Next
        Next
        ' Because the name comes first, sorting groups the entries by call and then by MvID.
        ListArr.Sort()
        ' IsLoad stops LstRevCalls_SelectionChanged from drawing formations while rows are being
        ' added.
        IsLoad = True
        LstRevCalls.Items.Clear()
        LstRevCalls.Items.Add(New ListItem(0, "", "CALLS LEADING TO"))
        Rtn = GetFormName(SQ, False)
        sMove = Trim(Mid(Rtn, 1, 20)) & " " & Trim(Mid(Rtn, 21, 20))
        LstRevCalls.Items.Add(New ListItem(0, "", Space(3) & sMove & " " & GetArrName(SelArr) & " ARR."))
        For k = 0 To ListArr.Count - 1
            Rtn = ListArr.Item(k)
            HldNme = Trim(Mid(Rtn, 1, 20))
            ' A header row with ID 0 is inserted each time the call name changes, which relies on
            ' the sort above.
            If HldNme <> Ky Then
                LstRevCalls.Items.Add(New ListItem(0, "", HldNme))
                Ky = HldNme
            End If
            ' The five-character sMove becomes the row's tag, so its fifth character is the flip
            ' value that the selection and flip handlers read back.
            Code = Mid(Rtn, 21, 6)
            sMove = Mid(Rtn, 27, 5)
            sAct = Space(3) & Mid(Rtn, 32)
            ' An option above 1 adds a suffix naming the arrangement, for example option "3" adds
            ' " 1/2"; options 0 and 1 add nothing.
            If CInt(Mid(sMove, 1, 1)) > 1 Then
                Select Case Mid(sMove, 1, 1)
                    Case "2" : sAct += " N"
                    Case "3" : sAct += " 1/2"
                    Case "4" : sAct += " A3"
                    Case "5" : sAct += " A4"
                    Case "6" : sAct += " A1"
                    Case "7" : sAct += " A2"
                End Select
            End If
            LstRevCalls.Items.Add(New ListItem(Code, sMove, sAct))
        Next
        IsLoad = False
        ' The arrow squares copy whichever of GetColor(0) or GetColor(1) their AppLabel
        ' counterparts show. RevLabels refuses clicks on squares that show GetColor(0).
        RevALab0.Background = Brushes.MistyRose
        If AppLabelOne.Background Is GetColor(0) Then
            RevALab1.Background = GetColor(0)
        Else
            RevALab1.Background = GetColor(1)
        End If
        If AppLabelTwo.Background Is GetColor(0) Then
            RevALab2.Background = GetColor(0)
        Else
            RevALab2.Background = GetColor(1)
        End If
        If AppLabelThree.Background Is GetColor(0) Then
            RevALab3.Background = GetColor(0)
        Else
            RevALab3.Background = GetColor(1)
        End If
        If AppLabelFour.Background Is GetColor(0) Then
            RevALab4.Background = GetColor(0)
        Else
            RevALab4.Background = GetColor(1)
        End If
        PrgOn(False)
    End Sub
#End Region ' ------------------------------ Reverse Call Identification -------------------------

#Region "Reset Reverse Labels"
    ''' <summary>
    ''' An empty typ resets both sets of squares, "A" only the arrow squares and "T" only the turn
    ''' squares.
    ''' </summary>
    Private Sub ResetRevLabels(typ As String)
        'Resets the reverse labels
        'Ignores any errors
        On Error Resume Next
        'Reset arrow direction squares
        If typ = "" Or typ = "A" Then
            RevALab0.Background = Brushes.White
            RevALab1.Background = Brushes.White
            RevALab2.Background = Brushes.White
            RevALab3.Background = Brushes.White
            RevALab4.Background = Brushes.White
        End If
        'Reset turn command squares
        If typ = "" Or typ = "T" Then
            RevTLab1.Background = Brushes.LightYellow
            RevTLab3.Background = Brushes.LightYellow
            RevTLab4.Background = Brushes.LightYellow
            RevTLab5.Background = Brushes.LightYellow
            RevTLab6.Background = Brushes.LightYellow
        End If
    End Sub
#End Region ' ------------------------------ Reset Reverse Labels ----------------------------------

#Region "Reverse Label Selected"
    Private Sub RevLabels(sender As Object, e As RoutedEventArgs)
        'Ignores any errors
        On Error Resume Next
        Dim lbl As Label = sender
        ' The fourth character of names such as RevALab2 or RevTLab5 tells an arrow square from a
        ' turn square, and the eighth character is its digit.
        Dim lbl1 As String = Mid(lbl.Name, 4, 1)
        Select Case Mid(lbl1, 1, 1)
            Case "A"
                ' Arrow squares painted with GetColor(0) are not selectable, so the current choice
                ' is left as it is.
                If lbl.Background Is GetColor(0) Then Exit Sub
                ResetRevLabels("A")
                lbl.Background = Brushes.MistyRose
                ' The first character of TurnID holds the chosen arrow square and the second the
                ' chosen turn square; each click rewrites one of them and rebuilds the turn list.
                Mid(TurnID, 1, 1) = Mid(lbl.Name, 8, 1)
                ListRevTurns(TurnID)
            Case "T"
                ResetRevLabels("T")
                lbl.Background = Brushes.MistyRose
                Mid(TurnID, 2, 1) = Mid(lbl.Name, 8, 1)
                ListRevTurns(TurnID)
        End Select
    End Sub

#End Region ' --------------------------- Reverse Label Selected -----------------------------------

#Region "Flip The Form"
    Private Sub ChkRevFlip_Click(sender As Object, e As RoutedEventArgs) Handles ChkRevFlip.Click
        Dim VFlp As String
        'Ignores any errors
        On Error Resume Next
        If LstRevCalls.SelectedIndex < 0 Then Exit Sub
        ' The fifth character of the row's tag is the flip value stored by RevLoad. Passing colour
        ' 0 redraws the same formation without going through the selection logic.
        VFlp = Mid(CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemTag, 5, 1)
        RevFormation(CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemID, VFlp, 0)
    End Sub
#End Region ' ------------------------------- Flip The Form ------------------------------------------

#Region "List Reverse Calls"
    Private Sub LstRevCalls_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles LstRevCalls.MouseDoubleClick
        Dim MvID As Integer
        'Ignores any errors
        On Error Resume Next
        ' Index 0 is the list title. Name headers and the formation line carry ID 0 and are
        ' rejected just below.
        If LstRevCalls.SelectedIndex > 0 Then
            MvID = CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemID
            If MvID = 0 Then Exit Sub
            TxtKey.Text = ""
            RevCallExe(MvID, "")
        End If
    End Sub
#End Region ' ---------------------------- List Reverse Calls ----------------------------------------

#Region "Reverse Call Chosen"
    Private Sub LstRevCalls_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles LstRevCalls.SelectionChanged
        Dim Opt As String
        'Ignores any errors
        On Error Resume Next
        If IsLoad Then Exit Sub
        If LstRevCalls.SelectedIndex < 0 Then Exit Sub
        ' Header rows have an empty tag, so Opt stays empty and nothing is drawn for them.
        Opt = Mid(CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemTag, 5, 1)
        If Opt <> "" Then
            'Do not change the number below
            RevFormation(CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemID, Opt, 17)
        End If
        TxtKey.Text = ""
    End Sub
#End Region ' ------------------------------ Reverse Call Chosen -----------------------------------

#Region "(Reverse) Execute A Reverse Turn"
    Private Sub ComRevTurns_MouseDoubleClick1(sender As Object, e As Input.MouseButtonEventArgs) Handles ComRevTurns.MouseDoubleClick
        'Ignores any errors
        On Error Resume Next
        RevTurnExe(ComRevTurns.SelectedIndex)
    End Sub

#End Region ' ------------------------- (Reverse) Execute A Reverse Turn --------------------------

#Region "Reverse Turn Chosen"
    Private Sub ComRevTurns_SelectionChanged1(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComRevTurns.SelectionChanged
        Dim VFlp As String = "0"
        'Ignores any errors
        On Error Resume Next
        If IsLoad Then Exit Sub
        If ComRevTurns.SelectedIndex < 0 Then Exit Sub
        ' Colour 16 marks a turn preview: RevFormation unticks and disables ChkRevFlip for it.
        VFlp = Mid(CType(ComRevTurns.Items.Item(ComRevTurns.SelectedIndex), ListItem).ListItemTag, 5, 1)
        'Do not change the number below
        RevFormation(CType(ComRevTurns.Items.Item(ComRevTurns.SelectedIndex), ListItem).ListItemID, VFlp, 16)
    End Sub

#End Region ' ------------------------- Reverse Turn Chosen -----------------------------------

#Region "Put Reverse Form On Screen"
    '"Put Reverse Form On Screen"
    Private Sub RevFormation(ID As Integer, flp As Integer, col As Integer)
        ' Draws the eight dancers of formation ID on RevFloor. It hides them all when the ID
        ' reduces to 0, and turns the formation a quarter turn when the flip parity in Sda is odd.
        Dim rot As Double
        Dim SD As Integer
        Dim rec As Shapes.Rectangle = Nothing
        Dim bord As Border = Nothing
        Dim res As Integer
        Dim i, Cpl, FlpTag As Integer
        Dim Sda As Integer
        Dim Form As String = ""
        Dim ds As New DataSet
        Dim SQL As String
        Dim X, Y As Integer
        Dim Sft As Double
        Dim Act As Boolean
        SQL = ""
        On Error Resume Next
        Select Case col
            Case 16 : Act = True : ChkRevFlip.IsChecked = False : ChkRevFlip.IsEnabled = False
            Case 17 : Act = False : ChkRevFlip.IsEnabled = True
        End Select
        ' ChkRevFlip.Tag holds the flip state of the current floor. The difference from the row's
        ' flip value decides whether the preview has to be turned.
        If ChkRevFlip.Tag.ToString <> "" Then FlpTag = CInt(ChkRevFlip.Tag.ToString)
        ' Only whether Sda is even or odd matters below. A negative result is wrapped into 0 to
        ' 3, keeping its parity.
        Sda = FlpTag - flp
        If ChkRevFlip.IsChecked Then Sda -= 1 ' if we want the form the other way round
        If Sda < 0 Then Sda = ((Sda Mod 4) + 4) Mod 4
        ' An ID of the form call times 1000 plus formation keeps only the formation, so 12034
        ' becomes 34.
        If ID > 999 Then ID -= Int(ID / 1000) * 1000 ' For reverse calls
        If ID = 0 Then
            For i = 1 To 8
                bord = RevFloor.FindName("RevBord" & CStr(i))
                bord.Visibility = Visibility.Hidden
                rec = RevFloor.FindName("RevRec" & CStr(i))
                rec.Visibility = Visibility.Hidden
            Next
            Exit Sub
        End If

        ' Floor units are mapped to pixels as width over 4900; a 490-pixel floor gives a scale of
        ' 0.1.
        Sft = (RevFloor.ActualWidth) / (4900)
        SQL = "SELECT * FROM Formations WHERE FormID = " & CStr(ID) & ";"
        Dim adp As New OleDbDataAdapter(SQL, Connection)
        adp.Fill(ds, "Forms")
        For res = 1 To 8
            ' Columns 1 to 8 each hold one dancer: X in characters 1 to 4, Y in 5 to 8 and a
            ' facing from 0 to 31 in 9 and 10.
            Form = ds.Tables("Forms").Rows(0).Item(res).ToString
            SD = CInt(Mid(Form, 9, 2))
            Select Case Sda
                Case 0, 2
                    X = (CInt(Mid(Form, 1, 4)) + 300) * Sft
                    Y = (CInt(Mid(Form, 5, 4)) + 300) * Sft
                ' A quarter turn maps (x, y) to (y, 4400 - x) and adds 8 of the 32 facing steps.
                ' For example, "1200080004" on a 0.1 scale is drawn at (110, 350) with facing 12.
                Case 1, 3
                    X = (CInt(Mid(Form, 5, 4)) + 300) * Sft
                    Y = (4400 - CInt(Mid(Form, 1, 4)) + 300) * Sft
                    SD += 8
                    If SD > 31 Then SD -= 32
            End Select
            ' Facing steps become degrees, counter-clockwise: 8 steps give -90.
            rot = (SD / 32 * -360)

            ' get the dancer in question
            Cpl = Cpl + 1
            bord = RevFloor.FindName("RevBord" & CStr(Cpl))
            bord.Visibility = Visibility.Visible
            rec = RevFloor.FindName("RevRec" & CStr(Cpl))
            rec.Visibility = Visibility.Visible

            bord.Width = 24 * Scale
            bord.Height = 24 * Scale
            Canvas.SetLeft(bord, X - bord.Width / 2)
            Canvas.SetTop(bord, Y - bord.Height / 2)
            ' Both shapes are square, so their width serves as both rotation centres and they turn
            ' about their middle.
            bord.RenderTransform = New RotateTransform(rot, bord.Width * 0.5, bord.Width * 0.5)

            rec.Width = 16 * Scale
            rec.Height = 16 * Scale
            rec.Fill = GetColor(col)

            Canvas.SetLeft(rec, X - rec.Width / 2)
            Canvas.SetTop(rec, Y - rec.Height / 2)
            rec.RenderTransform = New RotateTransform(rot, rec.Width * 0.5, rec.Width * 0.5)

        Next
    End Sub
#End Region ' -------------------------- Put Reverse Form On Screen --------------------------

#Region "Executes and animates a reverse called call."
    ' -------------------------------------------- Execute Reverse Called Call -----------------------------------------
    ' Executes and animates a called call. Uses the MvID number to look it up in the Moves table.
    Private Sub RevCallExe(MvID As Integer, TurnData As String)
        ' Replays the chosen call from its starting formation and searches for the facing,
        ' arrangement and setup that end exactly at the stored snapshot. Only when one is found
        ' does it splice the call into LstRoutine.
        Dim RowTag, Smm As String
        Dim k, Cl, Sq, VFlip, itm As Integer
        Dim ChkSb As Boolean
        Dim StartForm As Integer
        Dim sRot, sFrm, PrevCall As String
        Dim RevCallID As Integer
        Dim SD As Integer
        Dim FA, Gr As Integer
        Dim Tmf, Tmid, Frm, MoveStr As String
        Dim ArrList As New List(Of ListItem)
        Dim PatUp As Integer
        Dim Kv As String
        Dim ds As New DataSet()
        Dim SQL As String
        Dim FC As Integer
        Dim TC As String
        Kv = ""
        Tmf = ""
        Tmid = ""
        Frm = ""
        MoveStr = ""
        'Ignores any errors
        On Error Resume Next
        ' Characters 17 and 18 of LstRevCalls.Tag carry a rotation that is copied into the new
        ' routine row tag.
        sFrm = LstRevCalls.Tag.ToString
        sRot = Mid(sFrm, 17, 2)
        VFlip = ChkRevFlip.Tag.ToString
        SD = GrdRevForm.Tag.ToString
        ' With MvID 0, every setting comes already solved in TurnData and the search is skipped.
        ' Execution then falls through to Matched.
        If MvID = 0 Then
            'Skip to the end
            If TurnData = "" Then Exit Sub
            RevCallID = CInt(Mid(TurnData, 1, 3))
            StartForm = CInt(Mid(TurnData, 5, 3))
            Tmid = Mid(TurnData, 8, 4)
            FA = CInt(Mid(TurnData, 12, 1))
            Kv = Mid(TurnData, 13, 4)
            Sq = CInt(Mid(TurnData, 17, 1))
            PrevCall = Mid(TurnData, 18)
            TC = GetFormName(StartForm, False)
            Tmf = Trim(Mid(TC, 1, 20)) & " " & Trim(Mid(TC, 21, 20))
        Else
            ' Splits the packed ID, so 12034 gives call 12 and start formation 34.
            RevCallID = Int(MvID / 1000)
            StartForm = MvID - RevCallID * 1000
            ' The first four characters of the row tag, the option and action code, pick the
            ' matching "X" segment in the move string.
            Tmid = (CType(LstRevCalls.Items.Item(LstRevCalls.SelectedIndex), ListItem).ListItemTag)
            Tmid = Mid(Tmid, 1, 4)
            PrevCall = CallArray(RevCallID).FullName
            TC = GetFormName(StartForm, False)
            Tmf = Trim(Mid(TC, 1, 20)) & " " & Trim(Mid(TC, 21, 20))
            SQL = "SELECT MvID, Move FROM Moves" & " WHERE MvID = " & CStr(MvID) & ";"
            Dim adp As New OleDbDataAdapter(SQL, Connection)
            adp.Fill(ds, "Moves")
            MoveStr = ds.Tables("Moves").Rows(0).Item(1).ToString
            For FC = 4 To Len(MoveStr)
                If Mid(MoveStr, FC, 1) = "X" Then
                    If Mid(MoveStr, FC + 1, 4) = Tmid Then
                        Frm = Mid(MoveStr, FC + 1, 9)
                        Exit For
                    End If
                End If
            Next

            If Frm = "" Then GoTo NoSolution

            ' We have found the form setup info in frm. Now we need to call a subroutine to poke it
            ' into our vars to give us the starting point. Or do nothing.
            ' -----------------------------
            'Call form setup
            ' -----------------------------
            PrgOn(True)

            ' The eighth character after "X" is the segment's flip character. The starting facing
            ' is the floor flip minus it, wrapped into 0 to 3.
            Cl = CInt(Mid(Frm, 8, 1))
            Sq = VFlip - Cl

            If Sq < 0 Then Sq += 4


            ' Tries four facings, six arrangements and 64 GetSR codes, which is up to 1536
            ' replays, before giving up.
            For PatUp = 1 To 4
                For FA = 1 To 6
                    For Gr = 1 To 64
                        Kv = GetSR(Gr)


                        ' Immune is held while the setup controls are driven, and is cleared only
                        ' once the formation and SquForm are in place.
                        Immune = True
                        ' set up to start animation.
                        FasrClick("F", Sq, False)
                        FasrClick("R", FA, False)
                        FasrClick("S", CInt(Mid(Kv, 1, 1)), False)
                        FasrClick("S", CInt(Mid(Kv, 2, 1)) + 2, False)
                        FasrClick("B", CInt(Mid(Kv, 3, 1)), False)
                        FasrClick("G", CInt(Mid(Kv, 4, 1)), False)
                        SetFasrLabs("")
                        SelectForm(StartForm)
                        SquForm = StartForm
                        Immune = False
                        SetActsFromCode(Mid(Tmid, 1))
                        MLoad = True
                        ' take a snapshot then roll back
                        RMode = 1
                        ' With RMode 1 and MLoad set, ShowState records the present positions so
                        ' the replay has something to be compared with.
                        ShowState(0, 0)
                        RMode = 0
                        MLoad = False
                        ' do the animation
                        Exec = 12
                        EndForm = SD
                        FlipCode = Cl
                        OkCode = GetCall(MoveStr, MvID)

                        ' A zero from GetCall means the replay failed, and the next GetSR code is
                        ' tried.
                        If OkCode = 0 Then Continue For
                        ' A setup counts only when every dancer's VLeft, VTop and VTag equal its
                        ' PLeft, PTop and PTag; one difference moves on to the next code.
                        For itm = 1 To 8
                            If VLeft(itm) <> PLeft(itm) Or VTop(itm) <> PTop(itm) Then
                                GoTo BackOn
                            End If
                            If VTag(itm) <> PTag(itm) Then GoTo BackOn
                        Next
                        GoTo Matched
BackOn:

                    Next
                Next
                ' After a full pass of arrangements the facing advances and wraps, so a start of 2
                ' tries 2, 3, 0 and then 1.
                Sq += 1
                If Sq > 3 Then Sq = 0
            Next
            GoTo NoSolution
        End If

' The first tag character becomes the arrangement found plus one, the same option encoding RevLoad
' compares against SelArr.
Matched:
        ' Now get rid of extraneous squares from routine
        Mid(Tmid, 1, 1) = CStr(FA + 1)

        ' A routine of exactly two rows is treated as a start-only routine, which is closed off
        ' with RoutFinish rather than rebuilt.
        If LstRoutine.Items.Count = 2 Then ChkSb = True
        ' Rows from the one before the selection onward are kept; earlier rows are dropped, and
        ' the first kept row is replaced by the three rows added below.
        For k = LstRoutine.SelectedIndex - 1 To LstRoutine.Items.Count - 1
            ArrList.Add(New ListItem((CType(LstRoutine.Items.Item(k), ListItem)).ListItemID, _
            (CType(LstRoutine.Items.Item(k), ListItem)).ListItemTag, _
            (CType(LstRoutine.Items.Item(k), ListItem)).ListItemNme))
        Next


        ' Delete these squares from the listbox
        IsLoad = True
        ' IsLoad is raised around the clear so the routine list's selection handling does not
        ' react to the emptied list.
        LstRoutine.Items.Clear()
        IsLoad = False
        LstRoutine.Items.Add(New ListItem(0, "", Tmf))
        ' For call 12, formation 34, Tmid "2045", Kv "1020", facing 3 and rotation "00", the tag
        ' is "012.03420451020300". Its rotation therefore lands at characters 17 and 18 again.
        RowTag = Format(RevCallID, "000") & "." & Format(StartForm, "000") & Tmid & Kv & Sq & sRot
        LstRoutine.Items.Add(New ListItem(0, RowTag, Space(3) & GetArrName(FA) & "  ARR."))
        Smm = GetActNameFromCode(Mid(Tmid, 2, 3), StartForm, False) & " " & PrevCall
        GetBeatsAndName(RevCallID, StartForm, False)
        ' GetBeatsAndName leaves the beat count in MsgCode, and it becomes the ID of the call row.
        CrtBeats = MsgCode
        Select Case ChkSb
            ' In the start-only case the call number in the tag is zeroed and the row has no text.
            Case False : LstRoutine.Items.Add(New ListItem(CrtBeats, sFrm, Smm))
            Case True : LstRoutine.Items.Add(New ListItem(CrtBeats, "000" & Mid(sFrm, 4), ""))
        End Select
        Select Case ChkSb
            Case False
                ' Now put the remaining squares back into the listbox and it is finished
                For k = 1 To ArrList.Count - 1
                    ' Index 0 of ArrList was the row just replaced, so re-adding starts at 1.
                    LstRoutine.Items.Add(New ListItem(ArrList(k).ListItemID, ArrList(k).ListItemTag, ArrList(k).ListItemNme))

                Next
            Case True
                RoutFinish()
        End Select
        LbBeats.Content = "0"
        BtRevCall.Tag = "0"
        RevOnOff(False)
        PrgOn(False)
        ' Index 3 is the first row after the header, the arrangement row and the new call row.
        LstRoutine.SelectedIndex = 3
        RoutBack()
        Exit Sub
' Reached when no move string matches or every setup fails; progress is stopped and reverse mode
' is turned off.
NoSolution:
        PrgOn(False)
        Msg = "Could not find a solution."
        CallMessage(1, 2, 2, "Reverse Call", "")
        RevOnOff(False)

    End Sub
#End Region ' ------------------------------------------ Execute Reverse Called Call -----------------------------------------

#End Region ' --------------------------- Reverse Looking --------------------------------

End Class
