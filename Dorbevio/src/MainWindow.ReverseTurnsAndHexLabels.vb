' Lists the start formations from which a reverse turn reaches the end formation held in
' GrdRevForm.Tag, and then searches for the control settings that reproduce the chosen turn. It
' also prepares and drives the hex label panel. ListRevTurns replays each formation through the
' shared controls (FasrClick, SelectForm, SetActsFromCode, ShowState, GetTurn) and fills
' ComRevTurns with matches. RevTurnExe reads the chosen item's tag back and tries flip,
' arrangement and state combinations until the computed positions match, then passes a packed
' string to RevCallExe. The flags Immune, IsLoad, MLoad, RMode and CrtMode are set around these
' calls and reset right after, so the shared controls and handlers see a consistent mode during
' each replay.
Imports System.Data.OleDb
Imports SharpGL.OpenGL
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Maps 1 to 64 onto a four-digit code that counts like a mixed-radix counter on i - 1. The
    ''' first digit alternates 1/2, the second changes every 2 steps (1/2), the third every 4 steps
    ''' (1 to 4), and the fourth every 16 steps (1 to 4). For example, i = 6 gives i - 1 = 5, so the
    ''' digits are 2, 1, 2, 1 and the result is "2121". Any other i leaves the result unassigned.
    ''' </summary>
    Private Function GetSR(ByVal i As Integer) As String

        On Error Resume Next

        Select Case (i)
            Case 1
                ' The Integer literal is converted to its String form, so callers can read single
                ' digits with Mid.
                GetSR = 1111
            Case 2
                GetSR = 2111
            Case 3
                GetSR = 1211
            Case 4
                GetSR = 2211
            Case 5
                GetSR = 1121
            Case 6
                GetSR = 2121
            Case 7
                GetSR = 1221
            Case 8
                GetSR = 2221
            Case 9
                GetSR = 1131
            Case 10
                GetSR = 2131
            Case 11
                GetSR = 1231
            Case 12
                GetSR = 2231
            Case 13
                GetSR = 1141
            Case 14
                GetSR = 2141
            Case 15
                GetSR = 1241
            Case 16
                GetSR = 2241
            Case 17
                GetSR = 1112
            Case 18
                GetSR = 2112
            Case 19
                GetSR = 1212
            Case 20
                GetSR = 2212
            Case 21
                GetSR = 1122
            Case 22
                GetSR = 2122
            Case 23
                GetSR = 1222
            Case 24
                GetSR = 2222
            Case 25
                GetSR = 1132
            Case 26
                GetSR = 2132
            Case 27
                GetSR = 1232
            Case 28
                GetSR = 2232
            Case 29
                GetSR = 1142
            Case 30
                GetSR = 2142
            Case 31
                GetSR = 1242
            Case 32
                GetSR = 2242
            Case 33
                GetSR = 1113
            Case 34
                GetSR = 2113
            Case 35
                GetSR = 1213
            Case 36
                GetSR = 2213
            Case 37
                GetSR = 1123
            Case 38
                GetSR = 2123
            Case 39
                GetSR = 1223
            Case 40
                GetSR = 2223
            Case 41
                GetSR = 1133
            Case 42
                GetSR = 2133
            Case 43
                GetSR = 1233
            Case 44
                GetSR = 2233
            Case 45
                GetSR = 1143
            Case 46
                GetSR = 2143
            Case 47
                GetSR = 1243
            Case 48
                GetSR = 2243
            Case 49
                GetSR = 1114
            Case 50
                GetSR = 2114
            Case 51
                GetSR = 1214
            Case 52
                GetSR = 2214
            Case 53
                GetSR = 1124
            Case 54
                GetSR = 2124
            Case 55
                GetSR = 1224
            Case 56
                GetSR = 2224
            Case 57
                GetSR = 1134
            Case 58
                GetSR = 2134
            Case 59
                GetSR = 1234
            Case 60
                GetSR = 2234
            Case 61
                GetSR = 1144
            Case 62
                GetSR = 2144
            Case 63
                GetSR = 1244
            Case 64
                GetSR = 2244

        End Select

    End Function

    ''' <summary>
    ''' TurnID holds two characters. The first picks the turn kind and the four-digit comp code. The
    ''' second is the group number passed to GetTurn and used to find the RevTLab label.
    ''' </summary>
    Public Sub ListRevTurns(ByVal TurnID As String)

        Dim Code As String = ""
        Dim ListCode As String = ""
        Dim ListName As String = ""
        Dim FlipFlag As String = ""
        Dim Str2 As String = ""
        Dim Tip As String = ""
        Dim Act As Integer
        Dim Fas As Integer
        Dim TGroup As Integer
        Dim Typ As Integer
        Dim HTurn As Integer
        Dim NTurn As String
        Dim ndx As Integer
        Dim NewTurn As Integer
        Dim Lab As Label
        Dim Sqr As Integer
        Dim SQuery As String
        Dim SAcd As OleDbDataAdapter
        Dim FormsDS As New DataSet
        Dim Ind As Integer
        Dim FromName As String = ""
        Dim Fram As Integer
        Dim Turn As Integer

        On Error Resume Next

        ' Fas is the target end formation. Only formations whose computed turn lands on it are
        ' listed.
        Fas = Me.GrdRevForm.Tag.ToString

        ' Clears the reverse-formation display before the list is rebuilt.
        Call RevFormation(0, 0, 0)

        ' IsLoad is raised while the combo is cleared and filled, the same guard the hex combo
        ' handlers below check before acting.
        IsLoad = True
        ComRevTurns.Items.Clear()
        ComRevTurns.Visibility = Visibility.Hidden
        IsLoad = False

        TGroup = Mid(TurnID, 2, 1)  '0 is all, else is from (1=HD)
        Select Case (Mid(TurnID, 1, 1))
            Case "0"
                Str2 = "ALL"
                Code = "1000"
            Case "1"
                Str2 = "HD"
                Code = "1100"
            Case "2"
                Str2 = "SD"
                Code = "1200"
            Case "3"
                Str2 = "CT"
                Code = "1300"
            Case "4"
                Str2 = "END"
                Code = "1400"
        End Select

        Call PrgOn(True)

        'append tip to ending code column09 (TURN tip)

        Lab = GrdRevMode.FindName("RevTLab" & TGroup)
        ' The tooltip text is appended both to the display text and to the end of each item's tag,
        ' where RevTurnExe reads it back from character 8.
        Tip = Lab.ToolTip.ToString
        Str2 = Str2 & " " & Tip

        'GET FORMS DB

        SQuery = "SELECT * FROM Formations WHERE FGroup < 17 AND NOT FGroup = 15 ORDER BY FormID;"
        SAcd = New OleDbDataAdapter(SQuery, Connection)
        ' A failed query leaves the table empty, so under Resume Next the loop runs zero times and
        ' the beep branch follows.
        SAcd.Fill(FormsDS, "Forms")

        For Frm = 0 To FormsDS.Tables("Forms").Rows.Count - 1

            If TGroup = 2 Then
                ' A DataRow item holding DBNull is not Nothing, so this test rarely skips. The
                ' next line catches nulls because DBNull converts to an empty string.
                If IsNothing(FormsDS.Tables("Forms").Rows(Frm).Item(19)) Or IsNothing(FormsDS.Tables("Forms").Rows(Frm).Item(20)) Then Continue For
                ' Group 2 only lists formations where at least one of columns 19 and 20 has a
                ' value.
                If FormsDS.Tables("Forms").Rows(Frm).Item(19).ToString = "" And FormsDS.Tables("Forms").Rows(Frm).Item(20).ToString = "" Then Continue For
            End If

            'get sq form

            Sqr = FormsDS.Tables("Forms").Rows(Frm).Item(0)

            'form

            Immune = True
            ' Puts the flip, arrangement, state and placement controls into a fixed default
            ' setting before each formation is loaded, so every row is measured from the same
            ' start. Immune is held True around these calls.
            Call FasrClick("F", 0, False)
            Call FasrClick("R", 1, False)
            Call FasrClick("S", 1, False)
            Call FasrClick("S", 3, False)
            Call FasrClick("B", 1, False)
            Call FasrClick("G", 1, False)
            Call SetFasrLabs("")
            Call SelectForm(Sqr)
            SquForm = Sqr
            Immune = False

            ' Applies the comp code chosen from the first TurnID character, then renders the state
            ' with RMode 1 so GetTurn works on this formation.
            Call SetActsFromCode(Mid(Code, 1))

            MLoad = True
            RMode = 1
            Call ShowState(0, 0)
            RMode = 0
            MLoad = False

            ' Returns the formation the turn ends on. A negative result marks a flipped ending,
            ' and a result above 999 carries a packed code.
            Turn = GetTurn(TGroup, Sqr)

            ' When Turn is packed above 999, only its last three digits are compared. For example,
            ' 991025 gives Turn 25.
            If Turn > 999 Then
                'turn is fwd 999 or less, factor back is over 999
                'rev id code to fwd -> ##, backturn code to fwd -> ##
                NewTurn = (Turn * -1)
                ' Right works on the string form of Turn, and the three digits are converted back
                ' to Integer.
                Turn = Right(Turn, 3)
            Else
                ' Default ID when the turn is not packed: for group 1 and Turn -25 this gives
                ' 991025.
                NewTurn = (990 + TGroup) * 1000 + Math.Abs(Turn)
            End If

            ' The absolute value is compared so that flipped endings (negative Turn) still match
            ' the target formation.
            If Math.Abs(Turn) = Fas Then

                'make ending code str

                'get form name

                FromName = GetFormName(Sqr, False)
                ' The formation name is stored as two 20-character fields, each trimmed and joined
                ' with one space.
                FromName = Trim(Mid(FromName, 1, 20)) & " " & Trim(Mid(FromName, 21, 20))

                'add fraction 16 (turn id)

                NewTurn = (990 + TGroup) * 1000 + Math.Abs(Sqr)

                ' FlipFlag records whether this formation reaches the target flipped. It becomes
                ' character 5 of the tag, and RevTurnExe subtracts it from the current flip.
                If Turn < 0 Then
                    FlipFlag = "1"
                Else
                    FlipFlag = "0"
                End If

                IsLoad = True
                ' The tag is laid out as comp code (chars 1 to 4), flip flag (5), the two TurnID
                ' characters (6 and 7) and the tip (8 on). RevTurnExe decodes these positions. The
                ' ID is group * 1000 plus the start formation.
                ComRevTurns.Items.Add(New ListItem(NewTurn, Code & FlipFlag & TurnID & Tip, Str2 & " from " & FromName))
                IsLoad = False

            End If

        Next

        ' When at least one start formation qualifies, the first is selected and shown at once
        ' with mode 16. Otherwise a beep is the only feedback.
        If ComRevTurns.Items.Count > 0 Then

            IsLoad = True
            ComRevTurns.SelectedIndex = 0
            IsLoad = False

            ComRevTurns.Visibility = Visibility.Visible

            FlipFlag = Mid(ComRevTurns.Items(ComRevTurns.SelectedIndex).ListItemTag, 5, 1)

            ' Ind is never assigned here, so its default of 0 is passed.
            Call RevFormation(ComRevTurns.Items(ComRevTurns.SelectedIndex).ListItemID, Ind, 16)

        Else
            Call VBeep(5)
        End If

        ' PrgOn is switched on at the start and off here, and both paths reach this line.
        Call PrgOn(False)

    End Sub

    ''' <summary>
    ''' Ind indexes ComRevTurns. The item's ID and tag, as built by ListRevTurns, drive the whole
    ''' search.
    ''' </summary>
    Private Sub RevTurnExe(ByVal Ind As Integer)

        Dim N As Integer
        Dim SText As String = ""
        Dim Code As String = ""
        Dim Comp As String = ""
        Dim TurnData As String = ""
        Dim CallID As Integer
        Dim InFlip As Integer
        Dim EndFormID As Integer
        Dim TGroup As Integer
        Dim StartForm As Integer
        Dim TryFlip As Integer
        Dim St As Integer
        Dim J As Integer
        Dim Num As Integer
        Dim SR As String
        Dim K As Integer
        Dim D As Integer

        On Error Resume Next

        Call PrgOn(True)

        CallID = ComRevTurns.Items(Ind).ListItemID
        ' Negative IDs skip the search and are handed to RevCallExe as positive IDs with no turn
        ' data.
        If CallID < 0 Then
            Call RevCallExe(CallID * -1, "")
            Exit Sub
        End If

        SText = ComRevTurns.Items(Ind).ListItemTag
        ' InFlip is the flip currently set in the reverse panel, and EndFormID is the end
        ' formation the search must reproduce.
        InFlip = Me.ChkRevFlip.Tag.ToString

        EndFormID = Me.GrdRevForm.Tag.ToString

        Comp = Mid(SText, 1, 4)  'comp code
        TGroup = Mid(SText, 7, 1)

        ' The ID is turn*1000 + form, so 991025 gives N 991 and StartForm 25.
        N = Int(CallID / 1000)   'turn id
        StartForm = CallID - N * 1000   'form


        ' The start flip is the current flip minus the flip flag stored for the item, wrapped into
        ' 0 to 3 below. For example, InFlip 0 with flag 1 gives -1, which becomes 3.
        TryFlip = InFlip - Mid(SText, 5, 1)
        Num = Mid(SText, 6, 1)

        Select Case (Num)
            Case 0
                Code = "ALL"
            Case 1
                Code = "HD"
            Case 2
                Code = "SD"
            Case 3
                Code = "CT"
            Case 4
                Code = "END"
        End Select

        ' Code becomes the turn kind name, a space, then the tooltip text stored from character 8
        ' of the tag.
        Code = Code & " " & Mid(SText, 8)

        If TryFlip < 0 Then TryFlip += 4


        ' Tries every flip (starting at the computed TryFlip and wrapping 3 to 0), arrangements 1
        ' to 6 and all 64 states. That is up to 4*6*64 = 1536 trials, and the first match wins.
        For K = 1 To 4
            For J = 1 To 6
                For St = 1 To 64 'state

                    ' Each state code supplies four digits. The first digit sets the first S
                    ' choice, the second digit plus 2 sets the other S choice (3 or 4), the third
                    ' sets B and the fourth sets G.
                    SR = GetSR(St)

                    Immune = True

                    Call FasrClick("F", TryFlip, False)
                    Call FasrClick("R", J, False)
                    Call FasrClick("S", Mid(SR, 1, 1), False)
                    Call FasrClick("S", CInt(Mid(SR, 2, 1)) + 2, False)
                    Call FasrClick("B", Mid(SR, 3, 1), False)
                    Call FasrClick("G", Mid(SR, 4, 1), False)

                    Call SetFasrLabs("")
                    ' Like ListRevTurns, each trial reloads the start formation and comp code, so
                    ' no state carries over between trials.
                    Call SelectForm(StartForm)
                    SquForm = StartForm
                    Immune = False

                    Call SetActsFromCode(Mid(Comp, 1))

                    MLoad = True
                    RMode = 1
                    Call ShowState(0, 0)
                    RMode = 0
                    MLoad = False

                    ' CrtMode is 111 only while GetTurn runs for the trial and is 11 afterwards. A
                    ' zero result means the trial produced no turn.
                    CrtMode = 111
                    OkCode = GetTurn(TGroup, StartForm)

                    CrtMode = 11

                    If OkCode = 0 Then GoTo L0

                    ' EndForm and FlipCode must be set before GetFormation, which fills the P
                    ' arrays compared below.
                    EndForm = EndFormID
                    FlipCode = TryFlip
                    If Not GetFormation() Then GoTo L0

                    ' A trial matches only if all eight entries agree in left, top and tag between
                    ' the V and P arrays. The first difference abandons the trial.
                    For D = 1 To 8
                        If VLeft(D) <> PLeft(D) Or VTop(D) <> PTop(D) Then GoTo L0
                        If VTag(D) <> PTag(D) Then GoTo L0
                    Next

                    GoTo L1  'found

