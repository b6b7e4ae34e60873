' Builds the flow evaluation routines and draws the dance floor. FlowSearch turns the flow codes
' stored with each move into a list of three-move routine strings in FlowRoutines and sets FlowNum
' to -1. FlowCodes is then called once per step: it advances FlowNum, puts the chosen routine in
' Msg for Player.ModShow and calls RoutRun. DrawSquare sends drawing to the 2D floor, the 3D
' window or both, depending on FloorMode. DrawCheckers places, rotates, colours and numbers each
' dancer figure from the ExFrames and ExDancer arrays, calling SetVisibility and MarkAsActive.
' Repaint loads those arrays from the VLeft, VTop and VTag arrays.
Imports SharpGL
Imports System
Imports System.Data
Imports System.Windows
Imports System.Data.OleDb
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Imports System.Windows.Threading

Partial Class MainWindow
    Inherits Window


    Private Sub FlowSearch()

        'The purpose of this sub is to clear the table FlowCodes and to fill the list
        'FlowRoutines with all Flow codes that will generate evaluation routines.
        'The list is built from the moves of every form in the Moves table.


        Dim c As Integer    'Chk to Flow
        Dim n As Integer    'Next call in extrapol
        Dim m As Integer
        Dim z As Integer
        Dim w As Integer    'Form group
        Dim ct As Integer   'Form ID
        Dim bt As Integer   'Call ID
        Dim rc As Integer   'Form ID of the move
        Dim rb As Integer   'Call ID of the move
        Dim FlowCodeBck As New List(Of String)
        Dim RoutCode As String = ""
        Dim FlowCode As String = ""
        Dim SubCode As String = ""
        Dim Num As Long
        Dim ISql As String
        Dim Adapter As OleDbDataAdapter
        Dim Adp As OleDbDataAdapter
        Dim Mov As New DataSet
        Dim FlowCde As New DataSet
        Dim Builder As OleDbCommandBuilder

        Dim j As Integer
        Dim k As Integer

        On Error GoTo L1
        Exit Sub

        ' MsgCode is set before CallMessage so that the reply can be tested on the next lines; a
        ' reply of 1 cancels the search.
        MsgCode = FlowGet("0240021100004", "0330041200025")

        If Admin = 0 Then Exit Sub      'Exit if not Admin

        Msg = "Going to evaluate animations. This will take some time."
        Msg += vbNewLine + vbNewLine + "'FlowCodes' will be refilled!"

        CallMessage(3, 3, 1, "FlowCallSearch", "")
        If MsgCode = 1 Then Exit Sub

        'Clear the whole table
        ISql = "SELECT * FROM FlowCodes ORDER BY Sequence;"
        ' The command builder must be attached to this adapter before Update, so that it can
        ' generate the DELETE statements for the rows marked below.
        Adapter = New OleDbDataAdapter(ISql, Connection)
        Adapter.Fill(FlowCde, "Codes")
        Builder = New OleDbCommandBuilder(Adapter)

        If FlowCde.Tables("Codes").Rows.Count > 0 Then
            ' FlowCodes is not cleared

            For j = FlowCde.Tables("Codes").Rows.Count - 1 To 0 Step -1
                FlowCde.Tables("Codes").Rows(j).Delete()
            Next
            Adapter.Update(FlowCde, "Codes")
        End If

        'Fill Backup table

        ISql = "SELECT * FROM Moves WHERE CallID < 900 ORDER BY FormID;"
        Adp = New OleDbDataAdapter(ISql, Connection)
        Adp.Fill(Mov, "Moves")
        ' First pass. For each move kept by the CallArray and form-group filters, each "X" in its
        ' flow code adds a 15-character key to FlowCodeBck: characters 1-3 are the three
        ' characters at X+5, 4 is z (the digit at X+9), 5-8 are the four characters after X, 9-11
        ' the form ct, 12-14 the call bt, and 15 is c (the digit after X, minus 1).
        For j = 0 To Mov.Tables("Moves").Rows.Count - 1
            bt = Mov.Tables("Moves").Rows(j).Item(1)
            If CallArray(bt).CGroup < 3 Then
                ct = Mov.Tables("Moves").Rows(j).Item(2)
                w = GetFGroup(ct, False)
                ' Moves whose form group is 15, 17 or 50 are left out of both passes.
                If w = 15 Or w = 17 Or w = 50 Then Continue For
                FlowCode = Mov.Tables("Moves").Rows(j).Item(3).ToString
                For k = 1 To Len(FlowCode)
                    If Mid(FlowCode, k, 1) = "X" Then
                        c = CInt(Mid(FlowCode, k + 1, 1)) - 1
                        z = CInt(Mid(FlowCode, k + 9, 1))
                        ' Example: X followed by "3" gives c = 2, and form 7 with call 45 gives
                        ' the tail "0070452". This layout assumes c and z are single digits.
                        SubCode = Mid(FlowCode, k + 5, 3) + CStr(z) + Mid(FlowCode, k + 1, 4) + Format(ct, "000") + Format(bt, "000") + CStr(c)
                        Num += 1
                        FlowCodeBck.Add(SubCode)
                    End If
                Next
            End If
        Next


        ' Sorting the keys as strings groups them by their first three characters, which the
        ' second pass compares with a move's form.
        FlowCodeBck.Sort()
        Num = 0
        FlowRoutines.Clear()
        ' Second pass. For each "X" in a move's flow code, every key whose first three characters
        ' equal that move's form rc is joined with the move to make one routine.
        For j = 0 To Mov.Tables("Moves").Rows.Count - 1
            rb = Mov.Tables("Moves").Rows(j).Item(1)
            If CallArray(rb).CGroup < 3 Then
                rc = Mov.Tables("Moves").Rows(j).Item(2)
                w = GetFGroup(rc, False)
                If w = 15 Or w = 17 Or w = 50 Then Continue For
                FlowCode = Mov.Tables("Moves").Rows(j).Item(3).ToString
                For k = 1 To Len(FlowCode)
                    If Mid(FlowCode, k, 1) = "X" Then
                        n = CInt(Mid(FlowCode, k + 1, 1)) - 1
                        For m = 0 To (FlowCodeBck.Count - 1)
                            If CInt(Mid(FlowCodeBck.Item(m), 1, 3)) = rc Then
                                ' The fields are read back at fixed positions: bt from 12-14, ct
                                ' from 9-11, z from 15 and c from 4.
                                bt = CInt(Mid(FlowCodeBck.Item(m), 12, 3))
                                ct = CInt(Mid(FlowCodeBck.Item(m), 9, 3))
                                z = CInt(Mid(FlowCodeBck.Item(m), 15, 1))
                                c = CInt(Mid(FlowCodeBck.Item(m), 4, 1))
                                ' Each routine is three 19-character segments: "M", a three-digit
                                ' call, ".", a three-digit form, four code characters and
                                ' "11110F0". The third segment is "M000." plus the three
                                ' characters at X+5 plus "100011110F0", so RoutCode is 57
                                ' characters long.
                                RoutCode = "M" + Format(bt, "000") + "." + Format(ct, "000") + Mid(FlowCodeBck.Item(m), 5, 4) + "11110F0"
                                RoutCode = RoutCode + "M" + Format(rb, "000") + "." + Format(rc, "000") + Mid(FlowCode, k + 1, 4) + "11110F0"
                                RoutCode = RoutCode + "M000." + Mid(FlowCode, k + 5, 3) + "100011110F0"
                                ' The prefix selects how FlowCodes plays the entry. The entry gets
                                ' "1" (play once) when c equals n or n is 0, so a "1" after X
                                ' always gives "1". It gets "0" (play with loop numbers) when c is
                                ' 0. Any other pair adds no entry. Example: "3" after X gives n =
                                ' 2, which takes c = 2 as "1" and c = 0 as "0".
                                If c = n Or n = 0 Then
                                    FlowRoutines.Add("1" + RoutCode)
                                Else
                                    If c = 0 Then
                                        FlowRoutines.Add("0" + RoutCode)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

        Num = FlowRoutines.Count
        ' FlowNum = -1 marks the list as ready for FlowCodes; DrawSquare in floor mode 0 also only
        ' redraws the checkers while FlowNum is -1.
        FlowNum = -1
        Exit Sub

