' Matches the dancers' latest positions, read from frame CallLen of ExFrames, against stored
' HexForms rows, trying the stored orientation and then one more quarter turn. On a match it
' records shape positions and tags, adds a frame if any dancer had to be snapped into place, then
' reloads the form and refreshes labels, actives and call lists. If no match is found, or the
' matched row points on with Frm not zero, control drops to CT16Array. That part matches eight
' dancers exactly against a Formations row and sets CTState, CTFlip, CTArr and HexMode 3. Shared
' fields such as HexMode, HexForm, HexShad, Flipped and CallLen both steer the search and receive
' its results.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Windows.Resources
Imports SharpGL.WPF

Imports System.Data.Odbc
Imports System.Data.DataSet
Imports SharpGL
Imports System.Speech
Imports System.Speech.Synthesis
Partial Public Class MainWindow
    Inherits Window


    Public Sub HexCTGetFormation()

        ' Each position string holds left in characters 1-4, top in 5-8 and facing in 9-10.
        Dim Tmp As String = ""
        ' Only indices 1 to 12 are used, and index 0 is left empty.
        Dim ShapeLeft(12) As Integer
        Dim ShapeFacing(12) As Integer
        Dim ShapeTop(12) As Integer
        Dim ShDancers(12) As String
        Dim FloorLeft(12) As Integer
        Dim FloorTop(12) As Integer
        Dim FloorFacing(12) As Integer
        Dim ShFacDancers(12) As String
        Dim FIDancer(12) As Integer
        Dim ShFound(12) As Boolean
        ' Slots 1 to 8 hold the first character of each CT dancer's tag, and slot 0 collects them
        ' all into one pattern string.
        Dim FoundIt(8) As String
        Dim DA As System.Data.OleDb.OleDbDataAdapter
        Dim DA1 As System.Data.OleDb.OleDbDataAdapter
        Dim Test As Integer
        Dim DSCT17 As New DataSet
        Dim DSCT16 As New DataSet
        Dim Frm As Integer
        Dim CTState As String = ""
        Dim Diff As Integer
        Dim Dx As Integer
        Dim FlipOK As Boolean
        Dim QTurns As Integer
        Dim Tolerance As Integer
        Dim DancerJump As Boolean
        Dim Col6Pos As String
        Dim FoundDA As Boolean
        Dim FoundForm As Boolean
        Dim CTArray As String = ""
        Dim StrSQL As String
        ' Any runtime error jumps to Done, whose Resume Next carries on at the statement after the
        ' one that failed.
        On Error GoTo Done
        ' Frm 0 means the lookup is by HexShad, and 9999 is set below for the leaving case.
        Frm = CTEnd
        ExRound(CallLen, 12)
        ' The floor arrays are filled once, and every candidate row and orientation is compared
        ' against this same snapshot.
        For Dx = 1 To 12
            FloorLeft(Dx) = ExFrames(CallLen, Dx, 0)
            FloorTop(Dx) = ExFrames(CallLen, Dx, 1)
            FloorFacing(Dx) = ExFrames(CallLen, Dx, 2)
            ShFacDancers(Dx) = ExDancer(Dx)
        Next

        ' When a CT form is being used and the current hex form is in group 1, only that form is
        ' loaded, and FoundForm widens every position check to within 500.
        If HexMode = 2 Then
            If CTForm = Frm Then
                If GetFGroup(HexForm, True) = 1 Then
                    StrSQL = "SELECT * FROM HexForms WHERE FormID = " & HexForm & ";"
                    DSCT17.Clear()
                    DA = New OleDbDataAdapter(StrSQL, Connection)
                    DA.Fill(DSCT17, "HexForms")
                    FoundForm = True
                    GoTo AfterADA
                End If
            End If
        End If
        ' Leaving after one of these four moves tries every form with FGroup below 49. Frm 9999
        ' makes an unmatched row fall through to the next row instead of jumping straight to
        ' CT16Array.
        If HexMode = 3 And MvInOut = 1 Then
            Select Case LastMove
                Case 427005, 427025, 428005, 428025
                    StrSQL = "SELECT * FROM HexForms WHERE FGroup < 49 ORDER BY FGroup ASC;"
                    DSCT17.Clear()
                    DA = New OleDbDataAdapter(StrSQL, Connection)
                    DA.Fill(DSCT17, "HexForms")
                    Frm = 9999
                    HexShad = 0
                    GoTo AfterADA
            End Select
        End If
        ' QTurns starts from Flipped, so the orientation found last time is tried first.
        If Frm = 0 Then
            QTurns = Flipped
            StrSQL = "SELECT * FROM HexForms WHERE FormID = " & HexShad & ";"
            DSCT17.Clear()
            DA = New OleDbDataAdapter(StrSQL, Connection)
            DA.Fill(DSCT17, "HexForms")
        Else
            HexShad = 0
            QTurns = Flipped
            StrSQL = "SELECT * FROM HexForms WHERE CTForm = " & Frm & ";"
            ' These two pairings load a fixed form instead of searching by CTForm.
            If HexForm = 85 And CTEnd = 28 Then StrSQL = "SELECT * FROM HexForms WHERE FormID = 28;"
            If HexForm = 90 And CTEnd = 29 Then StrSQL = "SELECT * FROM HexForms WHERE FormID = 29;"
            DSCT17 = New DataSet
            DA = New OleDbDataAdapter(StrSQL, Connection)
            DA.Fill(DSCT17, "HexForms")
            ' With no candidate rows there is nothing to match, so the eight-dancer search is
            ' tried.
            If DSCT17.Tables("HexForms").Rows.Count = 0 Then GoTo CT16Array
        End If

