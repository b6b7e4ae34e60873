' Lists the stored manual moves that fit the dancers' current layout, then previews or applies the
' selected one. WStart copies the on-screen dancer positions into working slot 269 of ExFrames,
' sets up the panel and calls WLoad. WLoad snapshots slot 269 into GrdManual.Tag with WGetTag. It
' then reads the ManMoves rows for the active Hex mode and passes each stored command to
' WCheckMForm in four quarter-turn orientations, listing the rows whose sorted layout equals the
' current one. WCheckMForm returns the sorted layout and hands back a dancer-correspondence string
' through the shared Msg field. WSetFootPrints first resets slot 269 from the snapshot with
' WRestore, then builds slot 273 dancer by dancer from the selected entry's tag.
Imports System.Data.OleDb
Imports System.Windows.Controls

Imports SharpGL
Imports SharpGL.Enumerations
Imports SharpGL.WPF
Imports SharpGL.SceneGraph

Imports System.Speech
Imports System.Speech.Recognition

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub WStart()

        'Initialize Windows offsets to Windows scale and set other parameters

        Dim I As Integer, J As Integer
        Dim OK As Boolean = True

        ' Any failing step, such as a Num label that is not found or a non-numeric VTag, is
        ' skipped and setup carries on.
        On Error Resume Next

        RoutBackup()

        'Clear commands and name tags
        GrdManual.Tag = ""
        WNameBox.Text = ""
        WNameBox.Tag = ""
        WBeatBox.Text = ""
        WBeatBox.Tag = ""

        WLstCalls.Tag = ""

        CrtMode = 13

        'Show GUI

        GrdManual.Visibility = Windows.Visibility.Visible

        GetShadows("ROLB")

        WChanged = False

        ' Each dancer's left and top go into slot 269, and its facing comes from chars 3-4 of
        ' VTag. Chars 1-2 give its number, which names its Num label and is kept in ExDancer so
        ' later code can find a slot index from a dancer number.
        For I = 1 To DcNum
            ExFrames(269, I, 0) = VLeft(I)
            ExFrames(269, I, 1) = VTop(I)
            ExFrames(269, I, 2) = CInt(Mid(VTag(I), 3, 2))
            Dim Lbla As Label = CType(Numbers.FindName("Num" & Mid(VTag(I), 1, 2)), Label)
            Lbla.Tag = CStr(I)
            ExDancer(I) = CInt(Mid(VTag(I), 1, 2))
        Next I

        If Checkers Then
            WriteCheckers()
        End If

        ' IsLoad is held True while controls are set by code here and again from the combo-box
        ' setup to the end, and is cleared around the floor-mode choice and the redraw.
        IsLoad = True

        OptCheckers.IsChecked = True
        OptExtCheckers.IsChecked = True

        If ChkExternal.IsChecked Then
            FloorMode = 2
        Else
            FloorMode = 0
        End If

        IsLoad = False

        ' Slot 269 holds the starting layout, and it is made current before redrawing; WLoad and
        ' WGetTag read slot 269 directly.
        CStep = 269

        DrawSquare()
        WLoad()

        IsLoad = True

        Select Case CPMode
            Case False
                If WComGroup.Items.Count = 0 Then
                    WComGroup.Items.Add(New ListItem(0, "", "select target"))
                    For I = 0 To ComFGroups.Items.Count - 1
                        WComGroup.Items.Add(ComFGroups.Items(I))
                    Next I
                End If

                WComGroup.Visibility = Windows.Visibility.Visible

                ' Moving to 1 and back to 0 makes index 0 a real selection change even if 0 was
                ' already selected.
                WComGroup.SelectedIndex = 1
                WComGroup.SelectedIndex = 0

            Case True
                ' In CP mode the group box is hidden, and CPLoadManualForms runs only on the pass
                ' where the box is still visible.
                If WComGroup.Visibility = Windows.Visibility.Visible Then
                    WComGroup.Visibility = Windows.Visibility.Hidden
                    CPLoadManualForms()
                End If

        End Select


        WComForm.SelectedIndex = 0
        WChkTarget.IsChecked = True
        WChkFlip.IsChecked = False

        WShowFrms(False, 0)

        IsLoad = False

        WBeatBox.MaxLength = 2
        Dim ScrlFact As Double, ScrlDance As Integer

        ' The guide lines sit at ScrlDance * ScrlFact. For example, FlowRate 4900 and Scale 1 with
        ' HexMode -1 give 2500 * 1 = 2500. In the other mode, FlowRate 7000 gives 3500.
        Select Case HexMode
            Case -1
                WNameBox.MaxLength = 18
                ScrlFact = FlowRate / 4900 * Scale
                ScrlDance = 2500
            Case Else
                WNameBox.MaxLength = 15
                ScrlFact = FlowRate / 7000 * Scale
                ScrlDance = 3500
        End Select

        WLine0.X1 = 0
        WLine0.X2 = Numbers.ActualWidth
        WLine0.Y1 = ScrlDance * ScrlFact
        WLine0.Y2 = ScrlDance * ScrlFact
        WLine0.Visibility = Windows.Visibility.Visible

        WLine1.X1 = ScrlDance * ScrlFact
        WLine1.X2 = ScrlDance * ScrlFact
        WLine1.Y1 = 0
        WLine1.Y2 = Numbers.ActualHeight
        WLine1.Visibility = Windows.Visibility.Visible

        DrawScroll.Visibility = Windows.Visibility.Hidden

        GrdFloorTop.Visibility = Windows.Visibility.Hidden
        View1.Visibility = Windows.Visibility.Hidden
        WNameBox.Focus()

    End Sub

    ''' <summary>
    ''' Fills WLstCalls with every stored move whose dancer layout, in some quarter-turn
    ''' orientation, matches the current slot 269 layout when the seventh digit of each dancer block
    ''' is ignored.
    ''' </summary>
    Private Sub WLoad()

        Dim ManTag1 As String = ""
        Dim ManTag2 As String = ""
        Dim RecCount As Integer, Flips As Integer, Flip As Integer
        Dim TakePos As Boolean
        Dim Command As String, MForm As String, MTag As String, Target As Integer, DancerMap As String, Beats As Integer
        Dim Dancers As String

        Dim MoveName As String = ""

        MTag = ""
        MForm = ""
        Dancers = ""

        Dim ItemLst As New DataSet()
        Dim AdapLst As OleDbDataAdapter

        On Error GoTo ErrFound

        ' GrdManual.Tag keeps six chars per dancer so that WRestore can put the layout back before
        ' each footprint preview.
        GrdManual.Tag = WGetTag()

        ManTag1 = WGetForm(0)

        If ManTag1 = "" Then
            VBeep(1)
            Exit Sub
        End If

        ' WGetForm's result holds DcNum two-char fields followed by seven-char dancer blocks. The
        ' prefix goes to WBeatBox.Tag and the blocks to WNameBox.Tag.
        WNameBox.Tag = Mid(ManTag1, DcNum * 2 + 1)
        WBeatBox.Tag = Mid(ManTag1, 1, DcNum * 2)
        ManTag1 = WNameBox.Tag.ToString
        ManTag2 = ManTag1

        ' The seventh char of every seven-char block is zeroed, so the match below ignores that
        ' digit.
        For I As Integer = 1 To Len(ManTag2) - 6 Step 7
            Mid(ManTag2, I + 6, 1) = "0"
        Next I

        IsLoad = True
        WLstCalls.Items.Clear()
        IsLoad = False

        Dim TagOff As Integer, SqlTgH As String

        If HexMode = -1 Then
            SqlTgH = "SELECT * from ManMoves WHERE Hex = False ORDER BY Name;"
            TagOff = 44
        Else
            SqlTgH = "SELECT * from ManMoves WHERE Hex = True ORDER BY Name;"
            TagOff = 64
        End If

        AdapLst = New OleDbDataAdapter(SqlTgH, Connection)
        AdapLst.Fill(ItemLst, "Moves")

        If ItemLst.Tables("Moves").Rows.Count > 0 Then

            Dim RecNo As Integer

            For RecNo = 0 To ItemLst.Tables("Moves").Rows.Count - 1

                MTag = ItemLst.Tables("Moves").Rows(RecNo).Item(7).ToString

                ' Rows whose column 7 tag starts with a digit are skipped; WSetFootPrints rejects
                ' the same case.
                If IsNumeric(Mid(MTag, 1, 1)) Then Continue For

                If CInt(ItemLst.Tables("Moves").Rows(RecNo).Item(3)) = 0 Then
                    TakePos = False
                Else
                    TakePos = True
                End If

                Command = ItemLst.Tables("Moves").Rows(RecNo).Item(4).ToString

                ' Flips 0-3 turn the stored command by 0, 90, 180 and 270 degrees. The first
                ' orientation that matches is taken, and the rest are not tried.
                For Flips = 0 To 3

                    MForm = WCheckMForm(Command, Flips)
                    DancerMap = Msg

                    ' The map is DcNum * 3 long only when every dancer was placed and each one
                    ' fell on a spot occupied by a live dancer. Otherwise this orientation cannot
                    ' match.
                    If Not Len(DancerMap) = DcNum * 3 Then Continue For

                    Dancers = MForm

                    For I As Integer = 1 To Len(Dancers) - 6 Step 7
                        Mid(Dancers, I + 6, 1) = "0"
                    Next I

                    If Dancers = ManTag2 Then
                        Target = CInt(ItemLst.Tables("Moves").Rows(RecNo).Item(0))
                        Flip = CInt(ItemLst.Tables("Moves").Rows(RecNo).Item(2))
                        MoveName = ItemLst.Tables("Moves").Rows(RecNo).Item(5).ToString

                        ' A TakePos move that matches only after masking, because its seventh
                        ' digits differ, is indented by three spaces.
                        If TakePos And Not MForm = ManTag1 Then
                            MoveName = Space(3) & MoveName
                        End If

                        Beats = CInt(ItemLst.Tables("Moves").Rows(RecNo).Item(6))
                        ' The list tag is a 3-digit Flip, then 2-digit Beats, then the dancer map,
                        ' then the stored tag. For 8 dancers, Flip 1 and Beats 8 give "001" "08"
                        ' followed by 24 map chars. WSetFootPrints slices the tag at these
                        ' offsets.
                        MTag = Format(Flip, "000") & Format(Beats, "00") & DancerMap & MTag

                        IsLoad = True
                        WLstCalls.Items.Add(New ListItem(Target, MTag, MoveName))

                        ' WLstCalls.Tag holds the orientation of the last move added.
                        WLstCalls.Tag = CStr(Flips)
                        IsLoad = False
                        Exit For
                    End If
                Next Flips
            Next RecNo
        End If
        Exit Sub

' Resume Next continues after the failing line, so a bad row or field skips that step instead of
' ending the scan.
ErrFound:
        Resume Next

    End Sub

    ''' <summary>
    ''' Decodes a command's seven-char dancer blocks, turns them by Flip quarter turns, and returns
    ''' the blocks re-ordered by floor position. Msg receives the live dancer numbers at those
    ''' spots, followed by the command's dancer indexes in the same order.
    ''' </summary>
    Private Function WCheckMForm(STag As String, Flip As Integer) As String

        Dim I As Integer
        Dim Flip1 As Integer, Rot1 As Integer, TDir1 As Integer, Hand1 As Integer, T1 As Integer
        Dim MidTag As String
        Dim ThisChar As String, MChar As String, DncNme As String

        Dim RightLR As Integer, DcCount As Integer
        Dim F(12) As Integer, R(12) As Integer, T(12) As Integer, H(12) As Integer

        Dim J As Integer, LR As Integer

        Dim Chk As Integer, CP As Integer, CL As Integer

        ThisChar = ""
        MChar = ""
        DncNme = ""
        MidTag = ""

        On Error GoTo ErrFound

        ' The grid runs from 0 to RightLR - 6, which is 44 when HexMode is -1 and 64 otherwise.
        If HexMode = -1 Then
            RightLR = 50
            CL = 4
        Else
            RightLR = 70
            CL = 6
        End If

        R(0) = 99
        F(0) = 99

        ' Chars 1-2 and 3-4 are the coordinates, 5-6 the facing and 7 a single digit. For example,
        ' with RightLR 50, the block "1020045" at Flip 1 becomes R = 20, F = 44 - 10 = 34 and
        ' facing 4 + 8 = 12.
        For I = 1 To DcNum
            ThisChar = Mid(STag, I * 7 - 6, 7)
            H(I) = CInt(Mid(ThisChar, 7, 1))

            Select Case Flip

                Case 0
                    R(I) = CInt(Mid(ThisChar, 1, 2))
                    F(I) = CInt(Mid(ThisChar, 3, 2))
                    T1 = CInt(Mid(ThisChar, 5, 2))

                Case 1
                    R(I) = CInt(Mid(ThisChar, 3, 2))
                    F(I) = RightLR - 6 - CInt(Mid(ThisChar, 1, 2))
                    T1 = CInt(Mid(ThisChar, 5, 2)) + 8

                Case 2
                    R(I) = RightLR - 6 - CInt(Mid(ThisChar, 1, 2))
                    F(I) = RightLR - 6 - CInt(Mid(ThisChar, 3, 2))
                    T1 = CInt(Mid(ThisChar, 5, 2)) + 16

                Case 3
                    R(I) = RightLR - 6 - CInt(Mid(ThisChar, 3, 2))
                    F(I) = CInt(Mid(ThisChar, 1, 2))
                    T1 = CInt(Mid(ThisChar, 5, 2)) + 24

            End Select

            ' Facing counts 32 steps per turn, so one subtraction wraps any sum up to 55. For
            ' example, 31 + 24 = 55 becomes 23.
            If T1 > 31 Then T1 = T1 - 32
            T(I) = T1
        Next I

        MidTag = ""

        ' Scanning F in the outer loop and R in the inner loop emits dancers in row order, so the
        ' result does not depend on dancer numbering. Only the first dancer found on a spot is
        ' emitted, and spots beyond RightLR are never reached.
        For J = 0 To RightLR
            For LR = 0 To RightLR
                For I = 1 To DcNum
                    If F(I) = J And R(I) = LR Then
                        MidTag &= Format(R(I), "00") & Format(F(I), "00") & Format(T(I), "00") & CStr(H(I))
                        If I > 9 Then
                            Select Case I
                                Case 10
                                    ' Dancers 10-12 are written as A-C, so each takes exactly one
                                    ' char.
                                    DncNme &= "A"
                                Case 11
                                    DncNme &= "B"
                                Case 12
                                    DncNme &= "C"
                            End Select
                        Else
                            DncNme &= CStr(I)
                        End If

                        ' Slot 269 stores coordinates times 100. The live dancer standing on this
                        ' spot adds its two-digit number, and a spot that no one occupies adds
                        ' nothing.
                        For Chk = 1 To DcNum
                            If ExFrames(269, Chk, 0) = LR * 100 And ExFrames(269, Chk, 1) = J * 100 Then
                                MChar &= Format(ExDancer(Chk), "00")
                                Exit For
                            End If
                        Next Chk
                        Exit For
                    End If
                Next I
            Next LR
        Next J

        Msg = MChar & DncNme

        Return MidTag