L1:
        Resume Next

    End Sub

    ''' <summary>
    ''' Plays FlowRoutines one entry per call and reports when the end of the list has been passed.
    ''' </summary>
    Sub FlowCodes()

        'Sub to Flow forms dictionary sequentially

        Dim z As Integer
        Dim ISql As String
        Dim Adapter As OleDbDataAdapter
        Dim FlowCde As New DataSet
        Dim Builder As OleDbCommandBuilder
        ' These statics keep their values between calls. _isLooping records whether the last entry
        ' played was a "0" (looping) entry.
        Static _isLooping As Boolean
        Static _lastCount, _pendingCount, _totalCount As Integer

        On Error GoTo L2
        Exit Sub

        ISql = "SELECT * FROM FlowCodes ORDER BY Sequence;"
        Adapter = New OleDbDataAdapter(ISql, Connection)
        Adapter.Fill(FlowCde, "Codes")
        Builder = New OleDbCommandBuilder(Adapter)

        ' At FlowNum 0 the table must be empty and the list non-empty. Once FlowNum passes the
        ' last index, the list is cleared and FlowNum goes back to -1.
        Select Case FlowNum
            Case 0
                If FlowCde.Tables("Codes").Rows.Count > 0 Then
                    Msg = "FlowCodes Table is not cleared!"
                    CallMessage(1, 2, 2, "FlowCodes", "")
                    Exit Sub
                Else
                    If FlowRoutines.Count = 0 Then
                        Msg = "No routines saved!"
                        CallMessage(1, 2, 2, "FlowCodes", "")
                        Exit Sub
                    End If
                End If
            Case Is > FlowRoutines.Count - 1
                FlowRoutines.Clear()
                FlowNum = 0
                Msg = "FlowCodes Table has been updated."
                CallMessage(1, 2, 2, "FlowCodes", "")
                FlowNum = -1
                Exit Sub
        End Select

        ' MsgCode 999 after a looping entry jumps straight to L33, replaying the same entry
        ' without advancing FlowNum or resetting MsgCode. Any other value moves on to the next
        ' entry.
        Select Case MsgCode
            Case 999
                If _isLooping = False Then
                    _lastCount += 1
                Else
                    GoTo L33
                End If
            Case Is > 80
                _pendingCount += 1
        End Select

        FlowNum += 1
        _totalCount += 1
        MsgCode = 0

L33:

        ' The first character is the play prefix written by FlowSearch; Msg gets the routine code
        ' without it.
        Select Case Mid(FlowRoutines(FlowNum), 1, 1)
            Case "1"    'Only execute once the Flow sequence
                _isLooping = False
                Msg = Mid(FlowRoutines.Item(FlowNum), 2)
                Player.ModShow(0)
            Case "0"    'Execute the sequence to exhaustion by changing the loop number in the code

                _isLooping = True
                For z = 2 To 7
                    ' Character 10 of the entry is character 9 of the routine code. That is the
                    ' first of the four characters copied after "M" + call + "." + form in the
                    ' first segment, i.e. the digit that followed X in the flow code. It is
                    ' rewritten with 2 through 7, and each version is shown, and the entry in the
                    ' list keeps the last value, 7.
                    Mid(FlowRoutines(FlowNum), 10, 1) = CStr(z)
                    Msg = Mid(FlowRoutines(FlowNum), 2)
                    Player.ModShow(0)
                Next
        End Select

        ' RoutRun runs once per call, after the Msg and ModShow steps of the selected case.
        RoutRun()

        Exit Sub

L2:
        Resume Next

    End Sub

    ''' <summary>
    ''' Chooses the drawing target for the current FloorMode: 0 draws the 2D checkers, but only
    ''' while no flow run is active; 1 draws the 3D square; 2 and 3 add a copy of GrdFloor when the
    ''' 3D window is visible; 4 draws both views; 5 draws nothing.
    ''' </summary>
    Sub DrawSquare()

        On Error Resume Next

        Select Case FloorMode
            Case 0 'Floor mode 1
                If FlowNum = -1 Then _
                    DrawCheckers()
            Case 1 'Floor mode 2
                DDDSquare()
            Case 2 'Floor mode 1 with DDD
                DrawCheckers()
                If DDDWindow.Visibility = Visibility.Visible Then
                    CopyGrid("GrdFloor", 1, True)
                End If
            Case 3 'Floor mode 2 with DDD
                DDDSquare()
                If DDDWindow.Visibility = Visibility.Visible Then
                    CopyGrid("GrdFloor", 1, True)
                End If

            Case 4
                DrawCheckers()
                DDDWindow.DDDSquare()


            Case 5
        End Select

    End Sub

    Sub DrawCheckers()

        'Positions every dancer in the square according to the corresponding EX array
        'and shows the colour, orientation and number of every dancer.


        Dim m As Integer    'Boys counter
        Dim p As Integer    'Girls counter
        Dim I As Integer    'dancer
        Dim T As Double     'Orientation angle
        Dim c As Integer    'Colour of the dancer
        Dim Dc As Integer   'Dancer code
        Dim Sx As Integer   '1-Boys 2-Girls
        Dim Sf As Integer   'Position in Split Line code
        Dim Lt As Integer   'Left of dancer between frames
        Dim Tp As Integer   'Top of dancer between frames
        Dim Px As Integer   'Left of dancer's image
        Dim Py As Integer   'Top of dancer's image
        Dim Fp As Integer   'Previous frame
        Dim Fg As Integer   'Next frame
        Dim Fr As Integer   'Present frame
        Dim Hd As Integer   'Number shown on the dancer
        Dim Sp As String    'Specification code for Split Line
        Dim LBorder As Border
        Dim Fig As Double   'Flow scale factor
        Dim Crc As Shapes.Rectangle
        Dim Txt As String

        Sp = ""
        Txt = ""
        LBorder = Nothing
        Crc = Nothing

        On Error Resume Next

        If WinLoaded = False Then Exit Sub
        If DcNum = 8 Then
            ' Fig converts floor coordinates to canvas pixels, and eight-dancer squares use a
            ' larger factor. Each coordinate is offset by 300 before scaling, so x = 0 maps to 300
            ' * Fig.
            Fig = FlowRate / 4900 * Scale
        Else
            Fig = FlowRate / 7000 * Scale
        End If

        If RMode = 0 Then
            ' Only the first step resets figure visibility; SetVisibility also skips the work when
            ' DView has not changed.
            If CStep = 0 Then SetVisibility(False)

            If Not CStep >= 2 And Not HexMode = -1 Then _
                HexCTOutline((HexMode = 2 Or HexMode = 3))
        End If

        If CPMode = True Or ChkHeadsOnly.IsChecked = True Then CPVisibility(0, 0, "NONE")

        For I = 1 To DcNum
            ' On intermediate steps with ExIterate = 2, each dancer is drawn halfway between the
            ' previous and the current step, which doubles the number of drawn frames.
            If CStep > 0 And ExIterate = 2 And Not CrtMode = 13 And Not CStep = CallLen Then
                Lt = CInt((ExFrames(CStep, I, 0) + ExFrames(CStep - 1, I, 0)) / 2)
                Tp = CInt((ExFrames(CStep, I, 1) + ExFrames(CStep - 1, I, 1)) / 2)
                Px = CInt((Lt + 300) * Fig)
                Py = CInt((Tp + 300) * Fig)
                Fp = ExFrames(CStep - 1, I, 2)
                Fg = ExFrames(CStep, I, 2)
                ' Orientation frames run on a 32-step circle, so the midpoint must take the short
                ' way round. Neighbouring frames keep the previous frame. Gaps of 16 or more add
                ' 32 before halving. Example: Fp 26 and Fg 4 give (26 + 4 + 32) / 2 = 31, while Fp
                ' 2 and Fg 6 give 4.
                Select Case Fg - Fp
                    Case -1 To 1
                        Fr = Fp
                    Case Else
                        If Fg > Fp Then
                            If Fg - Fp < 16 Then
                                Fr = Int((Fp + Fg) / 2)
                            Else
                                Fr = Int((Fp + Fg + 32) / 2)
                            End If
                        Else
                            If Fp - Fg < 16 Then
                                Fr = Int((Fp + Fg) / 2)

                            Else
                                Fr = Int((Fp + Fg + 32) / 2)
                            End If
                        End If
                End Select

            Else    'Whenever CStep = 0, CrtMode = 13 or last Step of animation
                Px = CInt((ExFrames(CStep, I, 0) + 300) * Fig)
                Py = CInt((ExFrames(CStep, I, 1) + 300) * Fig)
                Fr = ExFrames(CStep, I, 2)
            End If

            ' A dancer code has the sex in the tens digit (1 or 2) and the number in the units
            ' digit. Code 0 stops the draw, leaving the remaining dancers where they were.
            Dc = ExDancer(I)

            If Dc = 0 Then
                VBeep(1)
                Exit Sub
            End If

            ' Example: frame 8 gives -90 degrees. A frame of 32 or more gives an angle past -360,
            ' which draws the same as the frame less 32.
            T = Fr / 32 * (-360)    'Minus added for clockwise conventional plan rotation

            If ChkColBW.IsChecked = True Then
                c = ICol(0)
            Else
                ' Boy n takes ICol(2n - 1) and girl n takes ICol(2n). Any other code keeps the
                ' colour left in c from the previous dancer.
                Select Case Dc
                    Case 11    'Boy1
                        c = ICol(1)
                    Case 21    'Girl1
                        c = ICol(2)
                    Case 12    'Boy2
                        c = ICol(3)
                    Case 22    'Girl2
                        c = ICol(4)
                    Case 13    'Boy3
                        c = ICol(5)
                    Case 23    'Girl3
                        c = ICol(6)
                    Case 14    'Boy4
                        c = ICol(7)
                    Case 24    'Girl4
                        c = ICol(8)
                    Case 15    'Boy5
                        c = ICol(9)
                    Case 25    'Girl5
                        c = ICol(10)
                    Case 16
                        c = ICol(11)
                    Case 26
                        c = ICol(12)
                End Select
            End If
            If SPLMode = True Then
                ' In split-line mode the second character of ActCode selects a specification
                ' string. The dancers listed at characters 12, 15, 18 and 21 get colour 1 in
                ' black-and-white mode or colour 0 otherwise.
                Select Case Mid(ActCode, 2, 1)
                    Case "3"
                        Sp = SPLEnds
                    Case "4"
                        Sp = SplitCodeStart
                End Select
                If Sp <> "" Then
                    For Sf = 12 To 21 Step 3
                        If CInt(Mid(Sp, Sf, 2)) = Dc Then
                            If ChkColBW.IsChecked = True Then
                                c = 1
                            Else
                                c = 0   'New colour
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If


            'Show dancer

            Select Case DView
                ' DView 5 draws everyone as boys and DView 6 draws everyone as girls; lower views
                ' take the sex from the dancer code.
                Case Is < 5
                    Sx = Int(Dc / 10)        '1-Boys 2-Girls
                Case 5
                    Sx = 1
                Case 6
                    Sx = 2
            End Select

            Select Case Sx      'Visibility
                Case 1
                    ' m and p count boys and girls in ExDancer order, so Boy k, Rec k, Girl k and
                    ' Circ k belong to the k-th dancer of that sex, not to dancer number k.
                    m += 1
                    If ChkHeadsOnly.IsChecked = True Or CPMode = True Then
                        Select Case ExDancer(I)
                            Case 11, 13
                                CPVisibility(m, 1, "IND")
                        End Select
                    End If
                    LBorder = CType(Floor.FindName("Boy" + CStr(m)), Border)
                    Crc = CType(Floor.FindName("Rec" + CStr(m)), Shapes.Rectangle)
                Case 2
                    p += 1
                    If ChkHeadsOnly.IsChecked = True Or CPMode = True Then
                        Select Case ExDancer(I)
                            Case 21, 23
                                CPVisibility(p, 2, "IND")
                        End Select
                    End If
                    LBorder = CType(Floor.FindName("Girl" + CStr(p)), Border)
                    Crc = CType(Floor.FindName("Circ" + CStr(p)), Shapes.Rectangle)
            End Select

            ' The Tag holds the dancer code drawn in this border.
            LBorder.Tag = CStr(Dc)

            If DcNum = 8 Then
                LBorder.Width = 36 * Scale
                LBorder.Height = 36 * Scale
                Crc.Width = 25 * Scale
                Crc.Height = 25 * Scale
            Else
                LBorder.Width = 30 * Scale
                LBorder.Height = 30 * Scale
                Crc.Width = 21 * Scale
                Crc.Height = 21 * Scale
            End If
            Canvas.SetLeft(LBorder, Px - (LBorder.Width / 2))
            Canvas.SetTop(LBorder, Py - (LBorder.Height / 2))
            ' Both rotation centres use half the width, which is the centre only because width and
            ' height are always set equal.
            LBorder.RenderTransform = New Media.RotateTransform(T, LBorder.Width * 0.5, LBorder.Width * 0.5)

            Crc.Fill = GetColor(c)
            Canvas.SetLeft(Crc, Px - (Crc.Width / 2))
            Canvas.SetTop(Crc, Py - (Crc.Height / 2))
            If Sx = 1 Then _
                Crc.RenderTransform = New Media.RotateTransform(T, Crc.Width * 0.5, Crc.Width * 0.5)


            'Show dancer text
            Dim Num = CType(Numbers.FindName("Num" + CStr(Dc)), Label)

            If IsNothing(Num) Then
                VBeep(1)
                Exit Sub
            End If

            If CStep = 0 And Not CrtMode = 13 Then
                If ChkColNumbers.IsChecked = True Then
                    If DView < 5 Then
                        ' Hd is the dancer's units digit. In hex mode it is renumbered 2→3, 3→4,
                        ' 4→6, 5→2 and 6→5, while 1 stays 1.
                        Hd = CInt(Mid(CStr(Dc), 2, 1))

                        If HexMode > -1 Then
                            Select Case Hd
                                Case 2, 3
                                    Hd += 1
                                Case 4
                                    Hd = 6
                                Case 5
                                    Hd = 2
                                Case 6
                                    Hd = 5
                            End Select
                        End If

                        Num.Content = CStr(Hd)

                    Else
                        ' In DView 5 or 6 the label shows its existing Tag. On the next line this
                        ' method sets the Tag to the dancer's slot index I.
                        Num.Content = Num.Tag.ToString
                    End If
                Else
                    Num.Content = ""
                End If
                Num.Tag = CStr(I)
            End If

            If DcNum = 8 Then
                Num.FontSize = Fix(14 * Scale)
                Num.Width = 45 * Scale
                Num.Height = 45 * Scale
            Else
                Num.FontSize = Fix(11 * Scale)
                Num.Width = 36 * Scale
                Num.Height = 36 * Scale
            End If

            Canvas.SetLeft(Num, Px - (Num.Width * 0.5))
            ' The 0.55 factor puts the number slightly above the figure's centre.
            Canvas.SetTop(Num, Py - (Num.Height * 0.55))


        Next

        'Handle mark conditions before exiting
        If CStep > 0 And CStep = CallLen Then
            If FloorMode = 2 Or FloorMode = 3 Then
                If DDDWindow.Visibility = Visibility.Visible Then
                    ViewTimer.Interval = New TimeSpan(0, 0, 0, 0, 50)
                    ViewTimer.Start()
                End If
            End If
        End If

        'Light up mark on list of not yet marked in Marked Calls Sequence

        If CrtMode = 13 Then        'Remark animation
            MarkAsActive(True)
        Else                        'Any other animation
            If CStep < 1 And MRun = False And ChkColMark.IsChecked = True Then
                MarkAsActive(True)
            Else
                If ActMark(0) = 1 Then _
                    MarkAsActive(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the number labels and sets which boy and girl figures are visible for the current
    ''' DView.
    ''' </summary>
    Private Sub SetVisibility(ByVal Reset As Boolean)

        Static _lastDView As Integer
        On Error Resume Next


        ' _lastDView caches the DView last applied, so figure visibility is only redone when the
        ' view changes.
        If Reset = True Then _
            _lastDView = 0    'This is done once at early animation


        If _lastDView = 0 Then
            Num11.Visibility = Visibility.Visible
            Num21.Visibility = Visibility.Visible
            Num12.Visibility = Visibility.Visible
            Num22.Visibility = Visibility.Visible
            Num13.Visibility = Visibility.Visible
            Num23.Visibility = Visibility.Visible
            Num14.Visibility = Visibility.Visible
            Num24.Visibility = Visibility.Visible
            ' Labels for dancers 5 and 6 are shown only in hex mode.
            If HexMode > -1 Then
                Num15.Visibility = Visibility.Visible
                Num25.Visibility = Visibility.Visible
                Num16.Visibility = Visibility.Visible
                Num26.Visibility = Visibility.Visible
            Else
                Num15.Visibility = Visibility.Hidden
                Num25.Visibility = Visibility.Hidden
                Num16.Visibility = Visibility.Hidden
                Num26.Visibility = Visibility.Hidden
            End If
        End If


        If Not _lastDView = DView Then


            Dim JBorder As Border
            Dim JBorder1 As Border
            Dim Cir As Shapes.Rectangle
            Dim Cir1 As Shapes.Rectangle
            Dim Gdc As Integer

            For I = 1 To 12
                JBorder = CType(GrdFloor.FindName("Boy" + CStr(I)), Border)
                JBorder1 = CType(GrdFloor.FindName("Girl" + CStr(I)), Border)

                Select Case DView
                    Case Is < 5
                        ' Per sex, views below 5 show 4 figures for eight dancers and 6 otherwise;
                        ' the single-sex views 5 and 6 show DcNum figures of that sex.
                        If DcNum = 8 Then Gdc = 4 Else Gdc = 6
                    Case Else
                        Gdc = DcNum
                End Select

                If I <= Gdc And Not DView = 6 Then
                    JBorder.Visibility = Visibility.Visible
                    Cir = CType(GrdFloor.FindName("Rec" + CStr(I)), Shapes.Rectangle)
                    Cir.Visibility = Visibility.Visible
                Else
                    JBorder.Visibility = Visibility.Hidden
                    Cir = CType(GrdFloor.FindName("Rec" + CStr(I)), Shapes.Rectangle)
                    Cir.Visibility = Visibility.Hidden
                End If

                If I <= Gdc And Not DView = 5 Then
                    JBorder1.Visibility = Visibility.Visible
                    Cir1 = CType(GrdFloor.FindName("Circ" + CStr(I)), Shapes.Rectangle)
                    Cir1.Visibility = Visibility.Visible
                Else
                    JBorder1.Visibility = Visibility.Hidden
                    Cir1 = CType(GrdFloor.FindName("Circ" + CStr(I)), Shapes.Rectangle)
                    Cir1.Visibility = Visibility.Hidden
                End If
            Next
            _lastDView = DView
        End If

    End Sub

    ''' <summary>
    ''' Sets ActMark(0) to record whether marks are lit, then gives each dancer's number label a
    ''' border colour taken from ActMark.
    ''' </summary>
    Private Sub MarkAsActive(ByVal Mark As Boolean)

        On Error Resume Next

        'This sub highlights marks in the sequence on every animation.
        'It takes check from marks every time it is called
        'When false highlights none


        If Mark = True And MRun = True Then Exit Sub
        ' VTag(1) = 0 means no dancer data is loaded yet, so no label can be found.
        If VTag(1) = 0 Then Exit Sub    '2018.07.10 added to avoid Num1 error on start

        If Mark = True Then
            ActMark(0) = 1
        Else
            ActMark(0) = 0
        End If

        'Lights the marks on list

        Dim Max As Integer
        Dim Num As String
        Dim J As Integer
        Dim K As Integer
        Dim Lbx As Label

        Select Case HexMode
            Case -1
                Max = 8
            Case Else
                Max = 12
        End Select


        For J = 1 To Max
            ' The first two characters of VTag give the dancer code; e.g. 2107 points to label
            ' Num21.
            Num = Mid(CStr(VTag(J)), 1, 2)
            If Val(Num) > 0 Then
                Lbx = CType(Numbers.FindName("Num" + Num), Label)
                If Not IsNothing(Lbx) Then
                    ' J is folded into 1..Max/2, so with Max = 8 slots 1 and 5 share ActMark(1).
                    If J < CInt(Max / 2) + 1 Then
                        K = J
                    Else
                        K = J - CInt(Max / 2)
                    End If
                    If CrtMode = 13 Or ChkHeadsOnly.IsChecked = True Then
                        'For remarks and on heads mode only
                        Lbx.BorderBrush = Brushes.Gray
                    Else
                        ' ActMark value 1 gives gray and value 2 gives salmon. Other positive
                        ' values leave the border unchanged, and an unlit state clears it to
                        ' transparent.
                        If (Mark = True And ActMark(K) > 0) And ChkColMark.IsChecked = True Then
                            Select Case ActMark(K)
                                Case 1
                                    Lbx.BorderBrush = Brushes.Gray
                                Case 2
                                    Lbx.BorderBrush = Brushes.Salmon
                            End Select
                        Else
                            Lbx.BorderBrush = Brushes.Transparent
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds step 0 of the animation arrays from the VLeft, VTop and VTag arrays and redraws the
    ''' floor.
    ''' </summary>
    Private Sub Repaint()

        On Error Resume Next

        'Call repaint from VTag array. Could be modified according to desired repaintment.

        Dim I As Integer

        For I = 1 To DcNum
            ExFrames(0, I, 0) = VLeft(I)
            ExFrames(0, I, 1) = VTop(I)
            ' VTag packs dancer code times 100 plus frame; e.g. 1405 gives dancer 14 facing frame
            ' 5.
            ExDancer(I) = CInt(Int(VTag(I) / 100))
            ExFrames(0, I, 2) = VTag(I) - (ExDancer(I) * 100)
        Next

        ' With CStep 0 and CallLen 1, DrawCheckers reads ExFrames(0, ...) directly without
        ' interpolating.
        CallLen = 1
        CStep = 0
        Exec = 13
        DrawSquare()

    End Sub

    Sub SyncDrawScroll()

        On Error Resume Next

        ' Immune is True only while DrawScroll takes its value from the 3D window's scroll bar and
        ' is reset straight after; IsDraw stays True.
        IsDraw = True
        Immune = True
        DrawScroll.Value = DDDWindow.DDDScroll.Value
        Immune = False

    End Sub

    Private Sub DrawScroll_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles DrawScroll.IsEnabledChanged

        On Error Resume Next

        ' Keeps the 3D window's scroll bar enabled exactly when DrawScroll is.
        DDDWindow.DDDScroll.IsEnabled = DrawScroll.IsEnabled

    End Sub

End Class