L0:
                Next
            Next
            ' The flip advances only after all arrangements and states have been tried for it.
            TryFlip += 1
            If TryFlip > 3 Then TryFlip = 0
        Next

        GoTo L2

L1:
        ' The result packs turn, form, comp code, arrangement J, state digits, flip and label into
        ' one string. With N 991, StartForm 25, Comp "1100", J 3, SR "2123", TryFlip 1 and Code
        ' "HD X" it gives "991.0251100321231HD X". J, SR and TryFlip still hold the matching values
        ' because the jump leaves the loops mid-pass.
        TurnData = Format(N, "000") & "." & Format(StartForm, "000") & Comp & J & SR & TryFlip & Code
        ' RevCallExe receives a zero ID together with the packed data string.
        Call RevCallExe(0, TurnData)
        Call PrgOn(False)

        Exit Sub

L2:

        ' Reached only after every combination fails. The reverse panel is then switched off.
        Msg = "Could not find a solution."
        Call CallMessage(1, 2, 2, "Reverse Call", "")

        Call RevOnOff(False)

        Call PrgOn(False)

    End Sub

    ''' <summary>
    ''' Resets the colour of every hex label slot to 1 and every tag to empty. The A and Z arrays
    ''' use slots 0 to 20, the C arrays 0 to 17 and the S colours 0 to 9. It then refills both
    ''' rotation combos with the same eight entries.
    ''' </summary>
    Private Sub HexInitialize()

        Dim I As Integer

        On Error Resume Next

        For I = 0 To 20
            HexACol(I) = 1
            HexATag(I) = ""
            HexZCol(I) = 1
            HexZTag(I) = ""
            If I < 18 Then
                HexCCol(I) = 1
                HexCTag(I) = ""
            End If
            If I < 10 Then
                HexSCol(I) = 1
            End If
        Next

        ' IsLoad stays True while the combos are cleared, filled and set to index 0, so the
        ' SelectionChanged handlers below return without acting.
        IsLoad = True

        Me.ComHexBRot.Items.Clear()
        ' Each item's tag is a six-digit ordering string. The ID is 1 to 8, matching SelectedIndex
        ' + 1, which the handlers store in RotB and RotG.
        Me.ComHexBRot.Items.Add(New ListItem(1, "123456", "ALL IN SEQU"))
        Me.ComHexBRot.Items.Add(New ListItem(2, "165432", "ALL REVERSED"))
        Me.ComHexBRot.Items.Add(New ListItem(3, "126453", "HD IN/SD REV"))
        Me.ComHexBRot.Items.Add(New ListItem(4, "153426", "HD REV/SD IN"))
        Me.ComHexBRot.Items.Add(New ListItem(5, "132465", "HD IN/SD IN-LK"))
        Me.ComHexBRot.Items.Add(New ListItem(6, "165432", "HD REV/SD REV-LK"))
        Me.ComHexBRot.Items.Add(New ListItem(7, "162435", "HD IN/SD REV-LK"))
        Me.ComHexBRot.Items.Add(New ListItem(8, "135462", "HD REV/SD IN-LK"))

        Me.ComHexBRot.SelectedIndex = 0

        Me.ComHexGRot.Items.Clear()
        Me.ComHexGRot.Items.Add(New ListItem(1, "123456", "ALL IN SEQU"))
        Me.ComHexGRot.Items.Add(New ListItem(2, "165432", "ALL REVERSED"))
        Me.ComHexGRot.Items.Add(New ListItem(3, "126453", "HD IN/SD REV"))
        Me.ComHexGRot.Items.Add(New ListItem(4, "153426", "HD REV/SD IN"))
        Me.ComHexGRot.Items.Add(New ListItem(5, "132465", "HD IN/SD IN-LK"))
        Me.ComHexGRot.Items.Add(New ListItem(6, "165432", "HD REV/SD REV-LK"))
        Me.ComHexGRot.Items.Add(New ListItem(7, "162435", "HD IN/SD REV-LK"))
        Me.ComHexGRot.Items.Add(New ListItem(8, "135462", "HD REV/SD IN-LK"))

        Me.ComHexGRot.SelectedIndex = 0

        IsLoad = False

    End Sub

    Private Sub ComHexBRot_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComHexBRot.SelectionChanged

        On Error Resume Next

        ' During loading the rotation is not recorded at all. Under Immune it is recorded, but the
        ' hex state is not recomputed or redrawn.
        If IsLoad Then Exit Sub

        RotB = ComHexBRot.SelectedIndex + 1

        If Immune = True Then Exit Sub

        ' The state is recomputed before it is shown, so the display reflects the new rotation.
        Call HexSetState()

        Call HexShowState("", 0)

        Exit Sub

    End Sub

    Private Sub ComHexgRot_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComHexGRot.SelectionChanged

        On Error Resume Next

        If IsLoad Then Exit Sub

        ' Same pattern as the B rotation handler, applied to RotG.
        RotG = ComHexGRot.SelectedIndex + 1

        If Immune = True Then Exit Sub

        Call HexSetState()

        Call HexShowState("", 0)

        Exit Sub

    End Sub

    ''' <summary>
    ''' x picks which label group to refresh: "R", "F", "B" or "G", or an empty string for all four.
    ''' Each group is reset to colour 1, then only the label matching the current setting gets
    ''' colour 2.
    ''' </summary>
    Public Sub HexSetFasrLabs(ByVal x As String)

        On Error Resume Next

        If x = "" Or x = "R" Then

            HexRLab1.Background = GetColor(1)
            HexRLab2.Background = GetColor(1)
            HexRLab3.Background = GetColor(1)
            HexRLab4.Background = GetColor(1)
            HexRLab5.Background = GetColor(1)
            HexRLab6.Background = GetColor(1)
            HexRLab7.Background = GetColor(1)
            HexRLab8.Background = GetColor(1)

            ' SelArr 1 to 8 highlights one R label. Any other value leaves all of them at colour
            ' 1.
            Select Case (SelArr)
                Case 1
                    HexRLab1.Background = GetColor(2)
                Case 2
                    HexRLab2.Background = GetColor(2)
                Case 3
                    HexRLab3.Background = GetColor(2)
                Case 4
                    HexRLab4.Background = GetColor(2)
                Case 5
                    HexRLab5.Background = GetColor(2)
                Case 6
                    HexRLab6.Background = GetColor(2)
                Case 7
                    HexRLab7.Background = GetColor(2)
                Case 8
                    HexRLab8.Background = GetColor(2)

            End Select

        End If

        If x = "" Or x = "F" Then

            HexFLab0.Background = GetColor(1)
            HexFLab1.Background = GetColor(1)
            HexFLab2.Background = GetColor(1)
            HexFLab3.Background = GetColor(1)

            ' Flipped counts from 0, so the F labels are numbered 0 to 3, unlike the other groups.
            Select Case (Flipped)
                Case 0
                    HexFLab0.Background = GetColor(2)
                Case 1
                    HexFLab1.Background = GetColor(2)
                Case 2
                    HexFLab2.Background = GetColor(2)
                Case 3
                    HexFLab3.Background = GetColor(2)
            End Select

        End If


        If x = "" Or x = "B" Then

            HexBLab1.Background = GetColor(1)
            HexBLab2.Background = GetColor(1)
            HexBLab3.Background = GetColor(1)
            HexBLab4.Background = GetColor(1)
            HexBLab5.Background = GetColor(1)
            HexBLab6.Background = GetColor(1)

            ' BPlace and GPlace (1 to 6) each highlight one of six labels.
            Select Case (BPlace)
                Case 1
                    HexBLab1.Background = GetColor(2)
                Case 2
                    HexBLab2.Background = GetColor(2)
                Case 3
                    HexBLab3.Background = GetColor(2)
                Case 4
                    HexBLab4.Background = GetColor(2)
                Case 5
                    HexBLab5.Background = GetColor(2)
                Case 6
                    HexBLab6.Background = GetColor(2)
            End Select

        End If

        If x = "" Or x = "G" Then

            HexGLab1.Background = GetColor(1)
            HexGLab2.Background = GetColor(1)
            HexGLab3.Background = GetColor(1)
            HexGLab4.Background = GetColor(1)
            HexGLab5.Background = GetColor(1)
            HexGLab6.Background = GetColor(1)

            Select Case (GPlace)
                Case 1
                    HexGLab1.Background = GetColor(2)
                Case 2
                    HexGLab2.Background = GetColor(2)
                Case 3
                    HexGLab3.Background = GetColor(2)
                Case 4
                    HexGLab4.Background = GetColor(2)
                Case 5
                    HexGLab5.Background = GetColor(2)
                Case 6
                    HexGLab6.Background = GetColor(2)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Returns a six-character pattern for indexes 1 to 10, and an empty string otherwise. Each
    ''' pattern has three 1s and three 2s in a different order.
    ''' </summary>
    Private Function HexGetArrTag(ByVal Index As Integer) As String

        On Error Resume Next

        Select Case (Index)
            Case 1
                HexGetArrTag = "121212"
            Case 2
                HexGetArrTag = "212121"
            Case 3
                HexGetArrTag = "212112"
            Case 4
                HexGetArrTag = "121221"
            Case 5
                HexGetArrTag = "122112"
            Case 6
                HexGetArrTag = "211212"
            Case 7
                HexGetArrTag = "122121"
            Case 8
                HexGetArrTag = "211221"
            Case 9
                HexGetArrTag = "112221"
            Case 10
                HexGetArrTag = "221112"
            Case Else
                HexGetArrTag = ""
        End Select

    End Function

    ''' <summary>
    ''' Looks up the label named nme followed by id in GrdHexFasr and returns its content, or an
    ''' empty string if no such label exists.
    ''' </summary>
    Public Function HexGetFasrName(ByVal id As Integer, ByVal nme As String) As String

        On Error Resume Next

        Dim Lab As Label

        Lab = GrdHexFasr.FindName(nme & id)
        If Not IsNothing(Lab) Then
            HexGetFasrName = Lab.Content.ToString
            Exit Function
        Else
            HexGetFasrName = ""
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Returns Num as 12 binary digits with the least significant bit first. Bits are found from
    ''' 2048 down, but each one is prepended. For example, 5 gives "101000000000" and 6 gives
    ''' "011000000000". Values above 4095 return an empty string, and negative values give twelve
    ''' zeros.
    ''' </summary>
    Public Function HexGetBinary(ByVal Num As Integer) As String

        HexGetBinary = ""

        On Error GoTo L0

        If Num > 4095 Then Exit Function

        Dim Syl As Integer = 2048
        Dim I As Integer

        For I = 1 To 12
            If Num >= Syl Then
                HexGetBinary = "1" & HexGetBinary
                Num -= Syl
            Else
                HexGetBinary = "0" & HexGetBinary
            End If
            ' Syl is halved as a Double and stored back as an Integer. Only the final step, 1/2,
            ' rounds to 0, and no further comparisons follow.
            Syl /= 2
        Next

        Exit Function

