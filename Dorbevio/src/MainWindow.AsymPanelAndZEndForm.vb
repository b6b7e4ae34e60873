' Tests and switches the main window's asymmetric-panel and ending-formation state, using shared
' arrays such as ExFrames, VTag, VLeft and VTop. ZCrossed replays a move string through the
' ExMacro parsers into ExFrames and reports whether any frame it produces lies past a boundary
' chosen by ZMode and ZPlane. YOpen changes the panel mode, calls GenderOn to hide or show the
' labels tied to ActCol entries 11, 12 and 17, and recolours the region and row labels. ZEndForm
' compares the current dancer positions with each stored formation under up to four quarter-turn
' rotations and, on a full match, seeds frame 0 of ExFrames and starts execution through ExStart.
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.SceneGraph.Quadrics
Imports SharpGL.SceneGraph.Assets
Imports System.Data.OleDb
Imports System.Speech.Synthesis
Imports System.Windows.Interop
Imports System.Windows.Visibility
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True as soon as a replayed frame of a flagged position's dancer crosses the boundary
    ''' line; code holds four position flags, three more characters, then the move tokens.
    ''' </summary>
    Private Function ZCrossed(code As String) As Boolean
        Dim D As Integer, ExCount As Integer, Lim As Integer
        Dim temp As String, Chunk As String
        Dim X As String
        Dim i As Integer, i2 As Integer, IsMoved As Boolean, Num As Integer, Fnd As Integer
        Dim c2 As Integer
        Dim L As Integer
        Dim Y As Integer, Z As Integer, Pos As Integer

        temp = ""
        On Error GoTo jmp1
        temp = Mid(code, 1, 4)
        ' Any four-character prefix above 4000 returns False before any shared state is touched.
        If CInt(temp) > 4000 Then Return False
        D = Mid(code, 5, 3)
        code = Mid(code, 8)
        CPair = ""

        ' ShellAct slots 1 to 8 are cleared and only slot 0 is left True before the macros run.
        For Z = 1 To 8
            ShellAct(Z) = False
        Next Z
        ShellAct(0) = True

        ' Lim picks the boundary test below; for example ZMode 2 with ZPlane 1 gives Lim 5, so
        ' Case 4 (y greater than 3000) applies.
        If ZMode = 2 Then
            Lim = ZPlane + 4
        Else
            Lim = ZPlane
        End If

        For Pos = 1 To 4
            ' Each of the four prefix characters flags one position; "0101" checks only positions
            ' 2 and 4.
            If Mid(temp, Pos, 1) = "1" Then
                Z = 0
                ' The shell is looked up at Pos first and then at Pos + 4, in the M arrays for
                ' ZMode 2 and the Z arrays otherwise; Z stays 0 when neither slot is found.
                If ZMode = 2 Then
                    For Y = 1 To 8
                        If MPos(Y) = Pos Then
                            Z = MShell(Y)
                            Exit For
                        End If
                    Next Y
                    If Z = 0 Then
                        For Y = 1 To 8
                            If MPos(Y) = Pos + 4 Then
                                Z = MShell(Y)
                                Exit For
                            End If
                        Next Y
                    End If
                Else
                    For Y = 1 To 8
                        If ZPos(Y) = Pos Then
                            Z = ZShell(Y)
                            Exit For
                        End If
                    Next Y
                    If Z = 0 Then
                        For Y = 1 To 8
                            If ZPos(Y) = Pos + 4 Then
                                Z = ZShell(Y)
                                Exit For
                            End If
                        Next Y
                    End If
                End If
                If Z > 0 Then
                    ' Turns the shell number into the dancer index whose VTag, divided by 100 and
                    ' truncated, equals it.
                    For Y = 1 To 8
                        If CInt(Int(VTag(Y) / 100)) = Z Then
                            Z = Y
                            Exit For
                        End If
                    Next Y
                    ' Only second index 0 of frames 0 to 272 is reset, so the macros start from a
                    ' clean track with tag -1.
                    For Y = 0 To 272
                        ExFrames(Y, 0, 0) = 0
                        ExFrames(Y, 0, 1) = 0
                        ExFrames(Y, 0, 2) = -1
                    Next Y
                    ' Frame 0 is the dancer's current x, y and the third and fourth characters of
                    ' its tag; the crossing test below skips it.
                    ExFrames(0, 0, 0) = VLeft(Z)
                    ExFrames(0, 0, 1) = VTop(Z)
                    ExFrames(0, 0, 2) = Mid(VTag(Z), 3, 2)
                    Num = 0
                    L = Len(code)
                    ' Each token letter has a fixed length (P 4, T 6, L 14, R 16, S 5, H 15, I 16)
                    ' and c2 is moved to the token's last character because Next adds one; any
                    ' other character is stepped over singly.
                    For c2 = 1 To L
                        X = Mid(code, c2, 1)
                        Select Case X
                            Case "P"
                                Chunk = Mid(code, c2, 4)
                                Num = ExMacroP(Chunk, Num)
                                c2 = c2 + 3
                            Case "T"
                                Chunk = Mid(code, c2, 6)
                                Num = ExMacroT(Chunk, Num)
                                c2 = c2 + 5
                            Case "L"
                                Chunk = Mid(code, c2, 14)
                                Num = ExMacroL(Chunk, Num)
                                c2 = c2 + 13
                            Case "R"
                                Chunk = Mid(code, c2, 16)
                                Num = ExMacroR(Chunk, Num)
                                c2 = c2 + 15
                            Case "S"
                                Chunk = Mid(code, c2, 5)
                                Num = ExMacroS(Chunk, Num)
                                c2 = c2 + 4
                            Case "H"
                                Chunk = Mid(code, c2, 15)
                                Num = ExMacroH(Chunk, Num)
                                c2 = c2 + 14
                            Case "C"
                                ' A C token is 17 characters when its fourth character is "*" and
                                ' 6 otherwise, so the skip uses Len(Chunk).
                                If Mid(code, c2 + 3, 1) = "*" Then
                                    Chunk = Mid(code, c2, 17)
                                Else
                                    Chunk = Mid(code, c2, 6)
                                End If
                                Num = ExMacroC(Chunk, Num)
                                c2 = c2 + Len(Chunk) - 1
                            Case "I"
                                Chunk = Mid(code, c2, 16)
                                Num = ExMacroZ(Chunk, Num)
                                c2 = c2 + 15
                        End Select
                    Next c2
                End If
                ' Frames Num - 1 down to 1 are tested, where Num is the count returned by the last
                ' macro; the first frame past the line ends the whole call with True.
                For c2 = Num - 1 To 1 Step -1
                    ' With x in index 0 and y in index 1, the cases mean y < 2000, x < 2000, x + y
                    ' < 4000, x < y, y > 3000, x > 3000, x + y > 6000 and y < x.
                    Select Case Lim - 1
                        Case 0
                            If ExFrames(c2, 0, 1) + 500 < 2500 Then Return True
                        Case 1
                            If ExFrames(c2, 0, 0) + 500 < 2500 Then Return True
                        Case 2
                            If ExFrames(c2, 0, 0) + 500 + ExFrames(c2, 0, 1) + 500 < 5000 Then Return True
                        Case 3
                            If ExFrames(c2, 0, 0) + 500 < ExFrames(c2, 0, 1) + 500 Then Return True
                        Case 4
                            If ExFrames(c2, 0, 1) - 500 > 2500 Then Return True
                        Case 5
                            If ExFrames(c2, 0, 0) - 500 > 2500 Then Return True
                        Case 6
                            If ExFrames(c2, 0, 0) - 500 + ExFrames(c2, 0, 1) - 500 > 5000 Then Return True
                        Case 7
                            If ExFrames(c2, 0, 1) + 500 < ExFrames(c2, 0, 0) + 500 Then Return True
                    End Select
                Next c2
            End If
        Next Pos
        Return False