AfterADA:
        ' Each pass covers all rows at one orientation. A second pass either tries the next
        ' quarter turn or reads a follow-on form after FoundDA is set.
        Do
            ' Columns 1 to 12 of a row hold the twelve stored dancer positions.
            For Test = 0 To DSCT17.Tables("HexForms").Rows.Count - 1
                'Clear CT8Array
                For Diff = 1 To 12
                    FIDancer(Diff) = 0
                Next
                For Diff = 1 To 12 'get dancer positions from CT8Array
                    Tmp = DSCT17.Tables("HexForms").Rows(Test).Item(Diff).ToString
                    ShapeFacing(Diff) = Mid(Tmp, 9, 2)
                    ' QTurns turns the stored formation by quarter turns about 3200 on a 0-6400
                    ' grid and adds 8 facing steps per turn, wrapping at 32. For example, "1200"
                    ' "2000" "28" under QTurns 1 becomes 2000, 5200, facing 4.
                    Select Case QTurns
                        Case 0
                            ShapeLeft(Diff) = Mid(Tmp, 1, 4)
                            ShapeTop(Diff) = Mid(Tmp, 5, 4)
                        Case 1
                            ShapeLeft(Diff) = Mid(Tmp, 5, 4)
                            ShapeTop(Diff) = 6400 - CInt(Mid(Tmp, 1, 4))
                            ShapeFacing(Diff) = ShapeFacing(Diff) + 8
                            If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
                        Case 2
                            ShapeLeft(Diff) = 6400 - CInt(Mid(Tmp, 1, 4))
                            ShapeTop(Diff) = 6400 - CInt(Mid(Tmp, 5, 4))
                            ShapeFacing(Diff) = ShapeFacing(Diff) + 16
                            If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
                        Case 3
                            ShapeLeft(Diff) = 6400 - CInt(Mid(Tmp, 5, 4))
                            ShapeTop(Diff) = Mid(Tmp, 1, 4)
                            ShapeFacing(Diff) = ShapeFacing(Diff) + 24
                            If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
                    End Select
                Next
                ' For a follow-on form only the positions are taken, and ShapeIds and ShDancers
                ' keep the values from the earlier match.
                If FoundDA = True Then GoTo WinDifID
                For Diff = 1 To 12 'Find Dancers
                    For Dx = 1 To 12
                        'Check for Tolerance (for Miss in Out)
                        Select Case Diff
                            ' Shape slots 5, 6, 11 and 12 may be up to 500 away on each axis, so a
                            ' stored 3000 accepts a floor value from 2500 to 3500, while the other
                            ' slots must match exactly.
                            Case 5, 6, 11, 12
                                Tolerance = 500
                            Case Else
                                Tolerance = 0
                        End Select
                        If FoundForm = True Then Tolerance = 500
                        ' ShapeFacing is compared with FloorFacing (ExFrames slot 2), and ShapeTop
                        ' (second coordinate) with FloorTop (slot 1).
                        If ShapeFacing(Diff) = FloorFacing(Dx) Then 'Check
                        Else
                            GoTo NoMatch01
                        End If
                        If ShapeLeft(Diff) >= FloorLeft(Dx) - Tolerance And ShapeLeft(Diff) <= FloorLeft(Dx) + Tolerance Then
                        Else
                            GoTo NoMatch01
                        End If
                        If ShapeTop(Diff) >= FloorTop(Dx) - Tolerance And ShapeTop(Diff) <= FloorTop(Dx) + Tolerance Then
                        Else
                            GoTo NoMatch01
                        End If
                        'Get ShID
                        FIDancer(Dx) = Diff
                        'Check to see if they are out of position
                        If ShapeLeft(Diff) <> FloorLeft(Dx) Or ShapeTop(Diff) <> FloorTop(Dx) Then
                            DancerJump = True
                        End If
                        ShapeIds(Dx) = Diff
                        ' A tag is the dancer id followed by the two-digit facing, so facing 4
                        ' adds "04".
                        ShDancers(Diff) = ShFacDancers(Dx) & Format(ShapeFacing(Diff), "00")
                        Exit For
