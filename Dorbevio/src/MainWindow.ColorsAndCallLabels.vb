' Manages the board's colour palettes and the call labels the user clicks. Colour choice runs in
' three stages: SetColorScheme fills the base palette DCol (RandomColors fills RCol instead),
' RotateColors shifts colour pairs among slots 1 to 8, and SetColors builds ICol for the current
' view from whichever palette ChkColRnd selects; DrawSquare or Repaint is called afterwards.
' Scheme and rotation are kept as two single digits in label tags so that RevertColors can rebuild
' the same palette. A call label either queues its call through AddToStack and ChatSend, or opens
' the GrdVar popup of VarLab labels built from variant records, and ListLabels queues those.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Documents
Imports System.Windows.Media.Effects


Partial Public Class MainWindow
    Inherits Window

#Region "Subroutines"



    Private Sub IconLabs(sender As Object, e As RoutedEventArgs)

        ' Every runtime error in these routines is skipped and execution carries on at the next
        ' statement, so a failed lookup or conversion leaves variables at their prior values
        ' instead of stopping the handler.
        On Error Resume Next
        Dim i As Integer, lx As Integer
        ' The handler serves labels ILab1 to ILab5; the digit after the four-character prefix
        ' becomes lx, so ILab3 gives 3.
        Dim Lab As Label = CType(sender, Label)

        'User clicks on icon label below square. Switch all off, turn on clicked icon.
        lx = CInt(Mid(Lab.Name, 5))
        ' In CPMode, a click on label 5 while it shows the off colour does nothing.
        If lx = 5 And CPMode And Lab.Background Is GetColor(1) Then Exit Sub


        'Set the rest to off, set clicked one to on
        For i = 1 To 5
            Lab = CType(GrdIcons.FindName("ILab" & i), Label)
            If i = lx Then Lab.Background = GetColor(2) Else Lab.Background = GetColor(1)
        Next

        ' IsLoad is held True while ChkColBW is unchecked so that code testing IsLoad can tell the
        ' change came from here. It is False again before IconLabClick, so the square is redrawn.
        If lx > 1 Then
            IsLoad = True
            ChkColBW.IsChecked = False
            IsLoad = False
        End If
        IconLabClick(lx)

    End Sub

    Private Sub IconLabClick(id As Integer)

        On Error Resume Next

        ' Ids 1 to 4 select that view directly. Id 5 toggles between views 5 and 6: from 5 it goes
        ' to 6, and from any other view it goes to 5.
        Select Case id
            Case 1 To 4
                DView = id
            Case 5
                Select Case DView
                    Case 5
                        DView = 6
                    Case Else
                        DView = 5
                End Select
        End Select
        SetColors()
        ' During loading only the colours are rebuilt; otherwise CStep is reset to 0 before
        ' redrawing.
        If Not IsLoad Then
            CStep = 0
            DrawSquare()
        End If
    End Sub

    Private Sub IconNormalClick()

        On Error Resume Next
        ' Simulates a click on the first icon label, which switches to view 1 and redraws.
        IconLabs(ILab1, New RoutedEventArgs(MouseDownEvent))

    End Sub

    Private Sub ImgScheme_TouchDown(sender As Object, e As TouchEventArgs) Handles ImgScheme.TouchDown
        On Error Resume Next
        ImgSChemeClick()
    End Sub


    Private Sub ImgScheme_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles ImgScheme.MouseDown
        On Error Resume Next
        ImgSChemeClick()
    End Sub


    Private Sub ImgSChemeClick()

        On Error Resume Next

        If IsLoad Then Exit Sub

        ' Schemes cycle 1 to 6, and each new scheme starts at rotation 1. The label shows scheme
        ' times ten plus rotation, so scheme 3 shows 31.
        ColorScheme += 1
        If ColorScheme > 6 Then ColorScheme = 1
        ColorRotation = 1
        LbScheme.Content = CStr((ColorScheme * 10) + ColorRotation)
        SetColorScheme(False)
        SetColors()
        IconNormalClick()

    End Sub

    Private Sub LbScheme_TouchDown1(sender As Object, e As TouchEventArgs) Handles LbScheme.TouchDown
        On Error Resume Next
        LbSchemeClick()
    End Sub

    Private Sub LbScheme_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles LbScheme.MouseDown
        On Error Resume Next
        LbSchemeClick()
    End Sub


    Private Sub LbSchemeClick()

        On Error Resume Next
        If IsLoad Then Exit Sub

        ' Rotation cycles 1 to 4, and each click shifts the current palette by one step.
        ColorRotation = ColorRotation + 1
        If ColorRotation > 4 Then ColorRotation = 1
        RotateColors(False)
        SetColors()
        DrawSquare()

    End Sub

    Private Sub SetColorScheme(Init As Boolean)

        Dim j As Integer, Cnt As Integer
        Dim sCol As String = ""

        On Error Resume Next
        DCol(0) = 0

        ' If Tag is Nothing the ToString call fails, sCol stays empty, and the scheme table below
        ' is built instead.
        sCol = BtSaveColors.Tag.ToString
        ' A saved palette is twelve two-digit numbers. Reading from positions 1, 3, ... 23 puts
        ' them into DCol(1) to DCol(12) in order.
        If Init And sCol <> "" Then
            For j = 1 To 23 Step 2
                Cnt += 1
                DCol(Cnt) = CInt(Mid(sCol, j, 2))
            Next
            Exit Sub
        End If
        ' Slots 1 and 9 are fixed at 21 and 25 for every scheme, and the scheme sets slots 3, 5, 7
        ' and 11. Scheme 0 is treated as 1, and any other value leaves those four slots as they
        ' were.
        DCol(0) = 0
        DCol(1) = 21
        DCol(9) = 25
        Select Case ColorScheme
            Case 0, 1
                DCol(3) = 22
                DCol(5) = 23
                DCol(7) = 24
                DCol(11) = 26
            Case 2
                DCol(3) = 23
                DCol(5) = 24
                DCol(7) = 22
                DCol(11) = 28
            Case 3
                DCol(3) = 24
                DCol(5) = 23
                DCol(7) = 22
                DCol(11) = 26
            Case 4
                DCol(3) = 22
                DCol(5) = 24
                DCol(7) = 23
                DCol(11) = 28
            Case 5
                DCol(3) = 23
                DCol(5) = 22
                DCol(7) = 24
                DCol(11) = 27
            Case 6
                DCol(3) = 24
                DCol(5) = 22
                DCol(7) = 23
                DCol(11) = 27
        End Select

        ' Each even slot is its odd partner plus 8. In scheme 2, DCol(3)=23 gives DCol(4)=31, so
        ' the even slots span 29 to 36.
        For j = 1 To 11 Step 2
            DCol(j + 1) = DCol(j) + 8
        Next

    End Sub

    Private Sub RotateColors(Init As Boolean)

        Dim cc As Integer, j As Integer, tmp As Integer
        Dim TCol(8) As Integer
        cc = 1

        On Error Resume Next
        ' On a restore the palette starts at rotation 1, so ColorRotation-1 shifts are applied.
        ' Rotation 3 needs two, and rotation 1 needs none.
        If Init Then cc = ColorRotation - 1
        For ccycle = 1 To cc
            ' Shifts happen only when HexMode is negative; for other modes the loop changes
            ' nothing but the label.
            Select Case HexMode
                Case Is < 0
                    ' One shift moves slot j to slot j+2, wrapping within 1 to 8, so slot 7 lands
                    ' in 1 and slot 8 in 2. TCol holds the result so no value is overwritten
                    ' before it is read. Slots 9 to 12 never move.
                    For j = 1 To 8
                        tmp = j + 2
                        If tmp > 8 Then tmp = tmp - 8
                        If ChkColRnd.IsChecked Then
                            TCol(tmp) = RCol(j)
                        Else
                            TCol(tmp) = DCol(j)
                        End If
                    Next
                    For j = 1 To 8
                        If ChkColRnd.IsChecked Then
                            RCol(j) = TCol(j)
                        Else
                            DCol(j) = TCol(j)
                        End If
                    Next
                Case Else
            End Select
        Next
        LbScheme.Content = CStr((ColorScheme * 10) + ColorRotation)
        ' The scheme-and-rotation code reached on a restore is also stored in LbScheme.Tag, which
        ' RevertColors(0) reads.
        If Init Then LbScheme.Tag = CStr((ColorScheme * 10) + ColorRotation)
    End Sub

    Private Sub RandomColors()

        Dim DrawCount As Integer, MyCol As Integer, x As Integer
        Dim ColourUsed(12) As Boolean

        On Error Resume Next

        Randomize()

        ' Fills RCol(1..12) with the values 21 to 24 and 29 to 36 in random order. The draw x maps
        ' 1 to 4 onto 21 to 24 and 5 to 12 onto 29 to 36, so x=6 gives 30.
        For j = 1 To 12