' Any runtime error, such as a non-numeric prefix in CInt, resumes at the statement after the
' failing one instead of leaving the function.
jmp1:
        Resume Next
    End Function
    ''' <summary>
    ''' Returns True only when the call flips YBlock: modes 0, 1 and 4 clear it, every other mode
    ''' sets it.
    ''' </summary>
    Private Function YOpen(Mode As Integer) As Boolean
        Dim i As Integer
        Dim Lab As Label

        On Error GoTo jmp1
        ' CrtMode is Mode + 5 capped at 9, so Mode 3 gives 8 and Mode 5 gives 9, while Mode 0 or
        ' less gives 0.
        If Mode > 0 Then CrtMode = Mode + 5 Else CrtMode = 0
        If CrtMode > 9 Then CrtMode = 9
        If Mode > 0 Then YZMCheck.IsChecked = False

        Select Case Mode
            Case 0, 1, 4
                Call GenderOn(True)
                If YBlock = True Then
                    YOpen = True
                    YBlock = False
                End If
            Case Else
                Call GenderOn(False)
                If YBlock = False Then
                    YOpen = True
                    YBlock = True
                End If
        End Select

        Select Case Mode
            ' Mode 0 hides the panel, resets shadows and Z state and leaves before any label is
            ' recoloured.
            Case 0
                StatusLabel0.Visibility = Hidden
                StatusLabel5.Visibility = Hidden
                GrdAsym.Visibility = Hidden
                Call GetShadows("")
                Call ZReset()
                CallBlock = False
                Exec = 0
                Exit Function
            Case 1, 2, 3
                ' The bridge reset and "O" shadows run only when the panel goes from hidden to
                ' shown, not on each switch among modes 1 to 3.
                If GrdAsym.Visibility = Hidden Then
                    YBridgeSet(0)
                    GrdAsym.Visibility = Visible
                    Call GetShadows("O")
                End If
        End Select

        ' IsLoad is True only while the list is being cleared.
        IsLoad = True
        YList.Items.Clear()
        IsLoad = False

        If Mode < 4 Then
            RegionLabel0.Background = GetColor(1)
            RegionLabel1.Background = GetColor(1)
            RegionLabel2.Background = GetColor(1)

            ' Highlights the region for the mode, so Mode 1 lights RegionLabel0 and Mode 3 lights
            ' RegionLabel2.
            Lab = GrdAsym.FindName("RegionLabel" & Mode - 1)
            Lab.Background = GetColor(2)
            YActLab0.Background = GetColor(2)

            For i = 1 To 8
                Lab = GrdAsym.FindName("YActLab" & i)
                Lab.Background = GetColor(1)
            Next i
        End If

        ' All twelve YBLab labels go to colour 0 first, then mode 2 lights 1 to 8 and mode 3
        ' lights 9 to 12.
        For i = 1 To 12
            Lab = GrdAsym.FindName("YBLab" & i)
            Lab.Background = GetColor(0)
        Next i

        Select Case Mode
            Case 2
                For i = 1 To 6
                    Lab = GrdFasr.FindName("RowLabel" & i)
                    Lab.Background = GetColor(0)
                Next i
                For i = 1 To 8
                    Lab = GrdAsym.FindName("YBLab" & i)
                    Lab.Background = GetColor(1)
                Next i
            Case 3
                For i = 1 To 6
                    Lab = GrdFasr.FindName("RowLabel" & i)
                    Lab.Background = GetColor(0)
                Next i
                For i = 9 To 12
                    Lab = GrdAsym.FindName("YBLab" & i)
                    Lab.Background = GetColor(1)
                Next i
            Case 4 To 6
                For i = 0 To 2
                    Lab = GrdAsym.FindName("RegionLabel" & i)
                    Lab.Background = GetColor(0)
                Next i
        End Select
        Exit Function