L0:
        Resume Next
    End Function

    ''' <summary>
    ''' Shared click handler for the hex labels, routed by the sender's name. SetStack(0) runs
    ''' before any routing.
    ''' </summary>
    Private Sub HexActLabs(sender As Object, e As RoutedEventArgs)

        Dim Ind As Integer

        ' Errors jump to L1, which resumes at the next statement, so a bad name does not stop the
        ' handler.
        On Error GoTo L1

        Call SetStack(0)

        Dim Strng As String = CType(sender, System.Windows.Controls.Label).Name

        If Strng = "HexZLabelX" Then
            HexZCancel()
            Exit Sub
        End If

        If Mid(Strng, 1, 9) = "HexArkLab" Then
            HexArkySet(True)
            ListCalls(-1)
            Exit Sub
        End If

        ' The index is everything from character 8 of the name, and the group letter is character
        ' 4. For example, "HexALab12" gives group A and index 12.
        Ind = Mid(Strng, 8)

        Dim ZSet As Boolean

        Select Case (Mid(Strng, 4, 1))
            Case "A"
                Call HexActLabelClick(Ind, True)
            Case "C"
                Call HexCActLabelClick(Ind, True)
            Case "S"
                If Ind = 1 Or Ind = 2 Then  'look for labz set as z label red
                    ' C slot 16 is checked before the S click runs. If it was at colour 1, the Z
                    ' label at index 0 is set to colour 1 after the click.
                    If HexCCol(16) = 1 Then ZSet = True
                End If
                Call HexSActLabelClick(Ind, True)
                If ZSet = True Then Call SetLabCol("HexZLab", 0, 1)
            Case "Z"
                Call HexZActClick(Ind, True)
        End Select


        Exit Sub


L1:
        Resume Next

    End Sub

    ''' <summary>
    ''' A slot whose A colour is 0 ignores clicks. Otherwise the click is recorded through
    ''' ActChanged and applied.
    ''' </summary>
    Private Sub HexActLabelClick(ByVal id As Integer, Optional ByVal show As Boolean = True)

        On Error Resume Next

        If HexACol(id) = 0 Then Exit Sub

        ActChanged = True

        Call HexActClick(id, show)

        ' Clicking A label 1 also sets C label 16 to colour 1.
        If id = 1 Then Call SetLabCol("HexCLab", 16, 1)

        ' The act marks are refreshed only while GrdCTActives is hidden.
        If GrdCTActives.Visibility = Visibility.Hidden Then Call HexSetActMark()

    End Sub

End Class