ErrFound:
        Resume Next
    End Function

    ''' <summary>
    ''' Each dancer yields six chars: X / 100, Y / 100 and facing. For example, 1000, 2000 and
    ''' facing 4 give "102004". Any remainder below 100 is dropped.
    ''' </summary>
    Private Function WGetTag() As String

        Dim DnrNumb As Integer, Retrn As String

        Retrn = ""
        On Error Resume Next

        For DnrNumb = 1 To DcNum
            Retrn &= Format(CInt(Int(ExFrames(269, DnrNumb, 0) / 100)), "00") & Format(CInt(Int(ExFrames(269, DnrNumb, 1) / 100)), "00") & Format(ExFrames(269, DnrNumb, 2), "00")
        Next DnrNumb

        Return Retrn

    End Function

    ''' <summary>
    ''' Rebuilds slot 269 from the GrdManual.Tag snapshot by multiplying the coordinates back by
    ''' 100, then redraws with step 269 current.
    ''' </summary>
    Private Sub WRestore()

        Dim Dnc As Integer, ManTag As String

        ManTag = GrdManual.Tag.ToString

        On Error Resume Next

        For Dnc = 1 To DcNum
            ExFrames(269, Dnc, 0) = CInt(Mid(ManTag, Dnc * 6 - 5, 2)) * 100
            ExFrames(269, Dnc, 1) = CInt(Mid(ManTag, Dnc * 6 - 3, 2)) * 100
            ExFrames(269, Dnc, 2) = CInt(Mid(ManTag, Dnc * 6 - 1, 2))
        Next Dnc

        CStep = 269

        DrawSquare()
        WShowFrms(False, 0)

    End Sub
    ''' <summary>
    ''' Applies the selected move to every dancer. With Preview True, only images are drawn from
    ''' slot 273. Otherwise step 273 becomes current and is set with the move's flip.
    ''' </summary>
    Private Sub WSetFootPrints(Preview As Boolean)

        Dim II As Integer, JJ As Integer, KK As Integer, LL As Integer, KList As Integer
        Dim MoveBeats As Integer, FlipVal As Integer

        Dim Reader As String = ""
        Dim marks As String = ""
        Dim PList As Integer
        Dim FullBlW As String
        Dim MoveDcs As String = ""

        On Error GoTo ErrFound

        If WLstCalls.SelectedIndex = -1 Or WLstCalls.Items.Count = 0 Then Exit Sub

        ' Slot 269 is reset first, so a previous preview or application does not shift the start.
        WRestore()

        WNameBox.Text = CType(WLstCalls.Items(WLstCalls.SelectedIndex), ListItem).ListItemNme

        Reader = CType(WLstCalls.Items(WLstCalls.SelectedIndex), ListItem).ListItemTag

        MoveBeats = CInt(Mid(Reader, 4, 2))

        WBeatBox.Text = CStr(MoveBeats)

        FlipVal = CInt(Mid(Reader, 1, 3))

        ' Offsets follow WLoad's tag: 5 chars, then 2 * DcNum mark chars, then DcNum index chars,
        ' then the stored tag. The 16/8 and 24/12 lengths match 8 and 12 dancers.
        If HexMode = -1 Then
            marks = Mid(Reader, 6, 16)
            MoveDcs = Mid(Reader, 22, 8)
            Reader = Mid(Reader, 30)
        Else
            marks = Mid(Reader, 6, 24)
            MoveDcs = Mid(Reader, 30, 12)
            Reader = Mid(Reader, 42)
        End If

        If Reader = "" Or IsNumeric(Mid(Reader, 1, 1)) Then
            VBeep(0)
            Exit Sub
        End If

        If Preview Then
            If FlipVal = 0 Then
                WShowFrms(True, 1)
            Else
                WShowFrms(True, 2)
            End If
        End If

        For LL = 1 To DcNum
            For JJ = 0 To DcNum
                ShellAct(JJ) = False
            Next JJ

            ' The LL-th mark and the LL-th index belong to the same floor spot. This pairs live
            ' dancer II with the dancer PList of the stored move.
            KList = CInt(Mid(marks, LL * 2 - 1, 2))

            For KK = 1 To DcNum
                If ExDancer(KK) = KList Then
                    II = KK   'dancer located here
                    Exit For
                End If
            Next KK

            Select Case Mid(MoveDcs, LL, 1)
                Case "A"
                    PList = 10
                Case "B"
                    PList = 11
                Case "C"
                    PList = 12
                Case Else
                    PList = CInt(Mid(MoveDcs, LL, 1))
            End Select

            ' The stored tag holds one 13-char block per move dancer, and "004" is appended to
            ' each block before it is used.
            FullBlW = Mid(Reader, PList * 13 - 12, 13) & "004"

            ' ShellAct is cleared for every dancer on each pass, so only the dancer being
            ' processed is marked.
            ShellAct(II) = True

            ' A block starting with "X" leaves the dancer in place by copying its slot 269 values
            ' into 273. Otherwise ExMacroZ is given the block with base step 269.
            If Mid(FullBlW, 1, 1) = "X" Then
                ExFrames(273, II, 0) = ExFrames(269, II, 0)
                ExFrames(273, II, 1) = ExFrames(269, II, 1)
                ExFrames(273, II, 2) = ExFrames(269, II, 2)
            Else
                ExMacroZ(FullBlW, 269)
            End If

            If Preview Then
                WSetImage(II, ExFrames(273, II, 0), ExFrames(273, II, 1), ExFrames(273, II, 2))
            End If

        Next LL

        ' When not previewing, the preview frames are hidden and step 273 is made current, then
        ' WSet is called with the move's flip.
        If Preview = False Then
            WShowFrms(False, 0)
            CStep = 273
            DrawSquare()
            WSet(FlipVal, True)
            If Checkers Then WriteCheckers()
        End If

        Exit Sub

ErrFound:
        Resume Next

    End Sub
End Class