' A missing label from FindName raises on Background and is skipped by resuming at the next
' statement.
jmp1:
        Resume Next
    End Function
    Private Sub GenderOn(Mode As Boolean)
        On Error Resume Next

        Select Case Mode
            Case False
                ActiveLabel11.Visibility = Hidden
                ' A label in state 2 is dropped back to 1 and the third character of ActCode is
                ' set to "0"; either label can do this.
                If ActCol(11) = 2 Then
                    ActCol(11) = 1
                    Mid(ActCode, 3, 1) = "0"
                End If

                ActiveLabel12.Visibility = Hidden
                If ActCol(12) = 2 Then
                    ActCol(12) = 1
                    Mid(ActCode, 3, 1) = "0"
                End If

                ActiveLabel17.Visibility = Hidden
                ' ActCol(17) is set to 1 whatever its earlier value.
                ActCol(17) = 1

                ControlLabel168.Visibility = Hidden
                ControlLabel5.Visibility = Hidden
                ControlLabel171.Visibility = Hidden

                ActiveLabel11.Background = GetColor(1)
                ActiveLabel12.Background = GetColor(1)
                ActiveLabel15.Background = GetColor(1)
                ActiveLabel16.Background = GetColor(1)
                ActiveLabel17.Background = GetColor(1)
            ' Showing does not restore ActCol values or backgrounds cleared by the hide branch.
            Case True
                ActiveLabel11.Visibility = Visible
                ActiveLabel12.Visibility = Visible
                ActiveLabel17.Visibility = Visible

                ControlLabel168.Visibility = Visible
                ControlLabel5.Visibility = Visible
                ControlLabel171.Visibility = Visible

                RowLabel1.Visibility = Visible
                RowLabel2.Visibility = Visible
                RowLabel3.Visibility = Visible
                RowLabel4.Visibility = Visible
                RowLabel5.Visibility = Visible
                RowLabel6.Visibility = Visible
        End Select
    End Sub
    ''' <summary>
    ''' Returns True and starts execution from the matched formation when all eight dancers stand
    ''' exactly on one stored formation; otherwise returns False and changes nothing.
    ''' </summary>
    Private Function ZEndForm() As Boolean
        Dim Da As OleDb.OleDbDataAdapter, Ds As DataSet
        Dim Pos, FirstPos, k, k2 As Integer
        Dim EndF As Integer, i As Integer, i2 As Integer, i3 As Integer
        Dim EndX(8) As Integer, EndY(8) As Integer, ActX() As Integer, ActY() As Integer
        Dim CheckSet As Boolean, FmRot(8) As Integer, temp As String, MatchCnt As Integer, Got As Integer, VarPos(8) As Integer
        Dim Prec As Integer, CheckStr As String, SQL As String

        ActX = New Integer(8) {}
        ActY = New Integer(8) {}
        Ds = New DataSet
        On Error GoTo jmp1

        ' Rows with FGroup 50 are never candidates.
        SQL = "SELECT * FROM Formations WHERE FGroup <> 50"
        Da = New OleDbDataAdapter(SQL, Connection)
        Da.Fill(Ds, "Forms")

        ' FirstPos is the rotation in quarter turns; rotations 2 and 3 are tried only for rows
        ' whose column 33 is nonzero.
        For FirstPos = 0 To 3
            For k = 0 To Ds.Tables("Forms").Rows.Count - 1
                If FirstPos > 1 And CInt(Ds.Tables("Forms").Rows(k).Item(33)) = 0 Then Continue For

                EndF = Ds.Tables("Forms").Rows(k).Item(0)
                MatchCnt = 0
                For i = 1 To 8
                    CheckStr = Ds.Tables("Forms").Rows(k).Item(i).ToString
                    ' Columns 1 to 8 each hold four digits of x, four of y and two of facing, with
                    ' 32 facing steps per full turn.
                    FmRot(i) = Mid(CheckStr, 9, 2)
                    Select Case FirstPos
                        Case 0
                            EndX(i) = Mid(CheckStr, 1, 4)
                            EndY(i) = Mid(CheckStr, 5, 4)
                        Case 1
                            ' A quarter turn maps (x, y) to (y, 4400 - x) and adds 8 to facing
                            ' with wraparound; slot "1000300012" gives x 3000, y 3400 and facing
                            ' 20.
                            EndX(i) = Mid(CheckStr, 5, 4)
                            EndY(i) = 4400 - CInt(Mid(CheckStr, 1, 4))
                            FmRot(i) = FmRot(i) + 8
                            If FmRot(i) > 31 Then FmRot(i) = FmRot(i) - 32
                        Case 2
                            EndX(i) = 4400 - CInt(Mid(CheckStr, 1, 4))
                            EndY(i) = 4400 - CInt(Mid(CheckStr, 5, 4))
                            FmRot(i) = FmRot(i) + 16
                            If FmRot(i) > 31 Then FmRot(i) = FmRot(i) - 32
                        Case 3
                            EndX(i) = 4400 - CInt(Mid(CheckStr, 5, 4))
                            EndY(i) = Mid(CheckStr, 1, 4)
                            FmRot(i) = FmRot(i) + 24
                            If FmRot(i) > 31 Then FmRot(i) = FmRot(i) - 32
                    End Select
                    ActX(i) = EndX(i)
                    ActY(i) = EndY(i)

                    For i2 = 1 To 8
                        ' Prec is never assigned, so it stays 0 and position must match exactly,
                        ' along with the tag's last two digits as facing.
                        If VLeft(i2) <= EndX(i) + Prec And VLeft(i2) >= EndX(i) - Prec Then
                            If VTop(i2) <= EndY(i) + Prec And VTop(i2) >= EndY(i) - Prec Then
                                If FmRot(i) = CInt(Right(VTag(i2), 2)) Then
                                    MatchCnt += 1
                                    VarPos(i) = i2
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' MatchCnt equals i only while every slot so far has matched, so the first
                    ' unmatched slot abandons the row.
                    If MatchCnt < i Then Exit For
                Next
                ' The jump keeps EndF, FirstPos and VarPos from the matching row and rotation.
                If MatchCnt = 8 Then GoTo jmp2
            Next k
        Next FirstPos
        Return False
jmp2:
        ExClear()

        For i = 1 To 8
            ' Slots follow the formation's order, so ExDancer(i) is the dancer found for slot i
            ' and index 2 holds the tag remainder after removing the dancer number.
            ExDancer(i) = Int(VTag(VarPos(i)) / 100)
            ExFrames(0, i, 0) = VLeft(VarPos(i))
            ExFrames(0, i, 1) = VTop(VarPos(i))
            ExFrames(0, i, 2) = VTag(VarPos(i)) - ExDancer(i) * 100
        Next
        ' The routine is written only when MLoad is False and RMode is 0.
        If MLoad = False And RMode = 0 Then
            temp = ZSetMod()
            CrtBeats = 1
            CrtName = "[X]"
            Call WriteRoutine(998, temp)
        End If

        Call ZReset()
        ZEnd = 0
        EndForm = EndF
        ' Flipped records which rotation matched, from 0 to 3.
        Flipped = FirstPos
        SetFasrLabs("F")
        ZMode = 0
        CallLen = 0
        CStep = 0
        Exec = 6
        Call ExStart()
        Return True
' Any runtime error resumes at the next statement, so a failing conversion leaves the variable's
' earlier value in place.
jmp1:
        Resume Next
    End Function
End Class