NoMatch01:
                    Next
                Next
                ' Every floor dancer must be claimed. With Frm 0 one miss abandons HexForms at
                ' once, and otherwise the next row is tried.
                For Diff = 1 To 12
                    If FIDancer(Diff) = 0 Then 'Dancer Not found
                        If Frm = 0 Then
                            GoTo CT16Array
                        Else
                            GoTo NextDSCT17
                        End If
                    End If
                Next
                GoTo FormationFound
NextDSCT17:
            Next
            'Not Found, Try Flipping
            If FlipOK = False Then
                QTurns += 1
                If QTurns = 4 Then QTurns = 0
                FlipOK = True
                'Try it again, we made it this far, find it
                Continue Do
            Else
                GoTo CT16Array
            End If
            'CTForm found!
FormationFound:
            ' Flipped is saved so the next call starts from the orientation that matched.
            Flipped = QTurns
            HexSetFasrLabs("F")
            ' Column 32 = 49 marks a form that leads on to another. With Frm = 0 the form in
            ' column 37 is loaded, and the loop runs once more with FoundDA set. It reads that
            ' row's positions under the same QTurns without matching again.
            If CInt(DSCT17.Tables("HexForms").Rows(Test).Item(32)) = 49 Then 'Check to see if this form goes to another form
                Select Case Frm
                    Case 0 'is called in ctform = 0
                        HexForm = DSCT17.Tables("HexForms").Rows(Test).Item(37) 'move to that form
                        StrSQL = "SELECT * FROM HexForms WHERE FormID = " & HexForm & ";"
                        DSCT17.Clear()
                        DA = New OleDbDataAdapter(StrSQL, Connection)
                        DA.Fill(DSCT17, "HexForms")
                        FoundDA = True
                    Case Else
                        ' For any Frm other than 0, a leading-on form stops here, stores its
                        ' FormID in HexShad and goes to the eight-dancer search.
                        Exit Do

                End Select
            Else
                GoTo FoundDB
            End If
        Loop
        HexShad = DSCT17.Tables("HexForms").Rows(Test).Item(0)
        GoTo CT16Array

' Column 0 holds the FormID of the matched row.
FoundDB:
        'Save Array values
        HexForm = DSCT17.Tables("HexForms").Rows(Test).Item(0)
        'Set current dancer rotation state by getting the last 2 ints of their current pos