DrawAgain:
            DrawCount += 1
            ' A repeated x is drawn again, and DrawCount caps the total draws at 500. Reaching it
            ' exits and leaves the remaining RCol slots unchanged.
            If DrawCount > 500 Then Exit Sub
            x = Int((12 * Rnd()) + 1)
            Select Case x
                Case Is < 5
                    MyCol = x + 20
                Case Else
                    MyCol = x + 24
            End Select
            If ColourUsed(x) = True Then GoTo DrawAgain

            RCol(j) = MyCol
            ColourUsed(x) = True

        Next
    End Sub
#End Region

#Region "Events"

    Private Sub ChkReverse_Checked(sender As Object, e As RoutedEventArgs) Handles ChkReverse.Checked

        On Error Resume Next
        ' Before the window has loaded, toggling reverse only records the check state; the colours
        ' are applied later.
        If WinLoaded Then
            SetColors()
            Repaint()
        End If

    End Sub

    Private Sub ChkReverse_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkReverse.Unchecked

        On Error Resume Next
        If WinLoaded Then
            SetColors()
            Repaint()
        End If
    End Sub

    Private Sub SetColors()

        Dim UseRandom As Boolean = False, MFlash As Integer, i As Integer, r As Integer
        Dim ICopy() As Integer, IDef As String, dl As Integer
        On Error Resume Next

        If ChkColRnd.IsChecked Then UseRandom = True
        ICol(0) = 0
        Select Case UseRandom
            Case False
                ' Without random colours the highlighted pair is slot 1. With random colours it is
                ' PrimaryCouple.
                MFlash = 1
            Case Else
                MFlash = PrimaryCouple
        End Select

        ' r is the pair before MFlash, wrapping below 1, so MFlash=1 gives r=-1+8=7 and MFlash=3
        ' gives r=1.
        r = MFlash - 2
        If r < 0 Then r += 8
        Select Case DView
            Case 0, 1 'Normal view,icon view
                ' In normal and icon views each even slot repeats its odd partner's colour, so the
                ' palette's even values are not shown here.
                For i = 1 To 11 Step 2
                    If UseRandom Then ICol(i) = RCol(i) Else ICol(i) = DCol(i)
                    ICol(i + 1) = ICol(i)
                Next

            Case 2, 3 'B&W views
                ' View 2 shows pair r in a single colour and copies slots 9 to 12. View 3 shows
                ' pair r in both of its colours, or 0 in each when gray is checked, and leaves
                ' slots 9 to 12 as the previous call set them.
                Select Case DView - 2
                    Case 0
                        If UseRandom Then ICol(r) = RCol(r) Else ICol(r) = DCol(r)
                        ICol(r + 1) = ICol(r)

                        If UseRandom Then
                            ICol(9) = RCol(9)
                            ICol(10) = RCol(10)
                            ICol(11) = RCol(11)
                            ICol(12) = RCol(12)
                        Else
                            ICol(9) = DCol(9)
                            ICol(10) = DCol(10)
                            ICol(11) = DCol(11)
                            ICol(12) = DCol(12)
                        End If

                    Case 1

                        If ChkColGray.IsChecked = False Then
                            If UseRandom Then
                                ICol(r) = RCol(r)
                                ICol(r + 1) = RCol(r + 1)
                            Else
                                ICol(r) = DCol(r)
                                ICol(r + 1) = DCol(r + 1)
                            End If
                        ElseIf ChkColGray.IsChecked = True Then

                            ICol(r) = ICol(0)
                            ICol(r + 1) = ICol(0)

                        End If

                End Select

                'Display PCol
                If UseRandom Then
                    ICol(MFlash) = RCol(MFlash)
                Else
                    ICol(MFlash) = DCol(MFlash)
                End If
                ICol(MFlash + 1) = ICol(MFlash)

                ' The two pairs after MFlash keep their own colours, or are set to 0 when gray is
                ' on. With MFlash=1 these are pairs 3 and 5, and together with r=7 all of slots 1
                ' to 8 are set.
                For i = MFlash + 2 To MFlash + 4 Step 2
                    dl = i
                    If dl > 8 Then dl -= 8

                    If ChkColGray.IsChecked = False Then
                        If UseRandom Then
                            ICol(dl) = RCol(dl)
                            ICol(dl + 1) = RCol(dl + 1)
                        Else
                            ICol(dl) = DCol(dl)
                            ICol(dl + 1) = DCol(dl + 1)
                        End If
                    ElseIf ChkColGray.IsChecked = True Then
                        ICol(dl) = 0
                        ICol(dl + 1) = 0
                    End If

                Next

            Case 4, 5, 6 'half covers
                ' Half-cover views give each of slots 1 to 8 its own colour. When gray is on, only
                ' slot MFlash keeps its colour and the others become 0.
                For i = 1 To 8
                    If i = MFlash Or Not ChkColGray.IsChecked Then
                        If UseRandom Then ICol(i) = RCol(i) Else ICol(i) = DCol(i)
                    Else
                        ICol(i) = ICol(0)
                    End If
                Next
        End Select

        'reverse
        If ChkReverse.IsChecked And HexMode = -1 Then
            ' ICopy snapshots ICol so that the permutation reads old values only. With "21876543",
            ' slot 1 takes old 2, slot 2 takes old 1, slot 3 takes old 8, and so on down to slot
            ' 8, which takes old 3.
            ReDim ICopy(12)
            IDef = ""
            For i = 1 To 12
                ICopy(i) = ICol(i)
            Next
            IDef = "21876543"
            For i = 1 To 8
                ICol(i) = ICopy(CInt(Mid(IDef, i, 1)))
            Next
        End If
        ' String concatenation stores scheme and rotation as two digits, for example "31", which
        ' RevertColors(1) reads back one character each.
        BtRevertColors.Tag = ColorScheme & ColorRotation

    End Sub

    Private Sub SaveColors()

        Dim j As Integer
        Dim Cols As String = ""
        On Error Resume Next

        Msg = "Save current settings as 'My Color Scheme'?"
        CallMessage(2, 12, 4, "SaveColors", "")
        ' Only a MsgCode of 4 from the confirmation goes ahead.
        If MsgCode <> 4 Then Exit Sub

        ' Only the random palette is written, as two digits per slot. With random colours off,
        ' Cols stays empty, and SetColorScheme(True) then treats it as no saved palette. A saved
        ' palette is loaded back into DCol.
        For j = 1 To 12
            If ChkColRnd.IsChecked Then Cols &= Format(RCol(j), "00")
        Next
        BtSaveColors.Tag = Cols

        LbScheme.Tag = ColorScheme & ColorRotation

    End Sub

    Private Sub DefaultColors()

        On Error Resume Next

        ' Restores scheme 1 at rotation 1 with random colours off.
        ChkColRnd.IsChecked = False
        ColorScheme = 1
        ColorRotation = 1
        SetColorScheme(False)
        SetColors()
        DrawSquare()

    End Sub

    Private Sub RevertColors(Mode As Integer)

        Dim sSave As String = ""

        'Mode 0=Scheme 1=Revert
        On Error Resume Next
        Select Case Mode
            Case 0
                ' Mode 0 restores the code kept in LbScheme.Tag, and mode 1 restores the one
                ' SetColors last left in BtRevertColors.Tag. A Nothing tag fails ToString, which
                ' leaves sSave empty and ends the call.
                sSave = LbScheme.Tag.ToString
            Case 1
                sSave = BtRevertColors.Tag.ToString

        End Select

        If sSave = "" Then Exit Sub

        ' The first character is the scheme and the second is the rotation, so "23" gives scheme 2
        ' with two rotation shifts. Both must be single digits.
        ColorScheme = CInt(Mid(sSave, 1, 1))
        ColorRotation = CInt(Mid(sSave, 2, 1))

        ' The palette is loaded from the saved string if one exists, otherwise rebuilt from the
        ' scheme, and then rotated forward from rotation 1.
        SetColorScheme(True)
        If ColorRotation > 1 Then RotateColors(True)
        SetColors()
        LbScheme.Content = CStr(ColorScheme) & CStr(ColorRotation)
        DrawSquare()

    End Sub


    Private Sub ChkHeadsOnly_Click(sender As Object, e As RoutedEventArgs) Handles ChkHeadsOnly.Click

        On Error Resume Next
        Select Case ChkHeadsOnly.IsChecked
            Case True
                CPNumsVisibility(False)
            Case False
                CPNumsVisibility(True)
                CPVisibility(0, 0, "ALL")
        End Select

        ' If the current step's frame entry is 0 and the routine list has more than one item, the
        ' routine is finished and its last item selected before redrawing.
        If ExFrames(CStep, 1, 0) = 0 And LstRoutine.Items.Count > 1 Then
            RoutFinish()
            LstRoutine.SelectedIndex = LstRoutine.Items.Count - 1
        End If
        DrawSquare()

    End Sub

    Private Sub LabExtraClick(sender As Object, e As RoutedEventArgs)

        On Error Resume Next
        ' Brings GrdCustom forward over GrdExtra, but only while ChkCustom is checked.
        If ChkCustom.IsChecked Then
            GrdCustom.Visibility = Visibility.Visible
            GrdExtra.Visibility = Visibility.Hidden
        End If

    End Sub

    Private Sub LabCustomClick(sender As Object, e As RoutedEventArgs)

        On Error Resume Next
        ' Brings GrdExtra forward over GrdCustom, but only while ChkExtra is checked.
        If ChkExtra.IsChecked Then
            GrdExtra.Visibility = Visibility.Visible
            GrdCustom.Visibility = Visibility.Hidden
        End If

    End Sub

    Private Sub CallLabels(sender As Object, e As RoutedEventArgs)

        Dim BadC As Boolean, Lab As Label, GoodC As Boolean
        Dim CVal As Integer, RingL As Double, RingT As Double, ctr As Integer
        Dim Cnt As Integer, ViewForm As Integer
        Dim RecordStr As String = "", gx As Integer, kk As Integer, TipText As String
        Dim pt As Point

        On Error Resume Next
        GrdVar.Visibility = Visibility.Hidden
        UnMarkLastLab()

        Lab = CType(e.Source, Label)
        ' Brushes are compared by reference with Is, so this matches only the exact brush object
        ' GetColor returns.
        If Lab.Background Is GetColor(0) Then Exit Sub
        If Lab.Content.ToString = "PRH" Then
            ' A PRH label responds only when SquForm is 11 or 12.
            If SquForm <> 11 And SquForm <> 12 Then Exit Sub
        End If

        If Lab.Background Is Brushes.Transparent Or IsNothing(Lab.Tag) Then Exit Sub
        If Lab.Tag.ToString = "" Then Exit Sub

        If Not ReadyToCall(True) Then Exit Sub

        CVal = CInt(Lab.Tag.ToString)
        If CVal = 0 Then Exit Sub
        ' A label with a value of 999 or more, a visible border, and a name not starting with
        ' CLabGen has variants. These open the GrdVar popup instead of being called directly.
        If CVal >= 999 And Not Lab.BorderBrush Is Brushes.Transparent And Mid(Lab.Name, 1, 7) <> "CLabGen" Then
            Dim ClAlt As New List(Of String)

            ' Uid holds consecutive nine-character records. Characters 1-2 are an alternative
            ' code, 3-5 an index into CallArray, 6-8 a form number, and 9 a flag.
            If Not IsNothing(Lab.Uid.ToString) Then RecordStr = Lab.Uid.ToString
            For j = 1 To 12
                Lab = CType(GrdMain.FindName("VarLab" & j), Label)
                If Not IsNothing(Lab) Then Lab.Visibility = Visibility.Collapsed

            Next

            ' The form compared with each record depends on HexMode: -1 uses SquForm, 0 or 1 uses
            ' HexForm, and anything else uses CTForm.
            Select Case HexMode + 1
                Case 0
                    ViewForm = SquForm
                Case 1, 2
                    ViewForm = HexForm
                Case Else
                    ViewForm = CTForm
            End Select

            ' The step of 9, ending at Len-8, reads only complete records; a shorter tail is
            ' ignored.
            For j = 1 To Len(RecordStr) - 8 Step 9
                kk = CInt(Mid(RecordStr, j + 2, 3))
                TipText = CallArray(kk).ShortName
                ' Sort key is ShortName padded to 20 characters, so the list sorts by name. Mid(…, 21)
                ' gets the record back only while ShortName is at most 20 characters.
                ClAlt.Add(TipText.PadRight(20) & Mid(RecordStr, j, 9))

            Next

            ClAlt.Sort()

            For j = 0 To ClAlt.Count - 1
                ' For record "001230111", Cnt is 0, kk is 123 and gx is 11. The label's tag
                ' becomes "123011" because CInt drops the leading zeros of the first eight
                ' characters.
                RecordStr = Mid(ClAlt(j), 21)

                kk = CInt(Mid(RecordStr, 3, 3))
                gx = CInt(Mid(RecordStr, 6, 3))
                TipText = CallArray(kk).FullName

                Cnt = CInt(Mid(RecordStr, 1, 2))
                ' Code 99 prefixes "ALL", and any other positive code prefixes its alternative
                ' name. Code 0 adds no prefix.
                Select Case Cnt
                    Case 99
                        TipText = "ALL" & Space(1) & TipText
                    Case Is > 0
                        TipText = GetAltName(Cnt) & Space(1) & TipText
                End Select

                ctr += 1
                ' Only the first 12 sorted records get a label, VarLab1 to VarLab12.
                If ctr < 13 Then
                    Lab = CType(GrdMain.FindName("VarLab" & ctr), Label)
                    Lab.Tag = CStr(CInt(Mid(RecordStr, 1, 8)))
                    Lab.ToolTip = TipText
                    If Not IsNothing(Lab) Then
                        Lab.Content = CallArray(kk).ShortName & Space(1)
                        Lab.ToolTip = TipText
                        ' Plain records are white when their form matches the current view and
                        ' light yellow otherwise. Records with an alternative code are misty rose,
                        ' and a flag of "0" overrides either colour with plum.
                        If Cnt = 0 Then
                            If gx = ViewForm Then
                                Lab.Background = Brushes.White
                                GoodC = True
                            Else
                                Lab.Background = Brushes.LightYellow
                                GoodC = True
                            End If
                        Else
                            Lab.Background = Brushes.MistyRose
                            BadC = True
                        End If
                        If Mid(RecordStr, 9, 1) = "0" Then Lab.Background = Brushes.Plum

                    End If
                    Lab.Visibility = Visibility.Visible
                End If

            Next

            Lab = CType(e.Source, Label)
            ' The clicked label turns white if any plain record was shown, otherwise misty rose if
            ' any coded one was.
            If GoodC Then Lab.Background = Brushes.White Else If BadC Then Lab.Background = Brushes.MistyRose

            If ctr = 0 Then Exit Sub
            Dim MyThick As New Thickness

            GrdVar.Visibility = Visibility.Visible

            pt = Mouse.GetPosition(GrdMain)
            RingL = CInt(pt.X)

            ' The popup is kept 20 pixels inside GrdMain. With GrdMain 800 wide, GrdVar 200 wide
            ' and the mouse at x=700, 900 exceeds 780, so RingL becomes 580.
            If RingL + GrdVar.ActualWidth > (GrdMain.ActualWidth - 20) Then RingL = (GrdMain.ActualWidth - GrdVar.ActualWidth) - 20

            pt = Mouse.GetPosition(GrdMain)
            RingT = CInt(pt.Y)
            If RingT + GrdVar.ActualHeight > (GrdMain.ActualHeight - 20) Then RingT = (GrdMain.ActualHeight - GrdVar.ActualHeight) - 20

            MyThick.Left = RingL - GrdVar.ActualWidth
            MyThick.Right = GrdVar.ActualWidth - RingL
            MyThick.Top = RingT
            MyThick.Bottom = RingT * -1

            GrdVar.Margin = MyThick

            Exit Sub
        Else
            ' Values below 20 are encoded as (980+value)*1000+998, so 5 becomes 985998 and is sent
            ' as "CC0985998".
            If CVal < 20 Then CVal = ((980 + CVal) * 1000) + 998
            Lab.Foreground = Brushes.Blue
            LastLab = Lab.Name

            ' Chat 0 only queues the call locally, Chat 1 both queues and sends it, and Chat 2 or
            ' more only sends it.
            If Chat < 2 Then AddToStack(CVal, Lab.ToolTip.ToString)
            If Chat > 0 Then ChatSend("CC" & Format(CVal, "0000000"))
        End If
    End Sub

    Private Sub HideVar(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        GrdVar.Visibility = Visibility.Hidden
    End Sub

    Private Sub ListLabels(sender As Object, e As RoutedEventArgs)

        Dim CVal As Integer, Lab As Label, TipText As String
        On Error Resume Next
        ' The readiness check comes before the popup is hidden, so the popup stays open when a
        ' call cannot be made yet.
        If Not ReadyToCall(True) Then Exit Sub

        GrdVar.Visibility = Visibility.Hidden
        UnMarkLastLab()

        Lab = CType(e.Source, Label)
        TipText = Lab.ToolTip.ToString
        CVal = CInt(Lab.Tag.ToString)
        ' Tags from 981 to 999 get the same encoding as in CallLabels, so 985 becomes 985998.
        If CVal < 1000 And CVal > 980 Then CVal = (CVal * 1000) + 998

        Lab.Foreground = Brushes.Blue
        LastLab = Lab.Name

        If Chat < 2 Then AddToStack(CVal, TipText)
        If Chat > 0 Then ChatSend("CC" & Format(CVal, "0000000"))
    End Sub

#End Region

    Private Sub LstCustom_MouseMove(sender As Object, e As MouseEventArgs) Handles LstCustom.MouseMove

        Dim LI As ListBoxItem, i As Integer
        On Error Resume Next
        LstCustom.ToolTip = ""
        LstCustom.Refresh()

        ' Items whose containers have not been generated return Nothing and are skipped. The
        ' tooltip shows the tag of the first item under the mouse, or stays empty.
        For i = 0 To LstCustom.Items.Count - 1
            LI = CType(LstCustom.ItemContainerGenerator.ContainerFromIndex(i), ListBoxItem)
            If Not IsNothing(LI) AndAlso LI.IsMouseOver Then

                Msg = CType(LstCustom.Items(i), ListItem).ListItemTag.ToString
                LstCustom.ToolTip = Msg
                Exit For

            End If
        Next
    End Sub

    Private Sub LstCustom_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LstCustom.SelectionChanged

        Dim CVal As Integer

        On Error Resume Next
        ' Calls from this list are ignored while Chat is above 0. The -1 check also absorbs the
        ' SelectionChanged event raised when the selection is cleared below.
        If LstCustom.SelectedIndex = -1 Or Chat > 0 Then Exit Sub

        If Not ReadyToCall(True) Then Exit Sub

        CVal = DirectCast(LstCustom.SelectedItem, ListItem).ListItemID
        LastLab = "CUSTOM"

        AddToStack(CVal, CType(LstCustom.SelectedItem, ListItem).ListItemTag.ToString)
        ' Clearing the selection lets the same item be picked again, which raises another
        ' SelectionChanged.
        LstCustom.SelectedIndex = -1

    End Sub

End Class
