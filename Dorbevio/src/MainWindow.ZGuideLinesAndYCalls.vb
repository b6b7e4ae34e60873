' Draws guide lines ZLine0 to ZLine6 inside Numbers that split a square into halves or triangles.
' It also tests active shells' frame positions against matching regions and fills the YList call
' list from the Moves table. YCalls sets IsLoad while it rebuilds YList, so YList_SelectionChanged
' ignores the selection events the rebuild raises. YCalls calls ZYCalls only after the list is
' complete, because ZYCalls rewrites labels of items already in it. Labels that begin with "..."
' or with blank characters tell the selection handler not to pass an item to AddToStack. Most
' routines resume after errors, so a missing line, row or column skips that statement and the
' routine carries on.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Hides every guide line, places the shape chosen by ind, then shows only the lines that shape
    ''' used. Coordinates are 200 and 4800 for the edges and 2500 for the midpoint, all multiplied
    ''' by Fx. An ind outside 1 to 12 leaves all lines hidden.
    ''' </summary>
    Public Sub ZClick(ByVal ind As Integer)
        Dim Pt(4) As Double
        ' For example, FlowRate 9800 with Scale 0.5 gives Fx 1, so the shape spans 200 to 4800
        ' units.
        Dim Fx As Double = FlowRate / 4900 * Scale
        On Error Resume Next
        ' Hiding first matters because shapes use three, four, five or seven lines, and lines left
        ' over from a previous shape would otherwise stay visible.
        ZLineVis(0, 6, False)
        Select Case ind
            Case 1
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
            ' Vertical midline at x 2500 plus the three edges of the x 2500 to 4800 half.
            Case 2
                Pt(1) = 2500 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 2500 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 2500 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
            ' Diagonal from (200, 4800) to (4800, 200) with the y 4800 and x 4800 edges. Case 7
            ' uses the same diagonal with the y 200 and x 200 edges.
            Case 3
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
            ' Diagonal from (200, 200) to (4800, 4800) with the y 200 and x 4800 edges. Case 8
            ' pairs it with the y 4800 and x 200 edges.
            Case 4
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
            ' Same midline as case 1, closed on the y 200 to 2500 side instead.
            Case 5
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
            ' Vertical midline with the edges of the x 200 to 2500 half.
            Case 6
                Pt(1) = 2500 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 7
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 8
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 9
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 2500 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(4, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(5, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 2500 * Fx
                ZLinePos(6, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 10
                Pt(1) = 2500 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 2500 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 2500 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(3, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(4, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(5, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 2500 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(6, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 11
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(4, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(5, Pt(1), Pt(2), Pt(3), Pt(4))
            Case 12
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(0, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 200 * Fx
                ZLinePos(1, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 4800 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(2, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 4800 * Fx
                Pt(3) = 4800 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(4, Pt(1), Pt(2), Pt(3), Pt(4))
                Pt(1) = 200 * Fx
                Pt(2) = 200 * Fx
                Pt(3) = 200 * Fx
                Pt(4) = 4800 * Fx
                ZLinePos(5, Pt(1), Pt(2), Pt(3), Pt(4))
        End Select
        Select Case ind
            Case 1, 2, 5, 6
                ZLineVis(0, 3, True)
            Case 3, 4, 7, 8
                ZLineVis(0, 2, True)
            Case 9, 10
                ZLineVis(0, 6, True)
            Case 11, 12
                ZLineVis(0, 2, True)
                ZLineVis(4, 5, True)
        End Select
    End Sub

    ''' <summary>
    ''' Sets Visibility on ZLine a through ZLine z inclusive, each looked up by name in Numbers.
    ''' Mode False uses Hidden, so the lines keep their layout space instead of collapsing. A name
    ''' that is not found makes the property set fail; that step is skipped and the loop continues.
    ''' </summary>
    Private Sub ZLineVis(ByVal a As Integer, ByVal z As Integer, ByVal Mode As Boolean)
        On Error Resume Next
        Dim LN As Line
        Dim Vis As Visibility
        Select Case Mode
            Case False
                Vis = Visibility.Hidden
            Case True
                Vis = Visibility.Visible
        End Select
        For Cnt = a To z
            LN = Numbers.FindName("ZLine" & Cnt)
            LN.Visibility = Vis
        Next
    End Sub

    ''' <summary>
    ''' The parameter order is both x values, then both y values, and every call in ZClick follows
    ''' it.
    ''' </summary>
    Private Sub ZLinePos(ByVal ind As Integer, ByVal x1 As Double, ByVal x2 As Double, ByVal y1 As Double, ByVal y2 As Double)
        On Error Resume Next
        Dim LN As Line = Numbers.FindName("ZLine" & ind)
        LN.X1 = x1
        LN.X2 = x2
        LN.Y1 = y1
        LN.Y2 = y2
    End Sub

    ''' <summary>
    ''' Picks one of eight region tests from ZPlane + Index * 4; for example, ZPlane 3 with Index 1
    ''' gives test 7. Test k + 4 is the opposite of test k: 1 and 5 split on y + 300 against 2500, 2
    ''' and 6 on x + 300, 3 and 7 on x + y against 4400, and 4 and 8 on x against y. Only shells
    ''' with ShAct above 0 are tested, at position CallLen of ExFrames. The result is 0 when nothing
    ''' matches or the sum falls outside 1 to 8.
    ''' </summary>
    Private Function ZPlneCheck(ByVal Index As Integer) As Integer
        On Error Resume Next
        Index = ZPlane + (Index * 4)
        Select Case Index
            Case 1
                For Cnt = 1 To 8
                    ' With CMCall 0 the first match returns 1, and with CMCall above 0 every
                    ' matching shell is counted, up to 8. A negative CMCall enters neither branch,
                    ' so the result stays 0. A y of exactly 2200 fails both test 1 and test 5.
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 1) + 300 < 2500 Then
                        Select Case CMCall
                            Case 0
                                Return 1
                            Case Is > 0
                                ZPlneCheck = ZPlneCheck + 1
                        End Select
                    End If
                Next
            Case 2
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 0) + 300 < 2500 Then
                        Select Case CMCall
                            Case 0
                                Return 1
                            Case Is > 0
                                ZPlneCheck = ZPlneCheck + 1
                        End Select
                    End If
                Next
            Case 3
                For Cnt = 1 To 8
                    ' The two 300 offsets make this x + y < 4400. Check 7 is the mirror, giving x
                    ' + y > 4400.
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 0) + 300 + ExFrames(CallLen, Cnt, 1) + 300 < 5000 Then Return 1
                Next
            ' The 300 on both sides cancels, so this test is x < y, and x equal to y fails both
            ' test 4 and test 8. Tests 3, 4, 7 and 8 return 1 on the first match whatever CMCall
            ' is.
            Case 4
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 0) + 300 < ExFrames(CallLen, Cnt, 1) + 300 Then Return 1
                Next
            Case 5
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 1) + 300 > 2500 Then
                        Select Case CMCall
                            Case 0
                                Return 1
                            Case Is > 0
                                ZPlneCheck = ZPlneCheck + 1
                        End Select
                    End If
                Next
            Case 6
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 0) + 300 > 2500 Then
                        Select Case CMCall
                            Case 0
                                Return 1
                            Case Is > 0
                                ZPlneCheck = ZPlneCheck + 1
                        End Select
                    End If
                Next
            Case 7
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 0) + 300 + ExFrames(CallLen, Cnt, 1) + 300 > 5000 Then Return 1
                Next
            Case 8
                For Cnt = 1 To 8
                    If ShAct(Cnt) > 0 And ExFrames(CallLen, Cnt, 1) + 300 < ExFrames(CallLen, Cnt, 0) + 300 Then Return 1
                Next
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds YList from the moves of form FormID whose condition text holds a '#' code. Nothing
    ''' happens while MRun is True and MStop is False. Column 0 gives the item ID, column 1 an index
    ''' into CallArray for the label, and column 3 the condition. FromYList is reset to False here
    ''' and set True only in YList_SelectionChanged.
    ''' </summary>
    Sub YCalls(ByVal FormID As Integer)
        Dim Search As String
        Dim Ind As Integer
        Dim Cond As String
        Dim da As OleDbDataAdapter
        Dim ds As DataSet
        Dim Found As Boolean
        Dim ListPrefix As String
        Dim ID As Integer
        Dim BaseMove As String
        Dim Inst As New List(Of String)
        ds = New DataSet
        ' Any error resumes at the statement after the failing one, so a bad row or a non-numeric
        ' code skips only that step and the routine carries on to reset IsLoad.
        On Error GoTo Bypass
        FromYList = False
        If MStop = False And MRun = True Then Exit Sub
        ' Set before Clear, so the selection changes caused by clearing and refilling the list are
        ' ignored by YList_SelectionChanged.
        IsLoad = True
        YList.Items.Clear()
        YList.Background = Brushes.White
        BaseMove = "SELECT * FROM Moves WHERE FormID = " & FormID & ";"
        da = New OleDbDataAdapter(BaseMove, Connection)
        da.Fill(ds, "Moves")

        For Rw = 0 To ds.Tables("Moves").Rows.Count - 1
            ID = CInt(ds.Tables("Moves").Rows(Rw).Item(0))
            ListPrefix = "..."
            Cond = ds.Tables("Moves").Rows(Rw).Item(3).ToString
            Found = False
            ' Scanning starts at the fourth character, and each '#' is followed by a
            ' four-character code. A code starting with 100 matches on its last digit only, so
            ' 1007 matches any SymCode ending in 7. Any other code must equal SymCode. One match
            ' anywhere drops the "..." prefix. When ZMode is 2 or more, no code is compared and
            ' every listed move keeps "...".
            For Ch = 4 To Len(Cond)
                If Mid(Cond, Ch, 1) = "#" Then
                    Found = True
                    Search = Mid(Cond, Ch + 1, 4)
                    If ZMode < 2 Then
                        If Mid(Search, 1, 3) = "100" Then
                            If Right(Search, 1) = Right(SymCode, 1) Then ListPrefix = ""
                        Else
                            If CInt(Search) = SymCode Then ListPrefix = ""
                        End If
                    End If
                End If
            Next
            ' Rows with no '#' from the fourth character on are left out of the list.
            If Found = True Then
                Ind = CInt(ds.Tables("Moves").Rows(Rw).Item(1))
                BaseMove = CallArray(Ind).FullName
                ' Labels always start with '#', so after ListPrefix an entry reads either "#name"
                ' or "...#name".
                If Mid(BaseMove, 1, 1) <> "#" Then BaseMove = "#" & BaseMove
                BaseMove = ListPrefix & BaseMove
                ' The ID follows the padded label, so sorting orders entries by label and the ID
                ' can be split off again below.
                Inst.Add(BaseMove.PadRight(24) & vbTab & ID)
            End If
        Next
        Inst.Sort()
        For Rw = 0 To Inst.Count - 1
            ' The label is padded to at least 24 characters and the ID follows the last tab, so
            ' labels of any length are read back whole.
            YList.Items.Add(New ListItem(CInt(Mid(Inst(Rw), InStrRev(Inst(Rw), vbTab) + 1)), "", Trim(Mid(Inst(Rw), 1, InStrRev(Inst(Rw), vbTab) - 1))))
        Next
        ' Only in ZMode 3, and only when MForm differs from ZForm, are entries rechecked against
        ' form MForm. This runs after the list is full and while IsLoad is still True.
        If ZMode = 3 Then If MForm <> ZForm Then ZYCalls()
        IsLoad = False
        Exit Sub
' Reached only on error, because normal flow leaves at the Exit Sub above.
Bypass:
        Resume Next
    End Sub

    ''' <summary>
    ''' For each YList item, looks up the same move in form MForm and prefixes three spaces to the
    ''' label when that move is absent or none of its '#' codes matches SymCode. The matching uses
    ''' the same code rule as YCalls. Items whose first two characters are blank are skipped, so a
    ''' second pass adds no further spaces, and YList_SelectionChanged ignores prefixed items.
    ''' </summary>
    Sub ZYCalls()
        Dim Cond As String
        Dim MoveNo As Integer
        Dim Nme As String
        Dim da As OleDbDataAdapter
        Dim ds As DataSet
        Dim id As Long
        Dim ID2 As Long
        Nme = ""
        On Error GoTo Bypass
        For Rw = 0 To YList.Items.Count - 1
            Nme = CType(YList.Items(Rw), ListItem).ListItemNme
            If Trim(Mid(Nme, 1, 2)) <> "" Then
                id = CType(YList.Items(Rw), ListItem).ListItemID
                ' Int floors the quotient, which drops the form part of id.
                MoveNo = Int(id / 1000)
                ' MvID holds the move number in the thousands and the form below them. For
                ' example, id 12034 gives MoveNo 12 and, with MForm 5, looks up MvID 12005: the
                ' same move in form MForm. This assumes form numbers stay below 1000.
                ID2 = (MoveNo * 1000) + MForm
                ds = New DataSet
                Dim SQL As String = "SELECT * FROM Moves WHERE MvID = " & ID2 & ";"
                da = New OleDbDataAdapter(SQL, Connection)
                da.Fill(ds, "Moves")
                ' No row means the move does not exist in form MForm.
                If ds.Tables("Moves").Rows.Count = 0 Then
                    CType(YList.Items(Rw), ListItem).ListItemNme = "   " & Nme
                Else
                    Cond = ds.Tables("Moves").Rows(0).Item(3).ToString
                    For Ch = 4 To Len(Cond)
                        If Mid(Cond, Ch, 1) = "#" Then
                            Dim ZSearch As String = Mid(Cond, Ch + 1, 4)
                            If Mid(ZSearch, 1, 3) = "100" Then
                                ' A match jumps to Exit_line, which leaves the label unchanged and
                                ' moves on to the next item. Leaving the scan without a jump means
                                ' no code matched.
                                If Right(ZSearch, 1) = Right(SymCode, 1) Then GoTo Exit_line
                            Else
                                ' Val gives 0 for a non-numeric code, where CInt in YCalls raises
                                ' an error instead.
                                If Val(ZSearch) = SymCode Then GoTo Exit_line
                            End If
                        End If
                    Next
                    CType(YList.Items(Rw), ListItem).ListItemNme = "   " & Nme
                End If
            End If
Exit_line:
        Next
        Exit Sub
Bypass:
        Resume Next
    End Sub

    ''' <summary>
    ''' Ignores events raised while YCalls is loading and items whose first three characters are
    ''' blank or "...". With nothing selected, the CType line fails and is skipped, leaving txt
    ''' empty, so the prefix test exits. Otherwise, once ReadyToCall(True) allows it, the item's ID
    ''' and label go to AddToStack with FromYList set True.
    ''' </summary>
    Private Sub YList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles YList.SelectionChanged
        Dim txt As String
        Dim id As Integer
        txt = ""
        On Error Resume Next
        If IsLoad = True Then Exit Sub
        txt = CType(YList.SelectedItem, ListItem).ListItemNme
        If Trim(Mid(txt, 1, 3)) = "" Or Trim(Mid(txt, 1, 3)) = "..." Then Exit Sub
        If ReadyToCall(True) = False Then Exit Sub
        id = CType(YList.SelectedItem, ListItem).ListItemID
        FromYList = True
        AddToStack(id, txt)
    End Sub

    ''' <summary>
    ''' Builds one line per shell from 1 to 8, such as "(1) Z3/2-M4/1" for ZShell 3, ZPos 2, MShell
    ''' 4 and MPos 1. Each line ends in CR LF, so the result ends with a line break.
    ''' </summary>
    Private Function ZGetShells() As String
        On Error Resume Next
        ZGetShells = ""
        For Mix = 1 To 8
            ZGetShells = ZGetShells & "(" & Mix & ") Z" & ZShell(Mix) & "/" & ZPos(Mix) & "-M" & MShell(Mix) & "/" & MPos(Mix) & vbCrLf
        Next
    End Function

End Class