WinDifID:
        ' HexState is rebuilt from the rotation numbers of shape slots 1 to 6 only.
        HexState = ""

        For Diff = 1 To 12
            VLeft(Diff) = ShapeLeft(Diff)
            VTop(Diff) = ShapeTop(Diff)
            VTag(Diff) = ShDancers(Diff)
            If Diff < 7 Then HexState += HexGetRotNum(Mid(ShDancers(Diff), 1, 2))
        Next
        ' The new frame gives each dancer the shape slot whose tag starts with that dancer's id,
        ' and the facing is carried over unchanged from the previous frame.
        If DancerJump = True Or FoundDA = True Then
            CallLen = CallLen + 1
            'Get all Dancers new ending locations
            For Diff = 1 To 12
                For Dx = 1 To 12
                    If CStr(ExDancer(Diff)) = Mid(ShDancers(Dx), 1, 2) Then
                        ExFrames(CallLen, Diff, 0) = ShapeLeft(Dx)
                        ExFrames(CallLen, Diff, 1) = ShapeTop(Dx)
                        ExFrames(CallLen, Diff, 2) = ExFrames(CallLen - 1, Diff, 2)
                        Exit For
                    End If
                Next
            Next
        End If
        HexMode = 0
        ' The chosen form is reloaded so that row 0 is the matched form, whichever query filled
        ' the set before.
        StrSQL = "SELECT * FROM HexForms WHERE FormID = " & HexForm & ";"
        DSCT17.Clear()
        DA = New OleDbDataAdapter(StrSQL, Connection)
        DA.Fill(DSCT17, "HexForms")

        HexZStart()
        HexSetRotState(DSCT17.Tables("HexForms").Rows(0).Item(26).ToString)
        MvInOut = 0
        Tmp = DSCT17.Tables("HexForms").Rows(0).Item(5).ToString
        Col6Pos = DSCT17.Tables("HexForms").Rows(0).Item(6).ToString
        ' MvInOut becomes 1 when stored dancers 5 and 6 share a left value above 4400 and 5's top
        ' minus 6's top is below 1300. For example, "4500200000" and "4500080000" give 1200.
        If CInt(Mid(Tmp, 1, 4)) = CInt(Mid(Col6Pos, 1, 4)) Then
            If CInt(Mid(Tmp, 1, 4)) > 4400 Then
                If CInt(Mid(Tmp, 5, 4)) - CInt(Mid(Col6Pos, 5, 4)) < 1300 Then
                    MvInOut = 1
                End If
            End If
        End If
        HexGetActives(HexForm)
        SelectForm(HexForm)
        HexCTSet()
        'Set Hex Lab

        If HexCCol(16) = 0 Then SetLabCol("HexCLab", 16, 1)

        ' HexMode was set to 0 above, so this branch needs one of the calls since then to have set
        ' it to 1.
        If HexMode = 1 And GrdCTActives.Visibility = Visibility.Visible Then
            HexMode = 0
            ' HexMode is held at 0 while both actives are cleared, and then set to 2 before the CT
            ' actives and code are rebuilt.
            HexActClick(0, False)
            HexActClick(1, False)
            HexMode = 2
            HexCTGetActives()
            CTCode = HexCTGetCode()
            ListCalls(Frm)
        Else
            ActCode = HexGetActCode()
            ListCalls(HexForm)
            CheckOuts(HexForm)
        End If
        HexSyncLabs("")
        CallBlock = False
        MState = HexSetRoutine(HexForm, 0)

        Exit Sub




' The fallback reads the Formations row whose FormID is Frm and matches only eight dancers.
CT16Array:
        'Try finding a CT16 FORM
        StrSQL = "SELECT * FROM Formations WHERE FormID = " & Frm & ";"
        DA1 = New OleDbDataAdapter(StrSQL, Connection)
        DA1.Fill(DSCT16, "Forms")

        FlipOK = False

        ' The starting orientation is CTFlip plus FlipCode, wrapped into 0 to 3, so 3 plus 2
        ' starts at 1.
        QTurns = CTFlip + FlipCode
        If QTurns > 3 Then QTurns = QTurns - 4
        ' Column 22 is a digit string that is searched below to set CTArr.
        CTArray = DSCT16.Tables("Forms").Rows(0).Item(22).ToString
NextCheck:
        For Diff = 1 To 8 'Clear CT8Array
            FIDancer(Diff) = 0
        Next
        For Diff = 1 To 8 'get dancer positions from CT8Array
            Tmp = DSCT16.Tables("Forms").Rows(0).Item(Diff).ToString
            ShapeFacing(Diff) = Mid(Tmp, 9, 2)
            Select Case QTurns
                Case 0
                    ' These formations are offset onto the hex grid, and each turned case mirrors
                    ' through 5400, so a stored left of 1000 gives 2000 unturned and 4400 half
                    ' turned.
                    ShapeLeft(Diff) = CInt(Mid(Tmp, 1, 4)) + 1000
                    ShapeTop(Diff) = CInt(Mid(Tmp, 5, 4)) + 1000
                Case 1
                    ShapeLeft(Diff) = CInt(Mid(Tmp, 5, 4)) + 1000
                    ShapeTop(Diff) = 5000 - CInt(Mid(Tmp, 1, 4)) + 400
                    ShapeFacing(Diff) = ShapeFacing(Diff) + 8
                    If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
                Case 2
                    ShapeLeft(Diff) = 5000 - CInt(Mid(Tmp, 1, 4)) + 400
                    ShapeTop(Diff) = 5000 - CInt(Mid(Tmp, 5, 4)) + 400
                    ShapeFacing(Diff) = ShapeFacing(Diff) + 16
                    If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
                Case 3
                    ShapeLeft(Diff) = 5000 - CInt(Mid(Tmp, 5, 4)) + 400
                    ShapeTop(Diff) = CInt(Mid(Tmp, 1, 4)) + 1000
                    ShapeFacing(Diff) = ShapeFacing(Diff) + 24
                    If ShapeFacing(Diff) > 31 Then ShapeFacing(Diff) = ShapeFacing(Diff) - 32
            End Select
            For Dx = 1 To 12
                ' No tolerance applies here, so position and facing must match exactly. FIDancer
                ' is indexed by shape slot, the reverse of the twelve-dancer search.
                If ShapeLeft(Diff) = FloorLeft(Dx) And ShapeTop(Diff) = FloorTop(Dx) Then
                    If ShapeFacing(Diff) = FloorFacing(Dx) Then 'This is the dancer
                        FIDancer(Diff) = Dx
                        ShapeIds(Dx) = Diff
                        ShDancers(Diff) = ShFacDancers(Dx) & Format(ShapeFacing(Diff), "00")
                        FoundIt(Diff) = Mid(ShDancers(Diff), 1, 1)
                        Exit For
                    End If
                End If
            Next
        Next
        'Build new array from returned info
        CTState = ""
        ' A missing dancer triggers one retry at the next quarter turn. A second miss beeps,
        ' reports the failure and exits, leaving the CT fields unchanged.
        For Diff = 1 To 8
            If FIDancer(Diff) = 0 Then
                'If we find a missing person, flip and try again.
                If FlipOK = False Then
                    QTurns += 1
                    If QTurns = 4 Then QTurns = 0
                    FlipOK = True
                    GoTo NextCheck
                Else
                    VBeep(2)
                    'We can't find the dancer. Give operator and error
                    Msg = "Could not find formation for the CT8 dancers."
                    CallMessage(1, 2, 2, "CTGetFormation", "")
                    Exit Sub
                End If
            End If
            If Diff < 5 Then
                CTState = CTState & HexGetRotNum(Mid(ShDancers(Diff), 1, 2))
            End If
            CTIndices(Diff) = FIDancer(Diff)
        Next

        ' The four CT rotation numbers replace the front of HexState, and its last two characters
        ' are kept.
        HexState = CTState & Right(HexState, 2)
        CTFlip = QTurns

        For Diff = 1 To 8
            FoundIt(0) = FoundIt(0) & FoundIt(Diff)
        Next
        For Diff = 1 To 4
            CTNameLab(Diff) = FoundIt(Diff)
        Next

        'Set Array Index code for CT8array for rotation change of flipped dancers
        CTArr = 0
        ' The facing-group pattern of the eight dancers picks a code, and CTArr becomes the first
        ' position in column 22 holding that digit, or stays 0. An unmatched pattern sets Diff
        ' to 9.
        Select Case FoundIt(0)
            Case "12121212"
                Diff = 1
            Case "21212121"
                Diff = 2
            Case "11221122"
                Diff = 5
            Case "22112211"
                Diff = 6
            Case "12211221"
                Diff = 3
            Case "21122112"
                Diff = 4
            Case Else
                Diff = 9
        End Select
        ' Each of the first six characters of column 22 is read as a digit. For example, "351246"
        ' with code 5 gives CTArr 2.
        For Dx = 1 To 6
            If CInt(Mid(CTArray, Dx, 1)) = Diff Then
                CTArr = Dx
                Exit For
            End If
        Next
        HexMode = 3
        ' Label 16's colour is reset only when no leading-on form was recorded in HexShad.
        If HexShad = 0 Then
            HexCCol(16) = 0
            HexCLab16.Background = GetColor(0)
        End If

        ' The formation used becomes CTForm before the CT actives, code and call list are rebuilt
        ' from it.
        CTForm = Frm

        CTShad = 0
        HexCTGetActives()
        CTCode = HexCTGetCode()
        ListCalls(CTForm)
        CallBlock = False
        MState = HexSetRoutine(Frm, 0)
        Exit Sub
' Every error lands here and resumes at the statement after the one that failed.
Done:
        Resume Next
    End Sub



End Class
